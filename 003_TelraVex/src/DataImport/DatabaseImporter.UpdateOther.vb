Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports MySql.Data.MySqlClient
Imports C1.C1Zip
Imports System.Threading
Imports BRIVABEX.FtpWebProxy


Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Keeps OrdersFolder\Programm2019 in step with the server's 2019 folder, whose files carry a
    ''' version in the form Name_Version.Ext. It first catalogues the local files, then lists the
    ''' remote ones. Each remote file not present locally under its exact name is checked against
    ''' local files with the same Name and Extension. A newer version is downloaded straight into
    ''' the folder, and a name not known locally is staged through Temp first. Once a file is in
    ''' place, older local versions of it are deleted. Any unhandled exception ends the check and is
    ''' recorded in _ErrorText.
    ''' </summary>
    Public Sub CheckNewVersionOther_2019()
        ' LCase makes the comparison case-insensitive, so "CopyData" or "TADMIT_CM" also returns
        ' before any folder or FTP work.
        If LCase(MyBaseName) = "copydata" Or LCase(MyBaseName) = "tadmit_cm" Then Exit Sub

        Dim crPath As String = My.Application.Info.DirectoryPath
        Try

            ModuleMain.PCH("Check new version other files for version 2019", True, False, "")
            ' The folder is created up front because Directory.GetFiles throws
            ' DirectoryNotFoundException on a missing path.
            If Not Directory.Exists(ModuleMain.OrdersFolder & "\Programm2019") Then
                Directory.CreateDirectory(ModuleMain.OrdersFolder & "\Programm2019")
            End If
            Dim ii, jj, tc As Integer

            ' The pattern keeps only names with an underscore and a dot, so local and remote lists
            ' hold the same kind of versioned names.
            Dim FindLocals As String() = Directory.GetFiles(ModuleMain.OrdersFolder & "\Programm2019", "*_*.*")
            Array.Sort(FindLocals) 'сортируем
            ' FDBLocal is 1-based: slot 0 stays unused and entry ii+1 holds file ii. That is why
            ' the match loop runs jj from 1 to UBound. With three local files the array ends with
            ' upper bound 3.
            Dim FDBLocal(0) As ModuleMain.FI
            For ii = 0 To FindLocals.Length - 1
                ReDim Preserve FDBLocal(ii + 1)
                FDBLocal(ii + 1) = ModuleMain.GetFileVersionInfo(FindLocals(ii))
            Next

            ' Any open session is closed before the connection settings are replaced below. A
            ' failure here is swallowed so that a dead connection does not stop the check.
            Try
                If objFTP.Login() Then
                    objFTP.CloseConnection()
                End If
            Catch ex As Exception
            End Try

            objFTP.RemoteHostFTPServer = "updates.example"
            objFTP.RemotePassword = ModuleMain.FTP_Password
            objFTP.RemoteUser = ModuleMain.FTP_Login
            objFTP.RemotePath = "../telravex_ftp2/updates.example/htdocs/software/TelraVex_2019"
            objFTP.RemotePort = 21
            ' The listing uses the same mask as the local scan, after all the connection settings
            ' above have been assigned.
            objFTP.FilesFTP = objFTP.GetFtpFileList("*_*.*")
            Dim HasNewFiles As Boolean = False
            ' tc counts remote files absent locally. FDBWeb is filled at index tc, so
            ' FDBWeb(1..tc) are exactly the candidates revisited in the cleanup pass.
            tc = 0
            Dim FDBWeb(0) As ModuleMain.FI
            For ii = 0 To objFTP.FilesFTP.Length - 1
                ' Remote names of 13 characters or fewer are ignored entirely.
                If objFTP.FilesFTP(ii).Length > 13 Then
                    ModuleMain.PCH("Check:" & objFTP.FilesFTP(ii), True, False, "")
                    ' A remote file whose exact name already exists locally counts as current.
                    ' Versions are compared only for names not yet present.
                    If Not File.Exists(ModuleMain.OrdersFolder & "\Programm2019\" & objFTP.FilesFTP(ii)) Then
                        tc += 1
                        ReDim Preserve FDBWeb(tc)
                        FDBWeb(tc) = ModuleMain.GetFileVersionInfo(objFTP.FilesFTP(ii))
                        Dim find As Boolean = False
                        For jj = 1 To UBound(FDBLocal)
                            ' Both sides are uppercased, so the name and extension match ignores
                            ' case. find becomes True on any match, even when the remote version
                            ' is not newer. In that case the file is neither downloaded nor
                            ' treated as a new name.
                            If UCase(FDBWeb(tc).Name) Like UCase(FDBLocal(jj).Name) AndAlso UCase(FDBWeb(tc).Extension) Like UCase(FDBLocal(jj).Extension) Then
                                find = True
                                ' Versions compare as Long, so a remote 20190315 against a local
                                ' 20190301 triggers a download. A non-numeric Version makes CLng
                                ' throw, which abandons the whole check in the outer Catch.
                                If CLng(FDBWeb(tc).Version) > CLng(FDBLocal(jj).Version) Then
                                    objFTP.DownloadFile(objFTP.FilesFTP(ii), ModuleMain.OrdersFolder & "\Programm2019\" & objFTP.FilesFTP(ii))
                                    Dim lSize As Long = objFTP.GetFtpFileSize(objFTP.FilesFTP(ii))
                                    CommonNET.DoWait()
                                    ' The local size must equal the server's reported size. On a
                                    ' mismatch the partial file is deleted and HasNewFiles stays
                                    ' unchanged for this file.
                                    If CommonNET.GetFileSize(ModuleMain.OrdersFolder & "\Programm2019\" & objFTP.FilesFTP(ii)) <> lSize Then
                                        File.Delete(ModuleMain.OrdersFolder & "\Programm2019\" & objFTP.FilesFTP(ii))
                                        ModuleMain.PCH("Download: " & ModuleMain.OrdersFolder & "\Programm2019\" & objFTP.FilesFTP(ii) & " is not complete! Error size!", True, False, "")
                                    Else
                                        Application.DoEvents()
                                        HasNewFiles = True
                                        If File.Exists(ModuleMain.OrdersFolder & "\Programm2019\" & objFTP.FilesFTP(ii)) Then
                                            ModuleMain.PCH("New version " & objFTP.FilesFTP(ii) & " download complete!", True, False, "")
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' A name with no local counterpart downloads into Temp under the
                        ' application directory. That way an incomplete download never appears in
                        ' Programm2019.
                        If Not find Then

                            objFTP.DownloadFile(objFTP.FilesFTP(ii), crPath & "\Temp\" & objFTP.FilesFTP(ii))
                            CommonNET.DoWait()
                            Dim lSize As Long = objFTP.GetFtpFileSize(objFTP.FilesFTP(ii))
                            If CommonNET.GetFileSize(crPath & "\Temp\" & objFTP.FilesFTP(ii)) <> lSize Then
                                File.Delete(crPath & "\Temp\" & objFTP.FilesFTP(ii))
                                ModuleMain.PCH("Download: " & crPath & "\Temp\" & objFTP.FilesFTP(ii) & " is not complete! Error size!", True, False, "")
                            Else
                                Application.DoEvents()
                                ' File.Copy does not overwrite here. The target was confirmed
                                ' absent by the exact-name check above.
                                File.Copy(crPath & "\Temp\" & objFTP.FilesFTP(ii), ModuleMain.OrdersFolder & "\Programm2019\" & objFTP.FilesFTP(ii))
                                Application.DoEvents()
                                HasNewFiles = True
                                If File.Exists(ModuleMain.OrdersFolder & "\Programm2019\" & objFTP.FilesFTP(ii)) Then
                                    ModuleMain.PCH("New file " & objFTP.FilesFTP(ii) & " download complete!", True, False, "")
                                End If
                                ' The Temp copy is removed only after the copy succeeded. A
                                ' failure to delete it is ignored, since the file is already in
                                ' place.
                                Try
                                    If File.Exists(crPath & "\Temp\" & objFTP.FilesFTP(ii)) Then
                                        File.Delete(crPath & "\Temp\" & objFTP.FilesFTP(ii))
                                        Application.DoEvents()
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                End If
            Next
            ' The cleanup runs only when at least one download succeeded. It still walks every
            ' candidate, relying on the existence check to skip those that were not fetched.
            If HasNewFiles Then   'имеются новые версии на сервере
                For ii = 1 To tc
                    ' Older copies go only when the new one is in place; a failed download keeps them.
                    If Not File.Exists(ModuleMain.OrdersFolder & "\Programm2019\" & FDBWeb(ii).FullName) Then Continue For
                    ' Slot 0 of FDBLocal is reused as scratch for one file at a time. The earlier
                    ' catalogue is no longer needed at this point.
                    ReDim FDBLocal(0)
                    ' The mask Name_*.Ext selects every local version of this candidate. Given
                    ' Report_20190301.dll and a new Report_20190315.dll, only the first is
                    ' deleted. The new file itself survives because the comparison below is
                    ' strict.
                    FindLocals = Directory.GetFiles(ModuleMain.OrdersFolder & "\Programm2019", FDBWeb(ii).Name & "_*." & FDBWeb(ii).Extension)
                    Array.Sort(FindLocals) 'сортируем
                    For Each fName As String In FindLocals
                        FDBLocal(0) = ModuleMain.GetFileVersionInfo(fName)
                        If CLng(FDBLocal(0).Version) < CLng(FDBWeb(ii).Version) Then
                            ModuleMain.PCH("Delete old file:" & fName, True, False, "")
                            File.Delete(fName)
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            ' The timestamped message is appended, so _ErrorText accumulates across calls until
            ' something clears it. Files after the failing one are not checked in this run.
            _Error = True
            _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText _
                      & "Error!" & vbCrLf _
                      & ex.Message & vbCrLf _
                      & ex.StackTrace & vbCrLf _
                      & ex.Source
            ModuleMain.PCH(_ErrorText, True, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Updates files installed beside the application from the server's 2015 folder. The version is
    ''' read from each remote name rather than from a local catalogue. A newer file is downloaded to
    ''' Temp and moved next to the application with its version replaced by "new". IsReloadTelraVex
    ''' is then raised. Names starting with three excluded prefixes are skipped. The first failure
    ''' on any file logs the error and ends the run.
    ''' </summary>
    Public Sub CheckNewVersionOther_2015()
        If LCase(MyBaseName) = "copydata" Or LCase(MyBaseName) = "tadmit_cm" Then Exit Sub

        Dim crPath As String = My.Application.Info.DirectoryPath
        Try

            ModuleMain.PCH("Check new version other files for version 2015", True, False, "")
            Dim ii, jj, tc As Integer
            Dim dName As String
            Dim locFName As String
            Dim fName As String
            ' NeedDownload lives outside the loop and is set only to True inside it. It is reset
            ' right after being tested, so a True cannot carry over to the next file.
            Dim NeedDownload As Boolean
            Dim lSize As Long
            Dim sVer As String
            Dim NewFilePath As String

            Try
                If objFTP.Login() Then
                    objFTP.CloseConnection()
                End If
            Catch ex As Exception

            End Try

            objFTP.RemoteHostFTPServer = "updates.example"
            objFTP.RemotePassword = ModuleMain.FTP_Password
            objFTP.RemoteUser = ModuleMain.FTP_Login
            objFTP.RemotePath = "../telravex_ftp2/updates.example/htdocs/software/TelraVex_2015"
            objFTP.RemotePort = 21
            objFTP.FilesFTP = objFTP.GetFtpFileList("*_*.*")
            Dim HasNewFiles As Boolean = False
            tc = 0
            Dim FDBLocal(0) As ModuleMain.FI
            Dim FDBWeb(0) As ModuleMain.FI
            For ii = 0 To objFTP.FilesFTP.Length - 1
                If objFTP.FilesFTP(ii).Length > 13 Then
                    ' The name must contain a dot and an underscore, neither as its first
                    ' character, before any parsing is tried.
                    If InStr(objFTP.FilesFTP(ii), ".") > 1 Then
                        If InStr(objFTP.FilesFTP(ii), "_") > 1 Then
                            ' The last extension is stripped and the text after the last
                            ' underscore is taken as the version. "Report_20150301.dll" gives
                            ' fName "Report_20150301", jj 7, sVer "20150301" and dName
                            ' "Report.dll".
                            fName = Left(objFTP.FilesFTP(ii), InStrRev(objFTP.FilesFTP(ii), ".") - 1)
                            jj = InStrRev(fName, "_")
                            If jj > 0 And jj < fName.Length Then
                                sVer = Mid(fName, jj + 1)
                            Else
                                ' This fallback applies only when fName has no underscore or ends
                                ' with one. The jj > 0 test below then skips the file anyway.
                                sVer = Right(fName, 12)
                            End If
                            If IsNumeric(sVer) AndAlso jj > 0 Then
                                dName = Left(fName, jj - 1) & Mid(objFTP.FilesFTP(ii), InStrRev(objFTP.FilesFTP(ii), "."))
                                ' Like with a trailing asterisk on uppercased text is a
                                ' case-insensitive prefix test. Files matching any of the three
                                ' prefixes are left alone.
                                If Not UCase(fName) Like UCase("CopyMaster*") Then
                                    If Not UCase(fName) Like UCase("TelraVex*") Then
                                        If Not UCase(fName) Like UCase("LoaderCM*") Then
                                            ModuleMain.PCH("Check: " & objFTP.FilesFTP(ii), True, False, "")
                                            locFName = CommonNET.AppDir() & dName
                                            Try
                                                If File.Exists(locFName) Then
                                                    ' Only a CompareVersion result of 2 triggers a
                                                    ' download for an installed file. A file missing
                                                    ' locally is always downloaded.
                                                    If CommonNET.CompareVersion(CommonNET.GetFileVersion(locFName), CommonNET.GetFileVersionFromString(sVer)) = 2 Then
                                                        NeedDownload = True
                                                    End If
                                                Else
                                                    NeedDownload = True
                                                End If
                                                If NeedDownload Then
                                                    NeedDownload = False
                                                    ' A leftover Temp copy from an earlier run is
                                                    ' removed first, so the size check compares only the
                                                    ' fresh download.
                                                    If File.Exists(crPath & "\Temp\" & objFTP.FilesFTP(ii)) Then
                                                        File.Delete(crPath & "\Temp\" & objFTP.FilesFTP(ii))
                                                        CommonNET.DoWait()
                                                        ModuleMain.PCH("Deleted file: " & crPath & "\Temp\" & objFTP.FilesFTP(ii), True, False, "")
                                                    End If
                                                    objFTP.DownloadFile(objFTP.FilesFTP(ii), crPath & "\Temp\" & objFTP.FilesFTP(ii))
                                                    lSize = objFTP.GetFtpFileSize(objFTP.FilesFTP(ii))
                                                    CommonNET.DoWait()
                                                    If CommonNET.GetFileSize(crPath & "\Temp\" & objFTP.FilesFTP(ii)) <> lSize Then
                                                        File.Delete(crPath & "\Temp\" & objFTP.FilesFTP(ii))
                                                        ModuleMain.PCH("Download: " & crPath & "\Temp\" & objFTP.FilesFTP(ii) & " is not complete! Error size!", True, False, "")
                                                    Else
                                                        Application.DoEvents()
                                                        If File.Exists(crPath & "\Temp\" & objFTP.FilesFTP(ii)) Then
                                                            ModuleMain.PCH("New version " & objFTP.FilesFTP(ii) & " download complete!", True, False, "")

                                                        End If
                                                        ' The first occurrence of the version text is
                                                        ' replaced with "new", and the result is placed in
                                                        ' the application directory. "Report_20150301.dll"
                                                        ' becomes "Report_new.dll".
                                                        NewFilePath = crPath & "\" & Replace(objFTP.FilesFTP(ii), sVer, "new", 1, 1)
                                                        ' File.Move throws if the target exists, so an
                                                        ' earlier staged copy is deleted first. The pauses
                                                        ' before and after the delete give the file system
                                                        ' time to settle.
                                                        If File.Exists(NewFilePath) Then
                                                            Thread.Sleep(3000)
                                                            Console.WriteLine("Delete " & NewFilePath)
                                                            File.Delete(NewFilePath)
                                                            Thread.Sleep(3000)
                                                        End If
                                                        File.Move(crPath & "\Temp\" & objFTP.FilesFTP(ii), NewFilePath)
                                                        ' The flag is raised once per staged file and
                                                        ' nothing in this method clears it.
                                                        ModuleMain.IsReloadTelraVex = True
                                                        ModuleMain.PCH("Rename: " & objFTP.FilesFTP(ii) & " to " & Replace(objFTP.FilesFTP(ii), sVer, "new", 1, 1), True, False, "")

                                                    End If

                                                End If
                                            Catch ex As Exception
                                                _Error = True
                                                _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
                                                _ErrorText = _ErrorText _
                                                          & "Error! Download: " & objFTP.FilesFTP(ii) & vbCrLf _
                                                          & ex.Message & vbCrLf _
                                                          & ex.StackTrace & vbCrLf _
                                                          & ex.Source
                                                ModuleMain.PCH(_ErrorText, True, False, "")
                                                ' Exit Sub stops the whole update on the first
                                                ' failing file. The remaining remote files are not
                                                ' examined until the next call.
                                                Exit Sub
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            _Error = True
            _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText _
                      & "Error!" & vbCrLf _
                      & ex.Message & vbCrLf _
                      & ex.StackTrace & vbCrLf _
                      & ex.Source
            ModuleMain.PCH(_ErrorText, True, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes a named parameter through the web service's setParamMySQL call. A non-200 return code
    ''' is logged together with the returned text.
    ''' </summary>
    Private Sub SetParamWEB(ParamName As String, ParamValue As String, Optional Comment As String = "")
        Try
            ' The shared ModuleMain.WParams array is rebuilt on every call, discarding whatever
            ' parameters it held before.
            ReDim ModuleMain.WParams(3)
            ModuleMain.WParams(0).ParamName = "Param_Name"
            ' Text values are sent wrapped in literal double quotes.
            ModuleMain.WParams(0).ParamValue = """" & ParamName & """"
            ModuleMain.WParams(1).ParamName = "Param_DefaultValue"
            ModuleMain.WParams(1).ParamValue = """" & ParamValue & """"
            ModuleMain.WParams(2).ParamName = "Param_Comment"
            ModuleMain.WParams(2).ParamValue = """" & Comment & """"
            wr = ModuleMain.GetPostCM("Param", "setParamMySQL", ModuleMain.WParams, "telravex", False)
            wr.JsonStr = ModuleMain.ReplQuotes(wr.JsonStr)
            ' A failed call is only logged. Unlike GetParamWEB, it does not set _Error.
            If wr.ReturnCode <> 200 Then
                ModuleMain.PCH("Error! WebService MySQL setParamMySQL is error!" & vbCrLf & wr.JsonStr, True, False, "")
            End If
        Catch exSql As MySqlException
            ' Exceptions are recorded in _Error and _ErrorText only, without a PCH log line.
            _Error = True
            _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText _
                      & "Error!" & vbCrLf & vbCrLf _
                      & exSql.Message & vbCrLf _
                      & exSql.StackTrace & vbCrLf _
                      & exSql.Source
        Catch ex As Exception
            _Error = True
            _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText _
                      & "Error!" & vbCrLf & vbCrLf _
                      & ex.Message & vbCrLf _
                      & ex.StackTrace & vbCrLf _
                      & ex.Source
        End Try
    End Sub

    ''' <summary>
    ''' Reads a named parameter through the web service's getParamMySQL call. There are three
    ''' outcomes. A 200 reply returns the returned text after ReplQuotes. Any other code sets
    ''' _Error, logs, and returns "". An exception leaves the initial DefaultValue as the result.
    ''' </summary>
    Private Function GetParamWEB(ParamName As String, DefaultValue As String, Optional CreateIsNotFound As Boolean = False, Optional Comment As String = "") As String
        Dim result As String = DefaultValue
        Try
            ReDim ModuleMain.WParams(4)
            ModuleMain.WParams(0).ParamName = "Param_Name"
            ModuleMain.WParams(0).ParamValue = """" & ParamName & """"
            ModuleMain.WParams(1).ParamName = "Param_DefaultValue"
            ModuleMain.WParams(1).ParamValue = """" & DefaultValue & """"
            ModuleMain.WParams(2).ParamName = "Param_CreateIfNotFound"
            ' IIf yields an Object, which CStr turns into "1" or "0". This flag is sent without
            ' the surrounding quotes the text values get.
            ModuleMain.WParams(2).ParamValue = CStr(IIf(CreateIsNotFound, 1, 0))
            ModuleMain.WParams(3).ParamName = "Param_Comment"
            ModuleMain.WParams(3).ParamValue = """" & Comment & """"
            wr = ModuleMain.GetPostCM("Param", "getParamMySQL", ModuleMain.WParams, "telravex", False)
            wr.JsonStr = ModuleMain.ReplQuotes(wr.JsonStr)
            ' Only a return code of exactly 200 counts as success. The whole returned text becomes
            ' the result, without further parsing here.
            If wr.ReturnCode = 200 Then
                result = wr.JsonStr
            Else
                _Error = True
                ModuleMain.PCH("Error! WebService MySQL getParamMySQL is error!", True, False, "")
                result = ""
            End If
        Catch exSql As MySqlException
            _Error = True
            _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText _
                      & "Error!" & vbCrLf & vbCrLf _
                      & exSql.Message & vbCrLf _
                      & exSql.StackTrace & vbCrLf _
                      & exSql.Source
        Catch ex As Exception
            _Error = True
            _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText _
                      & "Error!" & vbCrLf & vbCrLf _
                      & ex.Message & vbCrLf _
                      & ex.StackTrace & vbCrLf _
                      & ex.Source
        End Try
        ' Callers cannot tell DefaultValue from an exception apart from a genuine stored value
        ' equal to it, except by checking _Error.
        Return result
    End Function
End Class
End Namespace
