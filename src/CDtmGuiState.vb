#Region "Imports"

Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports MIDETRA.DTM.FDT.Runtime.CRTOperationPhase
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

#End Region

''' <summary>
''' Represents the GUI state of an object.
''' </summary>
''' <remarks></remarks>
<ComVisible(False)> _
Public Class CDtmGuiState
#Region "Privates"
    Private m_GUIControl As IGUIControl
    Private m_HasLocked As Boolean
    Private m_FunctionId As String
    Private m_IsOnline As Boolean
    ''' <summary>
    ''' Denotes whether the dialog was once initialized. This is required, because the WPF controls automatic disable the control's, when they are initially shown.
    ''' Because of this automatism, the initialization has to be delayed until its shown for the first time.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_bIsInitialized As Boolean
#End Region

#Region "CTor's"
    ''' <summary>
    ''' CTor which creates a new GUI state.
    ''' </summary>
    ''' <param name="aGUIControl"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aGUIControl As IGUIControl, ByVal aFunctionCall As IGUIFunctionCall)
        ' The function id and online state are copied once here, so later changes on the
        ' control or the call are not seen. Both arguments must be non-Nothing.
        m_GUIControl = aGUIControl
        m_FunctionId = aGUIControl.FunctionId
        m_IsOnline = aFunctionCall.IsOnline
    End Sub
#End Region

#Region "Properties"

    ReadOnly Property ActiveXInterface() As CDtmActiveXInterface
        Get
            ' Throws InvalidCastException if the control is not a CDtmActiveXInterface.
            Return CType(m_GUIControl, CDtmActiveXInterface)
        End Get
    End Property

    ReadOnly Property GuiControl() As IGUIControl
        Get
            Return m_GUIControl
        End Get
    End Property

    ReadOnly Property HasLocked() As Boolean
        Get
            Return m_HasLocked
        End Get
    End Property

    ReadOnly Property IsOnline() As Boolean
        Get
            Return m_IsOnline
        End Get
    End Property

    Property IsInitialized() As Boolean
        Get
            Return m_bIsInitialized
        End Get
        Set(ByVal aIsInitialized As Boolean)
            m_bIsInitialized = aIsInitialized
        End Set
    End Property
#End Region

#Region "Methods"

    Public Function LockData(ByVal aDataState As IGUIDataState) As Boolean
        ' The data state is asked to lock on every call, even when a lock is already held.
        If aDataState.LockData Then
            m_HasLocked = True
        End If
        ' A failed lock never clears an earlier one, so True may come from a previous call.
        Return m_HasLocked
    End Function

    Public Function UnlockData(ByVal aDataState As IGUIDataState) As Boolean

        ' While no lock is held here, the data state is not asked to unlock.
        If Not m_HasLocked Then
            Return False
        End If

        If Not aDataState.UnlockData Then

            ' The flag stays set after a failed unlock, so a later call tries again.
            Return False
        End If

        m_HasLocked = False

        Return True

    End Function


#End Region

End Class
