Imports C1.C1Zip
Imports BRIVABEX.FtpWebProxy
Imports System.Math
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Linq

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Keeps scan image files in ScanImageFolder in step between this site, a web service reached
    ''' through GetPostCM, and the local SQL Server table ScanFiles, with two modes chosen by
    ''' IsCenter. Outside center mode it may first fill an empty ScanFiles from the web list. It
    ''' then uploads recently written local scans by FTP through UploadFile, marks them on the web
    ''' with SetScanFileStatusWEB and replaces their local rows with status 2. In center mode it
    ''' fetches the web list of status 0 files, downloads each with DownloadFile, marks it status 2
    ''' on the web and replaces its local row. Both modes share SQLCommand1, _Error, _ErrorText and
    ''' a 15-minute budget measured from the start of the call, and both finish by logging countWEB.
    ''' </summary>
    Public Sub CheckScansFiles()
        ' Without a positive branch number and a configured scan folder nothing runs, and no log
        ' line is written either.
        If Branch <= 0 OrElse ScanImageFolder.Length = 0 Then Return
        PCH("CheckScansFiles", True)

        _ErrorText = ""
        _Error = False

        ' Start time for the 15-minute budget used by both the upload loop and the download loop.
        Dim ScanStartTime As Date = Now
        Dim tmp As Object
        Dim iC As Integer
        Dim countWEB As Integer
        Dim countStatus0 As Integer
        Dim ScansDir() As String
        Dim FullFileName As String
        Dim FileLastWriteDate, FileLastWriteDateOnWEB As Date
        Dim FileName As String
        Dim nFound As Integer
        Dim FileSize As Integer
        Dim src As String
        Dim FirstDownloadDateY_m_d As String
        Dim ds_WEB As DataSet
        Dim dv As DataView

        'Синхронизация информации по сканам чеков ВЕБ --> ЦО
        If IsCenter = False Then
            Dim FirstDate As Date

            If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL(False)
                If _Error Then Exit Sub
            End If

            If Directory.Exists(ScanImageFolder) = False Then
                PCH("Error! Path for ScanImages: " & ScanImageFolder & " is not found!", True)
                Exit Sub
            End If

            ' The batch returns a combined code: 1 when ScanFiles has rows plus 10 when TblBlanks
            ' has rows, so the possible results are 0, 1, 10 and 11.
            SQLCommand1.CommandText = "DECLARE @I int; SET @I = 0; " & _
                "IF EXISTS(SELECT TOP 1 * FROM ScanFiles ) SET @I = 1; " & _
                "IF EXISTS(SELECT TOP 1 * FROM TblBlanks ) SET @I = @I + 10; " & _
                "SELECT @I "
            tmp = SQLCommand1.ExecuteScalar
            ' A result of 0 means neither table has any rows, and the run stops. A result of 10
            ' means TblBlanks has rows but ScanFiles is empty, which triggers the filling step
            ' below.
            If tmp = 0 Then
                PCH("Error! TblBlanks is empty!", True)
                Exit Sub
            ElseIf tmp = 10 Then
                PCH("ScanFiles is empty! Receive info from web.", True)
            End If

            ' The code is kept in iC because it decides both the FirstScanDate setting and the
            ' filling of ScanFiles. iC is reused as a loop counter afterwards.
            iC = CType(tmp, Integer)

            ScansDir = Directory.GetFiles(ScanImageFolder, "*.*")
            PCH("Count Scan files:" & ScansDir.Length, True)

            tmp = GetParamINI("FirstScanDate", "20000101")

            Dim CopyDate As Date
            ' On first use with blanks present, the earliest Sent date in TblBlanks is stored as
            ' yyyyMMdd, for example 20231105, so later runs read it back from the INI file.
            ' CopyDate is the lower bound on write times for the upload pass.
            If tmp = "20000101" And iC > 9 Then
                SQLCommand1.CommandText = "SELECT MIN(Sent) FROM TblBlanks "
                FirstDate = SQLCommand1.ExecuteScalar
                tmp = Format(FirstDate, "yyyyMMdd")
                SetParamINI("FirstScanDate", CStr(tmp))
                CopyDate = FirstDate
            Else
                CopyDate = GetDateTimeFromString(tmp, DateAdd(DateInterval.Day, -30, Now))
            End If

            'Обновление таблицы ScanFiles в ЦО
            If iC = 10 AndAlso ScansDir.Length > 0 Then
                ' Filling runs only when TblBlanks has rows, ScanFiles is empty and the folder
                ' holds at least one file. It copies the web list into ScanFiles, so files the web
                ' already has can be matched by the upload test below.
                Try
                    SQLCommand1.CommandText = "SELECT MIN(Sent) FROM TblBlanks "
                    FirstDate = SQLCommand1.ExecuteScalar
                    tmp = GetParamINI("FirstDownloadDate", Format(FirstDate, "yyyyMMdd"))
                    ' The yyyyMMdd value is reshaped for the web service, so 20231105 becomes
                    ' 2023-11-05.
                    FirstDownloadDateY_m_d = Left(tmp, 4) & "-" & Mid(tmp, 5, 2) & "-" & Right(tmp, 2)

                    ds_WEB = New DataSet

                    ReDim WParams(2)
                    WParams(0).ParamName = "Branch"
                    WParams(0).ParamValue = CStr(Branch)
                    WParams(1).ParamName = "FirstDownloadDate"
                    ' String values are sent wrapped in double quotes, while Branch is sent bare.
                    WParams(1).ParamValue = """" & FirstDownloadDateY_m_d & """"

                    wr = GetPostCM("ScanFiles", "getList", WParams, "telravex", False)
                    DT = JsonConvert.DeserializeObject(Of DataTable)(wr.JsonStr)
                    ds_WEB.Tables.Add(DT)
                    ds_WEB.Tables(ds_WEB.Tables.Count - 1).TableName = "SF"
                    countWEB = ds_WEB.Tables("SF").Rows.Count
                    PCH("ScanFiles in WEB: " & countWEB, True)

                    dv = New DataView(ds_WEB.Tables("SF"))
                    ' Sorting by OrderNum lets dv.Find look up rows by the numeric part of each
                    ' local file name. An empty list stays unsorted, and the countWEB test then
                    ' skips the lookup.
                    If countWEB > 0 Then dv.Sort = "OrderNum"

                    ' Files written within the last three days count as recent for the date merge
                    ' below.
                    Dim LastDateForUpdate As Date = DateAdd(DateInterval.Day, -3, Now)

                    Application.DoEvents()

                    For iC = 0 To ScansDir.Length - 1
                        FileLastWriteDate = GetFileLastWriteDate(ScansDir(iC))

                        FullFileName = ScansDir(iC)
                        FileName = My.Computer.FileSystem.GetName(ScansDir(iC))
                        ' Keeps the text before the first dot, so 12345.jpg gives 12345. A name
                        ' without a dot gives an empty string, which IsNumeric rejects.
                        FileName = Left(FileName, InStr(FileName, ".")).TrimEnd("."c)

                        If countWEB > 0 AndAlso IsNumeric(FileName) Then
                            nFound = dv.Find(FileName)
                            If nFound >= 0 Then
                                FileLastWriteDateOnWEB = CType(dv(nFound).Row("ModifDate"), Date)

                                ' And and AndAlso bind tighter than OrElse. So the test passes
                                ' when both dates are older than three days, or when the local
                                ' file is recent and newer than the web date.
                                If FileLastWriteDate < LastDateForUpdate And FileLastWriteDateOnWEB < LastDateForUpdate OrElse _
                                    FileLastWriteDate > LastDateForUpdate AndAlso FileLastWriteDate > FileLastWriteDateOnWEB Then

                                    ' dv(nFound).Row is the row of the SF table itself, so the
                                    ' insert loop below reads this local write time as the row's
                                    ' ModifDate.
                                    dv(nFound).Row("ModifDate") = FileLastWriteDate
                                End If

                            End If
                        End If

                        Application.DoEvents()
                    Next

                    dv.Dispose()

                    ' The global temporary table is dropped if left over and then recreated with
                    ' ID as primary key. A duplicate ID in the web list therefore raises an
                    ' SqlException, which ends the filling step.
                    SQLCommand1.CommandText = "IF NOT object_id('tempdb..##SOrders') " & _
                                              " IS  NULL DROP TABLE ##SOrders" & _
                                              " CREATE TABLE ##SOrders " & _
                                              vbTab & "([ID] int Not NULL DEFAULT(0) PRIMARY KEY, " & _
                                              " FileName nvarchar(50),[STATUS] int, ModifDate datetime) "
                    SQLCommand1.ExecuteNonQuery()

                    For iC = 0 To countWEB - 1
                        SQLCommand1.CommandText = ""
                        SQLCommand1.CommandText = "INSERT INTO ##SOrders(ID, FileName, [STATUS], ModifDate) VALUES(@ID, @FileName, @STATUS, @ModifDate) "
                        SQLCommand1.Parameters.Clear()
                        SQLCommand1.Parameters.AddWithValue("@ID", ds_WEB.Tables("SF").Rows(iC)("ID"))
                        SQLCommand1.Parameters.AddWithValue("@FileName", CType(ds_WEB.Tables("SF").Rows(iC)("FileName"), String))
                        SQLCommand1.Parameters.AddWithValue("@STATUS", ds_WEB.Tables("SF").Rows(iC)("STATUS"))
                        ' The date is passed as a yyyyMMdd HH:mm:ss string, a form SQL Server
                        ' converts to datetime regardless of language settings.
                        SQLCommand1.Parameters.AddWithValue("@ModifDate", Format(ds_WEB.Tables("SF").Rows(iC)("ModifDate"), "yyyyMMdd HH:mm:ss"))
                        SQLCommand1.ExecuteNonQuery()
                        SQLCommand1.Parameters.Clear()
                    Next

                    ' Each web row becomes a ScanFiles row in ID order with FileSize 0, FileDate
                    ' taken from the merged ModifDate, and ModifDate set to the server's current
                    ' time.
                    src = "INSERT INTO  ScanFiles(FileName, FileDate, FileSize, ModifDate, [Status]) " & _
                                                   "SELECT FileName, ModifDate, 0, getdate(), [Status] " & _
                                                   "FROM ##SOrders " & _
                                                   "ORDER BY [ID] "

                    SQLCommand1.CommandText = src
                    ' The 900-second timeout stays set on SQLCommand1 for every later command in
                    ' this call.
                    SQLCommand1.CommandTimeout = 900
                    SQLCommand1.ExecuteNonQuery()

                    SQLCommand1.CommandText = "IF NOT object_id('tempdb..##SOrders') IS NULL DROP TABLE ##SOrders "
                    SQLCommand1.ExecuteNonQuery()

                    PCH("OLD ScanFiles fom WEB - Ok!", True)

                Catch ex_s As SqlException
                    ' An SQL error here is logged without setting _Error or returning, so the
                    ' upload loop still runs. The MySQL and general handlers below set _Error and
                    ' end the call.
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & ex_s.Number & ControlChars.NewLine & ex_s.Message & ControlChars.NewLine & ex_s.Procedure & ControlChars.NewLine
                    PCH(_ErrorText, True)
                Catch mysqlexc As MySqlException
                    _Error = True
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & "conMySQL_Reader.Open()" & vbCrLf & mysqlexc.Message & vbCrLf & mysqlexc.StackTrace & vbCrLf & mysqlexc.Source
                    PCH(_ErrorText, True)
                    Exit Sub

                Catch exc As Exception
                    _Error = True
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & "conMySQL_Reader.Open()" & vbCrLf & exc.Message & vbCrLf & exc.StackTrace & vbCrLf & exc.Source
                    PCH(_ErrorText, True)
                    Exit Sub
                End Try
            End If

            For iC = 0 To ScansDir.Length - 1

                ' After 15 minutes the remaining files are skipped, but the loop still runs to its
                ' end.
                If DateDiff(DateInterval.Minute, ScanStartTime, Now) < 15 Then

                    FileLastWriteDate = GetFileLastWriteDate(ScansDir(iC))

                    If FileLastWriteDate > CopyDate Then
                        FullFileName = ScansDir(iC)

                        ' ScansDir(iC) is overwritten with the bare file name, which UploadFile,
                        ' SetScanFileStatusWEB and the ScanFiles rows all use. FullFileName keeps
                        ' the full path for the size check.
                        ScansDir(iC) = My.Computer.FileSystem.GetName(ScansDir(iC))
                        src = ScansDir(iC).Trim

                        ' Names without a dot are skipped, and so are names containing .pdf,
                        ' matched without regard to case anywhere in the name.
                        If InStr(src, ".") > 0 AndAlso InStr(src, ".pdf", CompareMethod.Text) = 0 Then
                            src = Left(ScansDir(iC), InStr(ScansDir(iC), ".") - 1)

                            ' Only names whose part before the first dot is numeric and shorter
                            ' than ten characters qualify, so 123456789.jpg passes and
                            ' 1234567890.jpg does not.
                            If src.Length < 10 AndAlso IsNumeric(src) Then

                                ' The full name, extension included, is the key in ScanFiles, and
                                ' apostrophes are doubled for the SQL literal.
                                SQLCommand1.CommandText = "SELECT FileDate FROM ScanFiles WHERE FileName = N'" & Replace(ScansDir(iC), "'", "''") & "'"
                                ' A failed lookup appends to _ErrorText and ends the whole call,
                                ' leaving the remaining files for a later run.
                                Try
                                    tmp = SQLCommand1.ExecuteScalar
                                Catch ex_s As SqlException
                                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                    _ErrorText &= "Error! Error N " & ex_s.Number & ControlChars.NewLine & ex_s.Message & ControlChars.NewLine & ex_s.Procedure & ControlChars.NewLine
                                    Exit Sub
                                Catch exc As Exception
                                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                    _ErrorText &= "Error!" & ControlChars.NewLine & exc.Message & ControlChars.NewLine & exc.StackTrace & ControlChars.NewLine & exc.Source & ControlChars.NewLine
                                    Exit Sub
                                End Try

                                ' A missing row gives a non-date result, and the year-1 date then
                                ' differs from any write time by far more than both thresholds.
                                If IsDate(tmp) Then
                                    FileLastWriteDateOnWEB = CType(tmp, Date)
                                Else
                                    FileLastWriteDateOnWEB = CDate("1/1/1")
                                End If

                                ' Files under five days old are resent when the dates differ by
                                ' more than a second, and older files only when they differ by
                                ' more than three hours. The day difference is a whole number, so
                                ' each file falls into one branch, and a file with no row is
                                ' always sent. Example: a file written 10 days ago with a stored
                                ' date 2 hours off is left alone.
                                If Abs(DateDiff(DateInterval.Second, FileLastWriteDateOnWEB, FileLastWriteDate)) > 1 And _
                                   Abs(DateDiff(DateInterval.Day, FileLastWriteDate, Now)) < 5 OrElse _
                                    Abs(DateDiff(DateInterval.Hour, FileLastWriteDateOnWEB, FileLastWriteDate)) > 3 And _
                                    Abs(DateDiff(DateInterval.Day, FileLastWriteDate, Now)) > 4 Then

                                    Try
                                        ' UploadFile leaves _Error unchanged when the local file
                                        ' is missing, so it is cleared first to judge this file
                                        ' alone.
                                        _Error = False

                                        FileSize = CInt(GetFileSize(FullFileName))
                                        ' Files over 1,000,000 bytes are only logged, with the
                                        ' size in KB, and are still uploaded.
                                        If FileSize > 1000000 Then
                                            PCH("Upload: " & FullFileName & " big size:" & CInt(FileSize / 1024) & " KB.", True)
                                        End If

                                        UploadFile(ScansDir(iC), True)
                                        If _Error = False Then
                                            ' The web record is set to status 0 only after a
                                            ' successful upload, and the local row is written only
                                            ' after that web call succeeds.
                                            SetScanFileStatusWEB(ScansDir(iC), 0)

                                            If _Error = False Then

                                                'Update SQL
                                                SQLCommand1.CommandText = "IF EXISTS(SELECT ID FROM ScanFiles WHERE FileName = N'" & Replace(ScansDir(iC), "'", "''") & "') " & vbCrLf & _
                                                "DELETE FROM ScanFiles WHERE FileName = N'" & Replace(ScansDir(iC), "'", "''") & "' " & vbCrLf & _
                                                "INSERT INTO ScanFiles (FileName, FileDate, Status) " & _
                                                "VALUES (N'" & Replace(ScansDir(iC), "'", "''") & "', N'" & Format(FileLastWriteDate, "yyyyMMdd HH:mm:ss") & "', 2)"
                                                ' The old row is deleted and a new one inserted with
                                                ' status 2 and FileDate equal to the local write
                                                ' time, so the next run finds the dates equal and
                                                ' skips the file.
                                                SQLCommand1.ExecuteNonQuery()
                                                ' In the filling case countWEB already holds the
                                                ' number of web rows, so the final log reports both
                                                ' together. For example, 40 web rows and 3 uploads
                                                ' give 43.
                                                countWEB += 1
                                            End If

                                        End If

                                    Catch ex_s As SqlException
                                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                        _ErrorText &= "Error! Error N " & ex_s.Number & ControlChars.NewLine & ex_s.Message & ControlChars.NewLine & ex_s.Procedure & ControlChars.NewLine
                                        _ErrorText &= SQLCommand1.CommandText & ControlChars.NewLine
                                        PCH(_ErrorText, True)
                                        Exit Sub

                                    Catch exc As Exception
                                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                        _ErrorText &= "Error!" & ControlChars.NewLine & exc.Message & ControlChars.NewLine & exc.StackTrace & ControlChars.NewLine & exc.Source & ControlChars.NewLine
                                        PCH(_ErrorText, True)
                                        Exit Sub
                                    End Try
                                End If

                            End If

                        End If

                    End If
                End If

                Application.DoEvents()
            Next

        Else
            Try

                ReDim WParams(0)

                wr = GetPostCM("ScanFiles", "getListStatus0", WParams, "telravex", False)
                DT = JsonConvert.DeserializeObject(Of DataTable)(wr.JsonStr)
                ' DS is cleared so that ScanFiles0 is its only table and the lookups by name find
                ' this list.
                DS.Tables.Clear()
                DS.Tables.Add(DT)
                DS.Tables(DS.Tables.Count - 1).TableName = "ScanFiles0"

                countStatus0 = DS.Tables("ScanFiles0").Rows.Count
                Application.DoEvents()
            Catch mysqlexc As MySqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MySQL  Error!" & vbCrLf & mysqlexc.Message & vbCrLf & mysqlexc.StackTrace & vbCrLf & mysqlexc.Source
                PCH(_ErrorText, True)
                Exit Sub

            Catch oleexc As OleDbException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & oleexc.Message & vbCrLf & oleexc.StackTrace & vbCrLf & oleexc.Source
                PCH(_ErrorText, True)
                Exit Sub

            Catch exc As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & exc.Message & vbCrLf & exc.StackTrace & vbCrLf & exc.Source
                PCH(_ErrorText, True)
                Exit Sub
            End Try

            Try
                countWEB = 0

                For i = 0 To countStatus0 - 1

                    ' A termination request is consumed and ends the call at once, which skips the
                    ' closing log lines.
                    If _terminate Then
                        _terminate = False
                        _ErrorText &= "Terminate!"
                        Exit Sub
                    End If

                    ' Unlike the upload loop, this loop stops after 15 minutes and goes on to the
                    ' closing log.
                    If DateDiff(DateInterval.Minute, ScanStartTime, Now) > 15 Then
                        PCH("Time for download > 15 min.", True)
                        Exit For
                    End If

                    src = ScanImageFolder & "\" & DS.Tables("ScanFiles0").Rows(i)("FileName")

                    DownloadFile(CStr(DS.Tables("ScanFiles0").Rows(i)("FileName")), True)

                    ' Success needs the file to be present and the FTP object to report at least
                    ' one transferred file, so a copy already on disk does not count by itself.
                    If File.Exists(src) AndAlso objFTP.TransfertFileCount > 0 Then
                        If objFTP.ErrorFTP = False Then

                            SetScanFileStatusWEB(CStr(DS.Tables("ScanFiles0").Rows(i)("FileName")), 2)
                            countWEB += 1
                            FileLastWriteDate = GetFileLastWriteDate(src)
                            tmp = Replace(GetFileName(src), "'", "''")

                            ' Here the row is matched with LIKE on the escaped name, then deleted
                            ' and inserted again with status 2 and the file's write time.
                            SQLCommand1.CommandText = "IF EXISTS(SELECT ID FROM ScanFiles WHERE FileName LIKE N'" & tmp & "') " & vbCrLf & _
                                "DELETE FROM ScanFiles " & _
                                "WHERE FileName LIKE N'" & tmp & "' " & vbCrLf & _
                                "INSERT INTO ScanFiles (FileName, FileDate, Status) " & _
                                "VALUES (N'" & tmp & "', N'" & Format(FileLastWriteDate, "yyyyMMdd HH:mm:ss") & "', 2)"
                            Try
                                tmp = SQLCommand1.ExecuteScalar
                            Catch ex_s As SqlException
                                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                _ErrorText &= "Error! Error N " & ex_s.Number & ControlChars.NewLine & ex_s.Message & ControlChars.NewLine & ex_s.Procedure & ControlChars.NewLine
                                Exit Sub
                            Catch exc As Exception
                                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                                _ErrorText &= "Error!" & ControlChars.NewLine & exc.Message & ControlChars.NewLine & exc.StackTrace & ControlChars.NewLine & exc.Source & ControlChars.NewLine
                                Exit Sub
                            End Try


                        Else
                            PCH("FTP - error!", True)
                        End If

                    Else
                        ' Reached when the file is missing or nothing was transferred. The folder
                        ' check separates the case of a missing scan folder, where DownloadFile
                        ' does nothing.
                        PCH("Error! File: " & src & " is not found!", True)
                        If Directory.Exists(ScanImageFolder) = False Then
                            PCH("Error! Directory: " & ScanImageFolder & " is not found!", True)
                        End If
                    End If

                    Application.DoEvents()
                Next

            Catch mysqlexc As MySqlException
                _Error = True
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & "conMySQL_Reader.Open()" & vbCrLf & mysqlexc.Message & vbCrLf & mysqlexc.StackTrace & vbCrLf & mysqlexc.Source
                PCH(_ErrorText, True)
                Exit Sub

            Catch oleexc As OleDbException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & oleexc.Message & vbCrLf & oleexc.StackTrace & vbCrLf & oleexc.Source
                PCH(_ErrorText, True)
                Exit Sub

            Catch exc As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & exc.Message & vbCrLf & exc.StackTrace & vbCrLf & exc.Source
                PCH(_ErrorText, True)
                Exit Sub
            End Try
        End If

        ' Logged in both modes, unless one of the paths above returned early.
        PCH("Add/Update files:" & countWEB, True)
        PCH("__________________________________", True)
        Application.DoEvents()
    End Sub

End Class
End Namespace
