#Region "Imports"

Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Data.Odbc
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports BRIVABEX.MailTools
Imports BRIVABEX.FtpWebProxy
Imports C1.C1Zip
Imports System.IO
Imports Newtonsoft.Json

#End Region

Namespace DataImport
    Partial Public Class DatabaseImporter
        ''' <summary>
        ''' Runs one import pass between the remote procedures and the local TblBlanks table on SQL
        ''' Server. It reads the local highest Id, fetches newer rows and inserts the ones that are
        ''' missing with their remote Id. It then walks recent local rows that have Status 0 and no
        ''' Codes, and replaces each with its remote copy. Next it sends a synchronization status
        ''' for each inserted Id, and finishes with LoadFiles, optional cleanup, CheckRedTable,
        ''' MaxID and a last-run parameter. Only an initialization failure throws; every other
        ''' failure appends timestamped text to _ErrorText and returns early, so callers must read
        ''' _ErrorText to learn whether the pass completed.
        ''' </summary>
        Public Sub StartImport()
            ' _ErrorText is cleared so it holds only this pass's messages; every later failure
            ' appends to it rather than replacing it, and the text is shown near the end of the
            ' method.
            _ErrorText = ""
            ' This is the only path that throws; the timestamped message is stored in _ErrorText
            ' first, so it is kept even though the exception leaves the method.
            If Not _Initialize Then
                _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss") & " "
                _ErrorText += "Initialization failed!"
                Throw New Exception("Initialization failed!")
            End If
            ' LastOrderID drives the second phase: it starts at 1 and becomes the next candidate
            ' Id on each pass, and the loop ends when no larger candidate is found (0).
            Dim LastOrderID As Integer

            ' i is reused three times: first to hold the local maximum Id, then as the row index
            ' of the first phase, and finally as the index into LoadRecID for the status updates.
            Dim i As Long
            Dim RecCount As Long
            Dim RecCount1 As Long
            Dim localMaxID As Object

            Dim PercentImportCurrent As Single
            Dim PercentImportLast As Single

            ' LoadRecID starts with a single slot at index 0 that never holds a loaded Id; real
            ' Ids are appended from index 1 on, which is why the status loop further down starts
            ' at 1.
            Dim LoadRecID(0) As Integer

            'Начало
