Imports MIDETRA.DTM.GUI.Interface

Namespace MIDETRA.DTM.GUI.Controls.StatusBar

    ''' <summary>
    ''' One state that a status bar panel can show.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CState
        Public Property Text() As String = ""
        Public Property ToolTipText() As String = ""
    End Class

    ''' <summary>
    ''' A status bar panel: its configured states and the one it shows.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CPanel
        Private m_Label As New ToolStripStatusLabel
        Private m_States As New List(Of CState)
        Private m_State As Integer

        Public Sub New(ByVal aStateCount As Integer)
            For i As Integer = 1 To aStateCount
                m_States.Add(New CState)
            Next
            m_Label.BorderSides = ToolStripStatusLabelBorderSides.Right
        End Sub

        Public ReadOnly Property ConfiguredStates() As List(Of CState)
            Get
                Return m_States
            End Get
        End Property

        Public ReadOnly Property Label() As ToolStripStatusLabel
            Get
                Return m_Label
            End Get
        End Property

        ''' <summary>
        ''' The index of the state shown; an index without a configured state is ignored.
        ''' </summary>
        Public Property State() As Integer
            Get
                Return m_State
            End Get
            Set(ByVal value As Integer)
                If value < 0 OrElse value >= m_States.Count Then Return
                m_State = value
                Show()
            End Set
        End Property

        Public Sub Show()
            m_Label.Text = m_States(m_State).Text
            m_Label.ToolTipText = m_States(m_State).ToolTipText
        End Sub
    End Class

    ''' <summary>
    ''' The status bar of a screen, one panel per state count given.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CStatusBar
        Inherits StatusStrip
        Implements IGUIStatusBar

        Private m_Panels As New List(Of CPanel)

        Public Sub New(ByVal ParamArray aStateCounts() As Integer)
            ShowItemToolTips = True
            For Each lCount As Integer In aStateCounts
                Dim lPanel As New CPanel(lCount)
                m_Panels.Add(lPanel)
                Items.Add(lPanel.Label)
            Next
        End Sub

        ''' <summary>
        ''' Nothing for an index without a panel.
        ''' </summary>
        Public ReadOnly Property Panel(ByVal aIndex As Integer) As CPanel Implements IGUIStatusBar.Panel
            Get
                If aIndex < 0 OrElse aIndex >= m_Panels.Count Then Return Nothing
                Return m_Panels(aIndex)
            End Get
        End Property

        Public Sub ShowAll()
            For Each lPanel As CPanel In m_Panels
                lPanel.Show()
            Next
        End Sub
    End Class

End Namespace
