Imports MIDETRA.DTM.Model.DataModel

Namespace MIDETRA.DTM.GUI.Controls

    ''' <summary>
    ''' Shows the control that a private function returns.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CExternalControl

        Private m_FunctionDepend As IFunctionDepend
        Private m_Control As Control

        Protected Sub New(ByVal aFunctionDepend As IFunctionDepend)
            m_FunctionDepend = aFunctionDepend
        End Sub

        ''' <summary>
        ''' Runs the private function; True when it returned a control.
        ''' </summary>
        Protected Function Create(ByVal aGuiId As String) As Boolean
            m_Control = TryCast(m_FunctionDepend.Execute(), Control)
            Return m_Control IsNot Nothing
        End Function

        Public Overridable Function Close() As Boolean
            If m_Control IsNot Nothing Then m_Control.Dispose()
            m_Control = Nothing
            Return True
        End Function

        Public Overridable ReadOnly Property FormControl() As Control
            Get
                Return m_Control
            End Get
        End Property

        ''' <summary>
        ''' The private function's control reads its texts itself.
        ''' </summary>
        Public Overridable Sub SetLanguage(ByVal astrLanguage As String)
        End Sub

        ''' <summary>
        ''' Redraws the control; False when there is none.
        ''' </summary>
        Protected Function UpdateData(ByVal aValue As Boolean) As Boolean
            If m_Control Is Nothing Then Return False
            m_Control.Refresh()
            Return True
        End Function
    End Class

End Namespace