#Region "Start"
            ' A connection is opened only if it is missing or not open; _Error is cleared first so
            ' that, after ConnectMSSQL, the flag reflects only this attempt, and a failure ends
            ' the pass without touching _ErrorText.
            If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL(False)

                If _Error Then Return
            End If

            ' Application.DoEvents lets the window process pending messages during this long
            ' synchronous pass; the same call recurs after most steps and inside both loops.
            PCH("Load records!", True, False, "")
            Application.DoEvents()
            ShowLog()
            Try
                ' The first run of the process (StartCount = 1) marks older rows and records
                ' whether the Orders table holds any rows; later runs skip both queries.
                If ModuleMain.StartCount = 1 Then
                    ' The comparison is a string compare of Sent against FirstDownloadDate. Rows
                    ' whose FileDownloadStatus is still below 2 and that were sent before that
                    ' date are set to 3, so they are not handled as pending downloads.
                    SQLCommand1.CommandText = "UPDATE TblBlanks SET FileDownloadStatus = 3 WHERE  FileDownloadStatus < 2 AND Sent < '" & ModuleMain.FirstDownloadDate & "'"
                    SQLCommand1.ExecuteNonQuery()

                    SQLCommand1.CommandText = "SELECT COUNT(OrderID) FROM Orders"
                    ' CountRecordsTableOrders becomes 1 when Orders has at least one OrderID and 0
                    ' when it is empty.
                    ModuleMain.CountRecordsTableOrders = IIf(SQLCommand1.ExecuteScalar() > 0, 1, 0)
                End If

                ' The 900-second timeout stays set on SQLCommand1, so it also applies to every
                ' later command this method runs through it.
                SQLCommand1.CommandTimeout = 900
                ' With _StartNumberDP above zero, only Ids below it count. For example, 5000 gives
                ' "WHERE [ID] < 5000", so Ids from 5000 up are ignored when finding the local
                ' maximum; with 0 the whole table is used.
                SQLCommand1.CommandText = "SELECT MAX([Id]) FROM TblBlanks " & IIf(_StartNumberDP > 0, "WHERE [ID] < " & _StartNumberDP, "")

                ' On an empty table (or no Id below _StartNumberDP), MAX returns NULL, which
                ' arrives as DBNull and is mapped to 0 by the IsNumeric check below.
                localMaxID = SQLCommand1.ExecuteScalar()

            Catch ex As SqlClient.SqlException
                _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText += "MS SQL Error! Error N " & ex.Number & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.Procedure
                ' The SQL Server connection is closed on failure, so the open check at the top
                ' reconnects on the next call.
                conCopyM_Exec.Close()

                Return

            Catch ex As Exception
                _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText += "MS SQL Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source
                conCopyM_Exec.Close()

                Return
            End Try

            ' A DBNull or other non-numeric result counts as 0, so an empty local table asks the
            ' remote side for every row above Id 0.
            If IsNumeric(localMaxID) Then
                i = CLng(localMaxID)
            Else
                i = 0
            End If
            ' _localMaxID is both the lower bound sent to the remote procedure and the base of the
            ' progress percentage; LastID starts there and then follows the last inserted Id.
            _localMaxID = CInt(i)
            LastID = CInt(i)

            PCH("LocalMaxID = " & _localMaxID & " / StartNumberDP = " & _StartNumberDP, True, False, "")

            ' The counters and percentages are reset so progress is measured only over this pass.
            _CountLoadRecords = 0
            PercentImportCurrent = 0
            PercentImportLast = 0

            ' The MySQL connection is checked and opened the same way as the SQL Server one; if
            ' ConnectMySQL sets _Error, the pass ends before any remote data is requested.
            If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                _Error = False
                ConnectMySQL(False)

                If _Error Then Return
            End If

            Try
                Try
                    ' ReDim WParams(4) creates five slots (0 to 4), of which only 0 to 3 are
                    ' filled below.
                    ReDim ModuleMain.WParams(4)
                    ModuleMain.WParams(0).ParamName = "localMaxID"
                    ModuleMain.WParams(0).ParamValue = _localMaxID
                    ModuleMain.WParams(1).ParamName = "FirstDownloadDate"
                    ' FirstDownloadDate is read as eight characters in yyyyMMdd order and rebuilt
                    ' as a quoted "yyyy-MM-dd" string. For example, the characters yyyyMMdd become
                    ' "yyyy-MM-dd" including the double quotes, which are part of the parameter
                    ' value.
                    ModuleMain.WParams(1).ParamValue = """" + Left(ModuleMain.FirstDownloadDate, 4) + "-" + Mid(ModuleMain.FirstDownloadDate, 5, 2) + "-" + Right(ModuleMain.FirstDownloadDate, 2) + """"

                    ModuleMain.WParams(2).ParamName = "Branch"
                    ModuleMain.WParams(2).ParamValue = ModuleMain.Branch

                    ModuleMain.WParams(3).ParamName = "IsCenter"
                    ' The Boolean IsCenter is passed as 1 or 0.
                    ModuleMain.WParams(3).ParamValue = IIf(ModuleMain.IsCenter, 1, 0)

                    ' getNewFromTblBlanks is called with the local maximum Id, the date, the
                    ' branch and the center flag; its result comes back as a JSON string in
                    ' JsonStr.
                    wr = GetPostCM("Procedure", "getNewFromTblBlanks", ModuleMain.WParams, "telravex", False)
                    ' Any return code other than 200 ends the pass with a message but without
                    ' adding to _ErrorText.
                    If wr.ReturnCode <> 200 Then
                        PCH("Error getNewFromTblBlanks!", True, False, "")
                        Return
                    End If

                    ' Newtonsoft's DataTable converter builds a table from the JSON. It then
                    ' becomes the only table in the set, named TblBlanks. Everything below reads
                    ' the columns by position (0 to 39), so the column order of the procedure's
                    ' result decides which value lands in which local column.
                    DT = JsonConvert.DeserializeObject(Of DataTable)(wr.JsonStr)
                    DS.Tables.Clear()
                    DS.Tables.Add(DT)
                    DS.Tables(DS.Tables.Count - 1).TableName = "TblBlanks"

                    ' With zero rows, the loop below does not run and the pass goes on to the
                    ' final progress event and the second phase.
                    RecCount = DS.Tables("TblBlanks").Rows.Count

                Catch ex As MySqlException
                    _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText += "MySQL Error(01)!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                    Return
                Catch ex As OleDbException
                    _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText += "MySQL Error(02)!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                    Return

                Catch ex As Exception
                    _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText += "Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                    Return
                End Try

                Application.DoEvents()

                RecCount1 = 0
                ' Rows are handled in the order the procedure returned them, and each one is
                ' inserted with its own statement.
                For i = 0 To RecCount - 1

                    ' The stop flag is checked before each row and reset so the next pass is not
                    ' stopped too. MaxID runs before leaving. Rows inserted so far stay in the
                    ' table, but the status loop further down is never reached for them in this
                    ' pass.
                    If _terminate = True Then
                        _terminate = False

                        MaxID()

                        _ErrorText += "Terminate!"
                        Return

                    End If

                    ' Column 0 (the Id) must be numeric and greater than zero; other rows are
                    ' skipped without being counted or added to LoadRecID.
                    If IsNumeric(DS.Tables("TblBlanks").Rows(i).Item(0)) Then
                        If DS.Tables("TblBlanks").Rows(i).Item(0) > 0 Then
                            Try
                                PCH("Load ID = " & DS.Tables("TblBlanks").Rows(i).Item(0), True, False, "")

                                ' IF NOT EXISTS leaves an Id that already exists locally
                                ' untouched, so running the same rows twice inserts nothing new.
                                ' IDENTITY_INSERT is switched on so the row keeps the remote Id
                                ' instead of receiving a new identity value.
                                SQLCommand1.CommandText = "IF NOT EXISTS (SELECT [ID] FROM TblBlanks WHERE ID=" & CInt(DS.Tables("TblBlanks").Rows(i).Item(0)) & ") " & _
                                                     "BEGIN " & _
                                                     " SET IDENTITY_INSERT TblBlanks ON " & _
                                                     " INSERT INTO TblBlanks " & _
                                                     "(Id, BranchId, Address, Owner, Telephone, " & _
                                                     "Client, Project, Email, Payment, PaymentAddr, PaymentPhone, FileInfo, DocInfo, " & _
                                                     "RequestType, PaperType, PaperComment, Thickness, ColourNumber, PenInfo, SendTo, " & _
                                                     "Status, Sent, IsCancelled, CancelReason, ConfirmDate, DstDelCompany, DstDelName, " & _
                                                     "DstDelPhone, DstDelAddress, DstDelCity, DstDelComments, SrcDelCompany, SrcDelName, " & _
                                                     "SrcDelPhone, SrcDelWtg, SrcDelAddress, SrcDelCity, SrcDelComments, FileDownloadStatus, " & _
                                                     "AlternateID, IsAlternate) "

                                ' Text values pass through ConvertHebToUni, then single quotes are
                                ' doubled and the result is wrapped in an N'...' literal. For
                                ' example, O'Neil becomes N'O''Neil'. Result columns 0 to 37 map
                                ' in order onto the listed insert columns.
                                SQLCommand1.CommandText = SQLCommand1.CommandText & _
                                                          "VALUES(" & _
                                                                    CInt(DS.Tables("TblBlanks").Rows(i).Item(0)) & ", " & _
                                                                    CInt(DS.Tables("TblBlanks").Rows(i).Item(1)) & ", N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(2)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(3)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(4)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(5)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(6)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(7)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(8)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(9)), "'", "''") & "', N'"

                                SQLCommand1.CommandText = SQLCommand1.CommandText & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(10)), "'", "''") & "', N'"
                                SQLCommand1.CommandText = SQLCommand1.CommandText & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(11)), "'", "''") & "', N'"
                                SQLCommand1.CommandText = SQLCommand1.CommandText & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(12)), "'", "''") & "', "
                                ' RequestType and PaperType (columns 13 and 14) are written as the
                                ' absolute value of their integer, so -1 becomes 1.
                                SQLCommand1.CommandText = SQLCommand1.CommandText & Math.Abs(CInt(DS.Tables("TblBlanks").Rows(i).Item(13))) & ", "
                                SQLCommand1.CommandText = SQLCommand1.CommandText & Math.Abs(CInt(DS.Tables("TblBlanks").Rows(i).Item(14))) & ", N'"
                                SQLCommand1.CommandText = SQLCommand1.CommandText & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(15)), "'", "''") & "', "

                                ' A DBNull in column 16 becomes the SQL keyword NULL instead of a
                                ' quoted empty string.
                                If IsDBNull(DS.Tables("TblBlanks").Rows(i).Item(16)) Then
                                    SQLCommand1.CommandText = SQLCommand1.CommandText & "NULL, "
                                Else
                                    SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(16)), "'", "''") & "', "
                                End If


                                ' Column 17 is quoted without the N prefix here, unlike the
                                ' matching step of the update phase.
                                If IsDBNull(DS.Tables("TblBlanks").Rows(i).Item(17)) Then
                                    SQLCommand1.CommandText = SQLCommand1.CommandText & "NULL, N'"
                                Else
                                    SQLCommand1.CommandText = SQLCommand1.CommandText & "'" & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(17)), "'", "''") & "', N'"
                                End If

                                ' Status (column 20) is written as an absolute integer; its raw
                                ' value also decides, just below, how Sent is written.
                                SQLCommand1.CommandText = SQLCommand1.CommandText & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(18)), "'", "''") & "', N'" & _
                                                                                 Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(19)), "'", "''") & "', " & _
                                                                                 Math.Abs(CInt(DS.Tables("TblBlanks").Rows(i).Item(20))) & ", "

                                ' When Status is 1, the remote Sent value (column 21) is kept,
                                ' with an all-zero date replaced by a fixed value. For any other
                                ' Status, Sent becomes the local current time in "yyyyMMdd
                                ' HH:mm:ss" form.
                                If DS.Tables("TblBlanks").Rows(i).Item(20) = 1 Then
                                    SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Replace(Replace(DS.Tables("TblBlanks").Rows(i).Item(21), "00000000", "19500101"), "'", "''") & "', "
                                Else
                                    SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Format(Now(), "yyyyMMdd HH:mm:ss") & "', "
                                End If

                                SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(22)), "'", "''") & "', N'" & _
                                                                                        Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(23)), "'", "''") & "', "

                                ' ConfirmDate (column 24) becomes NULL when it is DBNull or
                                ' contains the all-zero date. Otherwise it is quoted as is,
                                ' without ConvertHebToUni.
                                If IsDBNull(DS.Tables("TblBlanks").Rows(i).Item(24)) Then
                                    SQLCommand1.CommandText = SQLCommand1.CommandText & "NULL, N'"
                                Else
                                    SQLCommand1.CommandText = SQLCommand1.CommandText & IIf(InStr(DS.Tables("TblBlanks").Rows(i).Item(24), "00000000") > 0, "NULL, N'", "'" & Replace(DS.Tables("TblBlanks").Rows(i).Item(24), "'", "''") & "', N'")
                                End If
                                ' After column 37, a literal 0 is inserted for FileDownloadStatus,
                                ' so every imported row starts with status 0; columns 38 and 39
                                ' fill AlternateID and IsAlternate.
                                SQLCommand1.CommandText = SQLCommand1.CommandText & Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(25)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(26)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(27)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(28)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(29)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(30)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(31)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(32)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(33)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(34)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(35)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(36)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(37)), "'", "''") & "', 0, N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("TblBlanks").Rows(i).Item(38)), "'", "''") & "', " & _
                                                                                    CInt(DS.Tables("TblBlanks").Rows(i).Item(39)) & ") " & _
                                                                                    "SET IDENTITY_INSERT TblBlanks OFF " & _
                                                                                "END "

                                ' A failure here ends the pass, and the rows inserted before it
                                ' stay in place.
                                SQLCommand1.ExecuteNonQuery()
                            Catch ex As SqlException
                                _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                                _ErrorText += "MS SQL Error! Error N " & ex.Number & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.Procedure

                                Return

                            Catch ex As Exception
                                _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                                _ErrorText += "MS SQL Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                                Return
                            End Try
                            Application.DoEvents()

                            ' ReDim Preserve grows the array by one and keeps the earlier Ids.
                            ' After three rows, UBound is 3 and the Ids sit at indexes 1 to 3.
                            ReDim Preserve LoadRecID(UBound(LoadRecID) + 1)
                            ' The Id is recorded even when IF NOT EXISTS skipped the insert, so
                            ' rows already present locally also get their synchronization status
                            ' set later.
                            LoadRecID(UBound(LoadRecID)) = DS.Tables("TblBlanks").Rows(i).Item(0)
                            LastID = LoadRecID(UBound(LoadRecID))

                            ' _Error may have been set by an earlier call in this pass; in that
                            ' case the accumulated _ErrorText is passed to PCH with each counted
                            ' row.
                            If _Error Then PCH(_ErrorText, True, False, "")

                            RecCount1 = RecCount1 + 1
                            _CountLoadRecords = RecCount1
                            ' Progress is the count of rows loaded so far divided by the Id span
                            ' between _remoteMaxID and the local maximum. For example, 50 rows
                            ' with a remote maximum of 1200 and a local maximum of 1000 give 50 /
                            ' 200 = 0.25.
                            PercentImportCurrent = _CountLoadRecords / (_remoteMaxID - _localMaxID)
                            ' The event fires only when progress has grown by more than 0.01 since
                            ' the last event, which limits it to roughly one event per percentage
                            ' point.
                            If PercentImportCurrent - PercentImportLast > 0.01 Then
                                PercentImportLast = PercentImportCurrent
                                RaiseEvent PercentImport(PercentImportLast)
                            End If

                        End If
                    End If


                    Application.DoEvents()
                Next

                ' After the loop, one last event always reports the final ratio, even when it
                ' moved less than the threshold or no rows were loaded.
                PercentImportCurrent = _CountLoadRecords / (_remoteMaxID - _localMaxID)
                RaiseEvent PercentImport(PercentImportCurrent)

                PCH("Load " & _CountLoadRecords & " records!", True, False, "")

                If _CountLoadRecords > 0 Then
                    ' The count of new rows is appended to NotifyMessage, after a line break when
                    ' it already has text; with no rows loaded it stays unchanged.
                    NotifyMessage = IIf(NotifyMessage.Length > 0, NotifyMessage & vbNewLine, "") & " הזמנות חדשות " & _CountLoadRecords
                End If


                Application.DoEvents()
                ShowLog()

