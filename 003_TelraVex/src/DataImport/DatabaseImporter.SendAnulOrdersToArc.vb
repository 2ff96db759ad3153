Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports BRIVABEX.MailTools
Imports BRIVABEX.FtpWebProxy
Imports Newtonsoft.Json

Namespace DataImport
Partial Public Class DatabaseImporter

#Region "Arc"

    ''' <summary>
    ''' Archives old bills or invoices from the live database into per-period archive databases, up
    ''' to a configured number of documents per run. It runs only when ToArcAuto is 1.
    ''' </summary>
    Sub SendAnulOrdersToArc()

        Dim CountDoc As Integer
        ' Holds 1 when bills are archived directly and 2 when invoices are archived. It picks both
        ' the count query and the list query below.
        Dim DocumentName As Integer
        ' Id of the archive database row for the current period. It is read back after
        ' CreateArcBase and handed to SendDocToArc with each document.
        Dim ArcBaseID As Integer

        ' The setting comes back as Object, so it is checked with IsNumeric before any conversion.
        Dim r As Object = GetParamSQL("ToArcAuto", "0", False, "")

        ' A missing or non-numeric setting counts as off, and the method returns without logging.
        If Not (IsNumeric(r) AndAlso CInt(r) = 1) Then
            ' This return happens before any connection or command is opened, so there is nothing
            ' to release.
            Return
        End If

        ' Marks the start of a run in the same output that later receives the per-document lines
        ' and the final total.
        PCH("Auto send old anul orders to archive!", True, False, "")

        ' The connection and command are created outside the Try so the outer Finally can close
        ' and dispose them on every exit path.
        Dim conCopyM As New SqlConnection
        Dim cmdCopyM As New SqlCommand
        ' Static, so it keeps the last archive name between calls on the same instance. It is
        ' written once, after the document loop.
        Static CurrentArcBaseName As String = ""
        Dim ArcBaseName As String = ""
        ' Local and empty at the start of every run, so the first document always goes through the
        ' CreateArcBase step in the loop.
        Dim CurrentArcBaseName_Exec As String = ""
        Static BaseName As String = ""
        Dim BasePeriod As String
        Dim DocID As Integer
        Dim DocDate As Date
        Dim DocType As Integer
        Dim DateOfProject As Date
        ' The checks below keep this at 0, 1 or 2, matching the three name formats built in the
        ' document loop.
        Dim BaseType As Byte
        Dim CountMonthNoSendToArc As Integer

        ' Typed data set whose Docs table receives the DocType, DocID and DocDate columns produced
        ' by the list query.
        Dim _DS_ As New DataSetWeb
        Dim com_Exec As New SqlCommand
        ' Created inside the Try, just before the document list is loaded, and disposed in that
        ' block's own Finally.
        Dim da0_ As SqlDataAdapter

        ' Any value that is not numeric or is 4 or less falls back to 4 months, so recent
        ' documents are never archived.
        r = GetParamSQL("CountMonthNoSendToArc", "4", False, "")
        ' CInt rounds, so "6" gives 6 months, while "4.4" rounds to 4 and takes the default
        ' branch.
        If (IsNumeric(r)) AndAlso CInt(r) > 4 Then
            CountMonthNoSendToArc = CInt(r)
        Else
            CountMonthNoSendToArc = 4
        End If

        ' Example: run on 15 July with 4 months gives 15 March, and the next line cuts it to 1
        ' March. Only documents dated strictly before that day qualify.
        DateOfProject = DateAdd(DateInterval.Month, -1 * CountMonthNoSendToArc, Now)
        DateOfProject = DateSerial(DateAndTime.Year(DateOfProject), Month(DateOfProject), 1)

        Dim LimitDocCountSendToArc As Integer

        ' The limit is never below 1000 documents per run.
        r = GetParamSQL("LimitDocCountSendToArc", "1000", False, "")
        ' The value is also spliced into the TOP clauses below. With "2500" the count and list
        ' queries read TOP 2500.
        If (IsNumeric(r)) AndAlso CInt(r) > 1000 Then
            LimitDocCountSendToArc = CInt(r)
        Else
            LimitDocCountSendToArc = 1000
        End If

        ' 0 = yearly, 1 = quarterly, 2 = monthly archive databases.
        r = GetParamSQL("PeriodArcBase", "0", False, "")
        ' Values 0, 1 and 2 are kept. A value of 3 or more, or a non-numeric one, selects yearly
        ' archives.
        If (IsNumeric(r)) AndAlso CInt(r) < 3 Then
            BaseType = CInt(r)
        Else
            BaseType = 0
        End If

        ' Stores the default when the setting is missing; the checked value above stands.
        GetParamSQL("LimitDocCountSendToArc", CStr(1000), True, "")

        Try

            ' The count, db_name() and CreateArcBase steps all share this one connection, while
            ' each document transfer opens its own.
            conCopyM.ConnectionString = _localConnectionString
            conCopyM.Open()
            cmdCopyM.Connection = conCopyM
            ' 0 means no time limit for the count and the per-document commands.
            cmdCopyM.CommandTimeout = 0
            ' MAX of the two row counts is above zero as soon as either Invoices or
            ' InvoicesReceipts holds a row. Example: 0 invoices and 12 receipts give 12.
            cmdCopyM.CommandText = "SELECT MAX(C) AS CountInv FROM (SELECT COUNT(*) AS C FROM Invoices UNION SELECT COUNT(*) AS C FROM InvoicesReceipts ) AS U "
            ' Any invoice or receipt row switches the run to invoice mode (2). Bills are archived
            ' directly (1) only when both tables are empty.
            DocumentName = IIf(cmdCopyM.ExecuteScalar > 0, 2, 1)

            ' The unseparated yyyyMMdd form is read by SQL Server the same way under any language
            ' or date format setting.
            Dim d = Format(DateOfProject, "yyyyMMdd")

            ' Bills that carry an outside invoice use a cutoff two months earlier. Example: d =
            ' 20240301 gives d1 = 20240101.
            Dim d1 = Format(DateAdd(DateInterval.Month, -2, DateOfProject), "yyyyMMdd")

            ' Each branch wraps the selection used by the list query in COUNT(*), so this count
            ' only tells whether the list would return any rows.
            Select Case DocumentName
                Case 1
                    ' A bill qualifies when it is older than the cutoff and at least one of its
                    ' orders has a TblBlanks row or an OrderForms row. UNION keeps a bill once
                    ' even if it matches both ways.
                    cmdCopyM.CommandText = "SELECT Count(*) " &
                    "FROM (SELECT TOP " & LimitDocCountSendToArc & " BillID AS DocID, BillDate AS DocDate " &
                        "FROM  " & vbCrLf &
                        "(SELECT Bills.BillID, Bills.BillDate  " &
                        "FROM Orders INNER JOIN " & vbCrLf &
                        "Bills ON Orders.BillID = Bills.BillID INNER JOIN  " & vbCrLf &
                        "TblBlanks ON Orders.OrderNum = TblBlanks.ID " & vbCrLf &
                        "WHERE Bills.BillDate < '" & d & "' " & vbCrLf &
                        "UNION " & vbCrLf &
                        "SELECT Bills.BillID, Bills.BillDate " &
                        "FROM Orders AS Orders_1 INNER JOIN " & vbCrLf &
                        "Bills AS Bills ON Orders_1.BillID = Bills.BillID INNER JOIN " & vbCrLf &
                        "OrderForms ON Orders_1.OrderNum = OrderForms.OrderID " & vbCrLf &
                        "WHERE Bills.BillDate < '" & d & "' " & vbCrLf &
                        ") U WHERE NOT (BillID IS NULL)) C"
                Case 2
                    ' Collects invoices and invoice receipts whose orders have TblBlanks or
                    ' OrderForms rows, linked directly or through a bill that carries the invoice.
                    ' It adds bills with a non-empty OutsiderInvoice under the earlier cutoff d1,
                    ' and all ids land in one column named InvoiceID.
                    cmdCopyM.CommandText = "SELECT COUNT(*) FROM (SELECT  TOP " & LimitDocCountSendToArc & " InvoiceID AS DocID," &
                          " InvoiceDate AS DocDate FROM " & vbCrLf &
                          "(SELECT Invoices.InvoiceID, Invoices.InvoiceDate " & vbCrLf &
                          "FROM Invoices INNER JOIN " & vbCrLf &
                          "Orders ON Invoices.InvoiceID = Orders.InvoiceID INNER JOIN " & vbCrLf &
                          "OrderForms ON Orders.OrderNum = OrderForms.OrderID " & vbCrLf &
                          "WHERE Invoices.InvoiceDate < '" & d & "' " & vbCrLf &
                          "UNION " & vbCrLf &
                          "SELECT Invoices.InvoiceID, Invoices.InvoiceDate " & vbCrLf &
                          "FROM Invoices INNER JOIN Bills ON Invoices.InvoiceID = Bills.InvoiceID INNER JOIN " & vbCrLf &
                          "Orders ON Orders.BillID = Bills.BillID INNER JOIN TblBlanks ON  Orders.OrderNum = TblBlanks.ID " & vbCrLf &
                          "WHERE Invoices.InvoiceDate < '" & d & "' " & vbCrLf &
                          "UNION " & vbCrLf &
                          "SELECT Invoices.InvoiceID, Invoices.InvoiceDate " & vbCrLf &
                          "FROM Invoices INNER JOIN " & vbCrLf &
                          "Orders ON Invoices.InvoiceID = Orders.InvoiceID INNER JOIN " & vbCrLf &
                          "TblBlanks ON Orders.OrderNum = TblBlanks.ID " & vbCrLf &
                          "WHERE Invoices.InvoiceDate < '" & d & "' " & vbCrLf &
                          "UNION " & vbCrLf &
                          "SELECT InvoicesReceipts.InvoiceReceiptID, InvoicesReceipts.InvoiceReceiptDate " & vbCrLf &
                          "FROM Orders INNER JOIN " & vbCrLf &
                          "InvoicesReceipts ON Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID INNER JOIN " & vbCrLf &
                          "OrderForms ON Orders.OrderNum = OrderForms.OrderID " & vbCrLf &
                          "WHERE InvoicesReceipts.InvoiceReceiptDate < '" & d & "' " & vbCrLf &
                          "UNION " & vbCrLf &
                          "SELECT InvoicesReceipts.InvoiceReceiptID, InvoicesReceipts.InvoiceReceiptDate " & vbCrLf &
                          "FROM Orders INNER JOIN " & vbCrLf &
                          "TblBlanks ON Orders.OrderNum = TblBlanks.ID INNER JOIN " & vbCrLf &
                          "InvoicesReceipts ON Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID " & vbCrLf &
                          "WHERE InvoicesReceipts.InvoiceReceiptDate < '" & d & "' " & vbCrLf &
                          "UNION " & vbCrLf &
                          "SELECT Bills.BillID, Bills.BillDate " & vbCrLf &
                          "FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID INNER JOIN  " & vbCrLf &
                          "TblBlanks ON Orders.OrderNum = TblBlanks.ID " & vbCrLf &
                          "WHERE Bills.BillDate < '" & d1 & "' AND LEN(Bills.OutsiderInvoice) > 0 " & vbCrLf &
                          ") U WHERE NOT (InvoiceID IS NULL)) C"
                ' DocumentName is only ever set to 1 or 2 above, so this branch is a guard. Exit
                ' Sub still runs the outer Finally.
                Case Else
                    PCH("DocumentName (" & DocumentName & ") is not correct!", True, False, "")
                    Exit Sub
            End Select

            cmdCopyM.CommandType = CommandType.Text
            ' COUNT(*) always returns a row, so this is 0 only when no document qualifies. The
            ' count is used only to decide whether to load the list at all.
            If CInt(cmdCopyM.ExecuteScalar) = 0 Then
                ' No document qualifies, so the run ends after this line is logged, and the outer
                ' Finally still closes the connection.
                PCH("Empty!", True, False, "")
                Exit Sub
            End If

            ' BaseName is Static, so db_name() is queried once per instance and reused on later
            ' calls. Every archive database name starts with it.
            If BaseName = "" Then

                ' db_name() returns the name of the database this connection is using, which
                ' becomes the prefix of each archive name.
                cmdCopyM.CommandText = "SELECT db_name()"
                BaseName = CStr(cmdCopyM.ExecuteScalar)

            End If

            ' Created outside the inner Try so that block's Finally can dispose it even when
            ' building the query or filling fails.
            da0_ = New SqlDataAdapter

            Try

                da0_.SelectCommand = New SqlCommand
                ' The adapter's command shares the connection already opened above, so Fill leaves
                ' it open for the loop that follows.
                da0_.SelectCommand.Connection = conCopyM
                ' The document list query may run for up to 900 seconds.
                da0_.SelectCommand.CommandTimeout = 900

                Select Case DocumentName

                    Case 1
                        ' Each row is tagged DocType 1, so SendDocToArc treats it as a bill. ORDER
                        ' BY BillDate keeps the bills of one period together, so the archive name
                        ' changes only at period boundaries.
                        da0_.SelectCommand.CommandText = "SELECT TOP " & LimitDocCountSendToArc & " 1 as DocType, " &
                        "BillID AS DocID, BillDate AS DocDate FROM  " & vbCrLf &
                        "(SELECT Bills.BillID, Bills.BillDate  " &
                        "FROM Orders INNER JOIN " & vbCrLf &
                        "Bills ON Orders.BillID = Bills.BillID INNER JOIN  " & vbCrLf &
                        "TblBlanks ON Orders.OrderNum = TblBlanks.ID " & vbCrLf &
                        "WHERE Bills.BillDate < '" & d & "' " & vbCrLf &
                        "UNION " & vbCrLf &
                        "SELECT Bills.BillID, Bills.BillDate " &
                        "FROM Orders AS Orders_1 INNER JOIN " & vbCrLf &
                        "Bills AS Bills ON Orders_1.BillID = Bills.BillID INNER JOIN " & vbCrLf &
                        "OrderForms ON Orders_1.OrderNum = OrderForms.OrderID " & vbCrLf &
                        "WHERE Bills.BillDate < '" & d & "' " & vbCrLf &
                        ") U WHERE NOT (BillID IS NULL)" &
                        " ORDER BY BillDate"

                    Case 2
                        ' Invoices and receipts get DocType 2 and are capped at
                        ' LimitDocCountSendToArc. The added bills with an outside invoice get
                        ' DocType 1 and half that cap by integer division. Example: a limit of
                        ' 1000 gives TOP 1000 plus TOP 500, up to 1500 rows.
                        da0_.SelectCommand.CommandText = "SELECT  TOP " & LimitDocCountSendToArc & " 2 as DocType, " &
                        "InvoiceID AS DocID, InvoiceDate AS DocDate FROM " & vbCrLf &
                        "(SELECT Invoices.InvoiceID, Invoices.InvoiceDate " & vbCrLf &
                        "FROM Invoices INNER JOIN " & vbCrLf &
                        "Orders ON Invoices.InvoiceID = Orders.InvoiceID INNER JOIN " & vbCrLf &
                        "OrderForms ON Orders.OrderNum = OrderForms.OrderID " & vbCrLf &
                        "WHERE Invoices.InvoiceDate < '" & d & "' " & vbCrLf &
                        "UNION " & vbCrLf &
                        "SELECT Invoices.InvoiceID, Invoices.InvoiceDate " & vbCrLf &
                        "FROM Invoices INNER JOIN Bills ON Invoices.InvoiceID = Bills.InvoiceID INNER JOIN " & vbCrLf &
                        "Orders ON Orders.BillID = Bills.BillID INNER JOIN TblBlanks ON  Orders.OrderNum = TblBlanks.ID " & vbCrLf &
                        "WHERE Invoices.InvoiceDate < '" & d & "' " & vbCrLf &
                        "UNION " & vbCrLf &
                        "SELECT Invoices.InvoiceID, Invoices.InvoiceDate " & vbCrLf &
                        "FROM Invoices INNER JOIN " & vbCrLf &
                        "Orders ON Invoices.InvoiceID = Orders.InvoiceID INNER JOIN " & vbCrLf &
                        "TblBlanks ON Orders.OrderNum = TblBlanks.ID " & vbCrLf &
                        "WHERE Invoices.InvoiceDate < '" & d & "' " & vbCrLf &
                        "UNION " & vbCrLf &
                        "SELECT InvoicesReceipts.InvoiceReceiptID, InvoicesReceipts.InvoiceReceiptDate " & vbCrLf &
                        "FROM Orders INNER JOIN " & vbCrLf &
                        "InvoicesReceipts ON Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID INNER JOIN " & vbCrLf &
                        "OrderForms ON Orders.OrderNum = OrderForms.OrderID " & vbCrLf &
                        "WHERE InvoicesReceipts.InvoiceReceiptDate < '" & d & "' " & vbCrLf &
                        "UNION " & vbCrLf &
                        "SELECT InvoicesReceipts.InvoiceReceiptID, InvoicesReceipts.InvoiceReceiptDate " & vbCrLf &
                        "FROM Orders INNER JOIN " & vbCrLf &
                        "TblBlanks ON Orders.OrderNum = TblBlanks.ID INNER JOIN " & vbCrLf &
                        "InvoicesReceipts ON Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID " & vbCrLf &
                        "WHERE InvoicesReceipts.InvoiceReceiptDate < '" & d & "' " &
                        ") U WHERE NOT (InvoiceID IS NULL) " &
                        " UNION " & vbCrLf &
                        "SELECT TOP " & LimitDocCountSendToArc \ 2 & " 1 as DocType, " &
                        "Bills.BillID AS DocID, Bills.BillDate AS DocDate " & vbCrLf &
                        "FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID INNER JOIN  " & vbCrLf &
                        "TblBlanks ON Orders.OrderNum = TblBlanks.ID " & vbCrLf &
                        "WHERE Bills.BillDate < '" & d1 & "' AND LEN(Bills.OutsiderInvoice) > 0 " & vbCrLf &
                        "ORDER BY InvoiceID"

                    Case Else
                        PCH("DocumentName (" & DocumentName & ") is not correct!", True, False, "")
                        Exit Sub
                End Select
                da0_.SelectCommand.CommandType = CommandType.Text

                ' Clearing first keeps rows from an earlier fill out of this run.
                _DS_.Docs.Clear()
                ' Fill adds one row to Docs for each document returned by the query.
                da0_.Fill(_DS_.Docs)

            Catch ex As SqlException
                ' MsgErSQL receives the exception with the exclamation style. Leaving here passes
                ' through both Finally blocks, so the adapter is disposed and the connection
                ' closed.
                MsgErSQL(ex, MsgBoxStyle.Exclamation)
                Exit Sub
            Catch ex As Exception
                ' Any other failure while loading the list is logged and ends the run the same
                ' way.
                PCH(ex.Message, True, False, "")
                Exit Sub
            Finally
                ' The adapter is disposed on every path, including the early Exit Sub.
                da0_.Dispose()
            End Try

            ' Rows are handled in the order the list query returned them. With zero rows the body
            ' never runs and the total logged below is 0.
            For CountDoc = 0 To _DS_.Tables("Docs").Rows.Count - 1

                ' Each document has its own Try, so one failed document is logged and the loop
                ' moves on to the next.
                Try

                    ' Cells are converted implicitly from Object. A DBNull or non-numeric value
                    ' throws here, and this document's Catch skips only this row.
                    DocID = _DS_.Tables("Docs").Rows(CountDoc)("DocID")
                    DocDate = _DS_.Tables("Docs").Rows(CountDoc)("DocDate")
                    DocType = _DS_.Tables("Docs").Rows(CountDoc)("DocType")
                    ' Logs the document id and its date in yyyyMMdd form before the transfer
                    ' starts.
                    PCH(DocID & " / " & Format(DocDate, "yyyyMMdd"), True, False, "")

                    ' BaseType is always 0, 1 or 2 at this point, so exactly one case sets
                    ' BasePeriod and ArcBaseName.
                    Select Case BaseType

                        ' Example names for a document dated 2024-08-15 on a base called Orders: 0
                        ' gives Orders_2024, 1 gives Orders_20243 (year plus quarter digit), 2
                        ' gives Orders_202408.
                        Case 0
                            BasePeriod = Format(DocDate, "yyyy")
                            ArcBaseName = BaseName & "_" & BasePeriod
                        Case 1
                            ' DatePart with Quarter returns 1 to 4, appended as one digit. For 15
                            ' August 2024, "2024" & 3 gives "20243".
                            BasePeriod = Format(DocDate, "yyyy") & DatePart(DateInterval.Quarter, DocDate)
                            ArcBaseName = BaseName & "_" & BasePeriod
                        Case 2
                            BasePeriod = Format(DocDate, "yyyyMM")
                            ArcBaseName = BaseName & "_" & BasePeriod
                    End Select

                    ' Trim makes the comparison with the previous name ignore stray spaces.
                    ArcBaseName = Trim(ArcBaseName)

                    ' The archive database is created or looked up only when the name differs from
                    ' the previous row's name, so the row order decides how often CreateArcBase
                    ' runs. Sorting by date keeps rows for the same period next to each other.
                    If CurrentArcBaseName_Exec <> ArcBaseName Then

                        ' The procedure and the lookup run as one batch. ExecuteScalar takes the
                        ' first value of the first result set returned, which is the BaseID when
                        ' CreateArcBase itself returns no rows.
                        cmdCopyM.CommandText = "EXEC [dbo].[CreateArcBase] @BaseName " & vbCrLf &
                        "SELECT  BaseID FROM ArcBases WHERE BaseName LIKE @BaseName "
                        ' The same command is reused at every period change, so the previous
                        ' @BaseName parameter is removed before it is added again.
                        cmdCopyM.Parameters.Clear()
                        cmdCopyM.Parameters.AddWithValue("@BaseName", ArcBaseName)

                        cmdCopyM.CommandType = CommandType.Text
                        ' SendDocToArc records this id next to each moved order in OrderFormsArc
                        ' and TblBlanksArc.
                        ArcBaseID = CInt(cmdCopyM.ExecuteScalar)
                        ' Updated only after the lookup succeeds. If the lookup throws, the name
                        ' stays unchanged, and the next row of the same period runs CreateArcBase
                        ' again.
                        CurrentArcBaseName_Exec = ArcBaseName

                    End If

                    ' These calls keep the form responsive between documents, since the work runs
                    ' on the UI thread.
                    Application.DoEvents()

                    ' SendDocToArc opens its own connection and catches and logs its own
                    ' exceptions, so a failed transfer does not reach the Catch below and the loop
                    ' goes on.
                    SendDocToArc(DocType, DocID, ArcBaseName, ArcBaseID)

                    Application.DoEvents()

                Catch ex As SqlException
                    ' Reached for errors while reading the row or looking up the archive base. The
                    ' loop then continues with the next document.
                    PCH(ex.Message, True, False, "")
                Catch ex As Exception
                    PCH(ex.Message, True, False, "")
                End Try

            Next

            ' Stores the archive name of the last row that reached the naming step. With an empty
            ' list it stays the empty string.
            CurrentArcBaseName = ArcBaseName

            PCH("------------------------------------------", True, False, "")
            ' This is the number of rows loaded, which includes documents whose transfer logged an
            ' error.
            PCH("Send: " & _DS_.Tables("Docs").Rows.Count, True, False, "")

        Catch ex As SqlException
            ' Errors outside the per-document handling, such as a failed Open or count query, are
            ' logged, and the method returns normally to its caller.
            PCH(ex.Message, True, False, "")
        Catch ex As Exception
            PCH(ex.Message, True, False, "")
        Finally
            ' Close is allowed on a connection that never opened, so this line also runs after a
            ' failed Open.
            conCopyM.Close()
            conCopyM.Dispose()
            cmdCopyM.Dispose()
            ' Releases the data set together with the Docs rows loaded for this run.
            _DS_.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the stored procedure MoveLostArcRecordToDup with a 900 second timeout. Errors are only
    ''' logged.
    ''' </summary>
    Private Sub CheckIncorectRecordInArcBase()

        ' Created before the Try so Finally can dispose it. Only the command is owned here, not
        ' the connection.
        Dim cmdCopyM As New SqlCommand

        PCH("Start CheckIncorectRecordInArcBase.", True, False, "")

        ' The field connection must already be open.
        cmdCopyM.Connection = conCopyM_Exec
        ' With the StoredProcedure type, CommandText holds only the procedure name, which is set
        ' inside the Try.
        cmdCopyM.CommandType = CommandType.StoredProcedure
        ' Gives the procedure up to 900 seconds before SqlClient raises a timeout, which the
        ' SqlException handler below logs.
        cmdCopyM.CommandTimeout = 900

        Try

            cmdCopyM.CommandText = "MoveLostArcRecordToDup"
            ' The scalar result is not used; only the side effects of the procedure matter.
            cmdCopyM.ExecuteScalar()

            ' Logged only when the procedure returned without an error.
            PCH("Finish CheckIncorectRecordInArcBase.", True, False, "")

        Catch ex As SqlException
            ' A SqlException such as a timeout is logged here. Any other exception, for example
            ' when the connection is not open, goes to the next Catch.
            PCH(ex.Message, True, False, "")
        Catch ex As Exception
            PCH(ex.Message, True, False, "")
        Finally

            ' Disposes only the command, so conCopyM_Exec stays open for whoever owns it.
            cmdCopyM.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Moves one bill (1) or invoice (2), with its order forms and order records, into the archive
    ''' database named ArcBaseName, as one transaction. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub SendDocToArc(DocumentName As Integer, DocID As Integer, ArcBaseName As String, ArcBaseID As Integer)

        ' Receives the value of the batch's final SELECT @I.
        Dim CounterOrders As Integer
        ' A connection separate from the caller's, opened here and closed and disposed in Finally.
        Dim conCopyM = New SqlConnection
        Dim con_Exe = New SqlCommand

        Try

            ' Each document gets its own connection, which is closed in Finally, so an aborted
            ' batch cannot leave a transaction open on a shared connection.
            conCopyM.ConnectionString = _localConnectionString
            ' If Open fails, the Catch logs the error and the document stays in the live tables.
            conCopyM.Open()
            ' Lets the form process pending messages once the connection is open.
            Application.DoEvents()
            con_Exe.Connection = conCopyM
            ' 0 means no time limit. A document with many orders can run long inside one
            ' transaction.
            con_Exe.CommandTimeout = 0

            ' Each case writes the declarations, fills @OF and @TB, begins the transaction and
            ' declares cursor curOrders over the document's orders. The shared text appended after
            ' End Select opens that cursor and moves each order.
            Select Case DocumentName

                ' For a bill, @OF lists its orders whose OrderForms are not yet in OrderFormsArc,
                ' and @TB those whose TblBlanks are not yet in TblBlanksArc. An order already
                ' recorded there is skipped for that table instead of being copied twice. DocID
                ' and ArcBaseID enter the text as integer literals.
                Case 1
                    ' SET XACT_ABORT ON makes any runtime error roll back the whole transaction
                    ' and stop the batch, so one document moves completely or not at all.
                    con_Exe.CommandText = "SET XACT_ABORT ON; " &
                    "DECLARE @ER int; " &
                    "DECLARE @ArcBaseID int;  " & vbCrLf &
                    "DECLARE @OrderNum int; " &
                    "DECLARE @I int; " &
                    "DECLARE @DocID int; " &
                    "DECLARE @TB table (ID int DEFAULT 0 PRIMARY KEY); " & vbCrLf &
                    "DECLARE @OF table (OrderID int DEFAULT 0 PRIMARY KEY); " & vbCrLf &
                    "SET @I = 0 " & vbCrLf &
                    "SET @DocID = " & DocID & " SET @ArcBaseID = " &
                    ArcBaseID & " INSERT INTO @OF(OrderID) " & vbCrLf &
                    "SELECT OrderNum FROM Orders WHERE BillID = @DocID  AND OrderNum NOT IN (SELECT OrderID FROM OrderFormsArc)" & vbCrLf &
                    " ORDER BY OrderNum " & vbCrLf &
                    "INSERT INTO @TB(ID) " & vbCrLf &
                    "SELECT OrderNum FROM Orders WHERE BillID = @DocID  AND OrderNum NOT IN (SELECT ID FROM TblBlanksArc)" & vbCrLf &
                    " ORDER BY OrderNum " & vbCrLf &
                    "BEGIN TRANSACTION " & vbCrLf &
                    "DECLARE  curOrders CURSOR FOR " & vbCrLf &
                    "SELECT OrderNum FROM Orders WHERE BillID = @DocID  ORDER BY OrderNum FOR READ ONLY "
                ' For an invoice or receipt, orders linked directly by Orders.InvoiceID and orders
                ' linked through a bill with the same InvoiceID are merged with UNION. This holds
                ' for @OF, @TB and the cursor alike, so an order reached both ways is moved once.
                Case 2
                    con_Exe.CommandText = "  SET XACT_ABORT ON; " &
                    "DECLARE @ER int; " &
                    "DECLARE @ArcBaseID int;  " & vbCrLf &
                    "DECLARE @OrderNum int; " &
                    "DECLARE @I int; " &
                    "DECLARE @DocID int; " &
                    "DECLARE @TB table (ID int DEFAULT 0 PRIMARY KEY); " & vbCrLf &
                    "DECLARE @OF table (OrderID int DEFAULT 0 PRIMARY KEY); " & vbCrLf &
                    "SET @I = 0 " & vbCrLf &
                    "SET @DocID = " & DocID & " SET @ArcBaseID = " &
                    ArcBaseID & " INSERT INTO @OF(OrderID) " & vbCrLf &
                    "SELECT OrderNum FROM Orders WHERE InvoiceID = @DocID  " &
                    " AND OrderNum NOT IN (SELECT OrderID FROM OrderFormsArc)" & vbCrLf &
                    "UNION " & vbCrLf &
                    "SELECT OrderNum FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID WHERE Bills.InvoiceID = @DocID " & vbCrLf &
                    " AND OrderNum NOT IN (SELECT OrderID FROM OrderFormsArc) " & vbCrLf &
                    " ORDER BY OrderNum  " & vbCrLf &
                    "INSERT INTO @TB(ID) " & vbCrLf &
                    "SELECT OrderNum FROM Orders WHERE InvoiceID = @DocID   AND OrderNum NOT IN (SELECT ID FROM TblBlanksArc)" & vbCrLf &
                    "UNION " & vbCrLf &
                    "SELECT OrderNum FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID WHERE Bills.InvoiceID = @DocID " & vbCrLf &
                    " AND OrderNum NOT IN (SELECT ID FROM TblBlanksArc) " & vbCrLf &
                    " ORDER BY OrderNum  " & vbCrLf &
                    "BEGIN TRANSACTION " & vbCrLf &
                    "DECLARE  curOrders CURSOR FOR " & vbCrLf &
                    "SELECT OrderNum FROM Orders WHERE InvoiceID = @DocID  UNION " & vbCrLf &
                    "SELECT OrderNum FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID WHERE Bills.InvoiceID = @DocID " & vbCrLf &
                    "ORDER BY OrderNum FOR READ ONLY "
            End Select

            ' Each order is copied to the archive first, then recorded in the tracking table, and
            ' only then deleted from the live table. The delete is guarded by an existence check
            ' in the archive, so a row is never removed before its copy is there.
            con_Exe.CommandText &= "OPEN curOrders " & vbCrLf &
            "FETCH curOrders INTO @OrderNum " & vbCrLf &
            "WHILE @@FETCH_STATUS = 0 " & vbCrLf &
            "BEGIN " & vbCrLf &
            "IF EXISTS(SELECT * FROM @OF WHERE " & " OrderID = @OrderNum) " & vbCrLf &
            "BEGIN " & vbCrLf &
            "   INSERT INTO " & ArcBaseName & ".dbo.OrderForms " & vbCrLf &
            "   (OrderID, Form, Scan, FileDate, ModifDate, State) " & vbCrLf &
            "   SELECT OrderID, Form, Scan, FileDate, ModifDate, State " & vbCrLf &
            "   FROM OrderForms WHERE OrderID = @OrderNum " & vbCrLf &
            "   SET @ER = @@ERROR IF @ER <> 0 " & vbCrLf &
            "   BEGIN " & vbCrLf &
            "       RAISERROR ('Error %d! INSERT %d OrderForms To " & ArcBaseName &
            "!', 16, 127, @ER, @OrderNum) " & vbCrLf &
            "       ROLLBACK TRANSACTION SELECT 1 " & vbCrLf &
            "   END " & vbCrLf &
            "   INSERT INTO OrderFormsArc(OrderID, BaseID) " & vbCrLf &
            "   SELECT OrderID, @ArcBaseID FROM OrderForms WHERE OrderID = @OrderNum " & vbCrLf &
            "   SET @ER = @@ERROR IF @ER <> 0 " & vbCrLf &
            "   BEGIN " & vbCrLf &
            "       RAISERROR ('Error %d! INSERT @OrderNum To OrderFormsArc !', 16, 127, @ER, @OrderNum) " & vbCrLf &
            "       ROLLBACK TRANSACTION SELECT 1 " & vbCrLf &
            "   END " & vbCrLf &
            "   IF EXISTS(SELECT * FROM " & ArcBaseName & ".dbo.OrderForms WHERE OrderID = @OrderNum) " & vbCrLf &
            "   DELETE FROM OrderForms WHERE OrderID = @OrderNum " & vbCrLf &
            "END " & vbCrLf &
            "IF EXISTS(SELECT * FROM @TB WHERE " & " ID = @OrderNum) " & vbCrLf &
            "BEGIN " & vbCrLf &
            "   SET IDENTITY_INSERT " & ArcBaseName & ".dbo.TblBlanks ON; " & vbCrLf &
            "   INSERT INTO " & ArcBaseName & ".dbo.TblBlanks " & vbCrLf &
            "       ([ID], BranchId, Address, Owner, Telephone, Client, " & vbCrLf &
            "       Project, Email, Payment, PaymentAddr, PaymentPhone, FileInfo, DocInfo, RequestType, " & vbCrLf &
            "       PaperType, PaperComment, Thickness, ColourNumber, PenInfo, SendTo, Status, Sent, " & vbCrLf &
            "       IsCancelled, CancelReason, ConfirmDate, DstDelCompany, DstDelName, DstDelPhone, " & vbCrLf &
            "       DstDelAddress, DstDelCity, DstDelComments, SrcDelCompany, SrcDelName, SrcDelPhone, " & vbCrLf &
            "       SrcDelWtg, SrcDelAddress, SrcDelCity,  SrcDelComments, ClientID, ProjectID, " & vbCrLf &
            "       ArchitectID, Codes, FileDownloadStatus, State, CodesChanged, OperatorId, ApproveDate, " & vbCrLf &
            "       AdministratorId, AllowedBy, DoneBy, IsAlternate, AlternateID, CommentsRt, ModifDate, Executing, IsPrinted, IsUrgent, UserID, " & vbCrLf &
            "       PaidInBranch, DigitalPrint, SumDP, IsInternetPayment, IsInternetPaymentUpdated, IsPaidOnline) " & vbCrLf &
            "       SELECT ID, BranchId, Address, Owner, Telephone, Client, " & vbCrLf &
            "       Project, Email, Payment, PaymentAddr, PaymentPhone, FileInfo, DocInfo, RequestType, " & vbCrLf &
            "       PaperType, PaperComment, Thickness, ColourNumber, PenInfo, SendTo, Status, Sent, " & vbCrLf &
            "       IsCancelled, CancelReason, ConfirmDate, DstDelCompany, DstDelName, DstDelPhone, " & vbCrLf &
            "       DstDelAddress, DstDelCity, DstDelComments, SrcDelCompany, SrcDelName, SrcDelPhone, " & vbCrLf &
            "       SrcDelWtg, SrcDelAddress, SrcDelCity,  SrcDelComments, ClientID, ProjectID, " & vbCrLf &
            "       ArchitectID, Codes, FileDownloadStatus, State, CodesChanged, OperatorId, ApproveDate, " & vbCrLf &
            "       AdministratorId, AllowedBy, DoneBy, IsAlternate, AlternateID, CommentsRt, ModifDate, Executing, IsPrinted, IsUrgent, UserID, " & vbCrLf &
            "       PaidInBranch, DigitalPrint, SumDP, IsInternetPayment, IsInternetPaymentUpdated, IsPaidOnline  " & vbCrLf &
            "       FROM TblBlanks WHERE ID = @OrderNum " & vbCrLf &
            "   SET @ER = @@ERROR IF @ER <> 0 " & vbCrLf &
            "   BEGIN " & vbCrLf &
            "       RAISERROR ('Error %d! INSERT %d TblBlanks To " & ArcBaseName & "!', 16, 127, @ER, @OrderNum) " & vbCrLf &
            "       ROLLBACK TRANSACTION SELECT 1 " & vbCrLf &
            "   END " & vbCrLf &
            "   SET IDENTITY_INSERT " & ArcBaseName & ".dbo.TblBlanks OFF; " & vbCrLf &
            "   INSERT INTO TblBlanksArc(ID, BaseID) " & vbCrLf &
            "   SELECT ID, @ArcBaseID FROM TblBlanks WHERE ID = @OrderNum  " & vbCrLf &
            "   SET @ER = @@ERROR IF @ER <> 0 " & vbCrLf &
            "   BEGIN " & vbCrLf &
            "       RAISERROR ('Error %d! INSERT %d To TblBlanksArc !', 16, 127, @ER, @OrderNum) " & vbCrLf &
            "       ROLLBACK TRANSACTION SELECT 1 " & vbCrLf &
            "   END " & vbCrLf &
            "   IF EXISTS(SELECT * FROM " & ArcBaseName & ".dbo.TblBlanks WHERE [ID] = @OrderNum) " & vbCrLf &
            "   DELETE FROM TblBlanks WHERE [ID] = @OrderNum " & vbCrLf &
            "   SET @I = @I + 1 " & vbCrLf &
            "END " & vbCrLf &
            "FETCH  curOrders INTO @OrderNum " & vbCrLf &
            "END " & vbCrLf &
            "CLOSE curOrders " & vbCrLf &
            "DEALLOCATE curOrders " & vbCrLf &
            "COMMIT  TRANSACTION; " & vbCrLf &
            "SELECT @I"

            CounterOrders = con_Exe.ExecuteScalar
            PCH("OrdersCount: " & CounterOrders, True, False, "")

        Catch ex As SqlException
            ' Under XACT_ABORT a failure rolls the document back. It is logged here without
            ' rethrowing, so the caller goes on to its next document.
            PCH(ex.Message, True, False, "")
        Catch ex As Exception
            PCH(ex.Message, True, False, "")
        Finally
            ' Closing this per-document connection also ends any transaction the batch left open.
            conCopyM.Close()
            conCopyM.Dispose()
            con_Exe.Dispose()
        End Try

    End Sub

#End Region

End Class
End Namespace
