' Client-side proxies that expose a remote navigation tree through the GUI interfaces by
' forwarding each member to a typed stub reference captured in Attach. A proxy builds each child
' by constructing another proxy with itself as creator and calling CreateRemote. For child nodes
' that call gets a function id and an index string; for node items it gets an index key. A failed
' CreateRemote yields Nothing. Child nodes, node items, parameters and separators are cached once
' built, while environments and external controls are rebuilt on each request. Edit hooks,
' SetParameter and UpdateNodeState go through AsyncCompletedInvoke with a Static delegate.
' CRemoteObserver works in the opposite direction, as a stub wrapping a local observer.
Imports MIDETRA.DTM.GUI.Interface

Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.GUI.Framework
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.PrivateFunctions

Namespace Remoting

    ''' <summary>
    ''' Proxy for one navigation node. Every IGUINavigationNode member reads through
    ''' m_NavigationNode, so none of them can be used before Attach has accepted a stub.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteNavigationNode
        Inherits CRemoteProxy
        Implements IGUINavigationNode

        ''' <summary>
        ''' Typed view of the stub, set only in Attach and also returned as DispatchInterface.
        ''' </summary>
        Private m_NavigationNode As IGUINavigationNode = Nothing
        ''' <summary>
        ''' Cache of node item proxies, filled on the first GetNodeItems call. It stays Nothing when
        ''' the remote count is zero, so that case is queried again on every call.
        ''' </summary>
        Private m_NodeItems() As IGUINodeItem = Nothing
        ''' <summary>
        ''' Cache of child node proxies, built once by CreateChildNodes on first use of ChildNode or
        ''' ChildNodeCount and never rebuilt afterwards.
        ''' </summary>
        Private m_ChildNodes() As IGUINavigationNode = Nothing

        ''' <summary>
        ''' The creator is whichever proxy asked for this node; children built below pass Me, so
        ''' each child's creator is its parent proxy.
        ''' </summary>
        Public Sub New(ByVal aCreator As CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        ''' <summary>
        ''' Builds the proxy for one child node from the function id and the index as a string. For
        ''' index 2, CreateChildNodes sends {"ChildNode", "2"}. Returns Nothing rather than a partly
        ''' built proxy when CreateRemote reports failure.
        ''' </summary>
        Private Function CreateNavigationNode(ByVal astrFuncId As String, ByVal aChildNodeIndex As Integer) As CRemoteNavigationNode
            Dim lNode As New CRemoteNavigationNode(Me)
            If lNode.CreateRemote(New String() {astrFuncId, aChildNodeIndex.ToString()}) Then
                Return lNode
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Makes a fresh environment proxy with an argumentless CreateRemote. Nothing caches it, so
        ''' every Environment read creates a new one.
        ''' </summary>
        Private Function CreateAppEnvironment() As CRemoteAppEnvironment
            Dim lEnv As New CRemoteAppEnvironment(Me)
            If lEnv.CreateRemote() Then
                Return lEnv
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Same pattern for the node's external control, called anew by each GetExternalControl.
        ''' </summary>
        Private Function CreateExternalControl() As CRemoteExternalControl
            Dim lExternalControl As New CRemoteExternalControl(Me)
            If lExternalControl.CreateRemote() Then
                Return lExternalControl
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Node items are addressed by a string key. CreateNodeItems passes the item's position, so
        ''' the third item gets key "2".
        ''' </summary>
        Private Function CreateNodeItem(ByVal astrKey As String) As CRemoteNodeItem
            Dim lItem As New CRemoteNodeItem(Me)
            If lItem.CreateRemote(New String() {astrKey}) Then
                Return lItem
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Reads the live item count once and creates one proxy per position.
        ''' </summary>
        Private Function CreateNodeItems() As IGUINodeItem()
            Dim lCount As Integer
            lCount = m_NavigationNode.NodeItemsCount
            ' With zero items this returns an empty array without assigning m_NodeItems. The field
            ' therefore stays Nothing, and the next GetNodeItems asks the remote count again.
            If lCount = 0 Then
                Return New IGUINodeItem() {}
            End If

            ' ReDim writes the field directly, and the caller assigns the same array back, so the
            ' cache ends up set either way. With 3 items the bounds are 0 to 2.
            ReDim m_NodeItems(0 To lCount - 1)
            Dim i As Integer
            For i = 0 To lCount - 1
                ' A failed CreateRemote leaves Nothing at that position, and the array is still
                ' returned and cached with the gap.
                m_NodeItems(i) = CreateNodeItem(i.ToString)
            Next

            Return m_NodeItems
        End Function

        ''' <summary>
        ''' Sizes the cache from the remote child count. For a count of 0 the bounds are 0 to -1,
        ''' which VB accepts as an empty array, so the loop runs zero times.
        ''' </summary>
        Private Function CreateChildNodes() As IGUINavigationNode()
            ReDim m_ChildNodes(0 To m_NavigationNode.ChildNodeCount - 1)
            Dim i As Integer
            For i = 0 To m_ChildNodes.Length - 1
                ' Each entry is a separate proxy whose CreateRemote receives "ChildNode" plus its
                ' index. A failure leaves Nothing in that slot.
                m_ChildNodes(i) = CreateNavigationNode("ChildNode", i)
            Next
            Return m_ChildNodes
        End Function

        ''' <summary>
        ''' Accepts only stubs that implement IGUINavigationNode. Any other stub is refused with
        ''' False before the base class sees it, and m_NavigationNode keeps its previous value.
        ''' </summary>
        Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
            If Not TypeOf aStub Is IGUINavigationNode Then
                Return False
            End If
            ' The typed reference is stored before the base Attach runs, so it stays set even if
            ' the base then returns False.
            m_NavigationNode = CType(aStub, IGUINavigationNode)
            Return MyBase.Attach(aStub)
        End Function

        ''' <summary>
        ''' Returns the attached stub object itself, which is Nothing until Attach has succeeded.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_NavigationNode
            End Get
        End Property

        ''' <summary>
        ''' Reports the same interface type that Attach checks the stub against.
        ''' </summary>
        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(IGUINavigationNode)
            End Get
        End Property

        ''' <summary>
        ''' Both get and set go straight to the stub, with no local copy.
        ''' </summary>
        Public Property CommRequestedByGuiId() As String Implements IGUINavigationNode.CommRequestedByGuiId
            Get
                Return m_NavigationNode.CommRequestedByGuiId
            End Get
            Set(ByVal Value As String)
                m_NavigationNode.CommRequestedByGuiId = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds the whole child cache on first access and then indexes into it. An index outside
        ''' 0 to ChildNodeCount - 1 throws IndexOutOfRangeException, and a child that failed to
        ''' create comes back as Nothing.
        ''' </summary>
        Public ReadOnly Property ChildNode(ByVal aChildNodeIndex As Integer) As IGUINavigationNode Implements IGUINavigationNode.ChildNode
            Get
                If m_ChildNodes Is Nothing Then
                    m_ChildNodes = CreateChildNodes()
                End If
                Return (m_ChildNodes(aChildNodeIndex))
            End Get
        End Property

        ''' <summary>
        ''' Returns the length of the cached array, not a fresh remote count, so children added or
        ''' removed remotely after the first access are not reflected.
        ''' </summary>
        Public ReadOnly Property ChildNodeCount() As Integer Implements IGUINavigationNode.ChildNodeCount
            Get
                If m_ChildNodes Is Nothing Then
                    m_ChildNodes = CreateChildNodes()
                End If
                Return m_ChildNodes.Length
            End Get
        End Property

        ''' <summary>
        ''' The delegate is a Static local, created once per instance on the first call and bound to
        ''' whatever m_NavigationNode held then. AsyncCompletedInvoke gets an empty argument array
        ''' and False as its third argument. DirectCast unboxes the Object result and throws
        ''' InvalidCastException if it is not a Boolean.
        ''' </summary>
        Public Function DoPostEdit() As Boolean Implements IGUINavigationNode.DoPostEdit
            Static lFuncDel As New CRemoteProxy.FuncRetBooleanDelegate(AddressOf m_NavigationNode.DoPostEdit)
            Dim lResult As Object = AsyncCompletedInvoke(lFuncDel, New Object() {}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        ''' <summary>
        ''' Mirrors DoPostEdit but keeps its own Static delegate, so the two hooks have separate
        ''' bindings.
        ''' </summary>
        Public Function DoPreEdit() As Boolean Implements IGUINavigationNode.DoPreEdit
            Static lFuncDel As New CRemoteProxy.FuncRetBooleanDelegate(AddressOf m_NavigationNode.DoPreEdit)
            Dim lResult As Object = AsyncCompletedInvoke(lFuncDel, New Object() {}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        ''' <summary>
        ''' Each call returns a newly built proxy, or Nothing when creation fails, so two calls
        ''' never return the same object.
        ''' </summary>
        Public Function GetExternalControl() As IGUIExternalControl Implements IGUINavigationNode.GetExternalControl
            Return CreateExternalControl()
        End Function

        ''' <summary>
        ''' Live remote count, which can differ from the length of the cached GetNodeItems result
        ''' once that cache is filled.
        ''' </summary>
        Public ReadOnly Property NodeItemsCount() As Integer Implements IGUINavigationNode.NodeItemsCount
            Get
                Return m_NavigationNode.NodeItemsCount
            End Get
        End Property

        ''' <summary>
        ''' Wraps the cached array in a new ArrayList on each call, so a caller adding or removing
        ''' entries does not change the cache. The item proxies inside the list are shared.
        ''' </summary>
        Public Function GetNodeItems() As System.Collections.ArrayList Implements IGUINavigationNode.GetNodeItems
            If m_NodeItems Is Nothing Then
                m_NodeItems = CreateNodeItems()
            End If
            Return New ArrayList(m_NodeItems)
        End Function

        ''' <summary>
        ''' The stub interprets the parameter name; no lookup happens on this side.
        ''' </summary>
        Public Function GetParameterPersistentValue(ByVal aParameterName As String) As String Implements IGUINavigationNode.GetParameterPersistentValue
            Return m_NavigationNode.GetParameterPersistentValue(aParameterName)
        End Function

        ''' <summary>
        ''' User level and child option pass through untouched. IsReadable, IsWriteable and
        ''' IsPrintable below follow the same pattern.
        ''' </summary>
        Public ReadOnly Property HasEditableParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements IGUINavigationNode.HasEditableParameters
            Get
                Return m_NavigationNode.HasEditableParameters(aUserLevel, aNodeChildOption)
            End Get
        End Property

        Public ReadOnly Property IsControl() As Boolean Implements IGUINavigationNode.IsControl
            Get
                Return m_NavigationNode.IsControl
            End Get
        End Property

        Public ReadOnly Property IsDirectMode() As Boolean Implements IGUINavigationNode.IsDirectMode
            Get
                Return m_NavigationNode.IsDirectMode
            End Get
        End Property

        Public Function IsExpanded(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsExpanded
            Return m_NavigationNode.IsExpanded(aUserLevel)
        End Function

        Public Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsInvalidModified
            Return m_NavigationNode.IsInvalidModified(aCheckChilds, aUserLevel)
        End Function

        Public ReadOnly Property IsLocked(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsLocked
            Get
                Return m_NavigationNode.IsLocked(aUserLevel)
            End Get
        End Property

        Public ReadOnly Property IsReadable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements IGUINavigationNode.IsReadable
            Get
                Return m_NavigationNode.IsReadable(aUserLevel, aNodeChildOption)
            End Get
        End Property

        Public Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsValidModified
            Return m_NavigationNode.IsValidModified(aCheckChilds, aUserLevel)
        End Function

        Public Function IsVisible(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsVisible
            Return m_NavigationNode.IsVisible(aUserLevel)
        End Function

        Public ReadOnly Property IsWriteable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements IGUINavigationNode.IsWriteable
            Get
                Return m_NavigationNode.IsWriteable(aUserLevel, aNodeChildOption)
            End Get
        End Property

        Public ReadOnly Property Key() As String Implements IGUINavigationNode.Key
            Get
                Return m_NavigationNode.Key
            End Get
        End Property

        ''' <summary>
        ''' Delegate type whose signature matches SetParameter, so the stub's method can be bound
        ''' and handed to AsyncCompletedInvoke.
        ''' </summary>
        Private Delegate Sub SetParameterDelegate(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String)
        Public Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String) Implements IGUINavigationNode.SetParameter
            Static lFuncDel As New SetParameterDelegate(AddressOf m_NavigationNode.SetParameter)
            ' Arguments are boxed into the Object array in declared order: name, level, value. The
            ' third argument is Nothing, and any result is discarded because the method returns
            ' nothing.
            AsyncCompletedInvoke(lFuncDel, New Object() {aParameterName, aUserLevel, aValue}, Nothing)
        End Sub

        Public ReadOnly Property State() As MIDETRA.DTM.GUI.Interface.ParameterState Implements IGUINavigationNode.State
            Get
                Return m_NavigationNode.State
            End Get
        End Property

        Public ReadOnly Property Text() As String Implements IGUINavigationNode.Text
            Get
                Return m_NavigationNode.Text
            End Get
        End Property

        Public ReadOnly Property ToolTipText(ByVal aParameterName As String) As String Implements IGUINavigationNode.ToolTipText
            Get
                Return m_NavigationNode.ToolTipText(aParameterName)
            End Get
        End Property

        ''' <summary>
        ''' Delegate type for the parameterless function returning ParameterState, used only by
        ''' UpdateNodeState.
        ''' </summary>
        Private Delegate Function UpdateNodeStateDelegate() As ParameterState
        Public Function UpdateNodeState() As MIDETRA.DTM.GUI.Interface.ParameterState Implements IGUINavigationNode.UpdateNodeState
            Static lFuncDel As New UpdateNodeStateDelegate(AddressOf m_NavigationNode.UpdateNodeState)
            ' ParameterState.Failed is the third argument here. The Object result is unboxed to
            ' ParameterState with DirectCast.
            Dim lResult As Object = AsyncCompletedInvoke(lFuncDel, New Object() {}, ParameterState.Failed)
            Return DirectCast(lResult, ParameterState)
        End Function

        ''' <summary>
        ''' Builds a new environment proxy on every read, because the property has no backing field.
        ''' </summary>
        Public ReadOnly Property Environment() As IGUIAppEnvironment Implements IGUINavigationNode.Environment
            Get
                Return CreateAppEnvironment()
            End Get
        End Property

        Public Function IsModified() As Boolean Implements IGUINavigationNode.IsModified
            Return m_NavigationNode.IsModified()
        End Function

        Public ReadOnly Property IsPrintable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements IGUINavigationNode.IsPrintable
            Get
                Return m_NavigationNode.IsPrintable(aUserLevel, aNodeChildOption)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Proxy for one entry in a node's item list. The parameter and separator views of the item are
    ''' created lazily and kept once they exist.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteNodeItem
        Inherits CRemoteProxy
        Implements IGUINodeItem

        ''' <summary>
        ''' Typed stub reference, set only in Attach.
        ''' </summary>
        Private m_NodeItem As IGUINodeItem = Nothing
        ''' <summary>
        ''' Cached parameter proxy. It stays Nothing after a failed creation, so the next
        ''' GetParameter tries again.
        ''' </summary>
        Private m_Parameter As IGUIParameter = Nothing
        ''' <summary>
        ''' Cached separator proxy, with the same retry-on-Nothing behaviour as the parameter cache.
        ''' </summary>
        Private m_Separator As IGUISeparator = Nothing

        Public Sub New(ByVal aCreator As CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        ''' <summary>
        ''' Creates the parameter proxy with this item as creator and an argumentless CreateRemote.
        ''' Returns Nothing on failure.
        ''' </summary>
        Private Function CreateParameter() As CRemoteParameter
            Dim lParam As New CRemoteParameter(Me)
            If lParam.CreateRemote() Then
                Return lParam
            Else
                Return Nothing
            End If
        End Function

        Private Function CreateSeparator() As CRemoteSeparator
            Dim lSep As New CRemoteSeparator(Me)
            If lSep.CreateRemote() Then
                Return lSep
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Rejects stubs that do not implement IGUINodeItem, storing nothing in that case.
        ''' </summary>
        Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
            If Not TypeOf aStub Is IGUINodeItem Then
                Return False
            End If
            m_NodeItem = CType(aStub, IGUINodeItem)
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_NodeItem
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(IGUINodeItem)
            End Get
        End Property

        ''' <summary>
        ''' Lazily creates and caches the parameter proxy. IsParameter is not checked first, so
        ''' creation is attempted whatever kind of item this is.
        ''' </summary>
        Public ReadOnly Property GetParameter() As IGUIParameter Implements IGUINodeItem.GetParameter
            Get
                If m_Parameter Is Nothing Then
                    m_Parameter = CreateParameter()
                End If
                Return m_Parameter
            End Get
        End Property

        ''' <summary>
        ''' Same lazy pattern for the separator view, also without consulting IsSeparator.
        ''' </summary>
        Public ReadOnly Property GetSeparator() As IGUISeparator Implements IGUINodeItem.GetSeparator
            Get
                If m_Separator Is Nothing Then
                    m_Separator = CreateSeparator()
                End If
                Return m_Separator
            End Get
        End Property

        ''' <summary>
        ''' The user level is forwarded unchanged, as it is in every IsXxx check on this item.
        ''' </summary>
        Public Function IsEditable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsEditable
            Return m_NodeItem.IsEditable(anUserLevel)
        End Function

        Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsLocked
            Return m_NodeItem.IsLocked(anUserLevel)
        End Function

        Public ReadOnly Property IsParameter() As Boolean Implements IGUINodeItem.IsParameter
            Get
                Return m_NodeItem.IsParameter
            End Get
        End Property

        Public ReadOnly Property IsSeparator() As Boolean Implements IGUINodeItem.IsSeparator
            Get
                Return m_NodeItem.IsSeparator
            End Get
        End Property

        Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsVisible
            Return m_NodeItem.IsVisible(anUserLevel)
        End Function

        Public Function IsExecutable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsExecutable
            Return m_NodeItem.IsExecutable(anUserLevel)
        End Function

        Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsReadable
            Return m_NodeItem.IsReadable(anUserLevel)
        End Function

        Public ReadOnly Property Name() As String Implements IGUINodeItem.Name
            Get
                Return m_NodeItem.Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Proxy for a single parameter. Most members read directly from m_Parameter. The exceptions
    ''' are the edit hooks, which go through AsyncCompletedInvoke, and GetExternalControl, which
    ''' builds a new proxy.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteParameter
        Inherits CRemoteProxy
        Implements IGUIParameter

        ''' <summary>
        ''' Set only in Attach. Members read it without checking for Nothing.
        ''' </summary>
        Private m_Parameter As IGUIParameter = Nothing

        Public Sub New(ByVal aCreator As CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        ''' <summary>
        ''' Same construction as the node's external control, but with this parameter as creator.
        ''' </summary>
        Private Function CreateExternalControl() As CRemoteExternalControl
            Dim lExternalControl As New CRemoteExternalControl(Me)
            If lExternalControl.CreateRemote() Then
                Return lExternalControl
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Rejects stubs that do not implement IGUIParameter, returning False without storing
        ''' anything.
        ''' </summary>
        Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
            If Not TypeOf aStub Is IGUIParameter Then
                Return False
            End If
            m_Parameter = CType(aStub, IGUIParameter)
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_Parameter
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(IGUIParameter)
            End Get
        End Property

        Public ReadOnly Property DefaultValue() As String Implements IGUIParameter.DefaultValue
            Get
                Return m_Parameter.DefaultValue
            End Get
        End Property

        ''' <summary>
        ''' Each instance binds this Static delegate on the first call, to the stub held at that
        ''' moment. False is the third argument, and the Boolean is unboxed from the Object result.
        ''' </summary>
        Public Function DoPostEdit() As Boolean Implements IGUIParameter.DoPostEdit
            Static lFuncDel As New CRemoteProxy.FuncRetBooleanDelegate(AddressOf m_Parameter.DoPostEdit)
            Dim lResult As Object = AsyncCompletedInvoke(lFuncDel, New Object() {}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        ''' <summary>
        ''' Uses a Static delegate separate from DoPostEdit, with the same invocation and unboxing.
        ''' </summary>
        Public Function DoPreEdit() As Boolean Implements IGUIParameter.DoPreEdit
            Static lFuncDel As New CRemoteProxy.FuncRetBooleanDelegate(AddressOf m_Parameter.DoPreEdit)
            Dim lResult As Object = AsyncCompletedInvoke(lFuncDel, New Object() {}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Function GetExternalControl() As IGUIExternalControl Implements IGUIParameter.GetExternalControl
            Return CreateExternalControl()
        End Function

        Public ReadOnly Property Help() As String Implements IGUIParameter.Help
            Get
                Return m_Parameter.Help
            End Get
        End Property

        Public ReadOnly Property IsAction() As Boolean Implements IGUIParameter.IsAction
            Get
                Return m_Parameter.IsAction
            End Get
        End Property

        Public ReadOnly Property IsCommandError() As Boolean Implements IGUIParameter.IsCommandError
            Get
                Return m_Parameter.IsCommandError
            End Get
        End Property

        Public ReadOnly Property IsCommunicationError() As Boolean Implements IGUIParameter.IsCommunicationError
            Get
                Return m_Parameter.IsCommunicationError
            End Get
        End Property

        Public ReadOnly Property IsDeviceError() As Boolean Implements IGUIParameter.IsDeviceError
            Get
                Return m_Parameter.IsDeviceError
            End Get
        End Property

        Public ReadOnly Property IsExecutable() As Boolean Implements IGUIParameter.IsExecutable
            Get
                Return m_Parameter.IsExecutable
            End Get
        End Property

        Public ReadOnly Property IsInvalidModified() As Boolean Implements IGUIParameter.IsInvalidModified
            Get
                Return m_Parameter.IsInvalidModified
            End Get
        End Property

        Public ReadOnly Property IsNumeric() As Boolean Implements IGUIParameter.IsNumeric
            Get
                Return m_Parameter.IsNumeric
            End Get
        End Property

        ''' <summary>
        ''' Both overloads forward to the stub's matching overload; the one that runs depends only
        ''' on whether a value string is supplied.
        ''' </summary>
        Public Function IsOutOfRange() As Boolean Implements IGUIParameter.IsOutOfRange
            Return m_Parameter.IsOutOfRange()
        End Function

        Public Function IsOutOfRange(ByVal aValue As String) As Boolean Implements IGUIParameter.IsOutOfRange
            Return m_Parameter.IsOutOfRange(aValue)
        End Function

        Public ReadOnly Property IsReadable() As Boolean Implements IGUIParameter.IsReadable
            Get
                Return m_Parameter.IsReadable
            End Get
        End Property

        Public ReadOnly Property IsWriteable() As Boolean Implements IGUIParameter.IsWriteable
            Get
                Return m_Parameter.IsWriteable
            End Get
        End Property

        Public ReadOnly Property Label() As String Implements IGUIParameter.Label
            Get
                Return m_Parameter.Label
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IGUIParameter.Name
            Get
                Return m_Parameter.Name
            End Get
        End Property

        Public ReadOnly Property ParameterIconIndex() As Integer Implements IGUIParameter.ParameterIconIndex
            Get
                Return m_Parameter.ParameterIconIndex
            End Get
        End Property

        ''' <summary>
        ''' The node argument is passed to the stub exactly as given, without being wrapped in a
        ''' proxy.
        ''' </summary>
        Public ReadOnly Property PersistentValue(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.PersistentValue
            Get
                Return m_Parameter.PersistentValue(aNode)
            End Get
        End Property

        Public ReadOnly Property RangeCount() As Integer Implements IGUIParameter.RangeCount
            Get
                Return m_Parameter.RangeCount
            End Get
        End Property

        Public ReadOnly Property RangeMaxValueAbsolute() As String Implements IGUIParameter.RangeMaxValueAbsolute
            Get
                Return m_Parameter.RangeMaxValueAbsolute
            End Get
        End Property

        Public ReadOnly Property RangeMaxValues() As String() Implements IGUIParameter.RangeMaxValues
            Get
                Return m_Parameter.RangeMaxValues
            End Get
        End Property

        Public ReadOnly Property RangeMinValueAbsolute() As String Implements IGUIParameter.RangeMinValueAbsolute
            Get
                Return m_Parameter.RangeMinValueAbsolute
            End Get
        End Property

        Public ReadOnly Property RangeMinValues() As String() Implements IGUIParameter.RangeMinValues
            Get
                Return m_Parameter.RangeMinValues
            End Get
        End Property

        Public ReadOnly Property ShortName() As String Implements IGUIParameter.ShortName
            Get
                Return m_Parameter.ShortName
            End Get
        End Property

        Public ReadOnly Property Source() As MIDETRA.DTM.GUI.Interface.ParameterSource Implements IGUIParameter.Source
            Get
                Return m_Parameter.Source
            End Get
        End Property

        Public ReadOnly Property State() As MIDETRA.DTM.GUI.Interface.ParameterState Implements IGUIParameter.State
            Get
                Return m_Parameter.State
            End Get
        End Property

        Public ReadOnly Property StateErrorText() As String Implements IGUIParameter.StateErrorText
            Get
                Return m_Parameter.StateErrorText
            End Get
        End Property

        Public ReadOnly Property Style() As MIDETRA.DTM.GUI.Interface.ParameterStyle Implements IGUIParameter.Style
            Get
                Return m_Parameter.Style
            End Get
        End Property

        Public ReadOnly Property TextLength() As Integer Implements IGUIParameter.TextLength
            Get
                Return m_Parameter.TextLength
            End Get
        End Property

        Public ReadOnly Property ToolTipText(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.ToolTipText
            Get
                Return m_Parameter.ToolTipText(aNode)
            End Get
        End Property

        Public ReadOnly Property Unit() As String Implements IGUIParameter.Unit
            Get
                Return m_Parameter.Unit
            End Get
        End Property

        Public ReadOnly Property Value() As String Implements IGUIParameter.Value
            Get
                Return m_Parameter.Value
            End Get
        End Property

        Public ReadOnly Property ValueIconIndex() As Integer Implements IGUIParameter.ValueIconIndex
            Get
                Return m_Parameter.ValueIconIndex
            End Get
        End Property

        Public ReadOnly Property ValueList() As String Implements IGUIParameter.ValueList
            Get
                Return m_Parameter.ValueList
            End Get
        End Property

        Public ReadOnly Property IsUpperCase() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsUpperCase
            Get
                Return m_Parameter.IsUpperCase
            End Get
        End Property

        ''' <summary>
        ''' The setter writes through to the stub at once, and no local copy is kept, so the getter
        ''' reports whatever the stub holds.
        ''' </summary>
        Public Property ProtectedByEdit() As Boolean Implements IGUIParameter.ProtectedByEdit
            Get
                Return m_Parameter.ProtectedByEdit
            End Get
            Set(ByVal Value As Boolean)
                m_Parameter.ProtectedByEdit = Value
            End Set
        End Property

    End Class

#Region "Observer"
    ''' <summary>
    ''' Works in the opposite direction to the proxies above. It is a stub around a local observer,
    ''' and calls that arrive through it are forwarded to that observer.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteObserver
        Inherits CRemoteStub
        Implements IGUIObserver

        ''' <summary>
        ''' Store a reference to the object located in the main GUI Application Domain.
        ''' </summary>
        ''' <remarks></remarks>
        Private m_Observer As IGUIObserver = Nothing

        ''' <summary>
        ''' Class constructor
        ''' </summary>
        Public Sub New(ByVal aObserver As IGUIObserver)
            ' There is no Nothing check here; with a Nothing observer, every forwarded member
            ' throws NullReferenceException.
            m_Observer = aObserver
        End Sub


        ''' <summary>
        ''' Exposes the wrapped observer itself. Unlike the proxies, this class overrides neither
        ''' RemoteType nor Attach.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_Observer
            End Get
        End Property

        ''' <summary>
        ''' The optional event parameter defaults to Nothing and is forwarded as received, together
        ''' with the event type.
        ''' </summary>
        Public Function GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean Implements IGUIObserver.GUIEvent
            Return m_Observer.GUIEvent(aEvent, aEventParameter)
        End Function

        Public ReadOnly Property InvokeId() As String Implements IGUIObserver.InvokeId
            Get
                Return m_Observer.InvokeId
            End Get
        End Property

        ''' <summary>
        ''' Returns whatever count the wrapped observer's Release produces, and changes no state in
        ''' this class.
        ''' </summary>
        Public Function Release() As Integer Implements IGUIObserver.Release
            Return m_Observer.Release()
        End Function

    End Class

    ''' <summary>
    ''' Proxy for a separator entry. It only forwards four read-only strings and builds no children.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteSeparator
        Inherits CRemoteProxy
        Implements IGUISeparator

        Private m_Separator As IGUISeparator = Nothing

        Public Sub New(ByVal aCreator As CRemoteProxy)
            MyBase.New(aCreator)
        End Sub

        ''' <summary>
        ''' Rejects stubs that do not implement IGUISeparator, leaving m_Separator unchanged.
        ''' </summary>
        Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
            If Not TypeOf aStub Is IGUISeparator Then
                Return False
            End If
            m_Separator = CType(aStub, IGUISeparator)
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_Separator
            End Get
        End Property

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(IGUISeparator)
            End Get
        End Property

        Public ReadOnly Property Help() As String Implements IGUISeparator.Help
            Get
                Return m_Separator.Help
            End Get
        End Property

        Public ReadOnly Property Label() As String Implements IGUISeparator.Label
            Get
                Return m_Separator.Label
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IGUISeparator.Name
            Get
                Return m_Separator.Name
            End Get
        End Property

        Public ReadOnly Property ToolTipText() As String Implements IGUISeparator.ToolTipText
            Get
                Return m_Separator.ToolTipText
            End Get
        End Property

    End Class


#End Region

End Namespace
