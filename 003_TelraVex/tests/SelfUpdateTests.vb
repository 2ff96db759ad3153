Imports System.Net

Public Class SelfUpdateTests
    ' The update folders of the file service, and what the program's own version (Major*1e9+Minor*1e6+Build*1e3+Revision, 1.0.0.0) is compared with.
    Shared ReadOnly Store As String = Path.GetFullPath(AppDir() & "../../../../../.servers/files/telravex_ftp2/")
    Const Software = "software.example/htdocs/software/", Updates = "updates.example/htdocs/software/"
    Shared ReadOnly Loader As String = AppDir() & "LoaderCM.exe"

    ' A fresh folder (in the store, or a local one) holding the named files, each containing its name or a copy of From.
    Shared Function Folder(Dir As String, Names As String(), Optional From As String = Nothing) As String
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Directory.CreateDirectory(Dir)
        For Each n In Names
            If From Is Nothing Then File.WriteAllText(Dir & "/" & n, n) Else File.Copy(From, Dir & "/" & n)
        Next
        Return Dir & "/"
    End Function

    Shared Function WebParam(Name As String) As String
        Return CStr(Web($"SELECT ParamValue FROM Param WHERE ParamName = '{Name}'"))
    End Function

    ' An older TelraVex on the file service is left there; a newer one (its file version checked) becomes TelraVex_new.exe and asks for a reload.
    <Fact>
    Sub NewerTelraVexIsFetched()
        Dim DI = Importer()
        Dim Dir = Folder(Store & Software & "TelraVex_2015", {"TelraVex_000900000000.exe"})
        IsReloadTelraVex = False
        DI.CheckNewVersionTelraVex_2015()
        Assert.False(File.Exists(AppDir() & "TelraVex_new.exe"))
        Assert.Equal("1000000000", WebParam("SynchroVersion001"))
        File.Copy(Loader, Dir & "TelraVex_001001000000.exe")
        Try
            DI.CheckNewVersionTelraVex_2015()
            Assert.True(IsReloadTelraVex)
            Assert.Equal(File.ReadAllBytes(Loader), File.ReadAllBytes(AppDir() & "TelraVex_new.exe"))
        Finally
            File.Delete(AppDir() & "TelraVex_new.exe")
            IsReloadTelraVex = False   ' else the next cycle of another test would reload
        End Try
        DI.Dispose()
    End Sub

    ' The newer LoaderCM and CopyMaster come in (the loader into the program folder, the old one kept as LoaderCM_old.exe),
    ' older ones do not, and the versions in use are reported.
    <Fact>
    Sub NewerLoaderAndCopyMasterAreFetched()
        Dim DI = Importer()
        Local("DELETE FROM Param WHERE ParamName = 'CopyMasterVersion2019'; INSERT INTO Param (ParamName, ParamValue, Comment) VALUES ('CopyMasterVersion2019', '2019.7', '')")
        Folder(Store & Software & "TelraVex_2015", {"LoaderCM_001000000000.exe", "LoaderCM_001002000000.exe"})
        Folder(Store & Software & "TelraVex", {"LoaderCM_001000000000.exe", "LoaderCM_001002000000.exe"})
        Folder(Store & Updates & "TelraVex", {"CopyMaster_001000000000.exe", "CopyMaster_001002000000.exe"})
        Dim Programm = Folder(OrdersFolder & "/Programm", {"LoaderCM_001001000000.exe", "CopyMaster_001001000000.exe"})
        Dim LoaderBytes = File.ReadAllBytes(Loader)
        Try
            DI.CheckNewVersionLoaderCM_2015()
            Assert.Equal("LoaderCM_001002000000.exe", File.ReadAllText(Loader))
            Assert.Equal(LoaderBytes, File.ReadAllBytes(AppDir() & "LoaderCM_old.exe"))
        Finally
            File.WriteAllBytes(Loader, LoaderBytes)
            File.Delete(AppDir() & "LoaderCM_old.exe")
        End Try
        DI.CheckNewVersionLoaderCM()
        DI.CheckNewVersionCopyMaster()
        Assert.Equal({"CopyMaster_001002000000.exe", "LoaderCM_001001000000.exe", "LoaderCM_001002000000.exe"}, Directory.GetFiles(Programm).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        Assert.Equal({"1001000000", "1001000000", "2019.7"}, {WebParam("LoaderVersion2015001"), WebParam("LoaderVersion001"), WebParam("CopyMasterVersion001")})
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' Other versioned files: a newer one replaces the older copy in Programm and Programm2019 and waits in the program folder
    ' as <Name>_new; an older one is not fetched; a file the program folder lacks is copied in.
    <Fact>
    Sub NewerOtherFilesAreFetched()
        Dim DI = Importer()
        Folder(Store & Updates & "TelraVex", {"Helper_001002000000.dll", "Notes_001000000000.txt"})
        Folder(Store & Updates & "TelraVex_2019", {"Helper_001002000000.dll", "Notes_001000000000.txt"})
        Folder(Store & Updates & "TelraVex_2015", {"Helper_001002000000.dll", "BRIVABEX.MailTools_001000000000.dll"})
        Dim Programm = Folder(OrdersFolder & "/Programm", {"Helper_001001000000.dll", "Notes_001001000000.txt"})
        Dim Programm2019 = Folder(OrdersFolder & "/Programm2019", {"Helper_001001000000.dll", "Notes_001001000000.txt"})
        File.Copy(Loader, AppDir() & "Helper.dll", True) ' a program file of version 1.1.0.0
        IsReloadTelraVex = False
        Try
            DI.CheckNewVersionOther()
            Assert.Equal({"Helper_001002000000.dll", "Notes_001001000000.txt"}, Directory.GetFiles(Programm).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
            Assert.Equal("Helper_001002000000.dll", File.ReadAllText(AppDir() & "Helper_new.dll"))
            Assert.Equal("Notes_001001000000.txt", File.ReadAllText(AppDir() & "Notes.txt"))
            File.Delete(AppDir() & "Helper_new.dll")
            DI.CheckNewVersionOther_2019()
            Assert.Equal({"Helper_001002000000.dll", "Notes_001001000000.txt"}, Directory.GetFiles(Programm2019).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
            DI.CheckNewVersionOther_2015()
            Assert.Equal("Helper_001002000000.dll", File.ReadAllText(AppDir() & "Helper_new.dll"))
            Assert.False(File.Exists(AppDir() & "BRIVABEX.MailTools_new.dll"))
            Assert.True(IsReloadTelraVex)
        Finally
            For Each f In {"Helper.dll", "Helper_new.dll", "Notes.txt", "BRIVABEX.MailTools_new.dll"} : File.Delete(AppDir() & f) : Next
            IsReloadTelraVex = False
        End Try
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' With no other files to install, CheckNewVersionOther still puts a waiting LoaderCM_new.exe in place.
    <Fact>
    Sub WaitingLoaderIsPutInPlace()
        Dim DI = Importer()
        Folder(Store & Updates & "TelraVex", {"CopyMaster_001000000000.exe"})
        Folder(OrdersFolder & "/Programm", {"CopyMaster_001000000000.exe"})
        Dim LoaderBytes = File.ReadAllBytes(Loader)
        File.WriteAllText(AppDir() & "LoaderCM_new.exe", "LoaderCM 1.2")
        Try
            DI.CheckNewVersionOther()
            Assert.Equal("LoaderCM 1.2", File.ReadAllText(Loader))
        Finally
            File.WriteAllBytes(Loader, LoaderBytes)
            File.Delete(AppDir() & "LoaderCM_old.exe") : File.Delete(AppDir() & "LoaderCM_new.exe")
        End Try
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' The program's cycle ends with ReloadTelraVex, which starts the loader and ends the program's message loop; the loader
    ' puts TelraVex_new.exe in place and starts TelraVex again (kept idle, then ended here).
    <Fact>
    Sub ReloadStartsTheLoader()
        Dim Log = AppDir() & "LoaderCM_log.txt", Ini = AppDir() & "TelraVex_INI.xml"
        File.Delete(Log)
        File.Copy(AppDir() & "TelraVex.exe", AppDir() & "TelraVex_new.exe", True)
        Dim From = GetParamINI("WorkTimeFrom", ""), Till = GetParamINI("WorkTimeTo", "")
        procSetup()
        TimerSynchro.Interval = 1000   ' the program's timer, set going as the start does: its first cycle a second later
        TimerSynchro.Start()
        SQL_ConnectionString = "Data Source=127.0.0.1,9;User ID=sa;Password=x;Initial Catalog=CopyMaster;Connection Timeout=3"
        MySQL_ConnectionString = "Server=127.0.0.1;Port=9;Uid=u;Pwd=p;Initial Catalog=copier_cm;Connection Timeout=3"   ' a short cycle
        IsReloadTelraVex = True
        SetParamINI("WorkTimeFrom", "23:59") : SetParamINI("WorkTimeTo", "00:00")
        Try
            Dim Ended = True
            Using Watchdog As New Timer With {.Interval = 60000}
                AddHandler Watchdog.Tick, Sub()
                                              Ended = False
                                              Application.Exit()
                                          End Sub
                Watchdog.Start()
                Application.Run()   ' the program's message loop, which the reload's Application.Exit must end
            End Using
            TimerSynchro.Stop()
            Assert.True(Ended)
            Assert.Contains("<DelayStartS>10</DelayStartS>", File.ReadAllText(Ini))
            Dim T0 = Now
            Do Until File.Exists(Log) AndAlso File.ReadAllText(Log).Contains("process") AndAlso File.ReadAllText(Ini).Contains("<DelayStartS>0<") OrElse (Now - T0).TotalSeconds > 60
                Threading.Thread.Sleep(200)
            Loop
            Dim Lines = File.ReadAllLines(Log)
            Process.GetProcessById(CInt(Lines.Last().Split(" "c).Last())).Kill()
            Assert.EndsWith("Put TelraVex_new.exe in place of TelraVex.exe", Lines(0))
            Assert.False(File.Exists(AppDir() & "TelraVex_new.exe"))
            Assert.Contains("<DelayStartS>0</DelayStartS>", File.ReadAllText(Ini)) ' the new TelraVex ran its setup
        Finally
            SetParamINI("WorkTimeFrom", From) : SetParamINI("WorkTimeTo", Till)
            IsReloadTelraVex = False
        End Try
    End Sub

    ' A proxy for this process's requests that passes them on to the file service but cuts the last byte of each download, as a broken connection does.
    Shared Function CuttingProxy() As HttpListener
        Dim L As New HttpListener
        L.Prefixes.Add("http://*:8911/")
        L.Start()
        Dim Serve = Sub()
                        Do
                            Dim C = L.GetContext()
                            Dim Data = New WebClient With {.Proxy = Nothing}.DownloadData(C.Request.RawUrl) ' a proxy is asked for the whole address
                            If Text.Encoding.UTF8.GetString(Convert.FromBase64String(C.Request.QueryString("data"))).StartsWith("|download|") Then Array.Resize(Data, Data.Length - 1)
                            C.Response.OutputStream.Write(Data, 0, Data.Length)
                            C.Response.Close()
                        Loop
                    End Sub
        Call New Threading.Thread(Sub()
                                      Try : Serve() : Catch : End Try
                                  End Sub) With {.IsBackground = True}.Start()
        Return L
    End Function

    ' Error paths: with the file service down nothing is fetched and the check ends quietly; a download of the wrong size is
    ' thrown away and asks for no reload.
    <Fact>
    Sub FileServiceFailuresFetchNothing()
        Dim DI = Importer()
        Folder(Store & Software & "TelraVex_2015", {"TelraVex_001001000000.exe"}, Loader)
        Dim Saved = WebRequest.DefaultWebProxy, Proxy = CuttingProxy()
        IsReloadTelraVex = False
        Try
            WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:9", False, {"copier\.example"}) ' nothing listens there
            DI.CheckNewVersionTelraVex_2015()
            Assert.Contains("GetFtpFileList", TextMessage)
            WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:8911", False, {"copier\.example"})
            DI.CheckNewVersionTelraVex_2015()
            Assert.Contains("TelraVex_new.exe is not complete! Error size!", TextMessage)
        Finally
            WebRequest.DefaultWebProxy = Saved
            Proxy.Close()
        End Try
        Assert.False(IsReloadTelraVex)
        Assert.False(File.Exists(AppDir() & "TelraVex_new.exe"))
        DI.Dispose()
    End Sub

    ' The site's last DIS2019 is fetched as DIS2019_new.exe only when its version is above the program's.
    <Fact>
    Sub NewerDisIsFetched()
        procSetup()
        Dim D = Folder(Store & "../d", {"DIS2019_000900000000.exe"})
        Assert.Empty(Popups(Sub() CheckNewVersionHTTP()))
        Assert.False(File.Exists(AppDir() & "DIS2019_new.exe"))
        File.WriteAllText(D & "DIS2019_001002000000.exe", "DIS 1.2")
        Try
            Assert.Equal(2, Popups(Sub() CheckNewVersionHTTP()).Count)
            Assert.Equal("DIS 1.2", File.ReadAllText(AppDir() & "DIS2019_new.exe"))
        Finally
            File.Delete(AppDir() & "DIS2019_new.exe")
        End Try
    End Sub
End Class
