''' <summary>
''' The start: settings, the log window, the tray icon with its menu, and the timer that runs one
''' sync cycle after the start and then every SynchroTimeM minutes.
''' </summary>
Module ModuleStart
    Friend WithEvents TimerSynchro As New Timer
    Friend TrayIcon As New NotifyIcon
    Private MenuPause As New ToolStripMenuItem("Pause")

    Sub Main()
        Application.EnableVisualStyles()
        StartUp()
        Application.Run()
    End Sub

    Public Sub StartUp()
        procSetup()
        NotifyMessage = ""
        ShowForm(frmLog1)
        Dim Menu As New ContextMenuStrip
        Menu.Items.Add("Log", Nothing, Sub() ShowForm(frmLog1))
        Menu.Items.Add("Settings", Nothing, Sub() ShowForm(frmSettings1))
        Menu.Items.Add("About", Nothing, Sub() ShowForm(frmAbout1))
        Menu.Items.Add(MenuPause)
        Menu.Items.Add("Exit", Nothing, Sub() procExit())
        AddHandler MenuPause.Click, Sub() SetPause(Not PauseWork)
        TrayIcon.Icon = frmLog1.Icon
        TrayIcon.Text = Application.ProductName
        TrayIcon.ContextMenuStrip = Menu
        TrayIcon.Visible = True
        ' Under Mono a NotifyIcon left to the finalizer at exit waits on X for its removal and holds the process: it goes first.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() TrayIcon.Dispose()
        TimerSynchro.Interval = 1000
        TimerSynchro.Start()
    End Sub

    Public Sub ShowForm(Of T As {Form, New})(ByRef Window As T)
        If Window Is Nothing OrElse Window.IsDisposed Then Window = New T
        Window.Show()
        Window.Activate()
    End Sub

    Public Sub SetPause(ByVal Pause As Boolean)
        PauseWork = Pause
        MenuPause.Text = IIf(PauseWork, "Resume", "Pause")
        PCH(IIf(PauseWork, "Pause.", "Resume."))
    End Sub

    ''' <summary>
    ''' The program works from WorkTimeFrom to WorkTimeTo, and not on the weekend (Friday and
    ''' Saturday) when IsRemoveWeekend is set.
    ''' </summary>
    Public Function IsWorkTime(ByVal Moment As Date) As Boolean
        If IsRemoveWeekend AndAlso (Weekday(Moment) = vbFriday OrElse Weekday(Moment) = vbSaturday) Then Return False
        Return Moment.TimeOfDay >= WorkTimeFrom.TimeOfDay AndAlso Moment.TimeOfDay <= WorkTimeTo.TimeOfDay
    End Function

    Private Sub TimerSynchro_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerSynchro.Tick
        TimerSynchro.Interval = SynchroTimeM * 60000
        If IsWork OrElse PauseWork OrElse Not IsWorkTime(Now) Then Exit Sub
        IsWork = True
        Try
            RunCycle()
        Catch ex As Exception
            PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, True)
        Finally
            IsWork = False
        End Try
        TrayIcon.Text = Left(IIf(NotifyMessage = "", Application.ProductName, NotifyMessage), 63)
    End Sub

    ''' <summary>
    ''' One sync cycle: the jobs of DatabaseImporter, then those of DP when digital print is on.
    ''' Each job checks its own flags (centre, branch, price list, payments, branch orders).
    ''' </summary>
    Public Sub RunCycle()
        StartCount += 1
        If StartCount = 1 Then StartTime = Now
        NotifyMessage = ""
        PCH("Synchronization N " & StartCount)
        Dim DI As New DataImport.DatabaseImporter
        DI.localConnectionString = SQL_ConnectionString
        DI.remoteConnectionString = MySQL_ConnectionString
        If DI.Initialize() Then
            DI.StartImport()
            DI.CheckBranchTable()
            DI.CheckRedTable_UploadFromCenter()
            DI.CheckRedTableForCentrFull()
            DI.SynchroProducts()
            DI.SynchroPriceList()
            DI.CheckCanceled()
            DI.CheckLostOrders()
            DI.CheckState()
            DI.CheckConfirmDate()
            DI.CheckInternetPay()
            DI.CheckIsPaidOnline()
            DI.SynchroBranchOrders()
            DI.CheckUpdateMySQLBase()
            DI.CheckSynchroParams()
            DI.CheckScansFiles()
            DI.CheckScansFilesFull()
            DI.CheckUploadFileForClients()
            DI.CheckConfirmDocs()
            DI.DeleteOldOrders()
            DI.AutoDeleteOldOrders()
            DI.DeleteOldRedTable()
            DI.SendOrdersToArc()
            DI.SendAnulOrdersToArc()
            If IsMoveOldFilesToArchive Then
                DI.AutoMoveOldFilesToArchive()
                DI.AutoMoveOldFilesFromArchiveToSubFolder()
            End If
            If IsCheckStartCM Then DI.CheckStartCM()
            If DateDiff(DateInterval.Minute, LastCheckNewVersion, Now) >= CheckNewVersionM Then
                DI.CheckVersionMSSQL()
                DI.CheckVersionNet()
                DI.CheckParamMSSQL()
                DI.CheckMySqlBase()
                DI.CheckNewVersionLoaderCM_2015()
                DI.CheckNewVersionLoaderCM()
                DI.CheckNewVersionCopyMaster()
                DI.CheckNewVersionOther()
                DI.CheckNewVersionOther_2019()
                DI.CheckNewVersionOther_2015()
                CheckNewVersionHTTP()
                DI.CheckNewVersionTelraVex_2015()
            End If
        End If
        If DI.ErrorText <> "" Then PCH(DI.ErrorText)
        DI.Dispose()
        If DpEnabled Then
            Dim DPI As New DataImport.DP
            DPI.localConnectionString = SQL_ConnectionString
            If DPI.Initialize() Then
                DPI.LoadNewOrders()
                DPI.CheckLostOrders()
                DPI.CheckInternetOrdersReceipt()
                DPI.CheckPaidOrders()
                DPI.CheckPaidOrdersFull()
                DPI.ReturnOrdersDP()
                If ApEnabled Then DPI.LoadAmazonPhoto()
            End If
            If DPI.ErrorText <> "" Then PCH(DPI.ErrorText)
            DPI.Dispose()
        End If
        PCH("Synchronization N " & StartCount & " is complete.")
        ' Last: under Mono the DoEvents of any later log line would take the quit of the reload's Application.Exit.
        If IsReloadTelraVex Then DI.ReloadTelraVex()
    End Sub
End Module
