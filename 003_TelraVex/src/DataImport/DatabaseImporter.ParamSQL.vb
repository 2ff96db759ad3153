' Keeps named settings in a Param table on the SQL Server connection conCopyM_Exec and uses them
' to sync order cancellations between that database and a remote MySQL database. All three Param
' helpers reopen that connection through ConnectMSSQL when it is missing or closed. GetParamSQL
' and SetParamSQL also prefix their statement with an UPDATE that stamps LastSynchroActive with
' the current time, so each of those reads or writes marks the sync as alive. CheckCanceled reads
' the LastSynchroCanceled watermark through GetParamSQL, copies TblBlanks cancel flags across for
' rows changed since then, and finally moves the watermark with SetParamSQL. Failures are appended
' to _ErrorText or passed to PCH rather than thrown to the caller.
Imports MySql.Data.MySqlClient
Namespace DataImport
Partial Public Class DatabaseImporter

#Region "Props"
#End Region

    ''' <summary>
    ''' Returns the ParamValue of the first row whose ParamName matches by LIKE, so % or _ in the
    ''' name act as wildcards. With Create, a missing row is inserted with the default and comment
    ''' before the SELECT reads it back. Without Create, a missing row yields the default without
    ''' touching the table. The result is "" when the connection cannot be opened or the command
    ''' fails, because the return value is set to "" before anything else.
    ''' </summary>
    Private Function GetParamSQL(ByVal ParamName As String, ByVal DefaultValue As String, Optional ByVal Create As Boolean = False, Optional ByVal Comment As String = "") As String
        Dim sqlcmd1 As New SqlClient.SqlCommand
        GetParamSQL = ""
        ' _Error is cleared first so only a failure raised by this ConnectMSSQL call ends the
        ' function.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then Exit Function
        End If
        DefaultValue = DefaultValue.Trim
        If DefaultValue Is Nothing Then DefaultValue = ""
        Comment = Comment.Trim
        If Comment Is Nothing Then Comment = ""
        sqlcmd1.Connection = conCopyM_Exec
        sqlcmd1.Parameters.AddWithValue("@ParamName", If(ParamName, ""))
        sqlcmd1.Parameters.AddWithValue("@DefaultValue", DefaultValue)
        sqlcmd1.Parameters.AddWithValue("@Comment", Comment)
        If Create Then
            sqlcmd1.CommandText = "IF NOT EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE @ParamName) INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (@ParamName, @DefaultValue, @Comment) " &
                                  "SELECT ParamValue FROM Param WHERE ParamName LIKE @ParamName"
        Else
            sqlcmd1.CommandText = "IF EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE @ParamName) SELECT ParamValue FROM Param WHERE ParamName LIKE @ParamName ELSE SELECT @DefaultValue "
        End If
        Try
            ' Prepending the stamp keeps both statements in one batch; the UPDATE yields no result
            ' set, so ExecuteScalar still returns the first column of the first row of the
            ' following SELECT.
            sqlcmd1.CommandText = "UPDATE Param SET ParamValue = '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "' WHERE ParamName LIKE N'LastSynchroActive'" & vbCrLf &
                    sqlcmd1.CommandText
            Dim ob1 As Object = sqlcmd1.ExecuteScalar()
            ' Doubled quotes in the stored text are collapsed, e.g. a stored a''b comes back as
            ' a'b; a NULL ParamValue comes back as "".
            GetParamSQL = If(IsDBNull(ob1), "", Replace(ob1, "''", "'"))
        Catch exp1 As SqlClient.SqlException
            PCH(exp1.Message, True, False, "")
        Catch exp As Exception
            PCH(exp.Message, True, False, "")
        End Try
Exitpoint:
    End Function
    ''' <summary>
    ''' Upserts a Param row matched by LIKE on the trimmed name, storing the trimmed value. Errors
    ''' are passed to PCH and not rethrown, so a caller cannot tell from this call whether the write
    ''' happened.
    ''' </summary>
    Private Sub SetParamSQL(ByVal ParamName As String, ByVal ParamValue As String, Optional ByVal Comment As String = "   ")
        Dim sqlcmd1 As New SqlClient.SqlCommand
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then Exit Sub
        End If
        ParamName = ParamName.Trim
        ParamValue = ParamValue.Trim
        sqlcmd1.Connection = conCopyM_Exec
        sqlcmd1.Parameters.AddWithValue("@ParamName", ParamName)
        sqlcmd1.Parameters.AddWithValue("@ParamValue", ParamValue)
        ' Three spaces is the default and marks that no comment was given. In that case the UPDATE
        ' changes only ParamValue and keeps the existing comment, and a new row gets an empty
        ' comment. Passing "" instead takes the other branch and overwrites the comment with an
        ' empty one.
        If Comment = "   " Then
            sqlcmd1.CommandText = "IF EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE @ParamName) UPDATE Param SET ParamValue = @ParamValue WHERE  ParamName LIKE @ParamName " &
                                  "Else INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (@ParamName, @ParamValue, '') "
        Else
            sqlcmd1.Parameters.AddWithValue("@Comment", Comment.Trim)
            sqlcmd1.CommandText = "IF EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE @ParamName) UPDATE Param SET ParamValue = @ParamValue, Comment = @Comment  WHERE  ParamName LIKE @ParamName " &
                              "Else INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (@ParamName, @ParamValue, @Comment) "
        End If
        Try
            ' Same LastSynchroActive stamp as in GetParamSQL, run in the same batch before the
            ' upsert.
            sqlcmd1.CommandText = "UPDATE Param SET ParamValue = '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "' WHERE ParamName LIKE N'LastSynchroActive'" & vbCrLf &
                    sqlcmd1.CommandText
            sqlcmd1.ExecuteNonQuery()
        Catch exp1 As SqlClient.SqlException
            PCH(exp1.Message, True, False, "")
        Catch exp As Exception
            PCH(exp.Message, True, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads a Param as a date, falling back to DefaultValue when the row is missing or its text is
    ''' not a date SQL Server accepts. If the connection cannot be opened or the command fails,
    ''' nothing is assigned and the function returns the default Date value.
    ''' </summary>
    Private Function GetParamDateSQL(ByVal ParamName As String, ByVal DefaultValue As String, Optional ByVal Create As Boolean = False, Optional ByVal Comment As String = "") As Date
        Dim sqlcmd1 As New SqlClient.SqlCommand
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then Exit Function
        End If
        Try
            DefaultValue = DefaultValue.Trim
            ' Removing hyphens turns a yyyy-MM-dd value into yyyyMMdd, a form SQL Server converts
            ' the same way whatever its language and date-format settings.
            DefaultValue = Replace(DefaultValue.Trim, "-", "")
            sqlcmd1.Connection = conCopyM_Exec
            sqlcmd1.Parameters.AddWithValue("@ParamName", If(ParamName, ""))
            sqlcmd1.Parameters.AddWithValue("@DefaultValue", If(DefaultValue, ""))
            sqlcmd1.Parameters.AddWithValue("@Comment", If(Comment, ""))
            ' The stored text is stripped of hyphens the same way before ISDATE tests it, so a
            ' non-date value falls back to the default instead of failing CONVERT. In the
            ' missing-row branch the SELECT runs before the optional INSERT. ExecuteScalar
            ' therefore returns the converted default, and the new row stores the hyphen-free
            ' default text.
            sqlcmd1.CommandText = "DECLARE @D NVARCHAR(30)" & vbCrLf &
                                  "IF EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE @ParamName) " & vbCrLf &
                                  "   BEGIN" & vbCrLf &
                                  "      SELECT @D = ParamValue FROM Param WHERE ParamName LIKE @ParamName" & vbCrLf &
                                  "      SET @D = REPLACE(@D, '-', '')" & vbCrLf &
                                  "      IF ISDATE(@D) = 1" & vbCrLf &
                                  "          SELECT CONVERT(DATETIME, @D)" & vbCrLf &
                                  "      ELSE" & vbCrLf &
                                  "         SELECT CONVERT(DATETIME, @DefaultValue)" & vbCrLf &
                                  "   END" & vbCrLf &
                                  "ELSE" & vbCrLf &
                                  " BEGIN " & vbCrLf &
                                  "   SELECT CONVERT(DATETIME, @DefaultValue) " & vbCrLf &
                                  IIf(Create, "   INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (@ParamName, @DefaultValue, @Comment) ", "") & vbCrLf &
                                  " END "
            ' An unconvertible DefaultValue makes CONVERT fail on the server; that error is caught
            ' below and the default Date is returned.
            GetParamDateSQL = CDate(sqlcmd1.ExecuteScalar())
        Catch exp1 As SqlClient.SqlException
            PCH(exp1.Message, True, False, "")
        Catch exp As Exception
            PCH(exp.Message, True, False, "")
        End Try
Exitpoint:
    End Function
    ''' <summary>
    ''' Syncs the cancellation state of TblBlanks rows changed since the LastSynchroCanceled
    ''' watermark. A non-center branch pushes its own rows to MySQL. The center pushes only its own
    ''' cancelled rows, then pulls every other branch's rows from MySQL into SQL Server. Every error
    ''' and terminate path leaves before the watermark update, so the next run rereads the same
    ''' window.
    ''' </summary>
    Public Sub CheckCanceled()
        ' A Branch of zero or less skips the whole sync, including the watermark update.
        If ModuleMain.Branch <= 0 Then Exit Sub
        PCH("CheckCanceled", True, False, "")
        ' With no stored watermark, the row is created with a start 32 days back (-3 * 10 - 2
        ' days), formatted as yyyy-MM-dd, and that value is used for this run.
        Dim LSCanceled As String = GetParamSQL("LastSynchroCanceled", Format(DateAdd(DateInterval.Day, -3 * 10 - 2, Now), "yyyy-MM-dd"), True, "Date Web Synchro Canceled Orders")
        Dim sqlDataReader1 As SqlClient.SqlDataReader
        Dim CheckNum As Integer
        Dim UpdateNum As Integer
        Dim RowsAffected As Integer
        Dim MmyCmd As New MySqlCommand
        Dim MmyConnection As New MySqlConnection
        ' Failing to open the MySQL connection sets _Error and ends the run before any rows are
        ' read.
        Try
            MmyConnection.ConnectionString = _remoteConnectionString
            MmyConnection.Open()
        Catch exp As MySqlException
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source
            Exit Sub
        Catch exp As Exception
            _Error = True
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & vbCrLf & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source
            Exit Sub
        End Try
        ' A failed reconnect jumps to exitpoint1, skipping the sync and the watermark update.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then GoTo exitpoint1
        End If
        CheckNum = 0
        If Not IsCenter Then
            Try
                ' The watermark is passed with hyphens removed, e.g. yyyy-MM-dd HH:mm:ss becomes
                ' yyyyMMdd HH:mm:ss, which SQL Server converts the same way regardless of its date
                ' settings.
                SQLCommand1.CommandText = "SELECT ID, IsCancelled, CancelReason FROM TblBlanks WHERE BranchId = " & Branch & " AND ModifDate > @LSCanceled ORDER BY ID"
                ' SQLCommand1 is shared with other statements, so its parameters are cleared
                ' before use and again right after the reader starts.
                SQLCommand1.Parameters.Clear()
                SQLCommand1.Parameters.AddWithValue("@LSCanceled", If(Replace(LSCanceled, "-", ""), ""))
                sqlDataReader1 = SQLCommand1.ExecuteReader
                SQLCommand1.Parameters.Clear()
                Do While sqlDataReader1.Read
                    Try
                        ' The bit is written as 1 or 0. The IsCancelled <> guard makes the UPDATE
                        ' match nothing when MySQL already holds that state, so a row reread in a
                        ' later, overlapping window is not rewritten.
                        MySQLCommand1.CommandText = "UPDATE TblBlanks SET IsCancelled = " & IIf(sqlDataReader1(1), 1, 0) & ", CancelReason = @CancelReason " &
                                                     " WHERE ID =" & sqlDataReader1(0) & " AND IsCancelled <> " & IIf(sqlDataReader1(1), 1, 0)
                        MySQLCommand1.Parameters.Clear()
                        MySQLCommand1.Parameters.AddWithValue("@CancelReason", CStr(sqlDataReader1(2)))
                        MySQLCommand1.ExecuteScalar()
                        MySQLCommand1.Parameters.Clear()
                        PCH("Canceled OrderID: " & sqlDataReader1(0), True, False, "")
                    Catch exp2 As MySqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MySQL  Error!" & vbCrLf & exp2.Message & vbCrLf & exp2.StackTrace & vbCrLf & exp2.Source
                        PCH(_ErrorText, True, False, "")
                        sqlDataReader1.Close()
                        MmyConnection.Close()
                        Exit Sub
                    Catch exp1 As System.Data.OleDb.OleDbException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & exp1.Message & vbCrLf & exp1.StackTrace & vbCrLf & exp1.Source
                        sqlDataReader1.Close()
                        MmyConnection.Close()
                        Exit Sub
                    Catch exp As Exception
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source
                        sqlDataReader1.Close()
                        MmyConnection.Close()
                        Exit Sub
                    End Try
                Loop

                sqlDataReader1.Close()
                sqlDataReader1 = Nothing
            Catch exp As Data.SqlClient.SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error ! Error N " & exp.Number & vbCrLf & exp.Message & vbCrLf & exp.Procedure & vbCrLf
                MmyConnection.Close()
                Exit Sub
            Catch exp As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source & vbCrLf
                MmyConnection.Close()
                Exit Sub
            End Try
        Else
            ' The center pushes only rows it has marked cancelled; its rows with IsCancelled = 0
            ' are not sent.
            Try
                SQLCommand1.CommandText = "SELECT ID, IsCancelled, CancelReason FROM TblBlanks WHERE BranchId = " & Branch & " AND " &
                                                 " ModifDate > @LSCanceled AND IsCancelled = 1 ORDER BY ID"
                SQLCommand1.Parameters.Clear()
                SQLCommand1.Parameters.AddWithValue("@LSCanceled", If(Replace(LSCanceled, "-", ""), ""))
                sqlDataReader1 = SQLCommand1.ExecuteReader
                SQLCommand1.Parameters.Clear()
                Do While sqlDataReader1.Read
                    Try
                        MySQLCommand1.CommandText = "UPDATE TblBlanks SET IsCancelled = " & IIf(sqlDataReader1(1), 1, 0) & ", CancelReason = @CancelReason " &
                                                     " WHERE ID =" & sqlDataReader1(0) & " AND IsCancelled <> " & IIf(sqlDataReader1(1), 1, 0)
                        MySQLCommand1.Parameters.Clear()
                        MySQLCommand1.Parameters.AddWithValue("@CancelReason", CStr(sqlDataReader1(2)))
                        MySQLCommand1.ExecuteScalar()
                        MySQLCommand1.Parameters.Clear()
                        PCH("Canceled OrderID: " & sqlDataReader1(0), True, False, "")
                    Catch exp2 As MySqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "MySQL  Error!" & vbCrLf & exp2.Message & vbCrLf & exp2.StackTrace & vbCrLf & exp2.Source
                        sqlDataReader1.Close()
                        MmyConnection.Close()
                        Exit Sub
                    Catch exp1 As System.Data.OleDb.OleDbException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & exp1.Message & vbCrLf & exp1.StackTrace & vbCrLf & exp1.Source
                        sqlDataReader1.Close()
                        MmyConnection.Close()
                        Exit Sub
                    Catch exp As Exception
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source
                        sqlDataReader1.Close()
                        MmyConnection.Close()
                        Exit Sub
                    End Try
                Loop
                sqlDataReader1.Close()
                sqlDataReader1 = Nothing
            Catch exp As Data.SqlClient.SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error ! Error N " & exp.Number & vbCrLf & exp.Message & vbCrLf & exp.Procedure & vbCrLf
                MmyConnection.Close()
                Exit Sub
            Catch exp As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source & vbCrLf
                MmyConnection.Close()
                Exit Sub
            End Try
            Dim r1 As MySqlDataReader
            MmyCmd.Connection = MmyConnection
            MmyCmd.CommandType = CommandType.Text
            ' The 20-second timeout applies to the pull query below.
            MmyCmd.CommandTimeout = 20
            Try
                ' IFNULL keeps the CStr of the reason below from meeting a database NULL. This
                ' query pulls other branches' rows, both cancelled and restored, filtered on the
                ' central column Updated.
                MmyCmd.CommandText = "SELECT ID, IsCancelled, IFNULL(CancelReason, '') FROM TblBlanks WHERE BranchId <> " & Branch & " AND Updated > @LSCanceled ORDER BY ID"
                ' Unlike the SQL Server queries, this one receives the watermark with its hyphens,
                ' as stored.
                MmyCmd.Parameters.AddWithValue("@LSCanceled", If(LSCanceled, ""))
                r1 = MmyCmd.ExecuteReader
            Catch exp1 As MySql.Data.MySqlClient.MySqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MySQL  Error!" & vbCrLf & exp1.Message & vbCrLf & exp1.StackTrace & vbCrLf & exp1.Source
                PCH(_ErrorText, True, False, "")
                MmyConnection.Close()
                Exit Sub
            Catch exp1 As System.Data.OleDb.OleDbException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & exp1.Message & vbCrLf & exp1.StackTrace & vbCrLf & exp1.Source
                MmyConnection.Close()
                Exit Sub
            Catch exp As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source
                MmyConnection.Close()
                Exit Sub
            End Try
            CheckNum = 0
            Do While r1.Read
                ' Setting _terminate aborts the pull between rows. The flag is reset here so the
                ' next run is not stopped too, and the watermark stays where it was.
                If _terminate Then
                    _terminate = False
                    r1.Close()
                    r1 = Nothing
                    MmyCmd.Cancel()
                    MmyConnection.Close()
                    MmyConnection = Nothing
                    _ErrorText &= "Terminate!"
                    Exit Sub
                End If
                _Error = False
                Try
                    ' The same IsCancelled <> guard applies, so RowsAffected is 0 for rows whose
                    ' state already matches.
                    SQLCommand1.CommandText = "UPDATE TblBlanks SET IsCancelled = " & r1(1) & ",CancelReason = @CancelReason WHERE ID =" & r1(0) & " AND IsCancelled <> " & r1(1)
                    SQLCommand1.Parameters.Clear()
                    SQLCommand1.Parameters.AddWithValue("@CancelReason", CStr(r1(2)))
                    RowsAffected = SQLCommand1.ExecuteNonQuery()
                    SQLCommand1.Parameters.Clear()
                Catch exp1 As Data.SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & exp1.Number & vbCrLf & exp1.Message & vbCrLf & exp1.Procedure
                    MmyConnection.Close()
                    Exit Sub
                Catch exp As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & exp.Message & vbCrLf & exp.StackTrace & vbCrLf & exp.Source
                    MmyConnection.Close()
                    Exit Sub
                End Try
                ' Only this pull loop counts. CheckNum is the number of rows read from MySQL, and
                ' UpdateNum is those that changed a row; e.g. 5 read with 2 differing logs
                ' Checked:5 / Updated:2. On a non-center branch both stay 0.
                UpdateNum += IIf(RowsAffected > 0, 1, 0)
                CheckNum += 1
            Loop
            r1.Close()
        End If
        MmyConnection.Close()
        MmyConnection = Nothing
        ' The new watermark is one hour before now, so the next run rereads the last hour of
        ' changes, and the guards above make rows already in sync match nothing. The
        ' three-argument call also replaces the Param comment with this text.
        SetParamSQL("LastSynchroCanceled", Format(DateAdd(DateInterval.Hour, -1, Now), "yyyy-MM-dd HH:mm:ss"), "Date Web Synchro Canceled Orders")
        PCH("Checked:" & CheckNum & " / Updated:" & UpdateNum, True, False, "")
        PCH("Check Cancelled finish!", True, False, "")
        ' Lets the application process pending window messages before returning.
        Application.DoEvents()
exitpoint1:
    End Sub

End Class
End Namespace
