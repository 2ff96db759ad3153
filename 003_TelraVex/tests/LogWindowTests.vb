Public Class LogWindowTests
    ' The log window shows the log and the state, and Exit closes it.
    <Fact>
    Sub ShowsMessagesAndCloses()
        ' the program's log window, as the start opens it after procSetup
        procSetup()
        ShowForm(frmLog1)
        Dim Log = frmLog1
        Dim Line = "Log line " & Now.Ticks
        PCH(Line)
        TextMessageState = "Working"
        ' the window's own refresh, every 2 seconds
        Dim Until = Now.AddSeconds(3)
        While Now < Until AndAlso Not Log.txtLog.Text.Contains(Line)
            Application.DoEvents()
        End While
        Assert.Contains(Line, Log.txtLog.Text)
        Assert.Equal("Working", Log.TextBoxState.Text)
        Log.btnExit.PerformClick()
        Assert.True(Log.IsDisposed)
    End Sub
End Class
