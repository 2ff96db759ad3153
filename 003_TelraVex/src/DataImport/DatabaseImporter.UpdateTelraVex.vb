Imports System.IO

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Sends the order's confirm date through the "Blanks"/"udpadeConfirmDate" web call. A value
    ''' that IsDate accepts is formatted as yyyy-MM-dd HH:mm:ss on a 24-hour clock and wrapped in
    ''' double quotes. Anything else, including Nothing, is sent as the quoted text NULL. A return
    ''' code other than 200 is logged with the response text but does not set _Error; only
    ''' exceptions do.
    ''' </summary>
    Private Sub SetConfirmDateWEB(OrderID As Integer, ConfirmDate As Object)
        Try
            ' ReDim without Preserve clears whatever an earlier call left in WParams; only indices
            ' 0 and 1 are filled below.
            ReDim WParams(2)
            WParams(0).ParamName = "OrderID"
            WParams(0).ParamValue = OrderID
            WParams(1).ParamName = "ConfirmDate"
            If IsDate(ConfirmDate) Then
                WParams(1).ParamValue = Chr(34) & Format(ConfirmDate, "yyyy-MM-dd HH:mm:ss") & Chr(34)
            Else
                WParams(1).ParamValue = Chr(34) & "NULL" & Chr(34)
            End If
            wr = GetPostCM("Blanks", "udpadeConfirmDate", WParams, "telravex", False)
            wr.JsonStr = ReplQuotes(wr.JsonStr)
            If wr.ReturnCode <> 200 Then
                PCH("Error! WebService MySQL udpadeConfirmDate is error!" & vbCrLf & wr.JsonStr, True, False, "")
            End If
        Catch Exp As MySql.Data.MySqlClient.MySqlException
            ' Error text is appended with a timestamp rather than replaced, so messages from
            ' repeated failures pile up until something clears _ErrorText.
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbCrLf & vbCrLf & Exp.Message & vbCrLf & Exp.StackTrace & vbCrLf & Exp.Source
            PCH(_ErrorText, True, False, "")
        Catch Exp As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbCrLf & vbCrLf & Exp.Message & vbCrLf & Exp.StackTrace & vbCrLf & Exp.Source
            PCH(_ErrorText, True, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the web server's BlankGenerator.php to regenerate blank ID with a plain GET. Error
    ''' state is reset first, so afterwards _Error reflects only this request. Success is judged by
    ''' the body containing either "regenerated successfully" or "Operation Complete", compared
    ''' case-insensitively. An error HTTP status makes GetResponse throw a WebException, which is
    ''' handled below.
    ''' </summary>
    Private Sub GenerationBlank(ID As Integer)
        _Error = False
        _ErrorText = ""
        Try
            Dim WRequest As Net.WebRequest = Net.WebRequest.Create("http://" & Web_ServerPath & "/BlankGenerator.php?id=" & ID)
            WRequest.Credentials = Net.CredentialCache.DefaultCredentials
            Dim WResponse As Net.HttpWebResponse = WRequest.GetResponse()
            Console.WriteLine(WResponse.StatusDescription)
            Dim dataStream As IO.Stream = WResponse.GetResponseStream()
            Dim reader As New IO.StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            Console.WriteLine(responseFromServer)
            reader.Close()
            dataStream.Close()
            WResponse.Close()

            If InStr(responseFromServer, "regenerated successfully", CompareMethod.Text) > 0 OrElse InStr(responseFromServer, "Operation Complete", CompareMethod.Text) > 0 Then
                PCH("Regeneration blank " & ID & " - Ok!", True, False, "")
            Else
                PCH("Regeneration blank " & ID & " - Error!" & vbCrLf & responseFromServer, True, False, "")
            End If
        Catch Exp As System.UriFormatException
            _Error = True
            _ErrorText = Exp.Message
        Catch Exp As System.Net.WebException
            _Error = True
            _ErrorText = Exp.Message
        Catch Exp As System.IO.IOException
            _Error = True
            _ErrorText = Exp.Message
        End Try
    End Sub

    ''' <summary>
    ''' Looks for a newer TelraVex executable and stages it beside the program. It makes the Temp
    ''' folder and ensures Newtonsoft.Json.dll is present. It then handles a TelraVex_new.exe left
    ''' by an earlier run, publishes the running version to the web settings, and scans the FTP
    ''' folder. Every path that leaves a newer TelraVex_new.exe in place sets IsReloadTelraVex and
    ''' returns. The method never restarts anything itself.
    ''' </summary>
    Public Sub CheckNewVersionTelraVex_2015()
        Dim PathToFolder As String = My.Application.Info.DirectoryPath
        PCH("Check new version for TelraVex_2015.exe", True, False, "")
        Dim NewVersion As Long
        Dim OldVersion As Long
        Dim sVerionWEB As String
        Dim TelraVexNewVersion As Long = 0
        Dim ver As Long
        Dim VersionFile As String

        Try
            ' Temp is the staging folder for downloads below; if it cannot be created, the whole
            ' check is abandoned.
            If Not Directory.Exists(PathToFolder & "\Temp") Then
                Directory.CreateDirectory(PathToFolder & "\Temp")
            End If
        Catch Exp As Exception
            MsgBoxEx(Exp.Message & vbCrLf & "Error Create: " & PathToFolder & "\Temp", MsgBoxStyle.Critical, "", 10, False)
            Exit Sub
        End Try

        ' Fetched from a fixed address only when missing; a failed download here is not caught in
        ' this method and reaches the caller.
        If Not File.Exists(PathToFolder & "\Newtonsoft.Json.dll") Then
            My.Computer.Network.DownloadFile("http://software.example/d/ixteria_2019/OTHER/Newtonsoft.Json.dll", PathToFolder & "\Newtonsoft.Json.dll")
        End If

        ' A TelraVex_new.exe beside the program is the file moved there by a successful download
        ' on an earlier call. If it is newer than the running build, reload is requested again.
        ' Otherwise it is stale and is deleted, ignoring delete errors.
        If File.Exists(PathToFolder & "\TelraVex_new.exe") Then
            NewVersion = GetFileVersionToLong(PathToFolder & "\TelraVex_new.exe")
            Try
                OldVersion = (My.Application.Info.Version.Major * 1000000000L) + (My.Application.Info.Version.Minor * 1000000L) + (My.Application.Info.Version.Build * 1000L) + (My.Application.Info.Version.Revision)
            Catch

            End Try
            If NewVersion > OldVersion Then
                ' LastCheckNewVersion is stamped here and after a normal finish, but not when an
                ' exception path exits.
                LastCheckNewVersion = Now()
                PCH("It is necessary to reload a TelraVex!", True, False, "")
                IsReloadTelraVex = True
                Exit Sub
            Else
                Try
                    File.Delete(PathToFolder & "\TelraVex_new.exe")
                Catch

                End Try
            End If
        End If

        Try
            OldVersion = (My.Application.Info.Version.Major * 1000000000L) + (My.Application.Info.Version.Minor * 1000000L) + (My.Application.Info.Version.Build * 1000L) + (My.Application.Info.Version.Revision)
            ' With IsUpdateSynchronizationStatusWEB set, the version is written on every call.
            ' Otherwise the stored value is read only when StartCount Mod 200 is 1 (StartCount 1,
            ' 201, 401, ...). It is rewritten only if it differs or is not numeric.
            If IsUpdateSynchronizationStatusWEB Then
                ' Branch 0 uses the bare key; other branches append the branch padded to three
                ' digits, so Branch 7 writes "SynchroVersion007".
                If Branch = 0 Then
                    SetParamWEB("SynchroVersion", OldVersion, "Version TelraVex")
                Else
                    SetParamWEB("SynchroVersion" & Format(Branch, "000"), OldVersion, "Version TelraVex")
                End If
            Else
                If StartCount Mod 200 = 1 Then
                    If Branch = 0 Then
                        sVerionWEB = GetParamWEB("SynchroVersion", "0", False, "")
                    Else
                        sVerionWEB = GetParamWEB("SynchroVersion" & Format(Branch, "000"), "0", False, "")
                    End If
                    If IsNumeric(sVerionWEB) Then
                        TelraVexNewVersion = CLng(sVerionWEB)
                    Else
                        TelraVexNewVersion = 0
                    End If
                    If TelraVexNewVersion <> OldVersion Then
                        If Branch = 0 Then
                            SetParamWEB("SynchroVersion", OldVersion, "Version TelraVex")
                        Else
                            SetParamWEB("SynchroVersion" & Format(Branch, "000"), OldVersion, "Version TelraVex")
                        End If
                    End If
                End If
            End If
        Catch Exp As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error (Check CurrentVersion)!" & vbCrLf & Exp.Message & vbCrLf & Exp.StackTrace & vbCrLf & Exp.Source
            PCH(_ErrorText, True, False, "")
            ' A failure while publishing the version stops the check before any FTP access.
            Exit Sub
        End Try

        Try
            ' Host, remote path and port are fixed; only login and password come from settings.
            objFTP.RemoteHostFTPServer = "software.example"
            objFTP.RemotePassword = FTP_Password
            objFTP.RemoteUser = FTP_Login
            objFTP.RemotePath = "../telravex_ftp2/software.example/htdocs/software/TelraVex_2015"
            objFTP.RemotePort = 21
            ' The list is not sorted, and an older name does not stop the loop, so every matching
            ' name is examined. The loop ends early only after a newer file has been fully
            ' downloaded and verified.
            objFTP.FilesFTP = objFTP.GetFtpFileList("TelraVex_*.exe")
            For i As Integer = 0 To objFTP.FilesFTP.Length - 1
                ' Names of 20 characters or fewer are skipped. For "TelraVex_1002003004.exe" (23
                ' characters), the first "TelraVex_" is removed and everything from the first dot
                ' on is dropped. That leaves "1002003004" to compare with OldVersion.
                If objFTP.FilesFTP(i).Length > 20 Then
                    VersionFile = Replace(objFTP.FilesFTP(i), "TelraVex_", "", 1, 1)
                    VersionFile = Left(VersionFile, InStr(VersionFile, ".") - 1)
                    If IsNumeric(VersionFile) Then
                        If CLng(VersionFile) > OldVersion Then
                            ' A leftover staging file is removed so the download starts with no
                            ' file at the target, with DoWait calls around the delete.
                            If File.Exists(PathToFolder & "\Temp\TelraVex_new.exe") Then
                                DoWait()
                                File.Delete(PathToFolder & "\Temp\TelraVex_new.exe")
                                DoWait()
                            End If
                            objFTP.DownloadFile(objFTP.FilesFTP(i), PathToFolder & "\Temp\TelraVex_new.exe")
                            CommonNET.DoWait()
                            Dim SizeFileServer As Long = objFTP.GetFtpFileSize(objFTP.FilesFTP(i))
                            CommonNET.DoWait()
                            ' A local size that differs from the server's means an incomplete
                            ' download; the file is deleted and the loop goes on to the next name.
                            If CommonNET.GetFileSize(PathToFolder & "\Temp\TelraVex_new.exe") <> SizeFileServer Then
                                File.Delete(PathToFolder & "\Temp\TelraVex_new.exe")
                                PCH("Download: " & PathToFolder & "\Temp\TelraVex_new.exe is not complete! Error size!", True, False, "")
                            Else
                                ' The name only decides what to download; the file's embedded
                                ' version must also be newer before it leaves Temp.
                                ver = GetFileVersionToLong(PathToFolder & "\Temp\TelraVex_new.exe")
                                If ver > OldVersion Then
                                    ' The moved file is what the pending-file check at the start
                                    ' of this method picks up on a later call.
                                    File.Move(PathToFolder & "\Temp\TelraVex_new.exe", PathToFolder & "\TelraVex_new.exe")
                                    DoWait()
                                    PCH("New version TelraVex download complete!" & vbCrLf & "It is necessary to reload a TelraVex!", True, False, "")
                                    IsReloadTelraVex = True
                                    Exit Sub
                                Else
                                    PCH("New version TelraVex (version not correct!)", True, False, "")
                                End If
                            End If
                        Else
                            PCH("This is last version TelraVex! On Web: " & VersionFile, True, False, "")
                        End If
                    End If
                End If
            Next
        Catch Exp As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbCrLf & Exp.Message & vbCrLf & Exp.StackTrace & vbCrLf & Exp.Source
            PCH(_ErrorText, True, False, "")
            Exit Sub
        End Try
        LastCheckNewVersion = Now()

    End Sub

    ''' <summary>
    ''' Restarts through LoaderCM.exe beside the program. It does nothing unless that file exists
    ''' and its GetFileVersionToLong value exceeds 1000006000. It writes DelayStartS=10 to the INI
    ''' settings, closes both database connections, starts LoaderCM.exe and then calls
    ''' Application.Exit. IsReloadTelraVex is not reset here.
    ''' </summary>
    Public Sub ReloadTelraVex()
        Dim Ver As Long
        Dim PathToFolder As String = My.Application.Info.DirectoryPath
        If File.Exists(PathToFolder & "\LoaderCM.exe") Then
            Ver = GetFileVersionToLong(PathToFolder & "\LoaderCM.exe")
            If Ver > 1000006000 Then
                SetParamINI("DelayStartS", "10")
                Application.DoEvents()
                PCH("Exit programm!", True, False, "")
                PCH("*** Reload a TelraVex! ***", True, False, "")
                Try
                    ' The Try keeps a connection that is Nothing or already broken from stopping
                    ' the restart.
                    conCopyM_Exec.Close()
                    conMySQL.Close()
                Catch
                End Try
                Application.DoEvents()
                Const filename As String = "LoaderCM.exe"
                Dim RestartProcess As New Process
                With RestartProcess.StartInfo
                    .FileName = PathToFolder & "\" & filename
                End With
                RestartProcess.Start()
                Application.DoEvents()
                ' Dispose releases only this Process object; the started LoaderCM keeps running.
                RestartProcess.Dispose()
                Application.DoEvents()
                Application.Exit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps LoaderCM.exe current from the TelraVex_2015 FTP folder. A LoaderCM_new.exe left by an
    ''' earlier call is swapped in first and the method returns. Otherwise the local version comes
    ''' from the file, or from the VersionLoaderCM INI value when the file is absent. That version
    ''' is optionally published to the web and compared with the server names. A newer download goes
    ''' through Temp to LoaderCM_new.exe and is swapped in at the end, with the previous executable
    ''' kept as LoaderCM_old.exe.
    ''' </summary>
    Public Sub CheckNewVersionLoaderCM_2015()
        Dim PathToFolder As String = My.Application.Info.DirectoryPath
        Try
            PCH("Check new version for LoaderCM.exe", True, False, "")
            ' Swap order matters: the old backup is removed first because File.Move fails when the
            ' destination exists. Then the current file becomes the backup, and the new file takes
            ' its name.
            If File.Exists(PathToFolder & "\LoaderCM_new.exe") Then
                If File.Exists(PathToFolder & "\LoaderCM.exe") Then
                    If File.Exists(PathToFolder & "\LoaderCM_old.exe") Then
                        File.Delete(PathToFolder & "\LoaderCM_old.exe")
                    End If
                    File.Move(PathToFolder & "\LoaderCM.exe", PathToFolder & "\LoaderCM_old.exe")
                End If
                File.Move(PathToFolder & "\LoaderCM_new.exe", PathToFolder & "\LoaderCM.exe")
                Exit Sub
            End If

            Dim LoaderVersionIniFile As String = GetParamINI("VersionLoaderCM", "0")
            Dim LoaderVersion As Long
            If File.Exists(PathToFolder & "\LoaderCM.exe") Then
                LoaderVersion = GetFileVersionToLong(PathToFolder & "\LoaderCM.exe")
            Else
                ' A non-numeric INI value gives 0, so any server version counts as newer.
                LoaderVersion = If(IsNumeric(LoaderVersionIniFile), CLng(LoaderVersionIniFile), 0L)
            End If
            Dim LoaderVersionNewStr As String = ""
            Dim LoaderVersionNew As Long = 0
            If IsUpdateSynchronizationStatusWEB Then
                If Branch = 0 Then
                    SetParamWEB("LoaderVersion2015", LoaderVersion, "Version LoaderCM")
                Else
                    SetParamWEB("LoaderVersion2015" & Format(Branch, "000"), LoaderVersion, "Version LoaderCM")
                End If
            End If
            Try
                ' Any open FTP session is closed before the connection settings are replaced;
                ' errors from closing are ignored.
                If objFTP.Login Then objFTP.CloseConnection()
            Catch EXP As Exception
            End Try
            objFTP.RemoteHostFTPServer = "software.example"
            objFTP.RemotePassword = FTP_Password
            objFTP.RemoteUser = FTP_Login
            objFTP.RemotePath = "../telravex_ftp2/software.example/htdocs/software/TelraVex_2015"
            objFTP.RemotePort = 21
            objFTP.FilesFTP = objFTP.GetFtpFileList("LoaderCM_*.exe")
            ' Newest name first, as the loop below stops at the first version that is not newer.
            Array.Sort(objFTP.FilesFTP)
            Array.Reverse(objFTP.FilesFTP)
            For i As Integer = 0 To objFTP.FilesFTP.Length - 1
                ' Uses the same name parsing as the TelraVex check: "LoaderCM_1002003004.exe"
                ' yields "1002003004". The sort above is by string, so it matches numeric order
                ' only for names of equal length.
                If objFTP.FilesFTP(i).Length > 20 Then
                    LoaderVersionNewStr = Replace(objFTP.FilesFTP(i), "LoaderCM_", "", 1, 1)
                    LoaderVersionNewStr = Left(LoaderVersionNewStr, InStr(LoaderVersionNewStr, ".") - 1)
                    If IsNumeric(LoaderVersionNewStr) Then
                        ' Unlike the TelraVex check, the first name that is not newer ends the
                        ' loop. Only the downloaded file's size is checked, not its embedded
                        ' version.
                        If CLng(LoaderVersionNewStr) > LoaderVersion Then
                            If File.Exists(PathToFolder & "\Temp\LoaderCM_new.exe") Then
                                DoWait()
                                File.Delete(PathToFolder & "\Temp\LoaderCM_new.exe")
                                DoWait()
                            End If
                            objFTP.DownloadFile(objFTP.FilesFTP(i), PathToFolder & "\Temp\LoaderCM_new.exe")
                            CommonNET.DoWait()
                            Dim SizeFileServer As Long = objFTP.GetFtpFileSize(objFTP.FilesFTP(i))
                            CommonNET.DoWait()
                            If CommonNET.GetFileSize(PathToFolder & "\Temp\LoaderCM_new.exe") <> SizeFileServer Then
                                File.Delete(PathToFolder & "\Temp\LoaderCM_new.exe")
                                PCH("Download: " & PathToFolder & "\LoaderCM_new.exe is not complete! Error size!", True, False, "")
                            Else
                                ' The file moved here is what the swap after the loop, or the
                                ' check at the start on a later call, acts on.
                                File.Move(PathToFolder & "\Temp\LoaderCM_new.exe", PathToFolder & "\LoaderCM_new.exe")
                                PCH("New version LoaderCM download complete!", True, False, "")
                            End If
                        Else
                            PCH("This is last version LoaderCM!", True, False, "")
                            Exit For
                        End If
                    End If
                End If
            Next
            ' Whenever a LoaderCM_new.exe is present after the loop, performs the same three-step
            ' swap as the block at the start.
            If File.Exists(PathToFolder & "\LoaderCM_new.exe") Then
                If File.Exists(PathToFolder & "\LoaderCM_old.exe") Then
                    File.Delete(PathToFolder & "\LoaderCM_old.exe")
                End If
                If File.Exists(PathToFolder & "\LoaderCM.exe") Then
                    File.Move(PathToFolder & "\LoaderCM.exe", PathToFolder & "\LoaderCM_old.exe")
                End If
                File.Move(PathToFolder & "\LoaderCM_new.exe", PathToFolder & "\LoaderCM.exe")
                LoaderVersion = If(IsNumeric(LoaderVersionNewStr), CLng(LoaderVersionNewStr), LoaderVersion)
            End If
            LoaderVersionIniFile = "LoaderCM_" & LoaderVersion & ".exe"
        Catch Exp As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbCrLf & Exp.Message & vbCrLf & Exp.StackTrace & vbCrLf & Exp.Source
            PCH(_ErrorText, True, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Collects newer LoaderCM builds from the TelraVex FTP folder into OrdersFolder\Programm
    ''' instead of replacing the local executable. The local version is read from file names in that
    ''' folder. Each newer server file is downloaded to Temp under its own name and size-checked. It
    ''' is then copied into Programm, and the Temp copy is deleted.
    ''' </summary>
    Public Sub CheckNewVersionLoaderCM()
        Dim PathToFolder As String = My.Application.Info.DirectoryPath
        Try
            PCH("Check new version for LoaderCM.exe (for IxteRia", True, False, "")
            Dim VersionLocal As String = ""
            Dim LastVersion As Long
            ' Created when missing so GetFiles below has a folder to list.
            If Not IO.Directory.Exists(OrdersFolder & "\Programm") Then IO.Directory.CreateDirectory(OrdersFolder & "\Programm")
            Dim sFilesLoader() As String = Directory.GetFiles(OrdersFolder & "\Programm", "LoaderCM_001*.exe")
            Array.Sort(sFilesLoader)
            ' After the sort, the loop leaves VersionLocal holding the number from the last name,
            ' the greatest in string order. Mid starts 9 characters past the start of "LoaderCM_",
            ' so "...\LoaderCM_001234.exe" gives "001234", parsed as 1234. An empty folder leaves
            ' VersionLocal empty, so LastVersion is 0.
            For Each s As String In sFilesLoader
                VersionLocal = s
                VersionLocal = Mid(VersionLocal, InStr(VersionLocal, "LoaderCM_", CompareMethod.Text) + 9)
                VersionLocal = Left(VersionLocal, InStr(VersionLocal, ".") - 1)
            Next
            If IsNumeric(VersionLocal) Then
                LastVersion = CLng(VersionLocal)
            Else
                LastVersion = 0
            End If
            Dim LoaderVersionNewStr As String = ""
            Dim LoaderVersionNew As Long = 0
            ' Published under "LoaderVersion" (branch-suffixed when Branch is not 0), a key
            ' separate from "LoaderVersion2015" used by the method above.
            If IsUpdateSynchronizationStatusWEB Then
                If Branch = 0 Then
                    SetParamWEB("LoaderVersion", LastVersion, "Version LoaderCM")
                Else
                    SetParamWEB("LoaderVersion" & Format(Branch, "000"), LastVersion, "Version LoaderCM")
                End If
            End If
            Try
                If objFTP.Login Then objFTP.CloseConnection()
            Catch EXP As Exception
            End Try
            objFTP.RemoteHostFTPServer = "software.example"
            objFTP.RemotePassword = FTP_Password
            objFTP.RemoteUser = FTP_Login
            objFTP.RemotePath = "../telravex_ftp2/software.example/htdocs/software/TelraVex"
            objFTP.RemotePort = 21
            objFTP.FilesFTP = objFTP.GetFtpFileList("LoaderCM_*.exe")
            ' Newest name first, as the loop below stops at the first version that is not newer.
            Array.Sort(objFTP.FilesFTP)
            Array.Reverse(objFTP.FilesFTP)
            For i As Integer = 0 To objFTP.FilesFTP.Length - 1
                If objFTP.FilesFTP(i).Length > 20 Then
                    LoaderVersionNewStr = Replace(objFTP.FilesFTP(i), "LoaderCM_", "", 1, 1)
                    LoaderVersionNewStr = Left(LoaderVersionNewStr, InStr(LoaderVersionNewStr, ".") - 1)
                    If IsNumeric(LoaderVersionNewStr) Then
                        If CLng(LoaderVersionNewStr) > LastVersion Then
                            ' Copies with the same name in the program folder and in Temp are
                            ' removed before the download, and each removal is logged.
                            If File.Exists(PathToFolder & "\" & objFTP.FilesFTP(i)) Then
                                File.Delete(PathToFolder & "\" & objFTP.FilesFTP(i))
                                PCH("Delete old file: " & PathToFolder & "\" & objFTP.FilesFTP(i), True, False, "")
                            End If
                            If File.Exists(PathToFolder & "\Temp\" & objFTP.FilesFTP(i)) Then
                                File.Delete(PathToFolder & "\Temp\" & objFTP.FilesFTP(i))
                                PCH("Delete old file: " & PathToFolder & "\Temp\" & objFTP.FilesFTP(i), True, False, "")
                            End If
                            objFTP.DownloadFile(objFTP.FilesFTP(i), PathToFolder & "\Temp\" & objFTP.FilesFTP(i))
                            CommonNET.DoWait()
                            Dim SizeFileServer As Long = objFTP.GetFtpFileSize(objFTP.FilesFTP(i))
                            CommonNET.DoWait()
                            ' On a size mismatch, the Temp copy is deleted and the loop moves on.
                            ' On a match, any file of that name in Programm is replaced by a copy,
                            ' and the Temp file is deleted afterwards.
                            If CommonNET.GetFileSize(PathToFolder & "\Temp\" & objFTP.FilesFTP(i)) <> SizeFileServer Then
                                File.Delete(PathToFolder & "\Temp\" & objFTP.FilesFTP(i))
                                PCH("Download: " & PathToFolder & "\Temp\" & objFTP.FilesFTP(i) & " is not complete! Error size!", True, False, "")
                            Else
                                If File.Exists(OrdersFolder & "\Programm\" & objFTP.FilesFTP(i)) Then
                                    File.Delete(OrdersFolder & "\Programm\" & objFTP.FilesFTP(i))
                                    PCH("Delete old file: " & OrdersFolder & "\Programm\" & objFTP.FilesFTP(i), True, False, "")
                                    DoWait()
                                End If
                                File.Copy(PathToFolder & "\Temp\" & objFTP.FilesFTP(i), OrdersFolder & "\Programm\" & objFTP.FilesFTP(i))
                                PCH("New version LoaderCM download complete! (" & OrdersFolder & "\Programm\" & objFTP.FilesFTP(i) & ")", True, False, "")
                                DoWait()
                                File.Delete(PathToFolder & "\Temp\" & objFTP.FilesFTP(i))
                            End If
                        Else
                            PCH("This is last version LoaderCM!", True, False, "")
                            ' Ends at the first server name not newer than LastVersion, relying on
                            ' the descending sort.
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch Exp As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbCrLf & Exp.Message & vbCrLf & Exp.StackTrace & vbCrLf & Exp.Source
            PCH(_ErrorText, True, False, "")
        End Try

    End Sub

End Class
End Namespace
