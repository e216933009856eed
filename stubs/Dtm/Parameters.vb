' Stand-in for the DTM's parameter tree: the groups, items, parameters and separators of the
' simulated device.
Imports System.Globalization
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Remoting

Namespace MIDETRA.DTM.DeviceDTM.Business

    ''' <summary>
    ''' A group of parameters, or a group shown by an external control.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CNavigationNode
        Inherits CRemoteStub
        Implements IGUINavigationNode

        Private m_Server As CDataServer
        Private m_TextKey As String
        Private m_ExternalControl As CExternalControlStub
        Private m_Items As List(Of CNodeItem)
        Private m_Children As New List(Of CNavigationNode)

        Public Sub New(ByVal aServer As CDataServer, ByVal astrKey As String, ByVal astrTextKey As String, ByVal aExternalControl As CExternalControlStub, ByVal aItems As List(Of CNodeItem))
            m_Server = aServer
            Key = astrKey
            m_TextKey = astrTextKey
            m_ExternalControl = aExternalControl
            m_Items = aItems
        End Sub

        Public ReadOnly Property Parameters() As List(Of CParameter)
            Get
                Return m_Items.FindAll(Function(lItem) lItem.IsParameter).ConvertAll(Function(lItem) CType(lItem.GetParameter, CParameter))
            End Get
        End Property

        Public Property CommRequestedByGuiId() As String Implements IGUINavigationNode.CommRequestedByGuiId

        Public ReadOnly Property ChildNode(ByVal aChildNodeIndex As Integer) As IGUINavigationNode Implements IGUINavigationNode.ChildNode
            Get
                Return m_Children(aChildNodeIndex)
            End Get
        End Property

        Public ReadOnly Property ChildNodeCount() As Integer Implements IGUINavigationNode.ChildNodeCount
            Get
                Return m_Children.Count
            End Get
        End Property

        Public Function DoPostEdit() As Boolean Implements IGUINavigationNode.DoPostEdit
            Return True
        End Function

        Public Function DoPreEdit() As Boolean Implements IGUINavigationNode.DoPreEdit
            Return Not IsLocked(0)
        End Function

        Public Function GetExternalControl() As IGUIExternalControl Implements IGUINavigationNode.GetExternalControl
            Return m_ExternalControl
        End Function

        Public ReadOnly Property NodeItemsCount() As Integer Implements IGUINavigationNode.NodeItemsCount
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Function GetNodeItems() As ArrayList Implements IGUINavigationNode.GetNodeItems
            Return New ArrayList(m_Items)
        End Function

        Public Function GetParameterPersistentValue(ByVal aParameterName As String) As String Implements IGUINavigationNode.GetParameterPersistentValue
            Return m_Server.Parameter(aParameterName).PersistentValue(Me)
        End Function

        Public ReadOnly Property HasEditableParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements IGUINavigationNode.HasEditableParameters
            Get
                Return m_Items.Exists(Function(lItem) lItem.IsEditable(aUserLevel))
            End Get
        End Property

        Public ReadOnly Property IsControl() As Boolean Implements IGUINavigationNode.IsControl
            Get
                Return m_ExternalControl IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsDirectMode() As Boolean Implements IGUINavigationNode.IsDirectMode

        Public Function IsExpanded(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsExpanded
            Return True
        End Function

        Public Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsInvalidModified
            Return IsModified() AndAlso (State And ParameterState.Invalid) <> 0
        End Function

        ''' <summary>
        ''' Locked while the device's data are locked by another application.
        ''' </summary>
        Public ReadOnly Property IsLocked(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsLocked
            Get
                Return m_Server.ForeignLocked
            End Get
        End Property

        Public ReadOnly Property IsReadable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements IGUINavigationNode.IsReadable
            Get
                Return True
            End Get
        End Property

        Public Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsValidModified
            Return IsModified() AndAlso (State And ParameterState.Invalid) = 0
        End Function

        Public Function IsVisible(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsVisible
            Return True
        End Function

        Public ReadOnly Property IsWriteable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements IGUINavigationNode.IsWriteable
            Get
                Return HasEditableParameters(aUserLevel, aNodeChildOption)
            End Get
        End Property

        Public ReadOnly Property Key() As String Implements IGUINavigationNode.Key

        Public Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String) Implements IGUINavigationNode.SetParameter
            m_Server.Mirror.SetParameterValue(m_Server.Parameter(aParameterName), aUserLevel, aValue)
        End Sub

        ''' <summary>
        ''' Invalid when a parameter is, else valid; modified while changes are recorded.
        ''' </summary>
        Public ReadOnly Property State() As ParameterState Implements IGUINavigationNode.State
            Get
                Dim lState As ParameterState = ParameterState.Valid
                If Parameters.Exists(Function(lParameter) (lParameter.State And ParameterState.Invalid) <> 0) Then lState = ParameterState.Invalid
                If IsModified() Then lState = lState Or ParameterState.Modified
                Return lState
            End Get
        End Property

        Public ReadOnly Property Text() As String Implements IGUINavigationNode.Text
            Get
                Return m_Server.GetLanguageText(m_TextKey)
            End Get
        End Property

        Public ReadOnly Property ToolTipText(ByVal aParameterName As String) As String Implements IGUINavigationNode.ToolTipText
            Get
                Return m_Server.Parameter(aParameterName).ToolTipText(Me)
            End Get
        End Property

        ''' <summary>
        ''' Validates the parameters, then returns the state.
        ''' </summary>
        Public Function UpdateNodeState() As ParameterState Implements IGUINavigationNode.UpdateNodeState
            Parameters.ForEach(Sub(lParameter) lParameter.Validate())
            Return State
        End Function

        Public ReadOnly Property Environment() As IGUIAppEnvironment Implements IGUINavigationNode.Environment
            Get
                Return m_Server.Environment
            End Get
        End Property

        Public Function IsModified() As Boolean Implements IGUINavigationNode.IsModified
            Return Parameters.Exists(Function(lParameter) CType(m_Server.Mirror, CMirror).HasChanges(lParameter.Name))
        End Function

        Public ReadOnly Property IsPrintable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements IGUINavigationNode.IsPrintable
            Get
                Return Not IsControl
            End Get
        End Property

        Public Overrides Function CreateStub(ByVal aType As Type, ByVal aArgs() As String) As CRemoteStub
            If aType Is GetType(IGUINavigationNode) AndAlso aArgs(0) = "ChildNode" Then Return m_Children(CInt(aArgs(1)))
            If aType Is GetType(IGUINodeItem) Then Return m_Items(CInt(aArgs(0)))
            If aType Is GetType(IGUIAppEnvironment) Then Return m_Server.Environment
            If aType Is GetType(IDtmExternalControl) Then Return m_ExternalControl
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' An entry of a group: a parameter or a separator.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CNodeItem
        Inherits CRemoteStub
        Implements IGUINodeItem

        Private m_Server As CDataServer
        Private m_Item As Object

        Public Sub New(ByVal aServer As CDataServer, ByVal aItem As Object)
            m_Server = aServer
            m_Item = aItem
        End Sub

        Public ReadOnly Property GetParameter() As IGUIParameter Implements IGUINodeItem.GetParameter
            Get
                Return TryCast(m_Item, CParameter)
            End Get
        End Property

        Public ReadOnly Property GetSeparator() As IGUISeparator Implements IGUINodeItem.GetSeparator
            Get
                Return TryCast(m_Item, CSeparator)
            End Get
        End Property

        ''' <summary>
        ''' A writable parameter is editable from user level 1 on, unless its data are foreign locked.
        ''' </summary>
        Public Function IsEditable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsEditable
            Return IsParameter AndAlso GetParameter.IsWriteable AndAlso anUserLevel >= 1 AndAlso Not IsLocked(anUserLevel)
        End Function

        Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsLocked
            Return m_Server.ForeignLocked
        End Function

        Public ReadOnly Property IsParameter() As Boolean Implements IGUINodeItem.IsParameter
            Get
                Return TypeOf m_Item Is CParameter
            End Get
        End Property

        Public ReadOnly Property IsSeparator() As Boolean Implements IGUINodeItem.IsSeparator
            Get
                Return TypeOf m_Item Is CSeparator
            End Get
        End Property

        Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsVisible
            Return True
        End Function

        Public Function IsExecutable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsExecutable
            Return IsParameter AndAlso GetParameter.IsAction
        End Function

        Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsReadable
            Return True
        End Function

        Public ReadOnly Property Name() As String Implements IGUINodeItem.Name
            Get
                Return If(IsParameter, GetParameter.Name, GetSeparator.Name)
            End Get
        End Property

        Public Overrides Function CreateStub(ByVal aType As Type, ByVal aArgs() As String) As CRemoteStub
            If aType Is GetType(IGUIParameter) Then Return TryCast(m_Item, CParameter)
            If aType Is GetType(IGUISeparator) Then Return TryCast(m_Item, CSeparator)
            Return Nothing
        End Function
    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CSeparator
        Inherits CRemoteStub
        Implements IGUISeparator

        Private m_Server As CDataServer
        Private m_TextKey As String

        Public Sub New(ByVal aServer As CDataServer, ByVal astrName As String, ByVal astrTextKey As String)
            m_Server = aServer
            Name = astrName
            m_TextKey = astrTextKey
        End Sub

        Public ReadOnly Property Help() As String Implements IGUISeparator.Help
            Get
                Return Label
            End Get
        End Property

        Public ReadOnly Property Label() As String Implements IGUISeparator.Label
            Get
                Return m_Server.GetLanguageText(m_TextKey)
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IGUISeparator.Name

        Public ReadOnly Property ToolTipText() As String Implements IGUISeparator.ToolTipText
            Get
                Return Label
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A parameter of the device: its value in the data set, the value saved, a unit and, for a
    ''' numeric one, a range. Its state is set when it is validated.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CParameter
        Inherits CRemoteStub
        Implements IGUIParameter

        Private m_Server As CDataServer
        Private m_TextKey As String
        Private m_Min As String
        Private m_Max As String
        Private m_PersistentValue As String
        Private m_State As ParameterState = ParameterState.Valid

        Public Sub New(ByVal aServer As CDataServer, ByVal astrName As String, ByVal astrTextKey As String, ByVal astrUnit As String, ByVal abWriteable As Boolean, ByVal abNumeric As Boolean, ByVal astrMin As String, ByVal astrMax As String)
            m_Server = aServer
            Name = astrName
            m_TextKey = astrTextKey
            Unit = astrUnit
            IsWriteable = abWriteable
            IsNumeric = abNumeric
            m_Min = astrMin
            m_Max = astrMax
        End Sub

        Public Property Value() As String Implements IGUIParameter.Value

        Public Sub Persist()
            m_PersistentValue = Value
        End Sub

        Public Sub Validate()
            m_State = If(IsOutOfRange(), ParameterState.Invalid, ParameterState.Valid)
        End Sub

        Public ReadOnly Property DefaultValue() As String Implements IGUIParameter.DefaultValue
            Get
                Return m_PersistentValue
            End Get
        End Property

        Public Function DoPostEdit() As Boolean Implements IGUIParameter.DoPostEdit
            Return True
        End Function

        Public Function DoPreEdit() As Boolean Implements IGUIParameter.DoPreEdit
            Return IsWriteable
        End Function

        Public Function GetExternalControl() As IGUIExternalControl Implements IGUIParameter.GetExternalControl
            Return Nothing
        End Function

        Public ReadOnly Property Help() As String Implements IGUIParameter.Help
            Get
                Return Label
            End Get
        End Property

        Public ReadOnly Property IsAction() As Boolean Implements IGUIParameter.IsAction
        Public ReadOnly Property IsCommandError() As Boolean Implements IGUIParameter.IsCommandError
        Public ReadOnly Property IsCommunicationError() As Boolean Implements IGUIParameter.IsCommunicationError
        Public ReadOnly Property IsDeviceError() As Boolean Implements IGUIParameter.IsDeviceError

        Public ReadOnly Property IsExecutable() As Boolean Implements IGUIParameter.IsExecutable
            Get
                Return IsAction
            End Get
        End Property

        Public ReadOnly Property IsInvalidModified() As Boolean Implements IGUIParameter.IsInvalidModified
            Get
                Return CType(m_Server.Mirror, CMirror).HasChanges(Name) AndAlso m_State = ParameterState.Invalid
            End Get
        End Property

        Public ReadOnly Property IsNumeric() As Boolean Implements IGUIParameter.IsNumeric

        Public Function IsOutOfRange() As Boolean Implements IGUIParameter.IsOutOfRange
            Return IsOutOfRange(Value)
        End Function

        ''' <summary>
        ''' A numeric value that is no number or lies outside the range is out of range.
        ''' </summary>
        Public Function IsOutOfRange(ByVal aValue As String) As Boolean Implements IGUIParameter.IsOutOfRange
            If Not IsNumeric Then Return False
            Dim lValue As Double
            If Not Double.TryParse(aValue, NumberStyles.Float, CultureInfo.InvariantCulture, lValue) Then Return True
            Return lValue < Double.Parse(m_Min, CultureInfo.InvariantCulture) OrElse lValue > Double.Parse(m_Max, CultureInfo.InvariantCulture)
        End Function

        Public ReadOnly Property IsReadable() As Boolean Implements IGUIParameter.IsReadable
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property IsWriteable() As Boolean Implements IGUIParameter.IsWriteable

        Public ReadOnly Property Label() As String Implements IGUIParameter.Label
            Get
                Return m_Server.GetLanguageText(m_TextKey)
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IGUIParameter.Name
        Public ReadOnly Property ParameterIconIndex() As Integer Implements IGUIParameter.ParameterIconIndex

        Public ReadOnly Property PersistentValue(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.PersistentValue
            Get
                Return m_PersistentValue
            End Get
        End Property

        Public ReadOnly Property RangeCount() As Integer Implements IGUIParameter.RangeCount
            Get
                Return If(IsNumeric, 1, 0)
            End Get
        End Property

        Public ReadOnly Property RangeMaxValueAbsolute() As String Implements IGUIParameter.RangeMaxValueAbsolute
            Get
                Return m_Max
            End Get
        End Property

        Public ReadOnly Property RangeMaxValues() As String() Implements IGUIParameter.RangeMaxValues
            Get
                Return If(IsNumeric, New String() {m_Max}, New String() {})
            End Get
        End Property

        Public ReadOnly Property RangeMinValueAbsolute() As String Implements IGUIParameter.RangeMinValueAbsolute
            Get
                Return m_Min
            End Get
        End Property

        Public ReadOnly Property RangeMinValues() As String() Implements IGUIParameter.RangeMinValues
            Get
                Return If(IsNumeric, New String() {m_Min}, New String() {})
            End Get
        End Property

        Public ReadOnly Property ShortName() As String Implements IGUIParameter.ShortName
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property Source() As ParameterSource Implements IGUIParameter.Source
            Get
                Return If(m_Server.IsDeviceDataSource(), ParameterSource.Device, ParameterSource.DataSet)
            End Get
        End Property

        Public ReadOnly Property State() As ParameterState Implements IGUIParameter.State
            Get
                Return m_State
            End Get
        End Property

        Public ReadOnly Property StateErrorText() As String Implements IGUIParameter.StateErrorText
            Get
                If m_State <> ParameterState.Invalid Then Return ""
                Return m_Min + " .. " + m_Max + " " + Unit
            End Get
        End Property

        Public ReadOnly Property Style() As ParameterStyle Implements IGUIParameter.Style
            Get
                Return If(IsNumeric, ParameterStyle.Numeric, ParameterStyle.Text)
            End Get
        End Property

        Public ReadOnly Property TextLength() As Integer Implements IGUIParameter.TextLength
            Get
                Return 32
            End Get
        End Property

        Public ReadOnly Property ToolTipText(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.ToolTipText
            Get
                Return Label + If(IsNumeric, " (" + m_Min + " .. " + m_Max + " " + Unit + ")", "")
            End Get
        End Property

        Public ReadOnly Property Unit() As String Implements IGUIParameter.Unit
        Public ReadOnly Property ValueIconIndex() As Integer Implements IGUIParameter.ValueIconIndex

        Public ReadOnly Property ValueList() As String Implements IGUIParameter.ValueList
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property IsUpperCase() As Boolean Implements IGUIParameter.IsUpperCase
        Public Property ProtectedByEdit() As Boolean Implements IGUIParameter.ProtectedByEdit
    End Class

End Namespace
