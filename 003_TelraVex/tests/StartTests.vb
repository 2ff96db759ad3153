Public Class StartTests
    ' Job 1: the tray menu opens each window and pauses the work.
    <Fact>
    Sub TrayMenuOpensWindowsAndPauses()
        StartUp()
        TimerSynchro.Stop()
        Dim Items = TrayIcon.ContextMenuStrip.Items
        frmLog1.Close()
        Items(0).PerformClick()
        Items(1).PerformClick()
        Items(2).PerformClick()
        Assert.True(frmLog1.Visible)
        Assert.True(frmSettings1.Visible)
        Assert.True(frmAbout1.Visible)
        Items(3).PerformClick()
        Assert.True(PauseWork)
        Assert.Equal("Resume", Items(3).Text)
        Items(3).PerformClick()
        Assert.False(PauseWork)
        frmSettings1.Close()
        frmAbout1.Close()
    End Sub

    ' Job 1: a cycle with an unreachable SQL Server logs the failure and ends.
    <Fact>
    Sub CycleLogsConnectionFailure()
        procSetup()
        SQL_ConnectionString = "Data Source=127.0.0.1,9;User ID=sa;Password=x;Initial Catalog=CopyMaster;Connection Timeout=3"
        MySQL_ConnectionString = "Server=127.0.0.1;Port=9;Uid=u;Pwd=p;Initial Catalog=copier_cm;Connection Timeout=3"
        StartTime = Date.MinValue   ' procSetup has set StartCount to 0
        RunCycle()
        Assert.Equal(1, StartCount)
        Assert.NotEqual(Date.MinValue, StartTime)
        Dim Log = File.ReadAllText(AppDir() & "TelraVex_LogNum" & GetParamINI("TelraVex_LogNum", "1") & ".txt")
        Assert.Contains("Synchronization N " & StartCount & " is complete.", Log)
        Assert.Contains("Error", TextMessage.Substring(TextMessage.IndexOf("Synchronization N " & StartCount & vbCrLf)))
    End Sub
End Class
