' The screen's side of the GUI interfaces.
Namespace MIDETRA.DTM.GUI.Interface

    ''' <summary>
    ''' The value is the state index of status bar panel 7.
    ''' </summary>
    Public Enum UserRoleStates
        Observer
        [Operator]
        Maintenance
        PlanningEngineer
        Administrator
        OEM
    End Enum

    <Flags()> _
    Public Enum ParameterState
        None = 0
        Valid = 1
        Modified = 2
        Invalid = 4
        Failed = 8
    End Enum

    Public Enum ParameterSource
        DataSet
        Device
    End Enum

    Public Enum ParameterStyle
        Text
        Numeric
    End Enum

    Public Enum NodeChildOption
        NodeOnly
        WithChilds
    End Enum

    Public Enum ActionAreaButton
        OK
        Cancel
        Apply
        Close
    End Enum

    ''' <summary>
    ''' The screen of one function.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIControl
        ReadOnly Property FunctionCall() As String
        ReadOnly Property FunctionId() As String
        ReadOnly Property InvokeId() As String
        Property CloseRequestedByActionArea() As Boolean
        ReadOnly Property GetGUIDataSetState() As ParameterState
    End Interface

    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIStatusBar
        ReadOnly Property Panel(ByVal aIndex As Integer) As MIDETRA.DTM.GUI.Controls.StatusBar.CPanel
    End Interface

    ''' <summary>
    ''' A control that shows data of its own on the screen.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IGUIDataControl
        ReadOnly Property IsExternal() As Boolean
        Function UpdateData() As Boolean
    End Interface

End Namespace
