Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports C1.C1Zip

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Applies numbered database updates through the web service. It reads the last applied ID from
    ''' the UpdateMySQLBase parameter and the highest available ID from maxIdStatusGT0, then calls
    ''' run for each ID in between, saving progress after each success.
    ''' </summary>
    Sub CheckUpdateMySQLBase()
        Dim conMySQL As New MySql.Data.MySqlClient.MySqlConnection()
        Dim obj
        Dim I As Integer, I_dLast As Integer
        Dim J As Integer
        Try
            ' And does not short-circuit, but the result is the same: the method runs when
            ' IsCenter is set or Branch is 0 or less, and exits for a non-center branch.
            If Not ModuleMain.IsCenter And ModuleMain.Branch > 0 Then Exit Sub
            If (Me.conCopyM_Exec Is Nothing OrElse Me.conCopyM_Exec.State <> ConnectionState.Open) Then
                ' _Error is cleared first so that an earlier failure does not abort after a
                ' successful connect.
                _Error = False
                ConnectMSSQL(False)
                If (_Error) Then Exit Sub
            End If
            ModuleMain.PCH("CheckUpdateMySQLBase", True, False, "")
            Try
                ' Five slots are allocated and four filled. String values are sent wrapped in
                ' literal double quotes, while the create flag is sent bare.
                ReDim ModuleMain.WParams(4)
                ModuleMain.WParams(0).ParamName = "Param_Name"
                ModuleMain.WParams(0).ParamValue = """" + "UpdateMySQLBase" + """"
                ModuleMain.WParams(1).ParamName = "Param_DefaultValue"
                ModuleMain.WParams(1).ParamValue = """" + "0" + """"
                ModuleMain.WParams(2).ParamName = "Param_CreateIfNotFound"
                ModuleMain.WParams(2).ParamValue = CStr(1)
                ModuleMain.WParams(3).ParamName = "Param_Comment"
                ModuleMain.WParams(3).ParamValue = """" + "" + """"
                wr = ModuleMain.GetPostCM("Param", "getParamMySQL", ModuleMain.WParams, "telravex", False)
                wr.JsonStr = ModuleMain.ReplQuotes(wr.JsonStr)
                ' Any status other than 200 aborts the whole update and logs the response body.
                If wr.ReturnCode = 200 Then
                    obj = wr.JsonStr
                Else
                    _Error = True
                    ModuleMain.PCH("Error! WebService MySQL getParamMySQL is error!" + vbNewLine + wr.JsonStr, True, False, "")
                    obj = ""
                    Exit Sub
                End If
            Catch ex As Exception
                Me._Error = True
                Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & "conMySQL.Open()" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                MsgBox(Me._ErrorText, MsgBoxStyle.Critical)
                ' The rethrown exception is caught by the outer Catch below, so the error text is
                ' appended a second time there before the method exits.
                Throw ex
            End Try
            ' A non-numeric or missing stored value counts as 0, so updates start from ID 1.
            If IsNumeric(obj) Then
                I = obj
            Else
                I = 0
            End If
            If (strPasw = "") Then
                ' strPasw is built once from a fixed text and cached. Later DeCrypt calls reuse it
                ' instead of rebuilding it.
                For J = 1 To 15
                    strPasw = strPasw & (Chr(Asc(Mid(" About technical support for this programm you must to address in company EXAMPLE SOFT Ltd. ", J)) Xor (Asc(Right(" About technical support for this programm you must to address in company EXAMPLE SOFT Ltd. ", J)) + 5)))
                Next
            End If
            DeCrypt("", strPasw)
            DeCrypt("", strPasw)
            ReDim ModuleMain.WParams(0)
            wr = GetPostCM("UpdateMySQLBase", "maxIdStatusGT0", ModuleMain.WParams, "telravex", True)
            If wr.ReturnCode = 200 Then
                obj = wr.JsonStr
            Else
                _Error = True
                ModuleMain.PCH("Error! MySQL maxIdStatusGT0 is error!" + vbNewLine + wr.JsonStr, True, False, "")
                Exit Sub
            End If
            ' A non-numeric answer counts as 0, so the loop below does not run.
            If IsNumeric(obj) Then
                I_dLast = obj
            Else
                I_dLast = 0
            End If
        Catch ex As Exception
            Me._Error = True
            Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & "conMySQL.Open()" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Exit Sub
        End Try
        If I < I_dLast Then
            Try
                ' Progress is saved after each successful ID. With I = 12 and I_dLast = 15, IDs
                ' 13, 14 and 15 run. If 14 fails, 13 stays recorded, and the next call resumes at
                ' 14.
                For J = I + 1 To I_dLast
                    ReDim ModuleMain.WParams(1)
                    ModuleMain.WParams(0).ParamName = "ID"
                    ModuleMain.WParams(0).ParamValue = CStr(J)
                    wr = GetPostCM("UpdateMySQLBase", "run", ModuleMain.WParams, "telravex", False)
                    If wr.ReturnCode <> 200 Then
                        ModuleMain.PCH("Error WebService UpdateMySQLBase/run! " & CStr(J), True, False, "")
                        ' The loop stops at the first failing ID without setting _Error, so
                        ' callers see only the log line.
                        Exit Sub
                    End If
                    SetParamWEB("UpdateMySQLBase", CStr(J), "")
                    ModuleMain.PCH("WebService UpdateMySQLBase/run: " & CStr(J) + " - Ok!", True, False, "")
                Next
            Catch ex As Exception
                ' An exception keeps the progress already saved and records the error text without
                ' setting _Error.
                Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Upserts a GlobalParam row keyed by MyBaseName, Branch and ParamName. Both statements run in
    ''' one command: the INSERT adds the row only when no match exists, and the UPDATE then changes
    ''' it only when the stored value differs.
    ''' </summary>
    Private Sub SetGlobalParamWeb(ByVal ParamName As String, ByVal ParamValue As String, Optional Comments As String = "")
        Dim conMySQL As New MySql.Data.MySqlClient.MySqlConnection()
        Dim MySQLCommand1 As New MySql.Data.MySqlClient.MySqlCommand()
        Try
            Dim MySQLBox As String = DeCrypt("", strPasw)
            Dim MySQLKey As String = DeCrypt("", strPasw)
            conMySQL.ConnectionString = "database=copier_cm;server=db.example;user id=" & MySQLBox & ";pwd=" & MySQLKey & ";port =3306"

            conMySQL.Open()
            MySQLCommand1.Connection = conMySQL
            MySQLCommand1.CommandType = CommandType.Text
            MySQLCommand1.CommandTimeout = 20
            ' Every key comparison uses LIKE, so % or _ in a name acts as a wildcard. Comment is
            ' overwritten only when a non-empty Comments argument is passed.
            MySQLCommand1.CommandText = "INSERT INTO GlobalParam( BaseName, BranchID, ParamName, ParamValue, Comment, ModifDate) " & _
                                        "SELECT @BaseName, @BranchID, @ParamName, @ParamValue, @Comment, @ModifDate " & vbNewLine & _
                                        " FROM DUAL WHERE Not EXISTS(Select * FROM GlobalParam WHERE " & _
                                        "   ParamName Like @ParamName AND BaseName LIKE @BaseName AND BranchID = @BranchID); " & _
                                        "UPDATE GlobalParam SET ParamValue = @ParamValue, " & _
                                        " ModifDate = @ModifDate " & IIf(Len(Comments) > 0, ", Comment = @Comment ", "") & vbNewLine & _
                                        "WHERE ParamName LIKE @ParamName AND BaseName LIKE @BaseName AND BranchID = @BranchID AND ParamValue NOT LIKE @ParamValue; "
            MySQLCommand1.Parameters.AddWithValue("@BaseName", MyBaseName)
            MySQLCommand1.Parameters.AddWithValue("@BranchID", Branch)
            MySQLCommand1.Parameters.AddWithValue("@ParamName", ParamName)
            MySQLCommand1.Parameters.AddWithValue("@ParamValue", ParamValue)
            MySQLCommand1.Parameters.AddWithValue("@Comment", Comments)
            ' ModifDate is sent as text in local time, formatted year-first.
            MySQLCommand1.Parameters.AddWithValue("@ModifDate", Format(Now(), "yyyy-MM-dd HH:mm:ss"))
            MySQLCommand1.ExecuteNonQuery()
        Catch ex As MySqlException
            Me._Error = True
            Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & "conMySQL.Open()" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Exit Sub
        Catch ex As Exception
            Me._Error = True
            Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & "conMySQL.Open()" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Exit Sub
        Finally
            ' The Finally block also runs after the Exit Sub in either Catch, so the connection is
            ' always closed.
            conMySQL.Close()
            conMySQL = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns the stored value for ParamName, or DefaultValue when the row is missing or any error
    ''' occurs. With CreateIsNotFound set, a missing row is inserted with DefaultValue.
    ''' </summary>
    Private Function GetGlobalParamWeb(ByVal ParamName As String, Optional DefaultValue As String = "", Optional ByVal CreateIsNotFound As Boolean = False, Optional Comments As String = "") As String
        Dim obj
        Dim conMySQL As New MySql.Data.MySqlClient.MySqlConnection()
        Dim MySQLCommand1 As New MySql.Data.MySqlClient.MySqlCommand()
        Try
            ' The return value is assigned first, so every failure path below falls back to
            ' DefaultValue.
            GetGlobalParamWeb = DefaultValue
            Dim MySQLBox As String = DeCrypt("", strPasw)
            Dim MySQLKey As String = DeCrypt("", strPasw)
            conMySQL.ConnectionString = "database=copier_cm;server=db.example;user id=" & MySQLBox & ";pwd=" & MySQLKey & ";port =3306"
            conMySQL.Open()
            MySQLCommand1.Connection = conMySQL
            MySQLCommand1.CommandType = CommandType.Text
            MySQLCommand1.CommandTimeout = 20
            MySQLCommand1.CommandText = "SELECT ParamValue FROM GlobalParam " & vbNewLine & _
                                        "WHERE ParamName LIKE @ParamName AND BaseName LIKE @BaseName AND BranchID = @BranchID; "
            MySQLCommand1.Parameters.AddWithValue("@ParamName", ParamName)
            MySQLCommand1.Parameters.AddWithValue("@BaseName", MyBaseName)
            MySQLCommand1.Parameters.AddWithValue("@BranchID", Branch)
            ' ExecuteScalar returns the first column of the first row. If the LIKE matches several
            ' rows, only one value comes back.
            obj = MySQLCommand1.ExecuteScalar()
            If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
                GetGlobalParamWeb = CStr(obj)
            Else
                If CreateIsNotFound Then
                    ' The same command object is reused, so its earlier parameters stay attached
                    ' and only the extra ones are added. INSERT IGNORE skips the row instead of
                    ' failing on a key conflict.
                    MySQLCommand1.CommandText = "INSERT IGNORE INTO GlobalParam( BaseName, BranchID, ParamName, ParamValue, Comment, ModifDate) " & vbNewLine & _
                                                "VALUES (@BaseName, @BranchID, @ParamName, @DefaultValue, @Comment, @ModifDate); "
                    MySQLCommand1.Parameters.AddWithValue("@DefaultValue", DefaultValue)
                    MySQLCommand1.Parameters.AddWithValue("@Comment", Comments)
                    MySQLCommand1.Parameters.AddWithValue("@ModifDate", Format(Now(), "yyyy-MM-dd HH:mm:ss"))
                    MySQLCommand1.ExecuteNonQuery()
                End If
            End If
        Catch ex As MySqlException
            Me._Error = True
            Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & "conMySQL.Open()" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
        Catch ex As Exception
            Me._Error = True
            Me._ErrorText = Me._ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            Me._ErrorText = Me._ErrorText & "Error!" & vbNewLine & "conMySQL.Open()" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
        Finally
            conMySQL.Close()
            conMySQL = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the IsPaidOnline = 1 flag on TblBlanks between SQL Server and MySQL since a saved
    ''' watermark. The center pushes from SQL Server to MySQL, and other branches pull from MySQL to
    ''' SQL Server. Branch 0 or below does nothing.
    ''' </summary>
    Sub CheckIsPaidOnline()
        If Branch <= 0 Then Exit Sub
        ModuleMain.PCH("Check IsPaidOnline", True, False, "")
        Dim dr_MySQL As MySqlDataReader
        Dim dr_SQL As System.Data.SqlClient.SqlDataReader
        Dim I, II As Integer
        Dim strSQL As String
        Dim obj
        Dim dServer As Date = Now()
        Dim dLast As Date
        If Me.conMySQL Is Nothing OrElse Me.conMySQL.State <> ConnectionState.Open Then
            _Error = False
            ConnectMySQL(False)
            If _Error Then Exit Sub
        End If
        If (Me.conCopyM_Exec Is Nothing OrElse Me.conCopyM_Exec.State <> ConnectionState.Open) Then
            _Error = False
            ConnectMSSQL(False)
            If (_Error) Then Exit Sub
        End If
        Try
            ' Server time is taken before reading rows and saved as the next watermark, so rows
            ' changed during this run are seen again next time.
            SQLCommand1.CommandText = "SELECT GETDATE() "
            dServer = SQLCommand1.ExecuteScalar
        Catch ex As System.Data.SqlClient.SqlException
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error! Error N " & CStr(ex.Number) & vbNewLine & ex.Message & vbNewLine & ex.Procedure
            Exit Sub
        Catch ex As Exception
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Exit Sub
        End Try
        Dim strLastSynchroIsPaidOnline As String
        dLast = DateSerial(2000, 1, 1)
        ' A missing parameter is created with the default. A value that is not a date leaves dLast
        ' at its initial value.
        strLastSynchroIsPaidOnline = GetParamSQL("LastSynchroIsPaidOnline", "2000-01-02", True, "")
        If IsDate(strLastSynchroIsPaidOnline) Then
            dLast = GetDateTimeFromString(strLastSynchroIsPaidOnline, dLast)
        End If
        ' Each run looks back 61 minutes before the watermark. For example, a stored 10:30 becomes
        ' 09:29. Overlapping rows do no harm because the updates only touch rows still at 0.
        dLast = DateAdd(DateInterval.Minute, -61, dLast)
        If IsCenter Then
            I = 0
            Try
                ' SQL Server receives the date as yyyyMMdd HH:mm:ss. The MySQL query below uses a
                ' dashed format instead.
                SQLCommand1.CommandText = "SELECT ID, ModifDate, IsPaidOnline FROM TblBlanks WHERE IsPaidOnline = 1 And ModifDate > '" & Format(dLast, "yyyyMMdd HH:mm:ss") & "'  ORDER BY ModifDate"
                dr_SQL = SQLCommand1.ExecuteReader
            Catch ex As System.Data.SqlClient.SqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error! Error N " & CStr(ex.Number) & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                conCopyM_Exec.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try
            II = 0
            Do While dr_SQL.Read()
                I = I + 1
                Try
                    ' MySQL is written through its own connection while dr_SQL stays open on the
                    ' SQL Server connection.
                    MySQLCommand1.CommandText = "UPDATE TblBlanks SET IsPaidOnline = 1 WHERE IsPaidOnline = 0 AND ID = " & dr_SQL.GetValue(0)
                    MySQLCommand1.ExecuteNonQuery()
                Catch ex As MySqlException
                    ModuleMain.PCH("Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False, "")
                    dr_SQL.Close() : dr_SQL = Nothing
                    ' When the message mentions DataReader, the SQL Server connection is closed so
                    ' the next call reconnects.
                    If InStr(ex.Message, "DataReader", CompareMethod.Text) > 0 Then conCopyM_Exec.Close()
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    ModuleMain.PCH("Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False, "")
                    dr_SQL.Close() : dr_SQL = Nothing
                    Exit Sub
                Catch ex As Exception
                    ModuleMain.PCH("Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False, "")
                    dr_SQL.Close() : dr_SQL = Nothing
                    Exit Sub
                End Try
            Loop
            dr_SQL.Close() : dr_SQL = Nothing
            ' The watermark advances only after every row succeeds. Any earlier exit leaves it
            ' unchanged, so the same window is retried.
            SetParamSQL("LastSynchroIsPaidOnline", Format(dServer, "yyyy-MM-dd HH:mm:ss"), "   ")
            ModuleMain.PCH("Synchro IsPaidOnline:" & CStr(I), True, False, "")
        Else
            I = 0
            Try
                ReDim ModuleMain.WParams(0)
                ' A non-center branch takes the reference time from the web service rather than
                ' from SQL Server.
                wr = GetPostCM("System", "time", ModuleMain.WParams, "telravex", False)
                wr.JsonStr = ModuleMain.ReplQuotes(wr.JsonStr)
                If wr.ReturnCode = 200 AndAlso IsDate(wr.JsonStr) Then
                    obj = GetDateTimeFromString(wr.JsonStr, #1/1/2000#)
                Else
                    ModuleMain.PCH("Error! WebService MySQL(CheckIsPaidOnline) time is error!", True, False, "")
                    obj = #1/1/2000#
                    Exit Sub
                End If
                ' A value not later than this sentinel means the time could not be read, so the
                ' run stops without moving the watermark.
                If obj > #1/1/2001# Then
                    dServer = CDate(obj)
                Else
                    ModuleMain.PCH("Error! MySQL(CheckIsPaidOnline) time is error!" & vbNewLine & obj, True, False, "")
                    Exit Sub
                End If
            Catch ex As MySqlException
                ModuleMain.PCH("Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False, "")
                If InStr(ex.Message, "DataReader", CompareMethod.Text) > 0 Then conMySQL.Close()
                Exit Sub
            Catch ex As OleDb.OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try
            Try
                MySQLCommand1.CommandText = "SELECT ID, Updated, IsPaidOnline FROM TblBlanks WHERE IsPaidOnline = 1 And Updated > '" & Format(dLast, "yyyy-MM-dd HH:mm:ss") & "'  ORDER BY Updated"
                dr_MySQL = MySQLCommand1.ExecuteReader
            Catch ex As MySqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQL  Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                If dr_MySQL IsNot Nothing Then dr_MySQL.Close()
                dr_MySQL = Nothing
                ModuleMain.PCH(_ErrorText, True, False, "")
                Exit Sub
            Catch ex As OleDb.OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                If dr_MySQL IsNot Nothing Then dr_MySQL.Close()
                dr_MySQL = Nothing
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                If dr_MySQL IsNot Nothing Then dr_MySQL.Close()
                dr_MySQL = Nothing
                Exit Sub
            End Try
            II = 0
            Do While dr_MySQL.Read()
                I = I + 1
                Try
                    II = CInt(dr_MySQL.GetValue(0))
                    ' Each row also moves the SQL Server watermark to its own Updated time. Rows
                    ' come in Updated order, so a failure partway keeps the progress made. The
                    ' final SetParamSQL then replaces it with dServer.
                    strSQL = "UPDATE TblBlanks SET IsPaidOnline = 1 WHERE IsPaidOnline = 0 AND ID = " & II & "; " & vbNewLine & _
                             "UPDATE Param SET ParamValue = '" & Format(dr_MySQL.GetValue(1), "yyyy-MM-dd HH:mm:ss") & "' WHERE ParamName LIKE N'LastSynchroIsPaidOnline'; "
                    SQLCommand1.CommandText = strSQL
                    SQLCommand1.ExecuteNonQuery()
                Catch ex As System.Data.SqlClient.SqlException
                    _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText & "Error! Error N " & CStr(ex.Number) & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                    dr_MySQL.Close() : dr_MySQL = Nothing
                    Exit Sub
                Catch ex As Exception
                    _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                    dr_MySQL.Close() : dr_MySQL = Nothing
                    Exit Sub
                End Try
            Loop
            dr_MySQL.Close() : dr_MySQL = Nothing
            ModuleMain.PCH("Synchro IsPaidOnline:" & CStr(I), True, False, "")
            SetParamSQL("LastSynchroIsPaidOnline", Format(dServer, "yyyy-MM-dd HH:mm:ss"), "   ")
        End If
        ModuleMain.PCH("Synchro IsPaidOnline!", True, False, "")
        Application.DoEvents()
    End Sub

End Class
End Namespace
