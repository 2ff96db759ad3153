Public Class LogWindowTests
    ' Job 2: the log window shows the log and the state, and Exit closes it.
    <Fact>
    Sub ShowsMessagesAndCloses()
        Dim Log As New frmLog
        Log.Show()
        PCH("Log line " & Now.Ticks)
        TextMessageState = "Working"
        Log.ShowMess()
        Assert.Contains(TextMessage.Trim, Log.txtLog.Text)
        Assert.Equal("Working", Log.TextBoxState.Text)
        Assert.True(Log.TimerShow.Enabled)
        Assert.Equal(2000, Log.TimerShow.Interval)
        Log.btnExit.PerformClick()
        Assert.True(Log.IsDisposed)
    End Sub
End Class
