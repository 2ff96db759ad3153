' Copies internet-payment states from a remote MySQL procedure into the TblBlanks table on the SQL
' Server side, reading only rows changed since a stored watermark date. CheckInternetPay opens the
' web connection, makes sure the SQL Server connection is open, then issues one UPDATE per row
' read. Errors are appended to _ErrorText. The watermark is saved only when the whole loop
' completes, so any early exit leaves the next run reading the same window again.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Namespace DataImport
    Partial Public Class DatabaseImporter

        Public Sub CheckInternetPay()

            ' After CheckStructureBase the same setting is tested again, so the sync runs only if
            ' it is no longer NotCheck after that call.
            If IsInternetPayment = CommonNET.TypeCheck.NotCheck Then
                CheckStructureBase()
            End If
            ' NotCheck turns the whole payment sync off.
            If Not IsInternetPayment = CommonNET.TypeCheck.NotCheck Then

                PCH("CheckInternetPay", True, False, "")
                Dim UpdatedCount As Integer

                Dim mycom As New MySqlCommand
                Dim myConnector As New MySql.Data.MySqlClient.MySqlConnection
                Dim rd As MySqlDataReader
                Dim CheckedCount As Integer
                ' Captured before any work so the saved watermark is based on the start time, not
                ' the finish time.
                Dim TimeNow = Now

                Dim dLastSynchro As String
                ' The date 32 days before now, as yyyy-MM-dd, is passed in; the returned string
                ' becomes the procedure's date filter.
                dLastSynchro = GetParamSQL("LastSynchroCheckInternetPay", Format(DateAdd(DateInterval.Day, -32, Now), "yyyy-MM-dd"), True, "Date Web Synchro CheckInternetPay Orders")

                ' A failed open sets _Error and returns before the watermark is touched.
                Try
                    myConnector.ConnectionString = _remoteConnectionString
                    myConnector.Open()
                Catch exSQL As MySqlException
                    _Error = True
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbNewLine & vbNewLine & _
                        exSQL.Message & vbNewLine & _
                        exSQL.StackTrace & vbNewLine & _
                        exSQL.Source
                    Exit Sub
                Catch ex As Exception
                    _Error = True
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbNewLine & vbNewLine & _
                        ex.Message & vbNewLine & _
                        ex.StackTrace & vbNewLine & _
                        ex.Source
                    Exit Sub
                End Try


                ' ConnectMSSQL reports failure through _Error, so it is cleared first. On failure
                ' the web connection is closed and the jump skips the query and the logging.
                If Me.conCopyM_Exec Is Nothing OrElse Not (Me.conCopyM_Exec.State = ConnectionState.Open) Then
                    _Error = False
                    ConnectMSSQL(False)
                    ' The label sits past SetParamSQL, so this path also leaves the watermark
                    ' unchanged.
                    If _Error Then myConnector.Close() : GoTo error_Handler
                End If


                CheckedCount = 0
                Try

                    mycom.Connection = myConnector
                    mycom.CommandType = CommandType.StoredProcedure
                    mycom.CommandTimeout = 20
                    mycom.Parameters.Add("dLastSynchro", MySqlDbType.Date)
                    ' A string is assigned to a Date-typed parameter, so the value must stay in a
                    ' date form MySQL accepts.
                    mycom.Parameters(0).Value = dLastSynchro
                    mycom.CommandText = "GetInternetPay"
                    rd = mycom.ExecuteReader

                    CheckedCount = 0
                    Dim IsInternetPayment As Integer
                    Dim RowsAffected As Integer
                    While rd.Read

                        ' The flag is reset when consumed, so the next call runs normally; the
                        ' watermark stays unchanged.
                        If _terminate Then
                            _terminate = False
                            rd.Close()
                            rd = Nothing
                            mycom.Cancel()
                            myConnector.Close()
                            _ErrorText &= "Terminate!"
                            Exit Sub
                        End If

                        _Error = False
                        Try
                            ' Columns are read by position: 0 is the form ID, 1 the payment flag,
                            ' 2 a timestamp, 3 a status. When status is 4 the flag is forced to 0;
                            ' otherwise column 1 is used. Example: ID 1234, flag 2, status 4 gives
                            ' 0. The same row with status 5 gives 2.
                            IsInternetPayment = IIf(rd.Item(3) = 4, 0, rd.Item(1))
                            SQLCommand1.CommandText = "DECLARE @State int " & vbNewLine & _
                                " SET @State = " & IsInternetPayment & vbNewLine
                            ' With flag 0, State is 1 when an order numbered like the form ID
                            ' exists, otherwise 0. With any other flag, State equals the flag.
                            If IsInternetPayment = 0 Then
                                SQLCommand1.CommandText &= "IF EXISTS(SELECT OrderID FROM Orders WHERE OrderNUM = " & CLng(rd.Item(0)) & ") " & _
                                        "SET @State = 1 " & vbNewLine
                            End If
                            SQLCommand1.CommandText &= "UPDATE TblBlanks SET IsInternetPayment = " & _
                                    CInt(IIf(rd.Item(3) = 4, 0, rd.Item(1))) & ", State = @State " & _
                                    ", IsInternetPaymentUpdated = N'" & Replace(Format(rd.Item(2), "yyyyMMdd HH:mm:ss"), "'", "''") & _
                                    "' WHERE ID =" & CLng(rd.Item(0))
                            RowsAffected = SQLCommand1.ExecuteNonQuery()
                        Catch exP As SqlException
                            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                            _ErrorText &= "Error! Error N " & exP.Number & vbNewLine & _
                                exP.Message & vbNewLine & _
                                exP.Procedure
                            Exit Sub
                        Catch ex As Exception
                            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                            _ErrorText &= "Error!" & vbNewLine & _
                                ex.Message & vbNewLine & _
                                ex.StackTrace & vbNewLine & _
                                ex.Source
                            Exit Sub
                        End Try
                        ' UpdatedCount counts only rows whose UPDATE touched a form,
                        ' CheckedCount every row read.
                        UpdatedCount += IIf(RowsAffected > 0, 1, 0)

                        CheckedCount += 1
                    End While
                    rd.Close()

                Catch exSQL As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MySQL  Error!" & vbNewLine & _
                        exSQL.Message & vbNewLine & _
                        exSQL.StackTrace & vbNewLine & _
                        exSQL.Source
                    ' Only MySQL errors are also sent to PCH; other errors are kept in _ErrorText
                    ' alone.
                    ModuleMain.PCH(_ErrorText, True, False, "")
                    Exit Sub
                Catch exOLE As OleDbException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbNewLine & _
                        exOLE.Message & vbNewLine & _
                        exOLE.StackTrace & vbNewLine & _
                        exOLE.Source
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbNewLine & _
                        ex.Message & vbNewLine & _
                        ex.StackTrace & vbNewLine & _
                        ex.Source
                    Exit Sub
                Finally
                    ' Runs on normal completion and on every Exit Sub inside this Try, including
                    ' terminate and per-row errors.
                    myConnector.Close()
                    myConnector = Nothing
                End Try

                ' Stored as one hour before the start, for example a 10:00:00 start saves
                ' 09:00:00. The next run's window therefore overlaps this run by an hour.
                SetParamSQL("LastSynchroCheckInternetPay", Format(DateAdd(DateInterval.Hour, -1, TimeNow), "yyyy-MM-dd HH:mm:ss"), "Date Web Synchro InternetPay Orders")
                ModuleMain.PCH("Checked:" & CheckedCount & " / Updated:" & UpdatedCount, True, False, "")
                ModuleMain.PCH("Check InternetPay finish!", True, False, "")
                ' Lets pending UI messages be processed before returning.
                Application.DoEvents()
            End If
' Reached only when the SQL Server connection could not be opened.
error_Handler:
        End Sub

    End Class
End Namespace
