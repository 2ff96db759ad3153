' Moves documents older than a configurable number of months, together with their orders, out of
' the working database into archive databases split by period. SendOrdersToArc first runs
' CheckIncorectRecordInArcBase at most once per calendar day, guarded by a stored date setting.
' Only when the ToArcAuto setting is 1 does it read the archiving settings, choose bill mode or
' invoice mode, and select a capped batch of old documents. Each document goes to SendDocToArc
' with an archive database name built from the working database name plus the document's year,
' quarter or month, and with a BaseID obtained through the CreateArcBase procedure. One connection
' and one command are opened for the pass and shared by its queries.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Data
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Diagnostics
Imports System.Windows.Forms

#End Region

Namespace DataImport
Partial Public Class DatabaseImporter
#Region "Declarations"
#End Region ' Declarations

    ''' <summary>
    ''' Failures inside its Try blocks are logged and end the pass with Exit Sub instead of reaching
    ''' the caller. Failures for a single document are the exception: they are logged and the loop
    ''' goes on to the next one.
    ''' </summary>
    Public Sub SendOrdersToArc()
        ' Reused for every setting read below, and for the parsed last-run date of the daily
        ' check.
        Dim SetupValue As Object

        'перемещет старые заказы в Cтатус - Архив
        Try
            SetupValue = GetParamSQL("CheckIncorectRecordInArcBase", "2000-01-01", True, "")
            SetupValue = GetDateTimeFromString(SetupValue, #1/1/2001#)
            ' SetupValue holds the date of the last check. Any day other than today gives a
            ' nonzero difference, including a stored date in the future, so the check reruns.
            If DateDiff(DateInterval.Day, SetupValue, Now) <> 0 Then
                PCH("Start CheckIncorectRecordInArcBase.", True, False, "")
                CheckIncorectRecordInArcBase()
                ' Stores today's date only after the check returned normally. Later calls on the
                ' same day then skip it, while a check that threw is retried on the next call.
                SetParamSQL("CheckIncorectRecordInArcBase", Format(Now, "yyyy-MM-dd"), "   ")
                PCH("Finish CheckIncorectRecordInArcBase.", True, False, "")
            End If
        Catch ex As SqlException
            ' A failed check is appended to _ErrorText with a timestamp, and Exit Sub skips
            ' archiving entirely for this call.
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error CheckIncorectRecordInArcBase! Error N " & ex.Number & vbNewLine & ex.Message & _
                vbNewLine & ex.Procedure
            Exit Sub
        Catch ex2 As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error CheckIncorectRecordInArcBase!" & vbNewLine & ex2.Message & _
                vbNewLine & ex2.StackTrace & vbNewLine & _
                ex2.Source
            Exit Sub
        End Try
        PCH("Start SendOrdersToArc.", True, False, "")
        ' Archiving continues only when ToArcAuto reads as the number 1. Any other value,
        ' including non-numeric text, ends the call after the start line is logged.
        SetupValue = GetParamSQL("ToArcAuto", "0", False, "")
        If IsNumeric(SetupValue) Then
            If CInt(SetupValue) = 1 Then
                PCH("Auto send old orders to archive!", True, False, "")

                Dim conCopy_RD As New SqlConnection
                Dim cmdCopy_RD As New SqlCommand

                ' Static locals keep their values between calls on the same instance, so DBName is
                ' fetched from the server once and reused by later passes.
                Static ArcBaseName As String = ""
                ' BaseName_tmp is the archive name whose BaseID is currently held in BaseID.
                ' BaseName_tmp_ is the name computed for the row being processed.
                Dim BaseName_tmp_ As String = "", BaseName_tmp As String = ""
                Static DBName As String = ""

                Dim countInvoices, IDdoc As Integer
                Dim DocDate As Date
                Dim DocType As Integer

                Dim BaseID As Integer

                ' AllDocs.Docs receives the selected rows, whose DocType, DocID and DocDate
                ' columns come from the aliases in the select queries.
                Dim AllDocs As New DataSetWeb

                Dim Com0 As New SqlCommand
                Try
                    conCopy_RD.ConnectionString = _localConnectionString
                    conCopy_RD.Open()

                    Com0.Connection = conCopy_RD
                    Com0.CommandType = CommandType.Text
                    ' Takes the larger of the two row counts, so the result is nonzero when either
                    ' table has any row. For example, 0 invoices and 12 receipts give 12.
                    Com0.CommandText = "SELECT MAX(C) AS CountInv FROM (SELECT COUNT(*) AS C FROM Invoices " _
                    & "UNION " _
                    & "SELECT COUNT(*) AS C FROM InvoicesReceipts ) AS U "
                    countInvoices = Com0.ExecuteScalar
                Catch ex As SqlException
                    PCH("conCopyM_RD.Open" & vbNewLine & ex.Message, True, False, "")
                    Exit Sub
                Catch ex As Exception
                    PCH("conCopyM_RD.Open" & vbNewLine & ex.Message, True, False, "")
                    Exit Sub
                End Try


                ' Any invoice or receipt row selects invoice mode (2). Only a database with
                ' neither works in bill mode (1).
                Dim DocumentName As Integer = CInt(IIf(countInvoices > 0, 2, 1))
                PCH("DocumentName: " & IIf(DocumentName = 1, "Bill", "Invoice (" & countInvoices & ")"), True, False, "")

                SetupValue = GetParamSQL("CountMonthNoSendToArc", "4", False, "")
                Dim CountMonth As Integer
                ' CountMonth is at least 4: a setting of "6" gives 6, while "3" or non-numeric
                ' text gives 4.
                If IsNumeric(SetupValue) Then
                    If CInt(SetupValue) > 4 Then
                        CountMonth = CInt(SetupValue)
                    Else
                        CountMonth = 4
                    End If
                Else
                    CountMonth = 4
                End If

                Dim FirstKeepDate As Date = DateAdd(DateInterval.Month, -1 * CountMonth, Now)
                ' Snaps back to the first of that month. With CountMonth 4 in mid-July, the
                ' boundary moves to mid-March and then to the start of March, so only documents
                ' dated before that day are candidates.
                FirstKeepDate = DateSerial(Year(FirstKeepDate), Month(FirstKeepDate), 1)

                SetupValue = GetParamSQL("LimitDocCountSendToArc", "1000", False, "")
                Dim LimitDocCount As Integer
                If IsNumeric(SetupValue) Then
                    ' LimitDocCount caps the documents taken per pass and is never below 1000.
                    If CInt(SetupValue) > 1000 Then
                        LimitDocCount = CInt(SetupValue)
                    Else
                        LimitDocCount = 1000
                    End If
                Else
                    LimitDocCount = 1000
                End If

                SetupValue = GetParamSQL("PeriodArcBase", "0", False, "")
                Dim ArcBasePeriod As Byte
                ' 0 gives one archive base per year, 1 one per quarter, and 2 one per month.
                ' Values from 3 up, or non-numeric text, fall back to yearly.
                If IsNumeric(SetupValue) Then
                    If CInt(SetupValue) < 3 Then
                        ArcBasePeriod = CInt(SetupValue)
                    Else
                        ArcBasePeriod = 0
                    End If
                Else
                    ArcBasePeriod = 0
                End If

                ' Stores the default when the setting is missing; the checked value above stands.
                GetParamSQL("LimitDocCountSendToArc", CStr(1000), True, "")


                PCH("DocumentName=" & IIf(DocumentName = 1, "Bill", "Invoice") & " " _
                    & "PeriodArcBase=" & ArcBasePeriod & " " _
                    & "FirstKeepDateDoc=" & Format(FirstKeepDate, "dd/MM/yyyy") & " " _
                    & "CountMonthNoSendToArc=" & CountMonth & " " _
                    & "LimitDocCountSendToArc=" & LimitDocCount, True, False, "")


                Dim countInvoices_tmp As Integer
                Try
                    ' Reset here and reused further down for the number of rows filled into
                    ' AllDocs.
                    countInvoices = 0
                    cmdCopy_RD.Connection = conCopy_RD
                    ' A timeout of 0 lets the count and the later commands on cmdCopy_RD run
                    ' without a time limit. The select adapter gets its own 900-second limit.
                    cmdCopy_RD.CommandTimeout = 0

                    ' The unseparated yyyyMMdd literal is read by SQL Server as a date whatever
                    ' its language and date-format settings.
                    Dim FirstKeepDate_ As String = Format(FirstKeepDate, "yyyyMMdd")
                    ' Bills with an outsider invoice use a cutoff two months earlier. A keep
                    ' boundary at the start of March becomes the start of January.
                    Dim FirstKeepDateOutClose_ As String = Format(DateAdd(DateInterval.Month, -2, FirstKeepDate), "yyyyMMdd")
                    Select Case DocumentName
                        Case 1
                            ' Counts up to LimitDocCount bills dated before the cutoff and linked
                            ' through Orders to TblBlanks or OrderForms. UNION merges a bill
                            ' reached through both joins into one row. Already archived orders are
                            ' not excluded, so this count only tells whether any old documents
                            ' remain at all.
                            cmdCopy_RD.CommandText = "SELECT Count(*) FROM (SELECT TOP " & LimitDocCount & " BillID AS DocID, BillDate AS DocDate FROM  " _
                                & vbNewLine & "(SELECT Bills.BillID, Bills.BillDate " _
                                & " FROM Orders INNER JOIN " _
                                & vbNewLine & "Bills ON Orders.BillID = Bills.BillID INNER JOIN  " _
                                & vbNewLine & "TblBlanks ON Orders.OrderNum = TblBlanks.ID " _
                                & vbNewLine & "WHERE Bills.BillDate < '" & FirstKeepDate_ & "' " _
                                & vbNewLine & "UNION " _
                                & vbNewLine & "SELECT Bills.BillID, Bills.BillDate " _
                                & "FROM Orders AS Orders_1 INNER JOIN " _
                                & vbNewLine & "Bills AS Bills ON Orders_1.BillID = Bills.BillID INNER JOIN " _
                                & vbNewLine & "OrderForms ON Orders_1.OrderNum = OrderForms.OrderID " _
                                & vbNewLine & "WHERE Bills.BillDate < '" & FirstKeepDate_ & "' " _
                                & vbNewLine & ") U WHERE NOT (BillID IS NULL)) C"
                        Case 2
                            ' Invoice-mode count covering invoices and receipts reached through
                            ' either form table, plus bills with an outsider invoice dated before
                            ' the earlier cutoff.
                            cmdCopy_RD.CommandText = "SELECT COUNT(*) FROM (SELECT  TOP " & LimitDocCount & " InvoiceID AS DocID, InvoiceDate AS DocDate FROM " _
                                & vbNewLine & "(SELECT Invoices.InvoiceID, Invoices.InvoiceDate " _
                                & vbNewLine & "FROM Invoices INNER JOIN " _
                                & vbNewLine & "Orders ON Invoices.InvoiceID = Orders.InvoiceID INNER JOIN " _
                                & vbNewLine & "OrderForms ON Orders.OrderNum = OrderForms.OrderID " _
                                & vbNewLine & "WHERE Invoices.InvoiceDate < '" & FirstKeepDate_ & "' " _
                                & vbNewLine & "UNION " _
                                & vbNewLine & "SELECT Invoices.InvoiceID, Invoices.InvoiceDate " _
                                & vbNewLine & "FROM Invoices INNER JOIN Bills ON Invoices.InvoiceID = Bills.InvoiceID INNER JOIN " _
                                & vbNewLine & "Orders ON Orders.BillID = Bills.BillID INNER JOIN TblBlanks ON  Orders.OrderNum = TblBlanks.ID " _
                                & vbNewLine & "WHERE Invoices.InvoiceDate < '" & FirstKeepDate_ & "' " _
                                & vbNewLine & "UNION " _
                                & vbNewLine & "SELECT Invoices.InvoiceID, Invoices.InvoiceDate " _
                                & vbNewLine & "FROM Invoices INNER JOIN " _
                                & vbNewLine & "Orders ON Invoices.InvoiceID = Orders.InvoiceID INNER JOIN " _
                                & vbNewLine & "TblBlanks ON Orders.OrderNum = TblBlanks.ID " _
                                & vbNewLine & "WHERE Invoices.InvoiceDate < '" & FirstKeepDate_ & "' " _
                                & vbNewLine & "UNION " _
                                & vbNewLine & "SELECT InvoicesReceipts.InvoiceReceiptID, InvoicesReceipts.InvoiceReceiptDate " _
                                & vbNewLine & "FROM Orders INNER JOIN " _
                                & vbNewLine & "InvoicesReceipts ON Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID INNER JOIN " _
                                & vbNewLine & "OrderForms ON Orders.OrderNum = OrderForms.OrderID " _
                                & vbNewLine & "WHERE InvoicesReceipts.InvoiceReceiptDate < '" & FirstKeepDate_ & "' " _
                                & vbNewLine & "UNION " _
                                & vbNewLine & "SELECT InvoicesReceipts.InvoiceReceiptID, InvoicesReceipts.InvoiceReceiptDate " _
                                & vbNewLine & "FROM Orders INNER JOIN " _
                                & vbNewLine & "TblBlanks ON Orders.OrderNum = TblBlanks.ID INNER JOIN " _
                                & vbNewLine & "InvoicesReceipts ON Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID " _
                                & vbNewLine & "WHERE InvoicesReceipts.InvoiceReceiptDate < '" & FirstKeepDate_ & "' " _
                                & vbNewLine & "UNION " _
                                & vbNewLine & "SELECT Bills.BillID, Bills.BillDate " _
                                & vbNewLine & "FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID INNER JOIN  " _
                                & vbNewLine & "TblBlanks ON Orders.OrderNum = TblBlanks.ID " _
                                & vbNewLine & "WHERE Bills.BillDate < '" & FirstKeepDateOutClose_ & "' AND LEN(Bills.OutsiderInvoice) > 0 " _
                                & vbNewLine & ") U WHERE NOT (InvoiceID IS NULL)) C"
                        Case Else
                            PCH("DocumentName (" & DocumentName & ") is not correct!", True, False, "")
                            Exit Sub
                    End Select
                    cmdCopy_RD.CommandType = CommandType.Text
                    countInvoices_tmp = CInt(cmdCopy_RD.ExecuteScalar)
                    ' Zero ends the pass before the database name is read or any archive base is
                    ' created.
                    If countInvoices_tmp = 0 Then
                        PCH("Empty!", True, False, "")
                        Exit Sub
                    End If
                    PCH("MaxCount: " & countInvoices_tmp, True, False, "")



                    If DBName = "" Then
                        ' db_name() returns the name of the database the connection is using. It
                        ' becomes the prefix of every archive base name.
                        cmdCopy_RD.CommandText = "SELECT db_name()"
                        DBName = CStr(cmdCopy_RD.ExecuteScalar)
                    End If


                    Dim cmdSelect As New SqlDataAdapter
                    Try
                        cmdSelect.SelectCommand = New SqlCommand
                        cmdSelect.SelectCommand.Connection = conCopy_RD
                        cmdSelect.SelectCommand.CommandTimeout = 900

                        Select Case DocumentName
                            Case 1
                                ' Same candidates as the bill count, but orders whose TblBlanks or
                                ' OrderForms ID is already in the matching archive table are left
                                ' out. Rows are tagged DocType 1 and sorted oldest first.
                                cmdSelect.SelectCommand.CommandText = "SELECT TOP " & LimitDocCount & " " _
                                     & "1 as DocType, BillID AS DocID, BillDate AS DocDate FROM  " _
                                    & vbNewLine & "(SELECT Bills.BillID, Bills.BillDate " _
                                    & " FROM Orders INNER JOIN " _
                                    & vbNewLine & "Bills ON Orders.BillID = Bills.BillID INNER JOIN  " _
                                    & vbNewLine & "TblBlanks ON Orders.OrderNum = TblBlanks.ID " _
                                    & vbNewLine & "WHERE Bills.BillDate < '" & FirstKeepDate_ & "' " _
                                    & vbNewLine & " AND TblBlanks.ID NOT IN (SELECT ID FROM TblBlanksArc) " _
                                    & vbNewLine & "UNION " _
                                    & vbNewLine & "SELECT Bills.BillID, Bills.BillDate " _
                                    & "FROM Orders AS Orders_1 INNER JOIN " _
                                    & vbNewLine & "Bills AS Bills ON Orders_1.BillID = Bills.BillID INNER JOIN " _
                                    & vbNewLine & "OrderForms ON Orders_1.OrderNum = OrderForms.OrderID " _
                                    & vbNewLine & "WHERE Bills.BillDate < '" & FirstKeepDate_ & "' " _
                                    & vbNewLine & " AND OrderForms.OrderID NOT IN (SELECT OrderID FROM OrderFormsArc) " _
                                    & vbNewLine & ") U WHERE NOT (BillID IS NULL) ORDER BY BillDate"
                            Case 2
                                ' Invoice and receipt rows are tagged DocType 2. A second branch
                                ' adds up to LimitDocCount \ 2 outsider-invoice bills tagged
                                ' DocType 1, so a limit of 1000 can return up to 1500 rows.
                                cmdSelect.SelectCommand.CommandText = "SELECT  TOP " & LimitDocCount & " 2 as DocType, InvoiceID AS DocID, InvoiceDate AS DocDate FROM " _
                                    & vbNewLine & "(SELECT Invoices.InvoiceID, Invoices.InvoiceDate " _
                                    & vbNewLine & "FROM Invoices INNER JOIN " _
                                    & vbNewLine & "Orders ON Invoices.InvoiceID = Orders.InvoiceID INNER JOIN " _
                                    & vbNewLine & "OrderForms ON Orders.OrderNum = OrderForms.OrderID " _
                                    & vbNewLine & "WHERE Invoices.InvoiceDate < '" & FirstKeepDate_ & "' " _
                                    & vbNewLine & " AND OrderForms.OrderID NOT IN (SELECT OrderID FROM OrderFormsArc) " _
                                    & vbNewLine & "UNION " _
                                    & vbNewLine & "SELECT Invoices.InvoiceID, Invoices.InvoiceDate " _
                                    & vbNewLine & "FROM Invoices INNER JOIN Bills ON Invoices.InvoiceID = Bills.InvoiceID INNER JOIN " _
                                    & vbNewLine & "Orders ON Orders.BillID = Bills.BillID INNER JOIN TblBlanks ON  Orders.OrderNum = TblBlanks.ID " _
                                    & vbNewLine & "WHERE Invoices.InvoiceDate < '" & FirstKeepDate_ & "' " _
                                    & vbNewLine & " AND TblBlanks.ID NOT IN (SELECT ID FROM TblBlanksArc) " _
                                    & vbNewLine & "UNION " _
                                    & vbNewLine & "SELECT Invoices.InvoiceID, Invoices.InvoiceDate " _
                                    & vbNewLine & "FROM Invoices INNER JOIN " _
                                    & vbNewLine & "Orders ON Invoices.InvoiceID = Orders.InvoiceID INNER JOIN " _
                                    & vbNewLine & "TblBlanks ON Orders.OrderNum = TblBlanks.ID " _
                                    & vbNewLine & "WHERE Invoices.InvoiceDate < '" & FirstKeepDate_ & "' " _
                                    & vbNewLine & " AND TblBlanks.ID NOT IN (SELECT ID FROM TblBlanksArc) " _
                                    & vbNewLine & "UNION " _
                                    & vbNewLine & "SELECT InvoicesReceipts.InvoiceReceiptID, InvoicesReceipts.InvoiceReceiptDate " _
                                    & vbNewLine & "FROM Orders INNER JOIN " _
                                    & vbNewLine & "InvoicesReceipts ON Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID INNER JOIN " _
                                    & vbNewLine & "OrderForms ON Orders.OrderNum = OrderForms.OrderID " _
                                    & vbNewLine & "WHERE InvoicesReceipts.InvoiceReceiptDate < '" & FirstKeepDate_ & "' " _
                                    & vbNewLine & " AND OrderForms.OrderID NOT IN (SELECT OrderID FROM OrderFormsArc) " _
                                    & vbNewLine & "UNION " _
                                    & vbNewLine & "SELECT InvoicesReceipts.InvoiceReceiptID, InvoicesReceipts.InvoiceReceiptDate " _
                                    & vbNewLine & "FROM Orders INNER JOIN " _
                                    & vbNewLine & "TblBlanks ON Orders.OrderNum = TblBlanks.ID INNER JOIN " _
                                    & vbNewLine & "InvoicesReceipts ON Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID " _
                                    & vbNewLine & "WHERE InvoicesReceipts.InvoiceReceiptDate < '" & FirstKeepDate_ & "' " _
                                    & " AND TblBlanks.ID NOT IN (SELECT ID FROM TblBlanksArc) " _
                                    & vbNewLine & ") U WHERE NOT (InvoiceID IS NULL) " _
                                    & " UNION " _
                                    & vbNewLine & "SELECT TOP " & LimitDocCount \ 2 & " 1 as DocType, Bills.BillID AS DocID, Bills.BillDate AS DocDate " _
                                    & vbNewLine & "FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID INNER JOIN  " _
                                    & vbNewLine & "TblBlanks ON Orders.OrderNum = TblBlanks.ID " _
                                    & vbNewLine & "WHERE Bills.BillDate < '" & FirstKeepDateOutClose_ & "' AND LEN(Bills.OutsiderInvoice) > 0 " _
                                    & vbNewLine & " AND TblBlanks.ID NOT IN (SELECT ID FROM TblBlanksArc) " _
                                    & vbNewLine & "ORDER BY InvoiceID"
                            Case Else
                                PCH("DocumentName (" & DocumentName & ") is not correct!", True, False, "")
                                Exit Sub
                        End Select

                        cmdSelect.SelectCommand.CommandType = CommandType.Text
                        ' Emptied so the table holds only this pass's rows. Fill returns the
                        ' number of rows it added.
                        AllDocs.Docs.Clear()
                        countInvoices = cmdSelect.Fill(AllDocs.Docs)
                        PCH("DocumentsCount: " & countInvoices, True, False, "")
                    Catch ex As SqlException
                        ' The SQL error is reported through MsgErSQL. Exit Sub still runs this
                        ' Finally and the outer one, which closes the connection.
                        MsgErSQL(ex, MsgBoxStyle.Exclamation)
                        Exit Sub
                    Catch ex As Exception
                        PCH(ex.Message, True, False, "")
                        Exit Sub
                    Finally
                        cmdSelect.Dispose()
                    End Try


                    ' The Try inside the loop logs an error on one row and moves on to the next
                    ' row.
                    For iInv As Integer = 0 To AllDocs.Tables("Docs").Rows.Count - 1
                        Try
                            Dim BasePeriod_ As String

                            IDdoc = CInt(AllDocs.Tables("Docs").Rows(iInv)("DocID"))
                            DocDate = CDate(AllDocs.Tables("Docs").Rows(iInv)("DocDate"))
                            DocType = CInt(AllDocs.Tables("Docs").Rows(iInv)("DocType"))

                            PCH(CStr(IDdoc) & " / " & Format(DocDate, "dd/MM/yyyy"), True, False, "")

                            ' For a document dated in August with DBName X, period 0 gives X_yyyy,
                            ' period 1 gives X_yyyy3, and period 2 gives X_yyyy08, where yyyy is
                            ' the document's year.
                            Select Case ArcBasePeriod
                                Case 0
                                    BasePeriod_ = Format(DocDate, "yyyy")
                                    BaseName_tmp_ = DBName & "_" & BasePeriod_
                                Case 1
                                    BasePeriod_ = Format(DocDate, "yyyy") & CStr(DatePart(DateInterval.Quarter, DocDate))
                                    BaseName_tmp_ = DBName & "_" & BasePeriod_
                                Case 2
                                    BasePeriod_ = Format(DocDate, "yyyyMM")
                                    BaseName_tmp_ = DBName & "_" & BasePeriod_
                            End Select
                            BaseName_tmp_ = Trim(BaseName_tmp_)
                            ' CreateArcBase and the BaseID lookup run only when the name differs
                            ' from the previous row's. The first row always triggers them, and
                            ' consecutive rows in the same period reuse BaseID.
                            If BaseName_tmp <> BaseName_tmp_ Then
                                Dim Sql_ =
                                      "EXEC [dbo].[CreateArcBase] @BaseName " & vbNewLine _
                                    & "SELECT  BaseID FROM ArcBases WHERE BaseName LIKE @BaseName "
                                cmdCopy_RD.CommandText = Sql_
                                cmdCopy_RD.CommandType = CommandType.Text
                                ' cmdCopy_RD is shared with earlier queries, so its parameters are
                                ' cleared before adding @BaseName; otherwise @BaseName would be
                                ' declared twice.
                                cmdCopy_RD.Parameters.Clear()
                                cmdCopy_RD.Parameters.AddWithValue("@BaseName", BaseName_tmp_)

                                BaseID = CInt(cmdCopy_RD.ExecuteScalar)
                                BaseName_tmp = BaseName_tmp_
                            End If

                            ' Lets the WinForms message loop handle pending messages between
                            ' documents, keeping the window responsive during a long pass.
                            Application.DoEvents()

                            'СДЕСЬ посылается в архив
                            Try
                                ' Exceptions from SendDocToArc are caught and dropped here. A
                                ' failing document therefore neither stops the loop nor reaches
                                ' the row-level log below.
                                SendDocToArc(DocType, IDdoc, BaseName_tmp_, BaseID)
                            Catch
                            End Try

                            Application.DoEvents()

                        Catch Ex As SqlException
                            PCH(Ex.Message, True, False, "")
                        Catch Ex As Exception
                            PCH(Ex.Message, True, False, "")
                        End Try

                    Next

                    ArcBaseName = BaseName_tmp_
                    PCH("------------------------------------------", True, False, "")

                    ' Reports the number of rows selected for this pass.
                    PCH("Send: " & AllDocs.Tables("Docs").Rows.Count, True, False, "")

                Catch ex As SqlException
                    PCH(ex.Message, True, False, "")
                    Exit Sub
                Catch ex As Exception
                    PCH(ex.Message, True, False, "")
                    Exit Sub
                Finally
                    ' Runs on every exit from the surrounding Try, including the Exit Sub taken
                    ' when the count is zero, so the shared connection and command are released.
                    conCopy_RD.Close()
                    conCopy_RD.Dispose()
                    cmdCopy_RD.Dispose()
                    AllDocs.Dispose()
                End Try
            End If ' = 1
        End If ' = 1
    End Sub ' SendOrdersToArc


End Class ' DatabaseImporter
End Namespace ' TelraVex.DataImport
