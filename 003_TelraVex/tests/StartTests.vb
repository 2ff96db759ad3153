Public Class StartTests
    ' The tray menu opens each window and pauses the work.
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

    ' A cycle with an unreachable SQL Server logs the failure and ends.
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

    ' The program as it starts, in a child process on a display with a system tray: Settings from the tray icon's menu,
    ' then Exit, and the process ends.
    <Fact>
    Sub TrayExitAfterSettingsEndsTheProgram()
        Dim From = GetParamINI("WorkTimeFrom", ""), Till = GetParamINI("WorkTimeTo", "")
        SetParamINI("WorkTimeFrom", "23:59") : SetParamINI("WorkTimeTo", "00:00")   ' no sync cycle meanwhile
        Dim Tray = Process.Start("trayer", "--edge top --align left --widthtype pixel --width 32 --height 32")
        Threading.Thread.Sleep(1000)
        Dim Program = Process.Start(New ProcessStartInfo("mono", "TelraVex.exe") With {.WorkingDirectory = AppDir(), .UseShellExecute = False})
        Try
            WaitForWindow("SyncroCM")
            ' the icon sits at (16, 16); its menu opens below it, an item every 22 pixels: Log, Settings, About, Pause, Exit
            XDoTool("sleep 1 mousemove 16 16 click 3 sleep 1 mousemove 76 51 click 1")
            WaitForWindow("Settings")
            XDoTool("sleep 1 mousemove 16 16 click 3 sleep 1 mousemove 76 117 click 1")
            Assert.True(Program.WaitForExit(10000))
            Assert.Equal(0, Program.ExitCode)   ' End's own exit, not a failure on the way out
        Finally
            If Not Program.HasExited Then Program.Kill()
            Tray.Kill()
            SetParamINI("WorkTimeFrom", From) : SetParamINI("WorkTimeTo", Till)
        End Try
    End Sub

    Shared Function XDoTool(Args As String) As String
        Using P = Process.Start(New ProcessStartInfo("xdotool", Args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return P.StandardOutput.ReadToEnd()
        End Using
    End Function

    ' Waits until a window whose name holds Name is shown (up to 20 seconds), and fails if none is.
    Shared Sub WaitForWindow(Name As String)
        Dim T0 = Now
        Do While XDoTool("search --onlyvisible --name """ & Name & """") = ""
            Assert.True((Now - T0).TotalSeconds < 20, Name & " not shown")
            Threading.Thread.Sleep(500)
        Loop
    End Sub
End Class
