Imports GuiManEventType = MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType
Imports MIDETRA.DTM.GUI.Interface.Remoting
#Region "Imports"

Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports MIDETRA.DTM.FDT.Runtime.CRTOperationPhase
#End Region

''' <summary>
''' Capsels management of forced async transfer capabilities for each GUI event type.
''' </summary>
<ComVisible(False)> _
Public Class CDtmGuiEvents

#Region "Privates"
    Private m_ForcedAsyncGuiEvent() As Boolean
#End Region

#Region "CTor's"
    ''' <summary>
    ''' Allocates the required structure to store the forced asynchronous required feature.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Dim lEnumCount As Integer = System.Enum.GetValues(GetType(GuiManEventType)).Length
        ' ReDim takes the upper bound, so N enum members give N + 1 slots. With 4 members
        ' the indices run from 0 to 4. Enum values are used directly as indices, so every
        ' member's value must lie within that range.
        ReDim m_ForcedAsyncGuiEvent(lEnumCount)

        For Each lGuiEvent As GuiManEventType In System.Enum.GetValues(GetType(GuiManEventType))
            ' By default the trander should be synchronous. Initially it is still asynchronous. So synchronously transfering
            ' these events forces to use asynchronous directly at the beginning. This avoids the retransfer of events which do not
            ' need to be synchronously transfered.
            SetForcedAsyncRequired(lGuiEvent)
        Next
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns true if it is async event type from its meaning.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property IsAsyncEventType(ByVal aEvent As GuiManEventType) As Boolean
        Get
            ' Only the two progress events can ever be forced asynchronous. Every other type
            ' stays synchronous whatever its stored flag says.
            Select Case aEvent
                Case GuiManEventType.GuiManEventProgressText, GuiManEventType.GuiManEventProgress
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns true, if a specific event type should handled as asynchronous event.
    ''' </summary>
    ''' <param name="aEvent"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ForcedAsyncRequired(ByVal aEvent As GuiManEventType) As Boolean
        Get
            ' Both the stored flag and the event type must agree. The constructor sets every
            ' flag, so progress events start out forced asynchronous until they are cleared.
            Return m_ForcedAsyncGuiEvent(aEvent) And Me.IsAsyncEventType(aEvent)
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Forces the asynchronous execution of a specific event type to false.
    ''' </summary>
    ''' <param name="aEvent"></param>
    ''' <remarks></remarks>
    Public Sub ClearForcedAsyncRequired(ByVal aEvent As GuiManEventType)
        ' An enum value beyond the array bound throws IndexOutOfRangeException.
        m_ForcedAsyncGuiEvent(aEvent) = False
    End Sub

    ''' <summary>
    ''' Forces the asynchronous execution of a specific event type.
    ''' </summary>
    ''' <param name="aEvent"></param>
    ''' <remarks></remarks>
    Public Sub SetForcedAsyncRequired(ByVal aEvent As GuiManEventType)
        ' An enum value beyond the array bound throws IndexOutOfRangeException.
        m_ForcedAsyncGuiEvent(aEvent) = True
    End Sub
#End Region
End Class
