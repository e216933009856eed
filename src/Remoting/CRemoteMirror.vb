' Forwards the IGUIMirror operations of a GUI to a remote stub. Attach keeps the stub as an
' IGUIMirror; afterwards most operations bind a per-instance static delegate to the matching stub
' method and run it through the inherited AsyncCompletedInvoke with an argument array, unboxing
' the returned object to Boolean where a result is needed. The two property reads call the stub
' directly, while group, root-group, parameter and environment lookups build new child proxies
' with this mirror as creator and ask them to create their remote counterpart. Attach must succeed
' before any operation is used.
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting

    <System.Runtime.InteropServices.ComVisible(False)> Public Class CRemoteMirror
        Inherits MIDETRA.DTM.Remoting.CRemoteProxy
        Implements IGUIMirror

        ''' <summary>
        ''' Stub cast to IGUIMirror; Nothing until Attach succeeds, and the target of every
        ''' forwarded call.
        ''' </summary>
        Private m_Mirror As IGUIMirror = Nothing

        Public Sub New(ByVal aCreator As MIDETRA.DTM.Remoting.CRemoteProxy)
            MyBase.New(aCreator)
        End Sub
        ''' <summary>
        ''' Builds a navigation-node proxy owned by this mirror; astrFuncId carries the name of the
        ''' mirror lookup ("GetGroup" or "GetRootGroupOfFunction") and astrGroupId the id passed to
        ''' it. When CreateRemote fails the node is dropped and Nothing is returned, so callers of
        ''' both lookups must handle Nothing.
        ''' </summary>
        Private Function CreateNavigationNode(ByVal astrFuncId As String, ByVal astrGroupId As String) As CRemoteNavigationNode
            Dim lNode As New CRemoteNavigationNode(Me)

            If lNode.CreateRemote(astrFuncId, astrGroupId) Then
                Return lNode
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Same create-or-Nothing pattern for the application environment, with no arguments.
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
        ''' Same create-or-Nothing pattern for a parameter proxy, keyed only by its name.
        ''' </summary>
        Private Function CreateParameter(ByVal astrName As String) As CRemoteParameter
            Dim lParam As New CRemoteParameter(Me)

            If lParam.CreateRemote(astrName) Then
                Return lParam
            Else
                Return Nothing
            End If
        End Function
        Protected Overloads Overrides Function Attach(ByVal aStub As MIDETRA.DTM.Remoting.CRemoteStub) As Boolean
            Dim lMirror As IGUIMirror

            ' A stub that is not an IGUIMirror makes Attach return False before the base class
            ' sees it; otherwise the field is set first, so it holds the stub even if
            ' MyBase.Attach then returns False.
            lMirror = TryCast(aStub, IGUIMirror)
            If lMirror Is Nothing Then Return False
            Me.m_Mirror = lMirror
            Return MyBase.Attach(aStub)
        End Function

        Public Overrides ReadOnly Property RemoteType() As System.Type
            Get
                Return GetType(IGUIMirror)
            End Get
        End Property
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return Me.m_Mirror
            End Get
        End Property

        Public Function CancelReadWriteParameter(ByVal astrGuiId As String) As Boolean Implements IGUIMirror.CancelReadWriteParameter
            ' Static makes the delegate per instance and created only on the first call, bound to
            ' the m_Mirror held at that moment; a later Attach with another stub does not rebind
            ' it, and a first call before Attach fails while binding to Nothing. The same pattern
            ' holds for every forwarded operation below.
            Static lSetter As CancelReadWriteParameterDelegate = AddressOf Me.m_Mirror.CancelReadWriteParameter
            Dim lResult As Object

            ' The arguments travel as an Object array in the delegate's parameter order, and the
            ' returned Object must be a boxed Boolean, since DirectCast throws
            ' InvalidCastException for any other boxed type.
            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {astrGuiId}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Function CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.CyclicRefreshGroupParameter
            ' The five arguments must stay in this order, interval first, because the array below
            ' is matched positionally to ReadCyclicGroupParameterDelegate.
            Static lSetter As ReadCyclicGroupParameterDelegate = AddressOf Me.m_Mirror.CyclicRefreshGroupParameter

            Dim lResult As Object

            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {anMilliseconds, astrGuiId, astrGroupId, astrAspect, aReadChilds}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.DeregisterGroup
            Static lSetter As RegisterDeregisterGroupDelegate = AddressOf Me.m_Mirror.DeregisterGroup
            Dim lResult As Object

            ' The observer is wrapped in a new CRemoteObserver on each call, so a register and a
            ' later deregister for the same trigger pass two distinct wrapper objects.
            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {astrGroupId, astrAspect, New CRemoteObserver(aTrigger), abNotify}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Sub DoGlobalValidate() Implements IGUIMirror.DoGlobalValidate
            Static lSetter As DoGlobalValidateDelegate = AddressOf Me.m_Mirror.DoGlobalValidate

            ' An empty array matches the parameterless delegate; the invoke result is discarded.
            Me.AsyncCompletedInvoke(lSetter, New Object() {}, False)
        End Sub

        Public Function DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter) As Boolean Implements IGUIMirror.DoParameterAction
            Static lSetter As DoParameterActionDelegate = AddressOf Me.m_Mirror.DoParameterAction
            Dim lResult As Object

            ' aParameter is passed as given, without a wrapper, unlike the observer in group
            ' registration.
            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {astrGuiId, aParameter}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public ReadOnly Property Environment() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIAppEnvironment Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.Environment
            Get
                ' Each read of this property creates a new environment proxy and remote object, or
                ' yields Nothing if creation fails, so repeated reads give distinct objects.
                Return Me.CreateAppEnvironment
            End Get
        End Property

        Public Function GetGroup(ByVal astrGroupId As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.GetGroup
            ' The literal names the lookup for CreateRemote; a node that cannot be created comes
            ' back as Nothing.
            Return Me.CreateNavigationNode("GetGroup", astrGroupId)
        End Function

        Public Function GetRootGroupOfFunction(ByVal astrFuncId As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.GetRootGroupOfFunction
            Return Me.CreateNavigationNode("GetRootGroupOfFunction", astrFuncId)
        End Function

        Public Function PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.PrintGroupParameter
            Static lSetter As PrintGroupParameterDelegate = AddressOf Me.m_Mirror.PrintGroupParameter
            Dim lResult As Object

            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {astrFunctionCall, astrNodeKey, aPrintChilds}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Function ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.ReadGroupParameter
            ' Read and write share TransferGroupParameterDelegate because their signatures match;
            ' only the bound stub method differs.
            Static lSetter As TransferGroupParameterDelegate = AddressOf Me.m_Mirror.ReadGroupParameter
            Dim lResult As Object

            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {astrGuiId, astrGroupId, astrAspect, aReadChilds}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.RegisterGroup
            Static lSetter As RegisterDeregisterGroupDelegate = AddressOf Me.m_Mirror.RegisterGroup
            Dim lResult As Object

            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {astrGroupId, astrAspect, New CRemoteObserver(aTrigger), abNotify}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Sub RestoreRecorded(ByVal astrInvokeId As String) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.RestoreRecorded
            ' Uses the base class's delegate type for a Sub taking one String.
            Static lSetter As MIDETRA.DTM.Remoting.CRemoteProxy.SubStringDelegate = AddressOf Me.m_Mirror.RestoreRecorded

            Me.AsyncCompletedInvoke(lSetter, New Object() {astrInvokeId}, False)
        End Sub

        Public Function SetParameterValue(ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter, ByVal aUserLevel As Integer, ByVal aValue As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.SetParameterValue
            Static lSetter As SetParameterValueDelegate = AddressOf Me.m_Mirror.SetParameterValue
            Dim lResult As Object

            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {aParameter, aUserLevel, aValue}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Sub StartRecording(ByVal astrInvokeId As String) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.StartRecording
            Static lSetter As MIDETRA.DTM.Remoting.CRemoteProxy.SubStringDelegate = AddressOf Me.m_Mirror.StartRecording

            ' Passes Nothing as the third argument where the other forwarded calls pass False; no
            ' result is read.
            Me.AsyncCompletedInvoke(lSetter, New Object() {astrInvokeId}, Nothing)
        End Sub

        Public Sub StopRecording(ByVal astrInvokeId As String, ByVal abDelete As Boolean, ByVal abCyclicRefresh As Boolean) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.StopRecording
            ' The base class's delegate type must match this three-argument signature, a String
            ' then two Booleans, in the order of the array below.
            Static lSetter As MIDETRA.DTM.Remoting.CRemoteProxy.SubStringBooleanDelegate = AddressOf Me.m_Mirror.StopRecording

            Me.AsyncCompletedInvoke(lSetter, New Object() {astrInvokeId, abDelete, abCyclicRefresh}, Nothing)
        End Sub

        Public ReadOnly Property UserLevel() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.UserLevel
            Get
                ' Read straight from the stub without AsyncCompletedInvoke, so it fails with
                ' NullReferenceException before Attach; UserRole below works the same way.
                Return Me.m_Mirror.UserLevel
            End Get
        End Property

        Public ReadOnly Property UserRole() As MIDETRA.DTM.GUI.Interface.UserRoleStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.UserRole
            Get
                Return Me.m_Mirror.UserRole
            End Get
        End Property

        Public Function WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aWriteChilds As Boolean) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.WriteGroupParameter
            Static lSetter As TransferGroupParameterDelegate = AddressOf Me.m_Mirror.WriteGroupParameter
            Dim lResult As Object

            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {astrGuiId, astrGroupId, astrAspect, aWriteChilds}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        ''' <summary>
        ''' Private delegate types whose signatures mirror the IGUIMirror members; each static local
        ''' above must be of a type matching its stub method or the AddressOf binding will not
        ''' compile.
        ''' </summary>
        Private Delegate Function CancelReadWriteParameterDelegate(ByVal astrGuiId As String) As Boolean
        Private Delegate Sub DoGlobalValidateDelegate()
        Private Delegate Function DoParameterActionDelegate(ByVal astrGuiId As String, ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter) As Boolean
        Private Delegate Function PrintGroupParameterDelegate(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean
        Private Delegate Function ReadCyclicGroupParameterDelegate(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        Private Delegate Function RegisterDeregisterGroupDelegate(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver, ByVal abNotify As Boolean) As Boolean
        Private Delegate Function SetParameterValueDelegate(ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter, ByVal aUserLevel As Integer, ByVal aValue As String) As Boolean
        Private Delegate Function TransferGroupParameterDelegate(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean

        Public Function GetParameter(ByVal astrName As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.GetParameter
            ' Returns Nothing when the parameter proxy cannot create its remote counterpart.
            Return Me.CreateParameter(astrName)
        End Function
        Public Function IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsValidActiveXFunctionCall
            ' Both function-call checks share the base class's String-to-Boolean delegate type and
            ' differ only in the bound stub method.
            Static lSetter As MIDETRA.DTM.Remoting.CRemoteProxy.FuncStringRetBooleanDelegate = AddressOf Me.m_Mirror.IsValidActiveXFunctionCall
            Dim lResult As Object

            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {aFunctionCall}, False)
            Return DirectCast(lResult, Boolean)
        End Function

        Public Function IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsFunctionPrintable
            Static lSetter As MIDETRA.DTM.Remoting.CRemoteProxy.FuncStringRetBooleanDelegate = AddressOf Me.m_Mirror.IsFunctionPrintable
            Dim lResult As Object

            lResult = Me.AsyncCompletedInvoke(lSetter, New Object() {aFunctionCall}, False)
            Return DirectCast(lResult, Boolean)
        End Function
    End Class
End Namespace
