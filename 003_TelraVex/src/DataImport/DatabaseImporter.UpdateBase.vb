Imports MySql.Data.MySqlClient
Imports Newtonsoft
Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Brings the local SQL database up to the web update number. It reads the highest update
    ''' number from the web service and the applied number from the local Param table. On some runs
    ''' it reports the local number to the web. It then downloads the updates newer than the local
    ''' number and runs them one by one. The local number is saved after each script that succeeds,
    ''' so a run that fails resumes at the failing script next time.
    ''' </summary>
    Private Sub CheckUpdateBaseNew()
        Dim gOb As Object
        Dim UpdateBaseNumWEB As Integer
        Dim UpdateBaseNumLocal As Integer
        Dim UpdateBaseNum As Integer
        Dim CommandText As String
        Dim Status As Short
        Dim strUpdateBaseNumWEB As String
        Dim CountNewRecords As Integer
        Dim i As Integer
        Try
            DeCrypt("", strPasw)
            DeCrypt("", strPasw)
            ReDim WParams(0)
            wr = GetPostCM("UpdateBase", "maxId", WParams, "telravex", True)

            ' A non-200 code or a reply body that is not numeric sets _Error and ends the method
            ' before the local database is touched.
            If wr.ReturnCode = 200 AndAlso IsNumeric(wr.JsonStr) Then
                gOb = wr.JsonStr
            Else
                _Error = True
                PCH("Error! UpdateBase (maxId) is empty!", True, False, "")
                Exit Sub
            End If

            ' gOb has already passed the numeric check above, so this takes the CInt path. A
            ' number too large for Integer raises and goes to the handler below.
            If IsNumeric(gOb) Then
                UpdateBaseNumWEB = CInt(gOb)
            Else
                UpdateBaseNumWEB = 0
            End If
        Catch ex As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conMySQL.Open()" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        End Try

        Try
            SQLCommand1.CommandType = CommandType.Text
            ' This LIKE has no wildcard. A missing row or a non-numeric value gives 0, so every
            ' web update numbered above 0 then counts as pending.
            SQLCommand1.CommandText = "SELECT ParamValue FROM Param WHERE ParamName LIKE 'UpdateBase'"
            gOb = SQLCommand1.ExecuteScalar
            If IsNumeric(gOb) Then
                UpdateBaseNumLocal = CInt(gOb)
            Else
                UpdateBaseNumLocal = 0
            End If
        Catch sqlex As SqlClient.SqlException
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error! Error N " & sqlex.Number & vbCrLf & sqlex.Message & vbCrLf & sqlex.Procedure
            Exit Sub
        Catch ex As Exception
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        End Try

        PCH("CheckUpdateBase L/I: " & UpdateBaseNumLocal & "/" & UpdateBaseNumWEB, True, False, "")
        ' The report runs when StartCount is 0, 1 or 2, and after that when StartCount is 12, 22,
        ' 32 and so on, because those values leave 2 after Mod 10.
        If StartCount < 2 OrElse StartCount Mod 10 = 2 Then
            Try
                ' Branch 0 uses the plain name. Any other branch appends three digits to the name,
                ' so Branch 7 reads and writes "UpdateBase007".
                If Branch = 0 Then
                    strUpdateBaseNumWEB = GetParamWEB("UpdateBase", "0", False, "")
                Else
                    strUpdateBaseNumWEB = GetParamWEB("UpdateBase" & Format(Branch, "000"), "0", False, "")
                End If

                If IsNumeric(strUpdateBaseNumWEB) Then
                    UpdateBaseNum = CInt(strUpdateBaseNumWEB)
                    ' The web value is written only when it differs from the local one. Any
                    ' failure in this block is swallowed and does not stop the update.
                    If UpdateBaseNumLocal <> UpdateBaseNum Then
                        If Branch <> 0 Then
                            SetParamWEB("UpdateBase" & Format(Branch, "000"), UpdateBaseNumLocal.ToString, "")
                        Else
                            SetParamWEB("UpdateBase", UpdateBaseNumLocal, "")
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

        ' Update scripts run only when the local number is behind the web number. When they are
        ' equal or local is ahead, control goes straight to the final report.
        If UpdateBaseNumLocal < UpdateBaseNumWEB Then
            Try
                ReDim WParams(1)
                WParams(0).ParamName = "LocalUpdateBaseNum"
                WParams(0).ParamValue = CStr(UpdateBaseNumLocal)
                ' The service receives the local number. The loop below still skips any returned
                ' row whose ID is not above it.
                wr = GetPostCM("UpdateBase", "dbUpdates", WParams, "telravex", True)
                If wr.ReturnCode <> 200 Then
                    PCH("Error WebService dbUpdates!", True, False, "")
                    Exit Sub
                End If

                ' DS is cleared first, so the only table is the one named "UpdateBase". Each row
                ' must have ID, CommandText, Status, Comment and ModifDate columns. A missing
                ' column or a NULL value raises in CType, and the outer handler ends the method.
                DT = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(wr.JsonStr)
                DS.Tables.Clear()
                DS.Tables.Add(DT)
                DS.Tables(DS.Tables.Count - 1).TableName = "UpdateBase"
                CountNewRecords = DS.Tables("UpdateBase").Rows.Count
                _CountLoadRecords = 0
            Catch ex As OleDb.OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                Exit Sub
            End Try

            Try
                ' Rows are taken in the order the service returns them, and UpdateBaseNumLocal is
                ' updated as each script is applied.
                For i = 0 To CountNewRecords - 1
                    UpdateBaseNum = CType(DS.Tables("UpdateBase").Rows(i).Item("ID"), Integer)
                    CommandText = CType(DS.Tables("UpdateBase").Rows(i).Item("CommandText"), String)
                    Status = CType(DS.Tables("UpdateBase").Rows(i).Item("Status"), Short)

                    Dim Comment As String = CType(DS.Tables("UpdateBase").Rows(i).Item("Comment"), String)
                    Dim ModifDate As DateTime = CType(DS.Tables("UpdateBase").Rows(i).Item("ModifDate"), DateTime)
                    ' For example, with a local number of 40 and rows 39, 40 and 41, only row 41
                    ' is processed.
                    If UpdateBaseNum <= UpdateBaseNumLocal Then
                        Continue For
                    End If

                    ' Status 0 ends the loop, leaving this row and the rest for a later run.
                    ' Status 1 runs the script. Status 2 only adds one to the in-memory number,
                    ' without running anything or writing Param. Any other status is passed over.
                    Select Case Status
                        Case 0
                            Exit For
                        Case 1
                            Try
                                ' Line breaks are stored as "¤¤" in the script text and are turned
                                ' back into CR LF before it runs.
                                CommandText = Replace(CommandText.Trim, "¤¤", vbCrLf)
                                ' The script gets 900 seconds. The timeout then returns to 50 for
                                ' the Param write and for later commands that share SQLCommand1.
                                SQLCommand1.CommandTimeout = 900
                                SQLCommand1.CommandText = CommandText
                                gOb = SQLCommand1.ExecuteScalar
                                SQLCommand1.CommandTimeout = 50
                                ' Param, UpdateBaseNumLocal and ModuleMain.UpdateBaseNum are
                                ' brought to the same value after each script. A later failure
                                ' then does not cause scripts that were already applied to run
                                ' again.
                                SQLCommand1.CommandText = "UPDATE Param SET ParamValue = " & UpdateBaseNum.ToString & " WHERE ParamName LIKE 'UpdateBase'  "
                                gOb = SQLCommand1.ExecuteNonQuery
                                UpdateBaseNumLocal = UpdateBaseNum
                                ModuleMain.UpdateBaseNum = UpdateBaseNumLocal
                                PCH("UpdateBase N " & UpdateBaseNum, True, False, "")
                            Catch sqlex As SqlClient.SqlException
                                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "UpdateBase N " & UpdateBaseNum & " "
                                _ErrorText = _ErrorText & "Error! Error N " & sqlex.Number & vbCrLf & sqlex.Message & vbCrLf & sqlex.Procedure
                                ' On error number 2714, a script that starts with "CREATE " or
                                ' "ALTER  " (with two spaces) has its first seven characters
                                ' swapped and is retried once. For example, "CREATE PROCEDURE P"
                                ' becomes "ALTER  PROCEDURE P". Mid keeps the length at seven,
                                ' which is why ALTER carries two spaces.
                                If sqlex.Number = 2714 Then
                                    If Left(CommandText, 7).ToUpper = "CREATE " OrElse Left(CommandText, 7).ToUpper = "ALTER  " Then
                                        Mid(CommandText, 1, 7) = IIf(Left(CommandText, 7).ToUpper = "CREATE ", "ALTER  ", "CREATE ")
                                        Try
                                            SQLCommand1.CommandText = CommandText
                                            gOb = SQLCommand1.ExecuteScalar
                                            SQLCommand1.CommandText = "UPDATE Param SET ParamValue = " & UpdateBaseNum.ToString & " WHERE ParamName LIKE 'UpdateBase'  "
                                            gOb = SQLCommand1.ExecuteNonQuery
                                            UpdateBaseNumLocal = UpdateBaseNum
                                            ModuleMain.UpdateBaseNum = UpdateBaseNumLocal
                                            PCH("UpdateBase N " & UpdateBaseNum, True, False, "")
                                            ' After a successful retry, the loop moves to the next
                                            ' row. Without this line, control would fall through
                                            ' to Exit Sub below.
                                            Continue For
                                        Catch ex As Exception
                                            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "UpdateBase N " & UpdateBaseNum & " "
                                            _ErrorText = _ErrorText & "Error! (Alter)" & vbCrLf & ex.Message
                                            Exit Sub
                                        End Try
                                    End If
                                End If
                                ' Any other SQL error ends the whole method and skips the final
                                ' web report. This path does not set _Error, unlike the general
                                ' handler below.
                                Exit Sub
                            Catch ex As Exception
                                _Error = True
                                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                                _ErrorText = _ErrorText & "Error!" & vbCrLf & "UpdateBase N " & UpdateBaseNum & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                                Exit Sub
                            End Try
                        Case 2
                            UpdateBaseNumLocal = UpdateBaseNumLocal + 1
                    End Select
                Next
            Catch sqlex As SqlClient.SqlException
                ' This handler does not exit, so control continues to the final report with
                ' whatever number was reached.
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error! Error N " & sqlex.Number & vbCrLf & sqlex.Message & vbCrLf & sqlex.Procedure
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                Exit Sub
            End Try
        End If

        Try
            ' The number reported here includes any Status 2 increments, which were never written
            ' to the local Param table.
            If IsUpdateSynchronizationStatusWEB Then
                If Branch <> 0 Then
                    SetParamWEB("UpdateBase" & Format(Branch, "000"), UpdateBaseNumLocal.ToString, "")
                Else
                    SetParamWEB("UpdateBase", UpdateBaseNumLocal, "")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs only while IsInternetPayment is not Enable. The service reply sets IsInternetPayment
    ''' and IsBranchOrders, and once payment becomes Enable, later calls do nothing.
    ''' </summary>
    Private Sub CheckStructureBase()
        If IsInternetPayment <> TypeCheck.Enable Then
            Try
                ReDim WParams(2)
                WParams(0).ParamName = "IsInternetPayment"
                WParams(0).ParamValue = CStr(0)
                WParams(1).ParamName = "IsBranchOrders"
                WParams(1).ParamValue = CStr(0)
                wr = GetPostCM("Procedure", "checkStructureBase", WParams, "telravex", False)
                wr.JsonStr = ReplQuotes(wr.JsonStr)
                ' Square brackets are removed from the reply text before the fields are read with
                ' GetFromJson.
                wr.JsonStr = Replace(wr.JsonStr, "[", "")
                wr.JsonStr = Replace(wr.JsonStr, "]", "")

                Dim gOb As Object
                If wr.ReturnCode = 200 Then
                    gOb = GetFromJson(wr.JsonStr, "IsInternetPayment")
                    ' A positive value becomes Enable, and zero or a negative value becomes
                    ' Disable. A non-numeric value leaves the current flag as it is. The same rule
                    ' applies to IsBranchOrders.
                    If IsNumeric(gOb) Then
                        IsInternetPayment = IIf(CInt(gOb) > 0, TypeCheck.Enable, TypeCheck.Disable)
                    End If
                    gOb = GetFromJson(wr.JsonStr, "IsBranchOrders")
                    If IsNumeric(gOb) Then
                        IsBranchOrders = IIf(CInt(gOb) > 0, TypeCheck.Enable, TypeCheck.Disable)
                    End If
                Else
                    ' On a non-200 code both flags keep their current values, and the summary line
                    ' below is still logged.
                    PCH("Error! WebService MySQL checkStructureBase is error!", True, False, "")
                    gOb = 0
                End If

                PCH("CheckStructureBase! IsInternetPayment: " & (CInt(IsInternetPayment)).ToString & ",  IsBranchOrders: " & (CInt(IsBranchOrders)).ToString, True, False, "")
            Catch ex As MySqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQLError!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                PCH(_ErrorText, True, False, "")
                ' Only a MySqlException leads to ConnectMySQL(True). The other handlers just
                ' append to _ErrorText.
                ConnectMySQL(True)
            Catch ex As OleDb.OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQL Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQL Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works out from the web service whether this installation is central and how many branches
    ''' exist, then stores IsCenter and BranchID in local parameters.
    ''' </summary>
    Private Sub CheckIsCenter()
        ' IsCenter is cleared first, so every early exit below leaves it False and writes no local
        ' parameters.
        IsCenter = False
        Dim gOb As Object

        Try
            ReDim WParams(1)
            WParams(0).ParamName = "Branch"
            WParams(0).ParamValue = CStr(Branch)
            wr = GetPostCM("Branches", "isCentral", WParams, "telravex", False)

            If wr.ReturnCode = 200 Then
                ' A non-numeric reply makes CInt raise. The general handler then sets _Error and
                ' ends the method.
                gOb = CInt(wr.JsonStr)
            Else
                _Error = True
                PCH("Error! WebService MySQL isCentral is error!", True, False, "")
                gOb = 0
                Exit Sub
            End If

            If IsNumeric(gOb) Then
                ' A reply of 1 means central, and so does a reply of 0 when Branch is 0. A reply
                ' of 0 with Branch 5 leaves IsCenter False.
                If Val(gOb) = 1 OrElse (Val(gOb) = 0 And Branch = 0) Then
                    IsCenter = True
                End If
            Else
                _Error = True
                PCH("Error! WebService MySQL isCentral return error!", True, False, "")
                Exit Sub
            End If

            ReDim WParams(0)
            wr = GetPostCM("Branches", "count", WParams, "telravex", False)
            wr.JsonStr = ReplQuotes(wr.JsonStr)
            ' A failed branch count sets _Error but does not exit. BranchCount becomes 0, and the
            ' local parameters are still updated.
            If wr.ReturnCode = 200 AndAlso IsNumeric(wr.JsonStr) Then
                gOb = CInt(wr.JsonStr)
            Else
                _Error = True
                PCH("Error! WebService MySQL Branches count is error!", True, False, "")
                gOb = 0
            End If

            If IsNumeric(gOb) Then
                BranchCount = CInt(gOb)
            Else
                BranchCount = 0
            End If

        Catch ex As OleDb.OleDbException
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            conMySQL.Close()
            Exit Sub
        Catch ex As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            conMySQL.Close()
            Exit Sub
        End Try

        gOb = GetParamSQL("IsCenter", IIf(IsCenter, "1", "0"), True, "")

        ' The stored value is compared as the text "1" or "0" and is rewritten only when it does
        ' not match the computed IsCenter.
        If (IsCenter And gOb = "1") OrElse (Not IsCenter And gOb = "0") Then
        Else
            SetParamSQL("IsCenter", IIf(IsCenter, 1, 0), "   ")
        End If

        ' The stored BranchID is converted to Double for the comparison. For example, a stored 2
        ' with Branch 3 is overwritten with "3".
        If Branch <> CType(GetParamSQL("BranchID", "-1", Branch <> 0, ""), Double) Then
            SetParamSQL("BranchID", Branch.ToString, "   ")
        End If
        PCH("Center is " & IIf(IsCenter, "True", "False") & ", BranchCount = " & BranchCount, True, False, "")
    End Sub

    ''' <summary>
    ''' Sends an order's synchronization status to the web service, but only when
    ''' IsUpdateSynchronizationStatusWEB is set. Otherwise nothing is sent.
    ''' </summary>
    Private Sub SetSynchronizationStatusWEB(ByVal OrderID As Integer, ByVal Status As Byte, Optional ByVal ForSmallerOnly As Boolean = True)
        If IsUpdateSynchronizationStatusWEB Then
            Try
                ReDim WParams(2)
                WParams(0).ParamName = "Status"
                WParams(0).ParamValue = CStr(Status)
                WParams(1).ParamName = "OrderID"
                WParams(1).ParamValue = CStr(OrderID)
                wr = GetPostCM("Blanks", "udpadeSynchronizationStatus", WParams, "telravex", False)

                Dim gOb As Object
                ' Only the return code is checked, and the response body is not read. A non-200
                ' code sets _Error and skips the log line below.
                If wr.ReturnCode = 200 Then
                    gOb = 1
                Else
                    _Error = True
                    PCH("Error! WebService MySQL SynchronizationStatusWEB is error!", True, False, "")
                    gOb = 0
                    Exit Sub
                End If

                PCH("Update WebSynchronizationStatus = " & Status & "?", True, False, "")
            Catch ex As MySqlException
                ' Each handler sets _Error and logs the whole accumulated _ErrorText, not only the
                ' new message.
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbCrLf & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                PCH(_ErrorText, True, False, "")
                Exit Sub
            Catch ex As Exception
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbCrLf & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                PCH(_ErrorText, True, False, "")
                Exit Sub
            End Try
        End If
    End Sub
End Class
End Namespace
