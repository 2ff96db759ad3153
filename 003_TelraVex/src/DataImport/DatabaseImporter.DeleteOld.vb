' Removes stale order data. At the central site it deletes old order HTML pages and scan files
' from the FTP server. At a branch it clears the coded part of old forms in TblBlanks and deletes
' their local HTML copies. Both public routines decide the site's role through CheckIsBranch,
' which reads TblBranches over MySQL, and then make sure the SQL Server connection behind
' SQLCommand1 is open. Server files are matched to TblBlanks rows by numeric ID, and each row's
' Sent date and State decide whether its file is deleted. Errors go to _ErrorText or _Error,
' progress is logged through PCH, and the branch routine stores its finished cut-off in the INI
' key FirstKeepDateRedTable.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BRIVABEX.MailTools

Namespace DataImport

    Partial Public Class DatabaseImporter

#Region "Удаление старых данных"

        ''' <summary>
        ''' Runs two passes with one FTP object: first the orders folder, then the scans folder. A
        ''' file whose ID has no valid Sent date is kept, because Now stands in for that date and
        ''' the difference is zero days.
        ''' </summary>
        Public Sub DeleteOldOrders()

            ' Proceeds only at the centre: Branch positive, CheckIsBranch false and IsCenter set.
            ' CheckIsBranch runs MySQL queries and can run again when the log message is built.
            If Branch <= 0 OrElse CheckIsBranch() OrElse IsCenter = False Then
                PCH("Operation is not correct! Branch = " & Branch & ", CheckIsBranch = " & CheckIsBranch() & ", IsCenter = " & IsCenter, True, False, "")
                Exit Sub
            End If

            ' A second guard: with BranchCount below 2 the run ends before any setting is read.
            If BranchCount < 2 Then
                PCH("Operation is not correct! BranchCount = " & BranchCount, True, False, "")
                Exit Sub
            End If


            ' The age limit in days comes from the INI key DeleteOldOrders. A non-numeric value
            ' falls back to 60 and anything below 40 is raised to 40, so "25" gives 40 and "90"
            ' gives 90. The variable is then reused as scratch for names and query results, so
            ' OldOrderDay keeps the limit.
            Dim tmpOrderOldDay = CommonNET.GetParamINI("DeleteOldOrders", "60")
            tmpOrderOldDay = If(IsNumeric(tmpOrderOldDay), CInt(tmpOrderOldDay), 60)
            tmpOrderOldDay = IIf(tmpOrderOldDay < 40, 40, tmpOrderOldDay)
            Dim OldOrderDay As Integer = tmpOrderOldDay
            PCH("Start DeleteOldOrders. " & OldOrderDay & " days", True, False, "")

            ' _Error is cleared before ConnectMSSQL so that a flag left by an earlier step does
            ' not stop this run. If the connection attempt sets it, the method ends before
            ' touching the FTP server.
            If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL(False)
                If _Error Then
                    Exit Sub
                End If
            End If

            Dim DelHTML As Integer = 0
            Dim RedTableId As Integer
            Dim FTPDirList() As String


            Try
                objFTP.RemoteHostFTPServer = FTP_Server
                objFTP.RemotePassword = FTP_Password
                objFTP.RemoteUser = FTP_Login
                objFTP.RemotePort = 21

                Dim RemotePath As String
                ' A slash is added only when FTP_Dir does not end with one, so "site" and "site/"
                ' give "site/orders".
                RemotePath = FTP_Dir & IIf(Right(FTP_Dir, 1) = "/", "", "/") & "orders"
                objFTP.RemotePath = RemotePath
                objFTP.CheckCloseConnection()
                objFTP.Login()

                FTPDirList = objFTP.GetFtpFileList("*.*")
            Catch ex As Exception
                ' A failed login or listing ends the method with the details in _ErrorText, and
                ' _Error is left as it was.
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try
            ' With the list sorted, names of equal length, which here means equal-length IDs, are
            ' handled in ascending order.
            Array.Sort(FTPDirList)

            Dim CurSent As Date

            ' If the FTP object flags an error, the orders pass is skipped, but the scans pass
            ' below still runs.
            If objFTP.ErrorFTP Then
                _Error = True
            Else
                Try
                    For i As Integer = 0 To UBound(FTPDirList)
                        ' A name counts as a TblBlanks ID only if it is a bare number shorter than
                        ' 10 characters once ".html" is removed, ignoring case. "1234.HTML" gives
                        ' 1234, while "index.html" is skipped. Nine digits at most keeps CInt
                        ' within Integer range.
                        tmpOrderOldDay = Replace(FTPDirList(i), ".html", "", 1, -1, CompareMethod.Text)
                        If Len(tmpOrderOldDay) < 10 AndAlso IsNumeric(tmpOrderOldDay) Then
                            RedTableId = CInt(tmpOrderOldDay)

                            ' Sent and State are read with separate scalar queries. A missing row
                            ' returns nothing, which fails IsDate and keeps the file.
                            SQLCommand1.CommandText = "SELECT Sent FROM TblBlanks WHERE ID = " & RedTableId
                            Try

                                tmpOrderOldDay = SQLCommand1.ExecuteScalar()
                                CurSent = If(IsDate(tmpOrderOldDay), CDate(tmpOrderOldDay), Now)

                                ' DateDiff counts calendar-day boundaries, so with a 60-day limit
                                ' a form sent 61 dates ago is removed, whatever the time of day.
                                If DateDiff(DateInterval.Day, CurSent, Now) > OldOrderDay Then

                                    SQLCommand1.CommandText = "SELECT State FROM TblBlanks WHERE ID = " & RedTableId
                                    tmpOrderOldDay = SQLCommand1.ExecuteScalar()
                                    ' In the orders folder only State exactly 1 qualifies.
                                    If IsNumeric(tmpOrderOldDay) AndAlso CInt(tmpOrderOldDay) = 1 Then
                                        'Delete file on Server
                                        PCH("Delete file " & FTPDirList(i) & " on server. Sent: " & Format(CurSent, "dd/MM/yy"), True, False, "")
                                        objFTP.DeleteFtpFile(FTPDirList(i))
                                        ' A failed delete is logged and the loop moves on; only
                                        ' successful deletes are counted.
                                        If objFTP.ErrorFTP Then
                                            PCH("Not complete!", True, False, "")
                                        Else
                                            DelHTML = DelHTML + 1
                                        End If
                                    End If
                                End If

                            Catch ex As SqlException
                                ' A database error ends the whole method, so the scans pass does
                                ' not run either.
                                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                                Exit Sub
                            Catch ex As Exception
                                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                                Exit Sub
                            End Try
                        End If
                    Next
                    PCH("Deleted " & DelHTML & " HTML files on server with RedTable!", True, False, "")
                Catch ex As Exception
                    _Error = True
                    PCH(ex.Message, True, False, "")
                End Try
            End If

            ' The second pass reuses objFTP with an empty user and password, on a scans folder
            ' derived from FTP_Dir.
            PCH("Start Delete Old Scans.", True, False, "")
            ' The counter is reused for scans, so the order-page total appears only in the earlier
            ' log line.
            DelHTML = 0
            Try
                objFTP.RemoteHostFTPServer = FTP_Server
                objFTP.RemotePassword = ""
                objFTP.RemoteUser = ""
                If InStr(FTP_Dir, "copiers/", CompareMethod.Text) > 0 Then
                    ' The scans folder comes from the part of FTP_Dir before "/htdocs/", dropping
                    ' the first "copiers/" and adding ".hosting.example":
                    ' "copiers/shop/htdocs/www" gives "../telravex/Scans/shop.hosting.example".
                    ' Without "/htdocs/", Left gets -1 and throws, and the method ends in the
                    ' handler below.
                    objFTP.RemotePath = "../telravex/Scans/" & Replace(Left(FTP_Dir, InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) - 1), "copiers/", "", 1, 1, CompareMethod.Binary) & ".hosting.example"
                Else
                    ' Without "copiers/", the part of FTP_Dir before "/htdocs/" is used as is, so
                    ' "shop/htdocs/www" gives "../telravex/Scans/shop".
                    objFTP.RemotePath = "../telravex/Scans/" & Left(FTP_Dir, InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) - 1)
                End If
                objFTP.RemotePort = 21
                objFTP.CheckCloseConnection()
                objFTP.Login()

                FTPDirList = objFTP.GetFtpFileList("*.*")
                Array.Sort(FTPDirList)
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try
            ' Unlike the first pass, an FTP error here ends the method.
            If objFTP.ErrorFTP Then
                _Error = True
                Exit Sub
            End If

            Try
                For i As Integer = 0 To UBound(FTPDirList)
                    If FTPDirList(i).Length > 0 Then
                        ' The ID is the text before the first dot, so "1234.jpg" and
                        ' "1234.scan.pdf" both give 1234. An empty entry is passed on unchanged
                        ' and then fails IsNumeric.
                        tmpOrderOldDay = Left(FTPDirList(i), InStr(FTPDirList(i), ".", CompareMethod.Binary) - 1)
                    Else
                        tmpOrderOldDay = FTPDirList(i)
                    End If
                    If Len(tmpOrderOldDay) < 10 AndAlso IsNumeric(tmpOrderOldDay) Then
                        RedTableId = CInt(tmpOrderOldDay)

                        SQLCommand1.CommandText = "SELECT Sent FROM TblBlanks WHERE ID = " & RedTableId
                        Try

                            tmpOrderOldDay = SQLCommand1.ExecuteScalar()
                            CurSent = If(IsDate(tmpOrderOldDay), CDate(tmpOrderOldDay), Now)

                            If DateDiff(DateInterval.Day, CurSent, Now) > OldOrderDay Then

                                SQLCommand1.CommandText = "SELECT State FROM TblBlanks WHERE ID = " & RedTableId
                                tmpOrderOldDay = SQLCommand1.ExecuteScalar()
                                ' Any positive State allows a scan to be deleted, a wider test
                                ' than the State = 1 used for order pages.
                                If IsNumeric(tmpOrderOldDay) AndAlso CInt(tmpOrderOldDay) > 0 Then
                                    'Delete file on Server
                                    PCH("Delete file " & FTPDirList(i) & " on server. Sent: " & Format(CurSent, "dd/MM/yy"), True, False, "")
                                    objFTP.DeleteFtpFile(FTPDirList(i))
                                    If objFTP.ErrorFTP Then
                                        PCH("Not complete!", True, False, "")
                                    Else
                                        DelHTML = DelHTML + 1
                                    End If
                                End If
                            End If

                        Catch ex As SqlException
                            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                            Exit Sub
                        Catch ex As Exception
                            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                            Exit Sub
                        End Try
                    End If
                Next
                PCH("Deleted " & DelHTML & " SCAN files on server with RedTable!", True, False, "")
                ' When enabled, the finish time and the day limit are published under a per-branch
                ' key: Branch 7 with 60 days writes "DeleteOldOrders007" as "yyyy-MM-dd HH:mm:ss
                ' (60)".
                If IsUpdateSynchronizationStatusWEB Then
                    If Branch <> 0 Then
                        SetParamWEB("DeleteOldOrders" & Format(Branch, "000"), Format(Now, "yyyy-MM-dd HH:mm:ss") & " (" & OldOrderDay & ")", "")
                    Else
                        SetParamWEB("DeleteOldOrders", Format(Now, "yyyy-MM-dd HH:mm:ss") & " (" & OldOrderDay & ")", "")
                    End If
                End If
            Catch ex As Exception
                _Error = True
                PCH(ex.Message, True, False, "")
            Finally
                ' The FTP session is closed once the scans loop has been entered, whether the loop
                ' finished or threw.
                objFTP.CheckCloseConnection()
            End Try

        End Sub


        ''' <summary>
        ''' Branch-side cleanup: for forms sent before a month-aligned cut-off, it deletes the local
        ''' HTML copy and sets Codes to NULL in TblBlanks, one row at a time.
        ''' </summary>
        Public Sub DeleteOldRedTable()

            Dim IsBranch As Boolean = CheckIsBranch()
            PCH("Delete OldRedTable! Branch = " & Branch & ", CheckIsBranch = " & IsBranch & ", IsCenter = " & IsCenter, True, False, "")

            ' Runs only on a branch, the reverse of the guard in DeleteOldOrders; otherwise the
            ' method only logs.
            If Branch > 0 AndAlso IsBranch AndAlso IsCenter = False Then
                ' DeleteRedTableDay works as both switch and day of month: a missing or
                ' non-numeric value, or one below 6, disables the cleanup.
                Dim tmpDeleteDay = CommonNET.GetParamINI("DeleteRedTableDay", "0")
                Dim DeleteDay As Integer = If(IsNumeric(tmpDeleteDay), CInt(tmpDeleteDay), 0)
                If DeleteDay < 6 Then
                    PCH("DeleteRedTableDay = " & DeleteDay, True, False, "")
                    Exit Sub
                End If

                tmpDeleteDay = CommonNET.GetParamINI("RedTableKeepMonths", "1")
                Dim KeepMonths As Integer = If(IsNumeric(tmpDeleteDay), CInt(tmpDeleteDay), 1)
                KeepMonths = IIf(KeepMonths < 1, 1, KeepMonths)

                Dim dDel As Date
                ' DateSerial rolls a day beyond the month's length into the next month. The
                ' comparison is against midnight, so on day DeleteDay itself any time after 00:00
                ' takes the first branch.
                dDel = DateSerial(Year(Now), Month(Now), DeleteDay)
                If Now > dDel Then
                    ' Cut-off is the first of the month KeepMonths months back once today is past day
                    ' DeleteDay, otherwise one month further back. With DeleteDay 10 and one month
                    ' kept, on the 15th forms sent before the first of last month are cleared; on
                    ' the 5th, those sent before the first of the month before that.
                    dDel = DateAdd(DateInterval.Month, -1 * KeepMonths, DateSerial(Year(Now), Month(Now), 1))
                Else
                    dDel = DateAdd(DateInterval.Month, -1 * KeepMonths - 1, DateSerial(Year(Now), Month(Now), 1))
                End If
                ' FirstKeepDateRedTable holds the last completed cut-off as yyyyMMdd; anything
                ' that is not eight digits is read as 20000101.
                Dim tmpFirstKeepDateRedTable As Object = CommonNET.GetParamINI("FirstKeepDateRedTable", "20000101")
                Dim FirstKeepDateRedTable As String
                If IsNumeric(tmpFirstKeepDateRedTable) AndAlso tmpFirstKeepDateRedTable.ToString.Length = 8 Then
                    FirstKeepDateRedTable = CStr(tmpFirstKeepDateRedTable)
                Else
                    FirstKeepDateRedTable = "20000101"
                End If
                ' If this cut-off was already completed, the run stops before connecting to SQL
                ' Server.
                If Format(dDel, "yyyyMMdd") = FirstKeepDateRedTable Then
                    PCH("FirstKeepDateRedTable = FirstKeepDate (" & FirstKeepDateRedTable & ")", True, False, "")
                    Exit Sub
                Else
                    PCH("Previus FirstKeepDateRedTable = " & FirstKeepDateRedTable, True, False, "")
                    PCH("Start Delete Old Blanks with RedTable. FirstKeepDateRedTable = " & Format(dDel, "dd/MM/yyyy"), True, False, "")

                    If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                        _Error = False
                        ConnectMSSQL(False)
                        If _Error Then
                            Exit Sub
                        End If
                    End If

                    Dim DelRedTable As Integer = 0
                    Dim RedTableId As Integer
                    Dim NewFirstKeepDateRedTable As String = Format(dDel, "yyyyMMdd")

                    Try
                        Do
                            ' Rows are walked in ascending ID: each query takes the smallest
                            ' qualifying ID above the last one handled, starting from 0. The
                            ' yyyyMMdd literal is a date format SQL Server reads regardless of
                            ' language settings. MIN over no rows yields NULL, which fails
                            ' IsNumeric and ends the loop.
                            SQLCommand1.CommandText = "SELECT MIN([ID]) FROM TblBlanks WHERE CodesChanged = 0 AND Sent < '" & NewFirstKeepDateRedTable & "' AND [ID] > " & RedTableId & " AND (NOT (Codes IS NULL)) "
                            tmpFirstKeepDateRedTable = SQLCommand1.ExecuteScalar()
                            If Not IsNumeric(tmpFirstKeepDateRedTable) Then
                                Exit Do
                            End If

                            RedTableId = tmpFirstKeepDateRedTable

                            ' A missing HTML file is only logged; its row is still cleared.
                            If File.Exists(OrdersFolder & "\OrderForms\" & RedTableId & ".html") Then
                                File.Delete(OrdersFolder & "\OrderForms\" & RedTableId & ".html")
                                PCH("Delete old blank: " & OrdersFolder & "\OrderForms\" & RedTableId & ".html", True, False, "")
                            Else
                                PCH("Old blank: " & OrdersFolder & "\OrderForms\" & RedTableId & ".html - is not found!", True, False, "")
                            End If

                            ' A row with NULL Codes no longer matches the MIN query.
                            SQLCommand1.CommandText = "UPDATE TblBlanks SET Codes = NULL WHERE  [ID] = " & RedTableId
                            SQLCommand1.ExecuteNonQuery()

                            PCH("Delete RedTable ID = " & RedTableId, True, False, "")
                            DelRedTable += 1
                        Loop
                        ' The cut-off is saved only after the loop ends without an exception. A
                        ' failed run is therefore repeated next time, though rows already cleared
                        ' no longer match.
                        CommonNET.SetParamINI("FirstKeepDateRedTable", NewFirstKeepDateRedTable)
                    Catch ex As SqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "MS SQL Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                        ' On error the SQL Server connection is closed, so the next public call
                        ' reconnects through ConnectMSSQL.
                        conCopyM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "MS SQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                        conCopyM_Exec.Close()
                        Exit Sub
                    End Try

                    PCH("Finish Delete Old Blanks with RedTable. Count = " & DelRedTable, True, False, "")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True only when the TblBranches row for Branch has IsCentral 0 and the table has
        ''' at least one row. A missing row returns a non-numeric value, so the result is False.
        ''' </summary>
        Private Function CheckIsBranch() As Boolean

            Dim tmp As Boolean = False


            'Checking is Center
            If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
                ' If MySQL cannot be opened, the function exits with its default return value,
                ' False.
                _Error = False
                ConnectMySQL(False)
                If _Error Then
                    Exit Function
                End If
            End If

            MySQLCommand1.CommandText = "SELECT IsCentral FROM TblBranches WHERE Id = " & Branch
            Try
                Dim NeedBlanks = MySQLCommand1.ExecuteScalar()
                If IsNumeric(NeedBlanks) AndAlso Val(NeedBlanks) = 0 Then tmp = True

                MySQLCommand1.CommandText = "SELECT COUNT(*) FROM TblBranches "
                NeedBlanks = MySQLCommand1.ExecuteScalar()
                ' The count can only keep tmp True or make it False, never turn False into True.
                If Not (tmp AndAlso IsNumeric(NeedBlanks) AndAlso Val(NeedBlanks) > 0) Then tmp = False

            Catch ex As MySqlException
                ' On any exception the connection is closed and the current tmp is returned, so a
                ' failed count after IsCentral read 0 still gives True. Only this handler also
                ' writes the error to the log.
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "MySQL  Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conMySQL.Close()
                PCH(_ErrorText, True, False, "")
                Return tmp
            Catch ex As OleDb.OleDbException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conMySQL.Close()
                Return tmp
            Catch ex As Exception
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conMySQL.Close()
                Return tmp
            End Try
            ' The result is logged only on the path without errors.
            PCH("Branch is " & IIf(tmp, "True", "False"), True, False, "")
            Return tmp
        End Function


#End Region

    End Class

End Namespace
