''' <summary>
''' The start: the frame stand-in opens a function's window and closes it.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Runs the frame's Main, locally and with --remote. A timer polls every 300 ms; once the
    ''' screen's Tag box exists, it records the box's text and closes the frame window, letting Main
    ''' return.
    ''' </summary>
    <Theory(), InlineData(False), InlineData(True)> _
    Public Sub Frame_OpensTheFunctionsWindow_AndClosesItCleanly(ByVal abRemote As Boolean)
        Dim lShown As String = Nothing
        Dim lTimer As New Timer With {.Interval = 300}
        AddHandler lTimer.Tick, _
            Sub()
                Dim lForm As Form = Application.OpenForms.OfType(Of FdtFrame.CFrameForm)().FirstOrDefault()
                If lForm Is Nothing OrElse lForm.Controls.Find("Tag", True).Length = 0 Then Return
                lTimer.Stop()
                lShown = CTestFrame.Box(lForm, "Tag").Text
                lForm.Close()
            End Sub
        lTimer.Start()
        Dim lArgs() As String = If(abRemote, New String() {"--remote", "Offline Parameter"}, New String() {"Offline Parameter"})
        ' Main returns 0 after a normal close.
        Assert.Equal(0, FdtFrame.CFrameForm.Main(lArgs))
        Assert.Equal("TT-101", lShown)
        lTimer.Dispose()
    End Sub

    <Fact()> Public Sub Frame_ExitsWith1_WhenInitFails()
        ' An unknown function call makes Init fail and Main exit with 1.
        Assert.Equal(1, FdtFrame.CFrameForm.Main(New String() {"No Such Function"}))
    End Sub

End Class
