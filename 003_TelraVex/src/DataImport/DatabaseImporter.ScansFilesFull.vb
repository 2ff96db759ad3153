' Keeps a local scan image folder in step with a web-service list of scan files. Missing files are
' fetched over FTP, and each fetched file is recorded in the ScanFiles SQL table; a status is then
' set on older entries through the web service. CheckScansFilesFull drives this: it makes sure
' conCopyM_Exec is open, loads the list into the shared DS DataSet, checks each name with
' IsInsideFolder, calls DownloadFile and writes rows through SQLCommand1. UploadFile and
' DownloadFile build the same FTP remote path from FTP_Dir. Most errors are appended to _ErrorText
' or passed to PCH rather than thrown.
Imports System.IO
Imports MySql.Data.MySqlClient
Imports BRIVABEX.FtpWebProxy
Imports BRIVABEX.MailTools

Namespace DataImport
    Partial Public Class DatabaseImporter

        Sub CheckScansFilesFull()
            ' The scan only runs for a positive Branch on a center with a scan folder configured;
            ' any other setup leaves it doing nothing.
            If Branch <= 0 OrElse Not IsCenter OrElse ScanImageFolder.Length = 0 Then
                Exit Sub
            End If

            If Not Directory.Exists(ScanImageFolder) Then
                PCH("Error! Directory: " & ScanImageFolder & " is not found!", True, False, "")
                Exit Sub
            End If
            PCH("CheckScanFilesFull", True, False, "")
            ' _Error is cleared before reconnecting, so only a failure of ConnectMSSQL itself, not
            ' a stale flag from an earlier step, stops the scan.
            If IsNothing(conCopyM_Exec) OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL(False)
                If _Error Then Exit Sub
            End If

            Dim fileName, fileName2 As String
            Dim i, CountDownload, CountTry As Integer
            Dim FileDate As DateTime
            Dim obj As Object
            Dim count As Integer
            Try
                ReDim WParams(1)
                WParams(0).ParamName = "FirstDownloadDate"
                ' The web service is asked for files modified in the last seven days, passed as a
                ' quoted yyyy-MM-dd string, for example "2024-03-01" when run on 2024-03-08.
                WParams(0).ParamValue = ControlChars.Quote & Format(DateAdd(DateInterval.Day, -7, Now), "yyyy-MM-dd") & ControlChars.Quote
                wr = GetPostCM("ScanFiles", "getListModifDate", WParams, "telravex", False)
                If wr.ReturnCode = 200 Then
                    DT = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(wr.JsonStr)
                    ' DS is cleared first, so the deserialized table is the only one and can
                    ' safely be renamed and looked up as ScanFilesMD.
                    DS.Tables.Clear()
                    DS.Tables.Add(DT)
                    DS.Tables(DS.Tables.Count - 1).TableName = "ScanFilesMD"
                    count = DS.Tables("ScanFilesMD").Rows.Count
                Else
                    PCH("Error! WebService MySQL ScanFiles/getListModifDate is error!", True, False, "")
                    obj = 0
                    Exit Sub
                End If
            Catch ex As MySqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "MySQL  Error!" & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace & ControlChars.NewLine & ex.Source
                PCH(_ErrorText, True, False, "")
                Exit Sub
            Catch OleDbException As System.Data.OleDb.OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "Error!" & ControlChars.NewLine & OleDbException.Message & ControlChars.NewLine & OleDbException.StackTrace & ControlChars.NewLine & OleDbException.Source
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "Error!" & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace & ControlChars.NewLine & ex.Source
                Exit Sub
            End Try
            Try
                CountTry = 0
                CountDownload = 0
                ' With an empty list, count stays 0 and the loop body never runs, but the status
                ' update below still happens.
                For i = 0 To count - 1
                    ' The flag is reset here so that the next call starts normally instead of
                    ' stopping at once.
                    If _terminate Then
                        _terminate = False
                        _ErrorText = _ErrorText & "Terminate!"
                        Exit Sub
                    ElseIf CountDownload > 1000 Or (CountDownload > 100 And Hour(Now) > 6 And Hour(Now) < 19) Then
                        PCH("Max count download files " & CountDownload, True, False, "")
                        Exit For
                    End If
                    ' Names that resolve outside ScanImageFolder, such as "..\x.jpg", are reported
                    ' and skipped, so no file is read or written outside the folder.
                    If Not IsInsideFolder(ScanImageFolder, Convert.ToString(DS.Tables("ScanFilesMD").Rows(i)("FileName"))) Then
                        PCH("Error! File name: " & Convert.ToString(DS.Tables("ScanFilesMD").Rows(i)("FileName")) & " is not correct!", True, False, "")
                        Continue For
                    End If
                    fileName = ScanImageFolder & "\" & DS.Tables("ScanFilesMD").Rows(i)("FileName")
                    ' Files already on disk are left alone and are not counted in either counter.
                    If Not File.Exists(fileName) Then
                        PCH("Download scan: " & fileName, True, False, "")
                        DownloadFile(DS.Tables("ScanFilesMD").Rows(i)("FileName"))
                        ' DownloadFile reports FTP failure only through _Error, so success is
                        ' judged here by whether the file now exists.
                        If Not File.Exists(fileName) Then
                            PCH("Error! File: " & fileName & " is not found!", True, False, "")
                            If Not Directory.Exists(ScanImageFolder) Then
                                PCH("Error! Directory: " & ScanImageFolder & " is not found!", True, False, "")
                            End If
                        Else
                            CountDownload += 1
                            FileDate = CommonNET.GetFileLastWriteDate(fileName)
                            ' Only the bare file name is stored, with apostrophes doubled so it
                            ' stays inside the N'...' literal.
                            fileName2 = Replace(CommonNET.GetFileName(fileName), "'", "''")
                            ' Any existing row with this name is deleted and a fresh one is
                            ' inserted with Status 2 and the file's last write time, so a name
                            ' never gets a second row from this path.
                            SQLCommand1.CommandText = "IF EXISTS(SELECT ID FROM ScanFiles WHERE FileName = N'" & fileName2 & "') " & vbCrLf & _
                                        "DELETE FROM ScanFiles " & _
                                        "WHERE FileName = N'" & fileName2 & "' " & vbCrLf & _
                                        "INSERT INTO ScanFiles (FileName, FileDate, Status) " & _
                                        "VALUES (N'" & fileName2 & "', N'" & Format(FileDate, "yyyyMMdd HH:mm:ss") & "', 2)"
                            Try
                                obj = SQLCommand1.ExecuteScalar()
                            Catch ex As SqlClient.SqlException
                                _ErrorText = _ErrorText & Format(Date.Now, "dd/MM/yy HH:mm:ss") & " "
                                _ErrorText = _ErrorText & "Error! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure & vbCrLf
                                ' A failed insert ends the whole scan, and files later in the list
                                ' wait for the next call.
                                Exit Sub
                            Catch ex As Exception
                                _ErrorText = _ErrorText & Format(Date.Now, "dd/MM/yy HH:mm:ss") & " "
                                _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source & vbCrLf
                                Exit Sub
                            End Try
                        End If
                        ' CountTry counts every download attempt, failed or not, and it is the
                        ' figure shown in the finish message.
                        CountTry += 1
                    End If
                    ' Pending UI messages are processed after every row, so a long list does not
                    ' freeze the window.
                    Application.DoEvents()
                Next
            Catch ex As MySql.Data.MySqlClient.MySqlException
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "Error!" & ControlChars.NewLine & "conMySQL_Reader.Open()" & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace & ControlChars.NewLine & ex.Source
                Exit Sub
            Catch ex3 As System.Data.OleDb.OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "Error!" & ControlChars.NewLine & ex3.Message & ControlChars.NewLine & ex3.StackTrace & ControlChars.NewLine & ex3.Source
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "Error!" & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace & ControlChars.NewLine & ex.Source
                Exit Sub
            Finally
                ' Runs on every exit path of this block, including Exit Sub, so the list is never
                ' left in DS after the loop.
                DS.Tables.Clear()
            End Try
            Try
                ReDim WParams(2)
                WParams(0).ParamName = "Status"
                WParams(0).ParamValue = 6
                WParams(1).ParamName = "LastDownloadDate"
                ' Asks the web service to set Status 6 using a cut-off 40 days back. Any failure
                ' is only reported, so the finish message below is still written.
                WParams(1).ParamValue = ControlChars.Quote & Format(DateAdd(DateInterval.Day, -40, Now), "yyyy-MM-dd") & ControlChars.Quote
                wr = GetPostCM("ScanFiles", "udpadeStatus", WParams, "telravex", False)
                If wr.ReturnCode <> 200 Then
                    PCH("Error! WebService MySQL ScanFiles/udpadeStatus is error!", True, False, "")
                    obj = 0
                End If
            Catch ex As Exception

            End Try
            PCH("CheckScanFilesFull finish! Download:" & CountTry, True, False, "")
            Application.DoEvents()
        End Sub

        Private Function IsInsideFolder(ByVal baseFolder As String, ByVal name As String) As Boolean
            Try
                ' The root is normalized to end in exactly one separator, so for root "C:\Scans" a
                ' path like "C:\Scans2\a" does not pass the prefix test.
                Dim root As String = System.IO.Path.GetFullPath(baseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                ' GetFullPath collapses ".." segments, and Combine keeps an absolute name as it
                ' is. "..\x.jpg" becomes "C:\x.jpg" and "D:\y" stays "D:\y", so both fail the
                ' check.
                Dim full As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, name))
                Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                ' Invalid path characters or other path errors count as outside the folder.
                Return False
            End Try
        End Function

        Private Sub SetScanFileStatusWEB(ByVal FileName As String, ByVal Status As Byte)
            Try
                ' Apostrophes are doubled before the name is quoted for the web service, the same
                ' escaping used for the SQL literals.
                FileName = Replace(FileName, "'", "''")
                ReDim WParams(3)
                WParams(0).ParamName = "FileName"
                WParams(0).ParamValue = ControlChars.Quote & FileName & ControlChars.Quote
                WParams(1).ParamName = "ModifDate"
                WParams(1).ParamValue = ControlChars.Quote & Format(Now, "yyyy-MM-dd HH:mm:ss") & ControlChars.Quote
                WParams(2).ParamName = "Status"
                WParams(2).ParamValue = Status
                wr = GetPostCM("ScanFiles", "replaceScanFiles", WParams, "telravex", False)
                If wr.ReturnCode <> 200 Then
                    ' Both a non-200 reply and an exception set _Error, so callers can check that
                    ' one flag.
                    _Error = True
                    PCH("Error! WebService MySQL ScanFiles/replaceScanFiles is error!", True, False, "")
                End If
            Catch ex As Exception
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "Error!" & ControlChars.NewLine & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace & ControlChars.NewLine & ex.Source
                PCH("SetScanFileStatusWEB2" & ControlChars.NewLine & _ErrorText, True, False, "")
            End Try
        End Sub

        Public Sub UploadFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True)
            Dim FileFolder As String = ScanImageFolder
            ' Nothing is sent and _Error is left unchanged when the local file does not exist.
            If File.Exists(FileFolder & "\" & FileName) Then
                ' FTP_Dir must contain "/htdocs/" (case-insensitive), because the remote folder is
                ' taken from the text before it; without it the upload stops with _Error set.
                If InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) < 1 Then
                    PCH("FTP_DIR :" & FTP_Dir & " is not correct!", True, False, "")
                    _Error = True
                    Exit Sub
                End If
                objFTP.RemoteHostFTPServer = FTP_Server
                objFTP.RemotePassword = ""
                objFTP.RemoteUser = ""
                ' This "copiers/" test is case-sensitive, while the one in DownloadFile ignores
                ' case.
                If InStr(FTP_Dir, "copiers/") > 0 Then
                    ' FTP_Dir must contain "/htdocs/", and the text before it picks the remote
                    ' folder. "copiers/abc/htdocs/" gives
                    ' "../telravex/Scans/abc.hosting.example", and "abc/htdocs/" gives
                    ' "../telravex/Scans/abc". Only the first "copiers/" is removed.
                    objFTP.RemotePath = "../telravex/Scans/" & Replace(Left(FTP_Dir, InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) - 1), "copiers/", "", 1, 1) & ".hosting.example"
                Else
                    objFTP.RemotePath = "../telravex/Scans/" & Left(FTP_Dir, InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) - 1)
                End If
                objFTP.RemotePort = 21
                Dim path As String = objFTP.RemotePath
                ' Differs from DownloadFile only in passing True as the fourth argument to
                ' TransfertFile; FTP failure is reported only through objFTP.ErrorFTP.
                objFTP.TransfertFile(FileFolder, path, FileName, True, Overwrite, False)
                If objFTP.ErrorFTP Then
                    _Error = True
                    Exit Sub
                End If
            End If
        End Sub

        Public Sub DownloadFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True)
            Dim FileFolder As String = ScanImageFolder
            ' If the local folder is missing, nothing is fetched and _Error is not set;
            ' CheckScansFilesFull then reports the file as not found.
            If Directory.Exists(FileFolder) Then
                If InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) < 1 Then
                    PCH("FTP_DIR :" & FTP_Dir & " is not correct!", True, False, "")
                    _Error = True
                    Exit Sub
                End If
                objFTP.RemoteHostFTPServer = FTP_Server
                objFTP.RemotePassword = ""
                objFTP.RemoteUser = ""
                If InStr(FTP_Dir, "copiers/", CompareMethod.Text) > 0 Then
                    ' Same remote path rule as UploadFile, so both directions use the same remote
                    ' folder.
                    objFTP.RemotePath = "../telravex/Scans/" & Replace(Left(FTP_Dir, InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) - 1), "copiers/", "", 1, 1) & ".hosting.example"
                Else
                    objFTP.RemotePath = "../telravex/Scans/" & Left(FTP_Dir, InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) - 1)
                End If
                objFTP.RemotePort = 21
                Dim path As String = objFTP.RemotePath
                objFTP.TransfertFile(FileFolder, path, FileName, False, Overwrite, False)
                If objFTP.ErrorFTP Then
                    _Error = True
                    Exit Sub
                End If
            End If
        End Sub

        Private Sub CreateFileBlankOrder(ByVal OrderID As Integer)
            Try
                ' An existing form is never overwritten; the placeholder is only written when no
                ' page exists for this OrderID.
                If Not File.Exists(OrdersFolder & "\OrderForms\" & OrderID & ".html") Then
                    Dim strForm As String = "<!-- saved from url=(0022)http://internet.e-mail -->" & vbCrLf & _
                        "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">" & vbCrLf & vbCrLf & _
                        "<html>" & vbCrLf & _
                        "<head>" & vbCrLf & vbTab & "<title>Untitled</title>" & vbCrLf & vbCrLf & _
                        "</head>" & vbCrLf & vbCrLf & _
                        "<body>" & vbCrLf & vbCrLf & _
                        "<P><b>Order unavailable.</b><br>" & vbCrLf & _
                        "<br>You can download it from Administration Panel." & vbCrLf & vbCrLf & _
                        "</body>" & vbCrLf & _
                        "</html>" & vbCrLf
                    ' The writer is flushed and closed here. If an exception is thrown before
                    ' Close, it goes to the catch, which only reports that the file was not
                    ' created.
                    Dim writer As StreamWriter = File.CreateText(OrdersFolder & "\OrderForms\" & OrderID & ".html")
                    writer.Write(strForm)
                    writer.Flush()
                    writer.Close()
                    PCH("File " & OrdersFolder & "\OrderForms\" & OrderID & ".html is created!", True, False, "")
                End If
            Catch ex As Exception
                PCH("File " & OrdersFolder & "\OrderForms\" & OrderID & ".html is not created!", True, False, "")
            End Try
        End Sub

        Public Sub UnpackedRar(ByVal r As Decompressor.RAREntry)
            ' Only passes the unpacked entry's name to PCH; nothing is extracted or moved here.
            PCH(r.FileName & " Unpacked", True, False, "")
        End Sub

        Private Sub CheckUpdateBase()
            ' Skips the work if it last completed less than 90 minutes ago, but only once
            ' StartCount is above 1, so the early starts always run it.
            If DateDiff(DateInterval.Minute, LastCheckUpdateBase, Now) < 90 And StartCount > 1 Then Exit Sub
            Try
                ' Inserts MyBaseName into Param when missing, otherwise updates it only when the
                ' stored value differs; apostrophes are doubled for the N'...' literals.
                SQLCommand1.CommandText = "IF NOT EXISTS(SELECT ParamValue FROM Param WHERE ParamName LIKE 'MyBaseName') " & _
                        "INSERT INTO Param (ParamName, ParamValue, Comment) " & _
                        "VALUES('MyBaseName', N'" & Replace(MyBaseName, "'", "''") & "', 'Base Name for MySQL') ELSE " & _
                        "UPDATE Param SET ParamValue = N'" & Replace(MyBaseName, "'", "''") & "' " & _
                        "WHERE ParamName LIKE 'MyBaseName' AND ParamValue <> N'" & Replace(MyBaseName, "'", "''") & "'"
                SQLCommand1.ExecuteNonQuery()
            Catch ex As SqlClient.SqlException
                _ErrorText = _ErrorText & Format(Date.Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "Error! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
                ' A SQL failure exits before LastCheckUpdateBase is set, so the next call tries
                ' again instead of waiting 90 minutes.
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Date.Now, "dd/MM/yy HH:mm:ss") & " "
                _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                Exit Sub
            End Try
            Dim curversion As Long = My.Application.Info.Version.Major * 1000000000& + My.Application.Info.Version.Minor * 1000000& + My.Application.Info.Version.Build * 1000& + My.Application.Info.Version.Revision
            Dim ver As String
            If Branch = 0 Then
                ver = GetParamWEB("SynchroVersion", CStr(curversion), True, "Version TelraVex")
            Else
                ' Branches other than 0 use a three-digit suffix, so Branch 7 reads and writes
                ' "SynchroVersion007".
                ver = GetParamWEB("SynchroVersion" & Format(Branch, "000"), CStr(curversion), True, "Version TelraVex")
            End If
            ' A non-numeric reply becomes 0, which never equals a real version, so the current
            ' version is then written back.
            If Not IsNumeric(ver) Then ver = "0"
            If CULng(ver) <> curversion Then
                If Branch = 0 Then
                    SetParamWEB("SynchroVersion", CStr(curversion), "Version TelraVex")
                Else
                    SetParamWEB("SynchroVersion" & Format(Branch, "000"), CStr(curversion), "Version TelraVex")
                End If
            End If
            CheckUpdateBaseNew()
            ' Set only after the whole check, including CheckUpdateBaseNew, has run, which starts
            ' the 90-minute window used by the first test.
            LastCheckUpdateBase = Date.Now
        End Sub

    End Class
End Namespace
