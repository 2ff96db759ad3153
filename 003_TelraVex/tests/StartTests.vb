Public Class StartTests
    ' Job 1: the tray menu opens each window and pauses the work.
    <Fact>
    Sub TrayMenuOpensWindowsAndPauses()
        StartUp()
        TimerSynchro.Stop()
        Dim Items = TrayIcon.ContextMenuStrip.Items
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
        Dim Count = StartCount
        RunCycle()
        Assert.Equal(Count + 1, StartCount)
        Assert.NotEqual(Date.MinValue, StartTime)
        Dim Log = File.ReadAllText(AppDir() & "TelraVex_LogNum" & GetParamINI("TelraVex_LogNum", "1") & ".txt")
        Assert.Contains("Synchronization N " & StartCount & " is complete.", Log)
        Assert.Contains("Error", TextMessage.Substring(TextMessage.IndexOf("Synchronization N " & StartCount & vbCrLf)))
    End Sub

    ' The work window: from WorkTimeFrom to WorkTimeTo, and no weekend when IsRemoveWeekend.
    <Fact>
    Sub WorkTimeRespectsHoursAndWeekend()
        WorkTimeFrom = #7:00:00 AM#
        WorkTimeTo = #7:00:00 PM#
        IsRemoveWeekend = True
        Assert.True(IsWorkTime(#12/16/2026 10:00:00 AM#))
        Assert.False(IsWorkTime(#12/16/2026 8:00:00 PM#))
        Assert.False(IsWorkTime(#12/19/2026 10:00:00 AM#))
        IsRemoveWeekend = False
        Assert.True(IsWorkTime(#12/19/2026 10:00:00 AM#))
    End Sub
End Class
