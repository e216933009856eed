Namespace MIDETRA.DTM.GUI.Pattern.Mediator

    ''' <summary>
    ''' The data of one event that the mediator hands to its colleagues.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CGUIEventData
        Public Enum eResult
            Succeeded
            Failed
        End Enum

        Private m_EventId As Integer

        Public Sub New(ByVal aEventId As Integer)
            m_EventId = aEventId
        End Sub

        Public ReadOnly Property EventId() As Integer
            Get
                Return m_EventId
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A control that holds its colleagues and hands each event to all of them.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CGUIMediator
        Inherits UserControl

        Private m_Colleagues As New List(Of CGUILessColleague)

        Friend Sub AddColleague(ByVal aColleague As CGUILessColleague)
            If Not m_Colleagues.Contains(aColleague) Then m_Colleagues.Add(aColleague)
        End Sub

        Friend Sub RemoveColleague(ByVal aColleague As CGUILessColleague)
            m_Colleagues.Remove(aColleague)
        End Sub

        ''' <summary>
        ''' Hands the event to every colleague; a colleague that leaves meanwhile is skipped.
        ''' </summary>
        Protected Sub UpdateColleagues(ByVal aEventData As CGUIEventData)
            For Each lColleague As CGUILessColleague In m_Colleagues.ToArray()
                lColleague.IGUIColleague_UpdateGUI(aEventData)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A colleague without a control of its own.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public MustInherit Class CGUILessColleague

        Private m_Mediator As CGUIMediator

        ''' <summary>
        ''' Setting a mediator joins it; setting Nothing leaves the one joined before.
        ''' </summary>
        Protected Property IGUIColleague_Mediator() As CGUIMediator
            Get
                Return m_Mediator
            End Get
            Set(ByVal value As CGUIMediator)
                If m_Mediator IsNot Nothing Then m_Mediator.RemoveColleague(Me)
                m_Mediator = value
                If m_Mediator IsNot Nothing Then m_Mediator.AddColleague(Me)
            End Set
        End Property

        Protected Friend MustOverride Function IGUIColleague_UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult
    End Class

End Namespace
