' Keeps confirmation data in step between the local MS SQL database and a remote MySQL database,
' pings a remote update URL, records approved documents as confirmations, and stores the SQL
' Server version. The methods share the class connections conCopyM_Exec and conMySQL, the command
' SQLCommand1, the _Error flag and the _ErrorText buffer. Each connection check clears _Error,
' calls ConnectMSSQL or ConnectMySQL, and then reads _Error to decide whether to stop. Failures
' are added to _ErrorText and logged through PCH rather than rethrown, so callers have to inspect
' those members to learn that a step failed.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports BRIVABEX.MailTools
Imports System.Net
Imports System.IO
Imports BRIVABEX.FtpWebProxy

Namespace DataImport

Partial Public Class DatabaseImporter


    ''' <summary>
    ''' Finds TblBlanks rows in MS SQL that were modified or confirmed after the stored checkpoint
    ''' and sent within the last month. It loads ID and ConfirmDate from the remote MySQL TblBlanks,
    ''' starting at the lowest such ID, and calls SetConfirmDateWEB with the MS SQL value for
    ''' matched rows. The checkpoint advances only when the whole comparison finishes.
    ''' </summary>
    Public Sub CheckConfirmDate()
        Dim SQLCommand2 As New MySqlCommand
        Dim conMySqlWeb As New MySqlConnection
        Dim adapter2 As MySqlDataAdapter
        Dim Affected As Integer
        Dim readerSQL As SqlDataReader
        Dim FirstID As Integer
        Dim MyCurDate As DateTime
        Dim LastUpdateDateTime As DateTime
        Dim OrderID As Integer
        Dim ConfirmDateWEB As Object
        Dim ConfirmDateMSSQL As Object

        Dim ds As New DataSetWeb
        Dim SQLCommand11 As New SqlCommand


        ' _Error is cleared before connecting so that the check after ConnectMSSQL reflects only
        ' this attempt; a failure jumps to ExitErr and leaves the checkpoint unchanged.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(True)

            If _Error = True Then

                GoTo ExitErr
            End If
        End If
        If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
            _Error = False
            ConnectMySQL(True)

            If _Error = True Then
                GoTo ExitErr
            End If
        End If

        Try
            PCH("Check ConfirmDate", True, False, "")
            ' The new checkpoint is taken before scanning, from the server clock minus 15 minutes,
            ' so the next run overlaps this one (server time 10:00 stores 09:45). If the server
            ' query fails, GetSQLServerTime returns the local Now passed in.
            MyCurDate = DateAdd(DateInterval.Minute, -15, GetSQLServerTime(Now))
            ' Reads the stored checkpoint. The default is seven days ago, used both as the
            ' parameter default and as the fallback when parsing fails.
            LastUpdateDateTime = GetDateTimeFromString(GetParamSQL("LastCheckConfirmDate", Format(DateAdd(DateInterval.Day, -7, Now), "yyyy-MM-dd HH:mm:ss"), False, ""), DateAdd(DateInterval.Day, -7, Now))

            PCH("Last ConfirmDate: " & Format(LastUpdateDateTime, "dd/MM/yyyy HH:mm:ss"), True, False, "")
        Catch ex As Exception
            ' Only logged; the method continues with whatever values were assigned before the
            ' exception.
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! " & "LastCheckConfirmDate" & vbCrLf & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
        End Try


        Try
            ' Uses the same filter as the reader query further down, so FirstID is the smallest ID
            ' that will be compared. An empty match gives -1 through ISNULL, and DpEnabled adds
            ' the DigitalPrint = 0 condition.
            SQLCommand1.CommandText = "SELECT ISNULL(MIN(ID), -1) FROM TblBlanks WHERE (ModifDate > '" & Format(LastUpdateDateTime, "yyyyMMdd HH:mm:ss") & "' OR ConfirmDate > '" & Format(LastUpdateDateTime, "yyyyMMdd HH:mm:ss") & "') AND Sent > '" & Format(DateAdd(DateInterval.Month, -1, Now), "yyyyMMdd HH:mm:ss") & "' " & IIf(DpEnabled, " AND DigitalPrint = 0 ", "")

            FirstID = SQLCommand1.ExecuteScalar()
            ' Nothing to compare, so the method exits without writing the checkpoint and the next
            ' run scans the same window.
            If FirstID = -1 Then
                PCH("FirstOrderID: " & FirstID & " (Not found ConfirmDate)", True, False, "")
                Exit Sub
            Else
                PCH("FirstOrderID: " & FirstID, True, False, "")
            End If

        Catch ex As SqlException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! " & "Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
            Exit Sub
        Catch ex As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        End Try

        adapter2 = New MySqlDataAdapter

        Try
            conMySqlWeb.ConnectionString = _remoteConnectionString

            conMySqlWeb.Open()

            adapter2.SelectCommand = New MySqlCommand()
            adapter2.SelectCommand.Connection = conMySqlWeb
            adapter2.SelectCommand.CommandTimeout = 15 * 60

            ds.Confirm.Clear()

            ' The cursor starts one below FirstID because the query uses ID > cursor; FirstID 5000
            ' gives WHERE ID > 4999.
            Dim CurMaxID As Integer = FirstID - 1
            Dim rowsPerPage As Integer = 2000

            ' Keyset paging in pages of 2000 ordered by ID. A full page moves the cursor to the
            ' largest ID loaded so far, and a short page ends the loop, so 4500 rows load as 2000,
            ' 2000 and then 500.
            Do
                ' MySQL dates with a year before 1950 are read as NULL, so IsDate treats them as
                ' no date during the comparison.
                adapter2.SelectCommand.CommandText = "SELECT ID, CASE WHEN YEAR(ConfirmDate) < 1950 THEN NULL ELSE ConfirmDate END AS ConfirmDate FROM TblBlanks WHERE ID > " & CurMaxID & " ORDER BY ID LIMIT " & rowsPerPage

                ' Fill appends each page to ds.Confirm, which keeps every remote row with ID from
                ' FirstID upward in memory for the FindByID lookups below.
                Affected = adapter2.Fill(ds.Confirm)
                If Affected = rowsPerPage Then
                    CurMaxID = ds.Confirm.Compute("Max(ID)", "")
                End If
            Loop While Affected = rowsPerPage

            adapter2.Dispose()
            conMySqlWeb.Close()

            Application.DoEvents()

        Catch ex1 As MySqlException
            ' Remote failures set _Error; the MS SQL catches in this method only append text.
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf & ex1.Message & vbCrLf & ex1.StackTrace & vbCrLf & ex1.Source
            Exit Sub
        Catch ex As Exception
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        Finally

            ' The Finally block also runs on the Exit Sub paths in the catches above.
            adapter2.Dispose()
        End Try

        Try

            ' Same window and DigitalPrint filter as the FirstID query, ordered by ID.
            SQLCommand1.CommandText = "SELECT ID, ConfirmDate FROM TblBlanks WHERE  (ModifDate > '" & Format(LastUpdateDateTime, "yyyyMMdd HH:mm:ss") & "' OR ConfirmDate > '" & Format(LastUpdateDateTime, "yyyyMMdd HH:mm:ss") & "') AND Sent > '" & Format(DateAdd(DateInterval.Month, -1, Now), "yyyyMMdd HH:mm:ss") & "' " & IIf(DpEnabled, " AND DigitalPrint = 0 ", "") & " ORDER BY ID "
            readerSQL = SQLCommand1.ExecuteReader()

            Do While readerSQL.Read
                OrderID = CInt(readerSQL.GetValue(0))
                Dim WEBSt As DataRow
                ' Lookup by the ID key of the typed table; it returns Nothing when the order was
                ' not among the remote rows loaded, and that order is only logged.
                WEBSt = ds.Confirm.FindByID(OrderID)

                ConfirmDateMSSQL = readerSQL.GetValue(1)
                If WEBSt Is Nothing Then
                    PCH("OrderID: " & OrderID & " not found (WEB)!", True, False, "")
                Else
                    ConfirmDateWEB = WEBSt(1)


                    If (Not (Not IsDate(ConfirmDateMSSQL) And Not IsDate(ConfirmDateWEB))) OrElse
                (IsDate(ConfirmDateMSSQL) And IsDate(ConfirmDateWEB)) AndAlso Math.Abs(DateDiff(DateInterval.Second, ConfirmDateWEB, ConfirmDateMSSQL)) > 2 Then

                        ' The MS SQL value is passed as read, so it may be DBNull.
                        SetConfirmDateWEB(OrderID, ConfirmDateMSSQL)

                    End If
                End If

            Loop

            readerSQL.Close()
            readerSQL = Nothing

            ' Written only after every row has been compared. Any exception above exits before
            ' this line, so the same window is scanned again next time.
            SetParamSQL("LastCheckConfirmDate", Format(MyCurDate, "yyyy-MM-dd HH:mm:ss"), "   ")

        Catch ex As SqlException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! " & "Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure

            If Not readerSQL Is Nothing Then
                readerSQL.Close()
            End If
            readerSQL = Nothing

            Exit Sub
        Catch ex As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source

            If Not readerSQL Is Nothing Then
                readerSQL.Close()
            End If
            readerSQL = Nothing

            Exit Sub
        End Try

        ds.Dispose()

        PCH("Check ConfirmDate finish!", True, False, "")
        Application.DoEvents()