#End Region

                'Проверка на обновление записей
                PCH("Check record Status = 0", True, False, "")
                Application.DoEvents()

                ' Second phase: each recent local row with Status 0, no Codes and not cancelled is
                ' replaced by the remote copy of the same Id.
                RecCount1 = 0

                ' Starting at 1 lets the loop run at least once and makes the first query look for
                ' Ids above 1.
                LastOrderID = 1
                While LastOrderID > 0

                    ' Each query returns the smallest qualifying Id above the previous one, so
                    ' candidates are visited once each in ascending order. The cutoff is the date
                    ' 24 hours ago in yyyyMMdd form without a time, so Sent is compared against
                    ' the start of that day.
                    SQLCommand1.CommandText = "SELECT MIN([Id]) FROM TblBlanks WHERE Codes is null AND " & _
                                                  "Status = 0 AND IsCancelled = 0 AND Sent > '" & Format(DateAdd(DateInterval.Hour, -24, Now), "yyyyMMdd") & "' AND Id > " & LastOrderID
                    Try
                        ' When no candidate is left, MIN returns NULL, LastOrderID becomes 0
                        ' below, and the While condition ends the loop.
                        localMaxID = SQLCommand1.ExecuteScalar()
                    Catch ex As SqlException
                        _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "MS SQL Error! Error N " & ex.Number & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.Procedure
                        conCopyM_Exec.Close()

                        Return

                    Catch ex As Exception
                        _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "MS SQL Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source
                        conCopyM_Exec.Close()

                        Return
                    End Try


                    If IsNumeric(localMaxID) Then
                        LastOrderID = CLng(localMaxID)
                    Else
                        LastOrderID = 0
                    End If

                    ' FirstOrderID is set only while it is still 0, so it keeps the first
                    ' candidate found in the process and is not moved by later passes.
                    ModuleMain.FirstOrderID = IIf(ModuleMain.FirstOrderID = 0, LastOrderID, ModuleMain.FirstOrderID)

                    If LastOrderID > 0 Then

                        PCH("Orders: " & LastOrderID & "  Codes is null AND Status = 0 AND IsCancelled = 0", True, False, "")

                        Try
                            ReDim ModuleMain.WParams(1)
                            ModuleMain.WParams(0).ParamName = "OrderID"
                            ModuleMain.WParams(0).ParamValue = LastOrderID

                            ' getOrderFromTblBlanks is called with just the candidate Id to fetch
                            ' the current remote copy of that one row.
                            wr = GetPostCM("Procedure", "getOrderFromTblBlanks", ModuleMain.WParams, "telravex", False)
                            If wr.ReturnCode <> 200 Then
                                PCH("Error WebSrvice getOrderFromTblBlanks!", True, False, "")
                                ' LastOrderID has already moved to this candidate, so continuing
                                ' skips it and the next query looks for a larger Id.
                                Continue While
                            End If

                            ' Like with a pattern that has no wildcards matches only the exact
                            ' text "true"; such a reply means no row to update, and the candidate
                            ' is skipped.
                            If wr.JsonStr Like "true" Then Continue While

                            DT = JsonConvert.DeserializeObject(Of DataTable)(wr.JsonStr)
                            DS.Tables.Clear()
                            DS.Tables.Add(DT)
                            DS.Tables(DS.Tables.Count - 1).TableName = "Orders"

                            ' RecCount1 now holds the number of returned rows; only row 0 is used,
                            ' and a count of zero skips the replacement.
                            RecCount1 = DS.Tables("Orders").Rows.Count

                        Catch ex As MySqlException
                            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                            _ErrorText += "MySQLError!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                            PCH(_ErrorText, True, False, "")

                            Return
                        Catch ex As OleDbException
                            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                            _ErrorText += "MySQL Error(03)!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                            PCH(_ErrorText, True, False, "")

                            Return

                        Catch ex As Exception
                            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                            _ErrorText += "Error(00)!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                            PCH(_ErrorText, True, False, "")

                            Return
                        End Try


                        ' Only the first returned row is applied, so i is fixed at 0 for the whole
                        ' statement.
                        If RecCount1 > 0 Then
                            i = 0

                            ' The delete and the insert run in one transaction, which any error rolls back
                            ' whole, so a failed insert leaves the old row in place.
                            SQLCommand1.CommandText = "SET XACT_ABORT ON BEGIN TRANSACTION " & _
                                                         "IF EXISTS (SELECT [ID] FROM TblBlanks WHERE ID=" & CInt(DS.Tables("Orders").Rows(i).Item(0)) & ") " & _
                                                         "DELETE FROM TblBlanks WHERE ID = " & CInt(DS.Tables("Orders").Rows(i).Item(0)) & " " & _
                                                         "SET IDENTITY_INSERT TblBlanks ON  " & _
                                                         "INSERT INTO TblBlanks " & _
                                                         "(Id, BranchId, Address, Owner, Telephone, " & _
                                                         "Client, Project, Email, Payment, PaymentAddr, PaymentPhone, FileInfo, DocInfo, " & _
                                                         "RequestType, PaperType, PaperComment, Thickness, ColourNumber, PenInfo, SendTo, " & _
                                                         "Status, Sent, IsCancelled, CancelReason, ConfirmDate, DstDelCompany, DstDelName, " & _
                                                         "DstDelPhone, DstDelAddress, DstDelCity, DstDelComments, SrcDelCompany, SrcDelName, " & _
                                                         "SrcDelPhone, SrcDelWtg, SrcDelAddress, SrcDelCity, SrcDelComments, FileDownloadStatus, " & _
                                                         "AlternateID, IsAlternate) " & _
                                                         "VALUES(" & _
                                                                    CInt(DS.Tables("Orders").Rows(i).Item(0)) & ", " & _
                                                                    CInt(DS.Tables("Orders").Rows(i).Item(1)) & ", N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(2)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(3)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(4)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(5)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(6)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(7)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(8)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(9)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(10)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(11)), "'", "''") & "', N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(12)), "'", "''") & "', " & _
                                                                    Math.Abs(CInt(DS.Tables("Orders").Rows(i).Item(13))) & ", " & _
                                                                    Math.Abs(CInt(DS.Tables("Orders").Rows(i).Item(14))) & ", N'" & _
                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(15)), "'", "''") & "', "

                            ' The value rules match the insert phase: NULL for DBNull in column
                            ' 16, absolute values for columns 13, 14 and 20, and the same Sent and
                            ' ConfirmDate handling.
                            If IsDBNull(DS.Tables("Orders").Rows(i).Item(16)) Then
                                SQLCommand1.CommandText = SQLCommand1.CommandText & "NULL, "
                            Else
                                SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(16)), "'", "''") & "', "
                            End If

                            ' Here column 17 is written as an N'...' Unicode literal.
                            If IsDBNull(DS.Tables("Orders").Rows(i).Item(17)) Then
                                SQLCommand1.CommandText = SQLCommand1.CommandText & "NULL, N'"
                            Else
                                SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(17)), "'", "''") & "', N'"
                            End If

                            SQLCommand1.CommandText = SQLCommand1.CommandText & Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(18)), "'", "''") & "', N'" & _
                                                                             Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(19)), "'", "''") & "', " & _
                                                                             Math.Abs(CInt(DS.Tables("Orders").Rows(i).Item(20))) & ", "

                            If DS.Tables("Orders").Rows(i).Item(20) = 1 Then

                                ' As in the insert phase, Status 1 keeps the remote Sent with the
                                ' all-zero date replaced, and any other Status uses the local
                                ' current time.
                                SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Replace(Replace(DS.Tables("Orders").Rows(i).Item(21), "00000000", "19500101"), "'", "''") & "', "
                            Else

                                SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Format(Now(), "yyyyMMdd HH:mm:ss") & "', "
                            End If

                            SQLCommand1.CommandText = SQLCommand1.CommandText & " N'" & Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(22)), "'", "''") & "', N'" & _
                                                                                    Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(23)), "'", "''") & "', "

                            If IsDBNull(DS.Tables("Orders").Rows(i).Item(24)) Then
                                SQLCommand1.CommandText = SQLCommand1.CommandText & "NULL, N'"
                            Else
                                SQLCommand1.CommandText = SQLCommand1.CommandText & IIf(InStr(DS.Tables("Orders").Rows(i).Item(24), "00000000") > 0, "NULL, N'", "'" & Replace(DS.Tables("Orders").Rows(i).Item(24), "'", "''") & "', N'")
                            End If

                            SQLCommand1.CommandText = SQLCommand1.CommandText & Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(25)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(26)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(27)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(28)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(29)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(30)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(31)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(32)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(33)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(34)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(35)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(36)), "'", "''") & "', N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(37)), "'", "''") & "', 0, N'" & _
                                                                                Replace(ConvertHebToUni(DS.Tables("Orders").Rows(i).Item(38)), "'", "''") & "', " & _
                                                                                CInt(DS.Tables("Orders").Rows(i).Item(39)) & ") " & _
                                                                            "SET IDENTITY_INSERT TblBlanks OFF COMMIT TRANSACTION SET XACT_ABORT OFF "

                            Try
                                ' The whole delete-and-insert statement runs as one batch; a
                                ' failure ends the pass, and candidates that were already updated
                                ' stay updated.
                                SQLCommand1.ExecuteNonQuery()
                                Application.DoEvents()
                                PCH("Orders: " & LastOrderID & "  updated!", True, False, "")
                            Catch ex As SqlException
                                _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                                _ErrorText += "MS SQL Error! Error N " & ex.Number & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.Procedure

                                Return

                            Catch ex As Exception
                                _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                                _ErrorText += "MS SQL Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                                Return
                            End Try

                            ' As in the insert loop, accumulated error text is passed to PCH
                            ' whenever _Error is set.
                            If _Error Then PCH(_ErrorText, True, False, "")

                            ' _CountLoadRecords is overwritten from RecCount1, so the "Updated"
                            ' message reports the last candidate's row count plus one, not a
                            ' running total over all candidates.
                            RecCount1 = RecCount1 + 1
                            _CountLoadRecords = RecCount1


                        End If
                    End If

                    Application.DoEvents()
                End While
                PCH("Updated " & _CountLoadRecords & " records!", True, False, "")

                Application.DoEvents()
                ShowLog()

                ' Index 0 holds no Id, so the walk over LoadRecID starts at 1; when no row was
                ' loaded, UBound is 0 and the loop body never runs.
                i = 1
                While i <= UBound(LoadRecID)
                    Try
                        ' Each loaded Id is sent status 1 in turn; a failure stops the loop, and
                        ' the later Ids are left without a status update in this pass.
                        SetSynchronizationStatusWEB(LoadRecID(i), 1, True)
                        Application.DoEvents()
                    Catch ex As SqlException
                        _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "Error! " & "Error N " & ex.Number & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.Procedure
                        Return

                    Catch ex As Exception
                        _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                        Return
                    End Try
                    i = i + 1
                End While

                ' LoadFiles runs only after the insert, update and status steps all finished
                ' without an early return.
                LoadFiles()

                ShowLog()

                ' Any text left in _ErrorText by the steps above is passed to PCH once here.
                If _ErrorText <> "" Then PCH(_ErrorText, True, False, "")

                ' The cleanup runs only when more than 60 minutes have passed since StartTime and
                ' there have been more than 10 runs; And evaluates both conditions.
                If DateDiff(DateInterval.Minute, ModuleMain.StartTime, Now()) > 60 And ModuleMain.StartCount > 10 Then
                    ' Rows sent more than 180 minutes ago whose FileDownloadStatus is below 2 or
                    ' above 3 are set to 3; rows already at 2 or 3 are left alone.
                    SQLCommand1.CommandText = "UPDATE  TblBlanks SET FileDownloadStatus = 3 WHERE  DATEDIFF(n, Sent, getdate())  > 180 AND (FileDownloadStatus < 2 OR FileDownloadStatus > 3)"
                    Try
                        SQLCommand1.ExecuteNonQuery()
                    Catch ex As SqlException
                        _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "Error! Error N " & ex.Number & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.Procedure
                        conCopyM_Exec.Close()

                        Return

                    Catch ex As Exception
                        _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source
                        conCopyM_Exec.Close()

                        Return
                    End Try
                End If

                Try

                    ' CheckRedTable runs on every completed pass; its SQL or general errors are
                    ' recorded and end the pass before MaxID.
                    CheckRedTable()
                Catch ex As SqlException
                    _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText += "MS SQL Error! Error N " & ex.Number & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.Procedure

                    Return

                Catch ex As Exception
                    _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText += "MS SQL Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source

                    Return
                End Try

                ' _Error is cleared so the check after MaxID sees only that call. On failure,
                ' ConnectMySQL(True) reconnects and MaxID is tried once more, with no further
                ' retry.
                _Error = False

                MaxID()

                If _Error Then
                    ConnectMySQL(True)
                    MaxID()
                End If

                ' The parameter name gets the branch as three digits when Branch is above zero.
                ' For example, Branch 7 gives "LastSynchro007", and Branch 0 gives plain
                ' "LastSynchro"; the value is the current time as "yyyy-MM-dd HH:mm:ss".
                SetParamWEB("LastSynchro" & IIf(ModuleMain.Branch > 0, Format(ModuleMain.Branch, "000"), ""), Format(Now(), "yyyy-MM-dd HH:mm:ss"), "Last Synchronization")

                Application.DoEvents()

            Catch ex As MySqlException
                ' The MySQL, OLE DB and general handlers close conMySQL and reset MySQLCommand1 to
                ' plain text with no parameters, so the next pass reconnects at the open check and
                ' starts with a clean command. The SQL Server handler only records the message. No
                ' handler rethrows.
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "MySQL(1) Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source
                conMySQL.Close()
                MySQLCommand1.CommandType = CommandType.Text
                MySQLCommand1.Parameters.Clear()

            Catch ex As SqlException
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "MS SQL Error! Error N " & ex.Number & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.Procedure

            Catch ex As OleDbException
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "MySQL(2) Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source
                conMySQL.Close()
                MySQLCommand1.CommandType = CommandType.Text
                MySQLCommand1.Parameters.Clear()

            Catch ex As Exception
                _ErrorText += Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error!" & ControlChars.NewLine + ex.Message & ControlChars.NewLine + ex.StackTrace & ControlChars.NewLine + ex.Source
                conMySQL.Close()
                MySQLCommand1.CommandType = CommandType.Text
                MySQLCommand1.Parameters.Clear()

            End Try

        End Sub
    End Class
End Namespace
