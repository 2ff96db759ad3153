' Synchronizes order codes between the SQL Server table TblBlanks and a web service, in three
' passes chosen by Branch and IsCenter. On a branch, CheckRedTable walks rows flagged CodesChanged
' = 1 in ascending ID order. For each one it uploads the order's HTML and codes, reports status 3
' to the web side and clears the flag. On the center it fetches orders from the web service and
' downloads them instead, while CheckRedTable_UploadFromCenter and CheckRedTableForCentrFull
' handle the center's own flagged rows and recently sent orders still lacking codes. All three
' share SQLCommand1, DS, WParams, wr, _Error and _ErrorText instead of passing values, and _Error
' is reset before each order and read after each helper call to decide whether the next step runs.
Imports System.Data.SqlClient

Imports Newtonsoft.Json

Namespace DataImport
Partial Public Class DatabaseImporter

#Region "CheckRedTable"

    Public Sub CheckRedTable()

        ' A Branch of zero or below turns off every pass in this file.
        If Branch <= 0 Then
            Exit Sub
        End If

        PCH("Start CheckRedTable", True, False, "")

        Dim r As Object
        Dim countUp As Integer
        Dim OrderUp As Integer
        Dim OrderLast As Integer = 0

        ' The open connection is reused; ConnectMSSQL reports failure only through _Error, which
        ' is cleared first so a value left by an earlier call does not end the method.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then Exit Sub
        End If

        countUp = 0

        If Not IsCenter Then
            ' The count is only logged; the loop below selects by flag alone, without the LastID
            ' bound used here.
            SQLCommand1.CommandText = "SELECT COUNT(ID) FROM TblBlanks WHERE CodesChanged = 1 AND ID <= " & LastID
            Try
                r = SQLCommand1.ExecuteScalar()
                PCH("Count changed:" & r.ToString, True, False, "")
            Catch ex As SqlException
                ' SQL failures are appended to _ErrorText with a timestamp and end the method
                ' without setting _Error or writing the closing log lines.
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error(3)! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error(4)!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try

            ' Each pass takes the smallest flagged ID above the previous one, so an order whose
            ' upload fails keeps its flag but is not retried in this call. Example: flagged IDs 5,
            ' 9 and 12 give OrderLast 5, 9, 12 and then 0.
            Do
                ' Reset per order so one failed order does not block the ones after it.
                _Error = False
                SQLCommand1.CommandText = "SELECT TOP 1 ID FROM TblBlanks WHERE CodesChanged = 1 AND ID > " & OrderLast & " ORDER BY ID "
                Try
                    r = SQLCommand1.ExecuteScalar()
                Catch ex As SqlException
                    _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText & "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                    Exit Sub
                End Try

                ' ExecuteScalar returns Nothing when no row matches; IsNumeric rejects it,
                ' OrderLast becomes 0 and the loop ends.
                OrderLast = CInt(IIf(IsNumeric(r), r, 0))

                If OrderLast > 0 Then

                    PCH("-----------------", True, False, "")

                    PCH("CheckRedTable OrderID: " & OrderLast, True, False, "")

                    UploadOrderHtml(OrderLast)

                    ' The upload result is read from both objFTP.ErrorFTP and _Error; on failure
                    ' the row keeps CodesChanged = 1, so a later run selects it again.
                    If objFTP.ErrorFTP Or _Error Then

                        _Error = True
                        PCH("Finish upload Order:" & OrderLast & " - Error!", True, False, "")

                    Else

                        'start UploadStatus
                        UpdateCodes(OrderLast, True)

                        If Not _Error Then
                            ' The web status call is retried once; if the retry also fails, _Error
                            ' stays set and the local flag is not cleared.
                            SetSynchronizationStatusWEB(OrderLast, 3, False)
                            If _Error Then
                                _Error = False
                                SetSynchronizationStatusWEB(OrderLast, 3, False)
                            End If

                        End If

                        If Not _Error Then
                            ' Clearing the flag is the last step, reached only when the upload,
                            ' the code update and the status call all succeeded; ExecuteScalar is
                            ' used here just to run the UPDATE.
                            SQLCommand1.CommandText = "UPDATE TblBlanks SET CodesChanged = 0 WHERE ID = " & OrderLast
                            Try
                                r = SQLCommand1.ExecuteScalar()
                                PCH("Upload Status - OK.", True, False, "")
                                countUp = countUp + 1
                            Catch ex As SqlException
                                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                                _ErrorText = _ErrorText & "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure & vbNewLine
                                Exit Sub
                            Catch ex As Exception
                                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine
                                Exit Sub
                            End Try
                        End If

                    End If

                End If

                ' Lets the Windows Forms message queue be processed between orders so the form
                ' stays responsive during a long run.
                System.Windows.Forms.Application.DoEvents()

            Loop While OrderLast > 0

            ' Flags still set on rows with ModifDate more than two months old are cleared in bulk,
            ' so orders that keep failing stop being picked up; SELECT @@rowcount returns how many
            ' were cleared. This statement has no Try, so an exception here leaves the method.
            SQLCommand1.CommandText = "UPDATE TblBlanks SET CodesChanged = 0 WHERE CodesChanged = 1 AND ModifDate < DATEADD(mm, -2, GETDATE()); SELECT @@rowcount;"
            r = SQLCommand1.ExecuteScalar()

            PCH("SET CodesChanged = 0 for old records: " & r, True, False, "")

        Else

            Try
                WParams = New WParam(2) {}
                WParams(0).ParamName = "Status"
                WParams(0).ParamValue = 3
                WParams(1).ParamName = "LastID"
                WParams(1).ParamValue = LastID
                ' Asks the web service for orders with status 3 after LastID; any reply other than
                ' HTTP 200 is logged and ends the method.
                wr = GetPostCM("Blanks", "getOrdersWithStatus", WParams, "telravex", False)
                If wr.ReturnCode <> 200 Then
                    PCH("Error! WebService MySQL Blanks/getOrdersWithStatus is error!", True, False, "")
                    Exit Sub
                End If

                ' The JSON body becomes a DataTable stored in DS as OrdersWithStatus, after
                ' removing any tables left in DS; the loop below reads order IDs from it by row
                ' index.
                DT = JsonConvert.DeserializeObject(Of DataTable)(wr.JsonStr)

                DS.Tables.Clear()
                DS.Tables.Add(DT)
                DS.Tables(DS.Tables.Count - 1).TableName = "OrdersWithStatus"

                OrderUp = DS.Tables("OrdersWithStatus").Rows.Count

            Catch ex As MySql.Data.MySqlClient.MySqlException
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQL(10)  Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                PCH(_ErrorText, True, False, "")
                Exit Sub
            Catch ex As OleDb.OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error(11)!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error(12)!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try

            countUp = 0
            For i = 0 To OrderUp - 1

                ' Checked before each order; the flag is reset when acted on so the next run
                ' starts normally, and DS is cleared here because the cleanup at the end is
                ' skipped.
                If _terminate Then

                    _terminate = False
                    _ErrorText = _ErrorText & "Terminate!"

                    DS.Tables.Clear()
                    Exit Sub

                End If

                _Error = False
                System.Windows.Forms.Application.DoEvents()

                PCH("-----------------", True, False, "")

                PCH("CheckRedTable OrderID: " & DS.Tables("OrdersWithStatus").Rows(i)("ID"), True, False, "")

                'start UploadOrder
                DownloadHTML(CInt(DS.Tables("OrdersWithStatus").Rows(i)("ID")))

                ' Unlike the branch path, the download result gets no separate check; whatever
                ' _Error DownloadHTML and UpdateCodes leave decides whether the status call runs.
                UpdateCodes(CInt(DS.Tables("OrdersWithStatus").Rows(i)("ID")), False)

                'start UploadStatus
                If Not _Error Then

                    ' Status 2 is reported here; on failure the MySQL connection is reopened with
                    ' ConnectMySQL before the single retry.
                    SetSynchronizationStatusWEB(CInt(DS.Tables("OrdersWithStatus").Rows(i)("ID")), 2, False)
                    If _Error Then
                        _Error = False
                        ConnectMySQL(False)
                        SetSynchronizationStatusWEB(CInt(DS.Tables("OrdersWithStatus").Rows(i)("ID")), 2, False)
                    End If

                End If

                ' Counts every order visited, including those whose download or status call
                ' failed.
                countUp = countUp + 1

                System.Windows.Forms.Application.DoEvents()
            Next

        End If

        ' Releases the fetched table; an exception from clearing is ignored so the closing log
        ' lines are still written.
        Try
            DS.Tables.Clear()
        Catch
        End Try

        PCH("Updated:" & countUp, True, False, "")
        PCH("Check RedTable finish!", True, False, "")
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Runs only on the center with IsUploadRedTableFromCenter set, and processes the center's own
    ''' rows (BranchId = Branch) that have non-empty Codes, pushing codes through UpdateCodes with
    ''' no HTML upload and no web status call.
    ''' </summary>
    Public Sub CheckRedTable_UploadFromCenter()

        If Branch <= 0 Then
            Exit Sub
        End If

        If Not IsCenter Or Not IsUploadRedTableFromCenter Then
            Exit Sub
        End If

        PCH("Start CheckRedTable_UploadFromCenter", True, False, "")

        Dim r As Object
        Dim OrderLast As Integer = 0

        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then Exit Sub
        End If

        Dim countUp As Integer = 0

        ' Rows with NULL or zero-length Codes are excluded here and in the loop, so their flags
        ' are left for the two-month cleanup at the end.
        SQLCommand1.CommandText = "SELECT COUNT(ID) FROM TblBlanks " _
                                & "WHERE BranchId = " & Branch & " AND CodesChanged = 1 " _
                                & "AND Codes IS NOT NULL AND DATALENGTH(ISNULL(Codes, '')) > 0  "
        Try
            r = SQLCommand1.ExecuteScalar()
            PCH("Count changed:" & r.ToString, True, False, "")
        Catch ex As SqlException
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
            Exit Sub
        Catch ex As Exception
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Exit Sub
        End Try

        Do
            _Error = False
            objFTP.ErrorFTP = False

            SQLCommand1.CommandText = "SELECT TOP 1 ID FROM TblBlanks " _
                                    & "WHERE BranchId = " & Branch & " AND CodesChanged = 1 " _
                                    & "AND Codes IS NOT NULL AND DATALENGTH(ISNULL(Codes, '')) > 0 "
            ' The ID > OrderLast clause gives the same ascending walk as CheckRedTable; an order
            ' whose UpdateCodes fails keeps its flag and is skipped until the next call.
            SQLCommand1.CommandText = SQLCommand1.CommandText & "AND ID > " & OrderLast & " ORDER BY ID "

            Try
                r = SQLCommand1.ExecuteScalar()
            Catch ex As SqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try

            OrderLast = CInt(IIf(IsNumeric(r), r, 0))

            If OrderLast > 0 Then

                ' Nothing is uploaded in this loop; both error flags were reset at the top of the
                ' pass.
                If objFTP.ErrorFTP Or _Error Then

                    _Error = True
                    PCH("Finish upload Order:" & OrderLast & " - Error!", True, False, "")

                Else

                    'start UploadStatus
                    UpdateCodes(OrderLast, True)

                    If Not _Error Then

                        ' Only a successful UpdateCodes clears the flag, and only for this one
                        ' order.
                        SQLCommand1.CommandText = "UPDATE TblBlanks SET CodesChanged = 0 WHERE ID = " & OrderLast
                        Try
                            r = SQLCommand1.ExecuteScalar()
                            PCH("Upload Status - OK.", True, False, "")
                            countUp = countUp + 1
                        Catch ex As SqlException
                            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                            _ErrorText = _ErrorText & "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure & vbNewLine
                            Exit Sub
                        Catch ex As Exception
                            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                            _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine
                            Exit Sub
                        End Try

                    End If

                End If

            End If

            System.Windows.Forms.Application.DoEvents()

        Loop While OrderLast > 0

        ' This cleanup has no BranchId condition, so it clears stale flags on rows of any branch,
        ' not only those selected above.
        SQLCommand1.CommandText = "UPDATE TblBlanks SET CodesChanged = 0 WHERE CodesChanged = 1 AND ModifDate < DATEADD(mm, -2, GETDATE()); SELECT @@rowcount;"
        r = SQLCommand1.ExecuteScalar()

        PCH("SET CodesChanged = 0 for old records: " & r, True, False, "")

        PCH("Updated:" & countUp, True, False, "")
        PCH("CheckRedTable_UploadFromCenter finish!", True, False, "")
        System.Windows.Forms.Application.DoEvents()

    End Sub

#End Region 'CheckRedTable

#Region "CheckRedTableForCentrFull"

    ''' <summary>
    ''' Center-only pass that finds sent orders (FileDownloadStatus = 2, Status = 1) still lacking
    ''' codes and asks the web service how long each order's codes are. For those with a positive
    ''' length it downloads the HTML, updates codes and reports status 2.
    ''' </summary>
    Public Sub CheckRedTableForCentrFull()

        If Branch <= 0 Then
            Exit Sub
        End If

        If Not IsCenter Then
            Exit Sub
        End If

        Dim cntDay As Integer
        Dim st As String
        Dim dtCount As DateTime

        Try
            PCH("Check RedTableFull", True, False, "")
            ' The look-back window comes from the INI key CountDayForCheckRedTable, with 40 days
            ' as default.
            st = CommonNET.GetParamINI("CountDayForCheckRedTable", "40")
            If Not IsNumeric(st) Then
                st = "40"
            End If

            cntDay = CInt(st)
            ' Values outside 3 to 70 fall back to 40: an INI value of 2 or 90 gives 40, while 15
            ' gives 15.
            cntDay = CInt(IIf(cntDay < 3 Or cntDay > 70, 40, cntDay))

            dtCount = DateAdd(DateInterval.Day, -cntDay, Now)
            ' The cutoff is clamped so it never falls before the fixed DateSerial floor.
            dtCount = CDate(IIf(dtCount < DateSerial(2009, 4, 25), DateSerial(2009, 4, 25), dtCount))

        Catch ex As Exception
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error! CountDayForCheckRedTable" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source

            ' Any exception while reading the setting falls back to a 40-day window and the method
            ' carries on.
            dtCount = DateAdd(DateInterval.Day, -40, Now)
        End Try

        If conCopyM_Exec Is Nothing OrElse _
                    conCopyM_Exec.State <> ConnectionState.Open Then

            _Error = False
            ConnectMSSQL(False)
            If _Error Then
                Exit Sub
            End If
        End If

        Dim dr As SqlDataReader

        Dim OrderIDs() As Integer

        Try

            ' Sent is compared with a yyyyMMdd string literal, so rows sent after the start of the
            ' cutoff day are kept; with a 15-day window that is from the day 15 days before today.
            SQLCommand1.CommandText = "SELECT ID FROM TblBlanks WHERE FileDownloadStatus = 2 " _
                                    & "AND Codes IS NULL " _
                                    & " AND Status = 1 " _
                                    & "AND Sent > '" & Format(dtCount, "yyyyMMdd") & "' ORDER BY ID "
            dr = SQLCommand1.ExecuteReader

            ' OrderIDs starts with one slot at index 0 that is never filled, and each row grows the
            ' array by one. With 3 rows the length is 4 and the IDs sit at indexes 1 to 3.
            OrderIDs = New Integer(0) {}
            Do While dr.Read
                ReDim Preserve OrderIDs(OrderIDs.Length)
                OrderIDs(OrderIDs.Length - 1) = CInt(dr.GetValue(0))
            Loop

            dr.Close()
            dr = Nothing

            PCH("From " & Format(dtCount, "dd/MM/yy") & " for check: " & OrderIDs.Length & " records", True, False, "")

        Catch ex As SqlException
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
            ' dr is still Nothing if ExecuteReader itself threw, so it is closed only when it was
            ' opened.
            If dr IsNot Nothing Then dr.Close()
            Exit Sub
        Catch ex As Exception
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            If dr IsNot Nothing Then dr.Close()
            Exit Sub
        End Try

        Dim countCodes As Integer
        Dim cntError As Integer = 0
        Dim cntLenOK As Integer = 0

        ' Starts at 1 to skip the unfilled slot 0; with no rows UBound is 0 and the body never
        ' runs.
        For j = 1 To UBound(OrderIDs)

            Try
                WParams = New WParam(1) {}
                WParams(0).ParamName = "OrderID"
                WParams(0).ParamValue = OrderIDs(j)
                wr = GetPostCM("Blanks", "getCodesLength", WParams, "telravex", False)
                ' A non-200 reply or a non-numeric body counts as length 0, so the order is
                ' skipped instead of ending the method; exceptions, by contrast, end it.
                If wr.ReturnCode = 200 AndAlso IsNumeric(wr.JsonStr) Then
                    countCodes = CInt(wr.JsonStr)
                Else
                    PCH("Error! WebService MySQL Blanks/getCodesLength is error!", True, False, "")
                    countCodes = 0
                End If

            Catch ex As MySql.Data.MySqlClient.MySqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQL  Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                PCH(_ErrorText, True, False, "")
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

            If countCodes > 0 Then

                ' Reset only for orders about to be processed, so DownloadHTML and UpdateCodes
                ' start from a clear flag.
                _Error = False

                PCH("---", True, False, "")
                PCH(CStr(OrderIDs(j)), True, False, "")
                DownloadHTML(OrderIDs(j))
                UpdateCodes(OrderIDs(j), False)

                'start UploadStatus
                If Not _Error Then

                    SetSynchronizationStatusWEB(OrderIDs(j), 2, False)
                    If _Error Then
                        _Error = False
                        SetSynchronizationStatusWEB(OrderIDs(j), 2, False)
                    End If

                    If _Error Then
                        PCH(OrderIDs(j) & " - Error!", True, False, "")
                    Else
                        PCH(OrderIDs(j) & " - Ok", True, False, "")
                        cntLenOK = cntLenOK + 1
                    End If
                Else
                    ' Counts orders whose download or code update set _Error; an order whose
                    ' status call still fails after the retry is logged as an error but counted in
                    ' neither total.
                    cntError = cntError + 1
                End If

            End If

        Next

        ' Orders whose codes length came back as 0 appear in neither count.
        PCH("Updated:" & cntLenOK & "-Ok, " & cntError & "-NoCorrect", True, False, "")
        PCH("Check RedTableFull finish!", True, False, "")
        System.Windows.Forms.Application.DoEvents()

    End Sub

#End Region 'CheckRedTableForCentrFull

End Class
End Namespace