' Target of the connection-failure jumps; it skips the checkpoint and the final log line.
ExitErr:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns the server's getdate(). If the connection cannot be opened or the query throws, it
    ''' returns DefaultDate instead, so the caller always gets a usable value.
    ''' </summary>
    Private Function GetSQLServerTime(ByVal DefaultDate As DateTime) As DateTime

        Dim SqlCommandTime As New SqlCommand
        Dim CurrentTime As DateTime

        CurrentTime = DefaultDate

        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error = True Then
                GoTo ExitErr
            End If

        End If
        SqlCommandTime.Connection = conCopyM_Exec
        SqlCommandTime.CommandText = "SELECT getdate()"
        Try
            CurrentTime = SqlCommandTime.ExecuteScalar

        Catch ex As SqlException
            PCH(ex.Message, True, False, "")
        Catch ex As Exception
            PCH(ex.Message, True, False, "")
        End Try

ExitErr:
        Return CurrentTime

    End Function

    ''' <summary>
    ''' Builds a GET URL whose host prefix depends on the first address that FTP_Server resolves to,
    ''' then adds the server name and database name from the INI as query values. It logs the
    ''' response status description. Request errors are only written to the console.
    ''' </summary>
    Public Sub CheckMySqlBase()

        PCH("Check MySQL Base tables", True, False, "")

        Dim SUrl As String = "http://"
        ' DNS resolution runs outside the Try, so a lookup failure propagates to the caller
        ' instead of being caught below.
        Dim SDomain As Object = System.Net.Dns.GetHostEntry(FTP_Server).AddressList(0)
        If SDomain.ToString() = "203.0.113.86" Then
            SUrl &= "srv1"
        ElseIf SDomain.ToString() = "203.0.113.85" Then
            SUrl &= "srv2"
        Else
            SUrl &= "srv3"
        End If
        SUrl &= ".sync-host.example/update.php?clientName="
        SUrl &= GetParamINI("MyServerName", "")
        SUrl &= "&clientDB="
        SUrl &= GetParamINI("MyBaseName", "")


        Try

            Dim resp As HttpWebResponse
            Dim req As WebRequest = WebRequest.Create(SUrl)
            ' Sends the current process's default credentials with the request.
            req.Credentials = CredentialCache.DefaultCredentials
            resp = DirectCast(req.GetResponse(), HttpWebResponse)
            PCH(resp.StatusDescription, False, True, "")

            resp.Close()


        Catch e As UriFormatException
            'Handle Unknown URI format (ex. cannot connect to Web Server).
            Console.WriteLine(e.Message)
        Catch e As WebException
            'Handle an error while processing the request.
            Console.WriteLine(e.Message)
        Catch e As IOException

            'Handle an error while processing the request And close the  response.
            Console.WriteLine(e.Message)
        End Try

    End Sub

#Region "Confirm Documents"

    ''' <summary>
    ''' For each company ID, fetches documents approved after a per-company checkpoint through
    ''' MailSend. Each document that still has a pending e-mail confirmation without a ReceiptDate
    ''' is recorded through the ConfirmationDocument procedure. The result is True only when every
    ''' company is processed; early exits and errors leave it False.
    ''' </summary>
    Public Function CheckConfirmDocs() As Boolean
        Const DefaultMonthFromCurrent = -2

        Dim readerSQL As SqlDataReader
        Dim i As Integer, iDoc As Integer, ii As Integer
        Dim t As Integer, iRes As Integer
        Dim ListDocs As List(Of MailSender.Doc)
        Dim LastCheckParamName As String
        Dim LastDateConfirmation As DateTime
        Dim CompanyIDList() As Integer

        Dim cnSQL As New SqlConnection
        Dim cmdSQL As New SqlCommand
        Dim cmdSQLConfirm As New SqlCommand

        ' Captured at the start and saved as the checkpoint, so documents approved while this runs
        ' are picked up again next time.
        Dim dLastTime As DateTime = Now

        Try
            PCH("Check CheckConfirmDocs Start", True, False, "")

            _Error = False
            _ErrorText = ""

            ' Only the center, or an install with no branch number, processes confirmations.
            If Branch > 0 And IsCenter = False Then
                PCH("IsCenter = False! CheckConfirmDocs exit!", True, False, "")
                GoTo ExitErr
            End If


            cnSQL.ConnectionString = _localConnectionString
            cnSQL.Open()

            cmdSQL.CommandText = "SELECT CompanyID FROM Information "

            cmdSQL.Connection = cnSQL
            readerSQL = cmdSQL.ExecuteReader()

            ' Only the first row returned is taken, so the list holds either no ID or one ID.
            ReDim CompanyIDList(-1)
            iRes = -1
            readerSQL.Read()
            If readerSQL.HasRows Then
                iRes += 1
                ReDim Preserve CompanyIDList(iRes)
                CompanyIDList(iRes) = readerSQL.GetValue(0)
            End If

            readerSQL.Close()

            If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                _Error = False

                ConnectMSSQL(False)
                If _Error = True Then
                    GoTo ExitErr
                End If

            End If

            ' The procedure runs on the shared conCopyM_Exec connection, while the lookups use the
            ' local cnSQL connection.
            cmdSQLConfirm.Connection = conCopyM_Exec

            cmdSQLConfirm.CommandType = CommandType.StoredProcedure
            cmdSQLConfirm.CommandText = "ConfirmationDocument"

            cmdSQLConfirm.Parameters.Add("@DocID", SqlDbType.Int)
            cmdSQLConfirm.Parameters.Add("@TypeOperation", SqlDbType.Int)
            cmdSQLConfirm.Parameters.Add("@NNConfirm", SqlDbType.Int)
            cmdSQLConfirm.Parameters.Add("@EMail", SqlDbType.NVarChar, 50)
            cmdSQLConfirm.Parameters.Add("@ConfirmName", SqlDbType.NVarChar, 250)
            cmdSQLConfirm.Parameters.Add("@ReceiptDate", SqlDbType.DateTime)

            ' Fixed values are set once; @DocID, @ConfirmName and @ReceiptDate are reassigned for
            ' each document.
            cmdSQLConfirm.Parameters("@NNConfirm").Value = 0
            cmdSQLConfirm.Parameters("@TypeOperation").Value = 2
            Dim s As String
            Dim ApproveDate As Object

            For i = 0 To CompanyIDList.Length - 1
                t = 0
                iRes = 0
                ' IDs of zero or below are logged and skipped, and their checkpoint is not
                ' touched.
                If CompanyIDList(i) > 0 Then
                    LastCheckParamName = "LastCheckDateConfirm_" & CompanyIDList(i).ToString.Trim

                    LastDateConfirmation = GetParamDateSQL(LastCheckParamName, Format(DateAdd(DateInterval.Month, DefaultMonthFromCurrent, Now), "yyyyMMdd"), True, "Last checked confirmation documents for CompanyID=" & CompanyIDList(i).ToString.Trim)
                    ' Ten minutes of overlap with the previous run, so a stored 12:00 is searched
                    ' from 11:50.
                    LastDateConfirmation = DateAdd(DateInterval.Minute, -10, LastDateConfirmation)
                    PCH(Format(LastDateConfirmation, "dd/MM/yy HH:mm:ss"), True, False, "")

                    ListDocs = MailSend.GetApprovedDocsAfterDate(LastDateConfirmation, CompanyIDList(i))
                    ' A null list returns False and leaves both this company's checkpoint and any
                    ' remaining companies unprocessed; the Finally block still closes the reader
                    ' and the connection.
                    If ListDocs Is Nothing Then
                        PCH("ListDocs is Nothing for CompanyID(i):" & CompanyIDList(i), True, False, "")
                        GoTo ExitErr
                    End If
                    For ii = 0 To ListDocs.Count - 1
                        iDoc = ListDocs(ii).id
                        ' Only confirmations that still have no ReceiptDate match, so documents
                        ' that are already confirmed produce no row.
                        cmdSQL.CommandText = "Select  NN, DocID, ConfirmConsultantID, ReceiptDate, IsEMail, IsCanceled, EMail, CreateDate, TypeDoc FROM Confirmations WHERE  (IsEMail = 1) And (TypeDoc = 0) And (DocID = " & ListDocs(ii).id & ") And (Confirmations.ReceiptDate Is NULL) "
                        cmdSQL.Connection = cnSQL
                        readerSQL = cmdSQL.ExecuteReader()

                        ' Only the first matching row is used. Column 6 is EMail, which is passed
                        ' to the approval-date lookup.
                        readerSQL.Read()
                        If readerSQL.HasRows Then
                            ' iRes counts documents with a pending confirmation and t counts those
                            ' actually recorded; both are logged as t/iRes.
                            iRes += 1
                            ApproveDate = MailSend.GetDocumentApproveDate(readerSQL.GetValue(6), iDoc, CompanyIDList(i))
                            If IsDate(ApproveDate) Then
                                s = Trim(ListDocs(ii).name & " " & ListDocs(ii).surname)

                                If s.Length > 0 Then
                                    ' Trimmed to fit the 250-character @ConfirmName parameter, so
                                    ' a 260-character name keeps its first 250 characters.
                                    s = IIf(s.Length > 250, Left(s, 250), s)
                                End If

                                cmdSQLConfirm.Parameters("@DocID").Value = iDoc
                                cmdSQLConfirm.Parameters("@ConfirmName").Value = s
                                cmdSQLConfirm.Parameters("@ReceiptDate").Value = ApproveDate

                                cmdSQLConfirm.ExecuteNonQuery()

                                t += 1
                            End If
                        End If
                        ' Closed on every pass because cnSQL is reused for the next ExecuteReader,
                        ' and a SqlConnection allows only one open reader by default.
                        readerSQL.Close()

                    Next
                    ' Saved only after every document for this company has been processed.
                    SetParamSQL(LastCheckParamName, Format(dLastTime, "yyyyMMdd HH:mm:ss"), "Last checked confirmation documents for CompanyID=" & CompanyIDList(i).ToString.Trim)
                    PCH("Check CheckConfirmDocs CompanyID=" & CompanyIDList(i) & " Finish " & t & "/" & iRes, True, False, "")
                Else
                    PCH("Check CheckConfirmDocs CompanyID = " & CompanyIDList(i) & " SKIP! ", True, False, "")
                End If


            Next


            PCH("Check CheckConfirmDocs Finish ", True, False, "")
            CheckConfirmDocs = True

            cnSQL.Close()
            cnSQL = Nothing


        Catch ex As SqlException
            ' Each catch closes the reader and connection and leaves the result False; the Finally
            ' block repeats the cleanup behind its Nothing checks.
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! " & "Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
            PCH(_ErrorText, True, False, "")

            If Not readerSQL Is Nothing Then
                readerSQL.Close()
            End If
            readerSQL = Nothing

            cnSQL.Close()
            cnSQL = Nothing


            Exit Function
        Catch ex1 As MySqlException
            ' Only the MySQL failure sets _Error.
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf & ex1.Message & vbCrLf & ex1.StackTrace & vbCrLf & ex1.Source
            PCH(_ErrorText, True, False, "")

            If Not readerSQL Is Nothing Then
                readerSQL.Close()
            End If
            readerSQL = Nothing

            cnSQL.Close()
            cnSQL = Nothing


            Exit Function
        Catch ex As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            PCH(_ErrorText, True, False, "")

            If Not readerSQL Is Nothing Then
                readerSQL.Close()
            End If
            readerSQL = Nothing

            cnSQL.Close()
            cnSQL = Nothing


            Exit Function
        Finally

            If Not readerSQL Is Nothing Then
                readerSQL.Close()
                readerSQL = Nothing
            End If
            If Not cnSQL Is Nothing Then
                cnSQL.Close()
                cnSQL = Nothing
            End If

        End Try


ExitErr:
        ' Returns the function-name variable, which is True only when the line after the company
        ' loop was reached.
        Return CheckConfirmDocs
    End Function

#End Region

    Public Sub CheckVersionMSSQL()
        Dim SqlCommand4 As New SqlCommand

        PCH("Check Version MS SQL", True, False, "")
        Try

            If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL(False)
                If _Error = True Then
                    Exit Sub
                End If
            End If

            SqlCommand4.Connection = conCopyM_Exec
            SqlCommand4.CommandText = "SELECT @@VERSION"

            Dim MSSQL_NewVersion As String = Left(SqlCommand4.ExecuteScalar, 250)
            PCH(MSSQL_NewVersion, True, False, "")

            ' The key is per branch, padded to three digits, so Branch 7 gives MSSQL_VERSION_007.
            Dim MSSQL_OldVersion As String = GetParamWEB("MSSQL_VERSION_" & Format(Branch, "000"), "", False, "")
            If MSSQL_OldVersion <> MSSQL_NewVersion Then
                SetParamWEB("MSSQL_VERSION_" & Format(Branch, "000"), MSSQL_NewVersion, "MS SQL Server version")

            End If

            ' Returns '1' when the product version string starts with 13, 14, 15 or 16, and '0'
            ' otherwise.
            SqlCommand4.CommandText = "IF CONVERT(VARCHAR(128), SERVERPROPERTY ('productversion')) like '13%'   OR CONVERT(VARCHAR(128), SERVERPROPERTY ('productversion')) like '14%' OR CONVERT(VARCHAR(128), SERVERPROPERTY ('productversion')) like '15%' OR CONVERT(VARCHAR(128), SERVERPROPERTY ('productversion')) like '16%' 
  SELECT '1' 
ELSE 
   SELECT '0' "

            MSSQL_NewVersion = SqlCommand4.ExecuteScalar
            If MSSQL_NewVersion = "1" Then
                ' After the ALTER, the SELECT finds no row if the change took effect, so the
                ' scalar is Nothing. It returns -1 when the setting was already off its default.
                SqlCommand4.CommandText = "IF EXISTS(SELECT * FROM sys.database_scoped_configurations WHERE name LIKE N'IDENTITY_CACHE' AND is_value_default = 1) 
BEGIN 
   ALTER DATABASE SCOPED CONFIGURATION SET IDENTITY_CACHE = OFF
   SELECT is_value_default FROM sys.database_scoped_configurations WHERE name LIKE N'IDENTITY_CACHE' AND is_value_default = 1 
END 
ELSE 
   SELECT -1"
                MSSQL_OldVersion = SqlCommand4.ExecuteScalar
                ' Nothing compares equal to an empty string and is shown as Change!. A value of -1
                ' shows Ok!, and a remaining 1 also shows Change!.
                PCH("Check IDENTITY_CACHE: (" & MSSQL_OldVersion & IIf(MSSQL_OldVersion <> "" AndAlso CInt(MSSQL_OldVersion) < 1, ") - Ok!", ") - Change!"), True, False, "")

            End If


        Catch ex1 As MySqlException
            ' Only this catch also writes the error buffer to PCH; the others just append to
            ' _ErrorText.
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MySQL  Error!" & vbCrLf & ex1.Message & vbCrLf & ex1.StackTrace & vbCrLf & ex1.Source
            PCH(_ErrorText, True, False, "")

        Catch ex As SqlException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! " & "Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
        Catch ex As OleDb.OleDbException
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source

        Catch ex As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source

        End Try
    End Sub

End Class
End Namespace
