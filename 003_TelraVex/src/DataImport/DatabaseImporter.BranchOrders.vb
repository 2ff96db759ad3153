Imports System.Data.SqlClient

Imports MySql.Data.MySqlClient
Imports System.Drawing.Imaging
Imports BRIVABEX.MailTools
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports C1.C1Zip

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Copies branch documents between the local SQL Server database and the shared MySQL web
    ''' database, in a direction chosen by IsCenter. On the center, web headers whose ExportID is 1
    ''' are copied with their item and payment lines into the local tables, one batch per document,
    ''' and then marked 2 on the web. On a branch, the web is first cleared of half-written headers.
    ''' Unsent invoices, invoice-receipts, receipts and credits (local ExportID 0) are then pushed
    ''' up in four passes of at most 1000 rows each. Each document is written inside its own Try, so
    ''' a failure is logged and the loop goes on with the next one.
    ''' </summary>
    Public Sub SynchroBranchOrders()
        ' Counters and keys shared by both paths. GeneralID is the cross-branch document key.
        ' TotalAdd and RowCountAll receive affected-row counts. rowsDetails and RowsAll receive
        ' how many detail rows a Fill added, and the inner loops use that as their upper bound.
        Dim rowsDetails, TotalAdd, CountWebDocumentsBranches, GeneralID, RowsAll, DocID, BranchGeneralID, RowCount, RowCountAll, i As Integer
        Dim CheckLostDocs As Boolean
        Dim SQLString1 As String
        Dim SQLCommandDocument As SqlCommand
        Dim ParamPrefix As String
        ' One DataSet holds every table read in this call. A Fill creates its table by name on
        ' first use and appends rows on later calls, so each per-document detail table is cleared
        ' before it is refilled.
        Dim DS As New DataSet()
        ' MySQLAdapter1 reads the web on the center path and SQLAdapter1 reads the local database
        ' on the branch path. Each gets one SelectCommand and keeps it, and only CommandText
        ' changes between queries.
        Dim MySQLAdapter1 As New MySqlDataAdapter
        Dim SQLAdapter1 As New SqlDataAdapter
        ' A Branch of 0 or below ends the method before anything is logged or connected.
        If Not Branch > 0 Then Exit Sub

        ' The structure check runs only while IsBranchOrders is still NotCheck. The test just
        ' below reads IsBranchOrders again, so the state the check leaves decides whether this run
        ' goes on.
        If IsBranchOrders = TypeCheck.NotCheck Then CheckStructureBase()

        ' CheckLostDocs is true on every 500th start after the first. StartCount 501 or 1001 gives
        ' True, while 1 and 500 give False. Here it is only written to the log.
        CheckLostDocs = (StartCount <> 1 AndAlso StartCount Mod 500 = 1)

        PCH("Synchro BranchOrders for Branch: " & Branch & ", IsCenter: " & IsCenter & ", IsBranchOrders: " & IsBranchOrders & ", CheckLostDocs: " & CheckLostDocs, True, False, "")
        ' Any state other than Enable ends the run after one log line, and that includes a
        ' NotCheck the structure check left unchanged.
        If IsBranchOrders <> TypeCheck.Enable Then
            PCH("Exit ", True, False, "")
            Exit Sub
        End If

        ' A connection is opened only when it is missing or not Open. _Error is cleared first so
        ' that a flag left from earlier work cannot stop this run, and only a failure reported by
        ' the connect call itself does.
        If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
            _Error = False
            ConnectMySQL(False)
            If _Error Then Exit Sub
        End If

        ' The local SQL Server connection follows the same pattern. Both connections must be open
        ' before either path starts.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then Exit Sub
        End If

        ' rowsDetails holds -1 until a Fill sets it. BranchGeneralID, set next, is the start of
        ' this branch's key block. Branch 7 gives 7000000, so that branch's documents get
        ' GeneralIDs from 7000001 up.
        rowsDetails = -1

        'BranchGeneralID 
        BranchGeneralID = ModuleMain.Branch * 1000000

        ' The center pulls finished branch documents from the web into its own tables. Every other
        ' install is a branch and pushes its unsent documents up. The two sides are linked only
        ' through the ExportID values on the web DocumentsBranches rows.
        If IsCenter Then  ' in Center  IsBranchOrders Enable
            ' Find Docs for DocumentsBranches

            'DocumentsBranches    FROM Web    INTO Center 

            ' take rows from Web
            MySQLAdapter1.SelectCommand = New MySqlCommand
            ' Web reads use the MySQL connection opened above with a 900-second timeout. The
            ' header query below has no row limit and reads every pending document at once.
            MySQLAdapter1.SelectCommand.Connection = conMySQL
            MySQLAdapter1.SelectCommand.CommandTimeout = 900

            Try
                ' Only web headers with ExportID 1 are taken. In the branch code below, a header
                ' is set to 1 once its lines are complete, and this path sets it to 2 after
                ' copying. CountNN and CountRNN count each header's item and payment lines. IFNULL
                ' turns a header with no lines into 0, so the tests below compare numbers and not
                ' DBNull.
                MySQLAdapter1.SelectCommand.CommandText = "SELECT DocumentsBranches.GeneralID, DocumentID, BranchID, TypeDocument, ClientID, TotalSum, Discount, " & _
                                                            "DiscountSum, DiscountPercent, TaxPercent, TaxSum, ToPay, Original, DocumentDate, ReceiptID, ToName, ProjectID, " & _
                                                            "ExportID, ExportDate, Comments, Address, IdentityNumber, City, IndexCode, InfoID, LogDebitID, IsScan, EMail, " & _
                                                            "IsDigital, ZetDate, ZetID, IFNULL(COUNTNN, 0) AS CountNN, IFNULL(COUNTRNN, 0) AS CountRNN " & _
                                                            " FROM DocumentsBranches LEFT JOIN (SELECT GeneralID, COUNT(NN) AS CountNN " & _
                                                            "   FROM DocumentBranchDetails GROUP BY GeneralID) AS D " & _
                                                            " ON DocumentsBranches.GeneralID = D.GeneralID LEFT JOIN (SELECT GeneralID, COUNT(NN) AS CountRNN " & _
                                                            "   FROM DocumentBranchReceiptsDetails GROUP BY GeneralID) AS RD " & _
                                                            " ON DocumentsBranches.GeneralID = RD.GeneralID" & _
                                                            " WHERE " & _
                                                            " ExportID = 1" & _
                                                            " ORDER BY DocumentsBranches.GeneralID"

                ' Fill returns the number of rows it added, and that number bounds the loop. With
                ' no pending headers the loop body never runs and only the finish line is logged.
                CountWebDocumentsBranches = MySQLAdapter1.Fill(DS, "DocumentsBranches")
                PCH("Web DocumentsBranches for Add: " & CountWebDocumentsBranches, True, False, "")

                rowsDetails = -1
                RowsAll = -1
                For RowCount = 0 To CountWebDocumentsBranches - 1
                    ' Per-document Try. A failure on one header is logged and the loop moves to
                    ' the next header. The failed header keeps ExportID 1 on the web, so the next
                    ' run tries it again.
                    Try

                        GeneralID = DS.Tables("DocumentsBranches").Rows(RowCount).Item("GeneralID")
                        PCH("GeneralID: " & GeneralID & ", D: " & DS.Tables("DocumentsBranches").Rows(RowCount).Item("CountNN") & ", RD: " & DS.Tables("DocumentsBranches").Rows(RowCount).Item("CountRNN"), True, False, "")
                        ' One SqlCommand per document carries the header insert and all of its
                        ' line inserts as one batch, so every parameter shares one collection.
                        ' @GeneralID is added once, and every statement in the batch uses it.
                        SQLCommandDocument = New SqlCommand()
                        SQLCommandDocument.Connection = conCopyM_Exec
                        SQLCommandDocument.Parameters.AddWithValue("@GeneralID", GeneralID)
                        ' A T-SQL IF without BEGIN...END guards only the next statement. The
                        ' header INSERT is skipped when the row already exists, but the DELETE and
                        ' INSERT statements appended later always run. A retried document
                        ' therefore keeps one header and gets its lines replaced, not doubled. New
                        ' center rows start with ExportID 0 and a NULL ExportDate instead of the
                        ' web values.
                        SQLString1 = "IF Not EXISTS(SELECT GeneralID FROM DocumentsBranches WHERE GeneralID = @GeneralID) " & _
                                    vbCrLf & "INSERT INTO DocumentsBranches(GeneralID, DocumentID, BranchID, ZetID, TypeDocument, ClientID, " & _
                                    "TotalSum, Discount, DiscountSum, DiscountPercent, TaxPercent, TaxSum, ToPay, Original, DocumentDate, ReceiptID, ToName, " & _
                                    "ProjectID, ExportID, ExportDate, Comments, Address, IdentityNumber, City, IndexCode, InfoID, LogDebitID, IsScan, EMail, " & _
                                    "IsDigital, ZetDate) " & vbCrLf & _
                                    "VALUES(@GeneralID, @DocumentID, @BranchID, @ZetID, @TypeDocument, @ClientID, @TotalSum, @Discount, @DiscountSum, " & _
                                    "@DiscountPercent, @TaxPercent, @TaxSum, @ToPay, @Original, @DocumentDate, @ReceiptID, @ToName, @ProjectID, " & _
                                    "0, NULL, @Comments, @Address, @IdentityNumber, @City, @IndexCode, @InfoID, @LogDebitID, @IsScan, @EMail, " & _
                                    "@IsDigital, @ZetDate) " & vbCrLf
                        ' Numeric and flag columns go through AddSqlValue, which converts the
                        ' unsigned and SByte values that SqlClient cannot map. Parameters are
                        ' matched by name, so the order of this array does not matter.
                        For Each ColumnName As String In New String() {"DocumentID", "BranchID", "ZetID", "TypeDocument", "ClientID", "TotalSum", _
                                                                       "Discount", "DiscountSum", "DiscountPercent", "TaxPercent", "TaxSum", "ToPay", _
                                                                       "Original", "ReceiptID", "ProjectID", "IdentityNumber", "InfoID", "LogDebitID", _
                                                                       "IsScan", "EMail", "IsDigital"}
                            AddSqlValue(SQLCommandDocument, "@" & ColumnName, DS.Tables("DocumentsBranches").Rows(RowCount).Item(ColumnName))
                        Next
                        ' Text columns are forced to String. A DBNull in any of them makes CStr
                        ' throw, which sends the document to the per-document catch, and the
                        ' document is not copied in this run.
                        For Each ColumnName As String In New String() {"ToName", "Comments", "Address", "City", "IndexCode"}
                            SQLCommandDocument.Parameters.AddWithValue("@" & ColumnName, CStr(DS.Tables("DocumentsBranches").Rows(RowCount).Item(ColumnName)))
                        Next
                        ' Dates are passed as text in the unseparated yyyyMMdd HH:mm:ss form,
                        ' which SQL Server reads the same way under any language or date-format
                        ' setting.
                        For Each ColumnName As String In New String() {"DocumentDate", "ZetDate"}
                            SQLCommandDocument.Parameters.AddWithValue("@" & ColumnName, Format(DS.Tables("DocumentsBranches").Rows(RowCount).Item(ColumnName), "yyyyMMdd HH:mm:ss"))
                        Next

                        ' Item lines are fetched only when the header's count says some exist. A
                        ' header with no lines adds nothing to the batch except the header
                        ' statement.
                        If DS.Tables("DocumentsBranches").Rows(RowCount).Item("CountNN") > 0 Then

                            ' Fill appends to an existing table, and the loop below indexes rows
                            ' from 0, so the previous document's rows must be removed first. On
                            ' the first document the table does not exist yet. Tables then returns
                            ' Nothing, Clear throws, and the empty Catch ignores the error.
                            Try
                                DS.Tables("DocumentBranchDetails").Clear()
                            Catch ex As Exception

                            End Try
                            ' Lines are read in NN order, and the inserts below are appended in
                            ' that same order.
                            MySQLAdapter1.SelectCommand.CommandText = "SELECT NN, GeneralID, DocumentID, BranchID, ProductName, ProductPrice, Length, Width, " & _
                                                "Quantity, Sources, TotalSum, ToPay, DimensionID, Discount, ProductID" & _
                                                " FROM DocumentBranchDetails" & _
                                                " WHERE  GeneralID = " & GeneralID & _
                                                " ORDER BY NN "

                            rowsDetails = MySQLAdapter1.Fill(DS, "DocumentBranchDetails")
                            PCH("Web DocumentBranchDetails: " & rowsDetails & " for GeneralID:" & GeneralID, True, False, "")

                            ' The DELETE removes any lines an earlier partial attempt left under
                            ' this GeneralID. After the inserts that follow, the center holds
                            ' exactly the web's current set.
                            SQLString1 = SQLString1 & "DELETE FROM DocumentBranchDetails WHERE GeneralID = " & GeneralID & " " & vbCrLf
                            ' rowsDetails is the count this Fill added. Because the table was
                            ' cleared, rows 0 to rowsDetails - 1 are exactly this header's lines.
                            For i = 0 To rowsDetails - 1

                                ' Each row gets its own parameter prefix so that names never
                                ' collide in the shared collection. Row 0 uses @D0_ProductName,
                                ' row 1 uses @D1_ProductName, and so on.
                                ParamPrefix = "@D" & i & "_"
                                ' VALUES matches columns by position. After @GeneralID, the array
                                ' below must list the names in the same order as this column list,
                                ' and it does, from DocumentID to BranchID.
                                SQLString1 = SQLString1 & "INSERT INTO DocumentBranchDetails(GeneralID, DocumentID, ProductName, ProductPrice, Length, Width, " & _
                                        "Quantity, Sources, TotalSum, ToPay, DimensionID, Discount, ProductID, BranchID) " & vbCrLf & _
                                        "VALUES(@GeneralID"
                                For Each ColumnName As String In New String() {"DocumentID", "ProductName", "ProductPrice", "Length", "Width", "Quantity", _
                                                                               "Sources", "TotalSum", "ToPay", "DimensionID", "Discount", "ProductID", "BranchID"}
                                    SQLString1 = SQLString1 & ", " & ParamPrefix & ColumnName
                                    ' ProductName is the only text column on an item line, so only
                                    ' it goes through CStr. Every other column goes through
                                    ' AddSqlValue.
                                    If ColumnName = "ProductName" Then
                                        SQLCommandDocument.Parameters.AddWithValue(ParamPrefix & ColumnName, CStr(DS.Tables("DocumentBranchDetails").Rows(i).Item(ColumnName)))
                                    Else
                                        AddSqlValue(SQLCommandDocument, ParamPrefix & ColumnName, DS.Tables("DocumentBranchDetails").Rows(i).Item(ColumnName))
                                    End If
                                Next
                                SQLString1 = SQLString1 & ") " & vbCrLf

                            Next

                        End If

                        ' Payment lines follow the same clear, fetch, delete and insert steps as
                        ' item lines, driven by CountRNN.
                        If DS.Tables("DocumentsBranches").Rows(RowCount).Item("CountRNN") > 0 Then

                            Try
                                DS.Tables("DocumentBranchReceiptsDetails").Clear()
                            Catch ex As Exception

                            End Try

                            'DocumentBranchReceiptsDetails
                            MySQLAdapter1.SelectCommand.CommandText = "SELECT NN, GeneralID, BranchID, DocumentID, DatePayment, " & _
                                                    "TypePayment, TotalSum, Account, Branch, Bank, TypeCreditCard, NumberDocument, " & _
                                                    "Valid, Status, DateModifStatus, CheckDepositsID, BankID, NumberPayments, " & _
                                                    "FirstPayment, ExportID " & _
                                                    "FROM DocumentBranchReceiptsDetails" & _
                                                    " WHERE  GeneralID = " & GeneralID & _
                                                    " ORDER BY NN "

                            RowsAll = MySQLAdapter1.Fill(DS, "DocumentBranchReceiptsDetails")
                            PCH("Web DocumentBranchReceiptsDetails: " & RowsAll & " for GeneralID:" & GeneralID, True, False, "")

                            ' Like the item DELETE, the payment DELETE is outside the IF NOT
                            ' EXISTS guard and runs on every attempt.
                            SQLString1 = SQLString1 & "DELETE FROM DocumentBranchReceiptsDetails WHERE GeneralID = " & GeneralID & " " & vbCrLf
                            ' RowsAll is the number of payment rows this Fill added to the cleared
                            ' table.
                            For i = 0 To RowsAll - 1

                                ParamPrefix = "@R" & i & "_"
                                ' Status, CheckDepositsID and ExportID are written as literal 0
                                ' instead of the web values. Each row therefore needs only the six
                                ' numeric, seven text and two date parameters added below, fifteen
                                ' in all. The @R prefix works like @D above, so payment row 2 uses
                                ' @R2_TotalSum.
                                SQLString1 = SQLString1 & "INSERT INTO DocumentBranchReceiptsDetails(GeneralID, BranchID, " & _
                                                    "DocumentID, " & _
                                                    "DatePayment, TypePayment, TotalSum, Account, Branch, Bank, TypeCreditCard, " & _
                                                    "NumberDocument, Valid, Status, DateModifStatus, CheckDepositsID, BankID, " & _
                                                    "NumberPayments, FirstPayment, ExportID) " & vbCrLf & _
                                                    "VALUES(@GeneralID, " & ParamPrefix & "BranchID, " & _
                                                    ParamPrefix & "DocumentID, " & _
                                                    ParamPrefix & "DatePayment, " & ParamPrefix & "TypePayment, " & ParamPrefix & "TotalSum, " & _
                                                    ParamPrefix & "Account, " & ParamPrefix & "Branch, " & ParamPrefix & "Bank, " & _
                                                    ParamPrefix & "TypeCreditCard, " & ParamPrefix & "NumberDocument, " & ParamPrefix & "Valid, " & _
                                                    "0, " & ParamPrefix & "DateModifStatus, " & _
                                                    "0, " & ParamPrefix & "BankID" & _
                                                    ", " & ParamPrefix & "NumberPayments" & _
                                                    ", " & ParamPrefix & "FirstPayment" & _
                                                    ", 0" & _
                                                    ") " & vbCrLf
                                For Each ColumnName As String In New String() {"BranchID", "DocumentID", "TotalSum", "BankID", "NumberPayments", "FirstPayment"}
                                    AddSqlValue(SQLCommandDocument, ParamPrefix & ColumnName, DS.Tables("DocumentBranchReceiptsDetails").Rows(i).Item(ColumnName))
                                Next
                                For Each ColumnName As String In New String() {"TypePayment", "Account", "Branch", "Bank", "TypeCreditCard", "NumberDocument", "Valid"}
                                    SQLCommandDocument.Parameters.AddWithValue(ParamPrefix & ColumnName, CStr(DS.Tables("DocumentBranchReceiptsDetails").Rows(i).Item(ColumnName)))
                                Next
                                For Each ColumnName As String In New String() {"DatePayment", "DateModifStatus"}
                                    SQLCommandDocument.Parameters.AddWithValue(ParamPrefix & ColumnName, Format(DS.Tables("DocumentBranchReceiptsDetails").Rows(i).Item(ColumnName), "yyyyMMdd HH:mm:ss"))
                                Next

                            Next
                        End If

                        ' The whole batch runs in one call with no transaction, so any statements
                        ' before a failing one stay applied. A retry still ends in the same state,
                        ' because the header is guarded and the lines are deleted before they are
                        ' inserted.
                        SQLCommandDocument.CommandText = SQLString1
                        TotalAdd = SQLCommandDocument.ExecuteNonQuery()
                        SQLCommandDocument.Dispose()
                        PCH("Add DocumentBranch: " & GeneralID, True, False, "")

                        ' The web rows are marked 2 only after the center batch succeeded. If this
                        ' update fails, the document stays at 1 and is copied again on the next
                        ' run, which rewrites the same rows. Only the header and its payment lines
                        ' are set to 2, and item lines get no flag here.
                        MySQLCommand1.CommandText = "UPDATE DocumentsBranches SET ExportID = 2 WHERE GeneralID = " & GeneralID & ";" & vbCrLf & _
                                                    "UPDATE DocumentBranchReceiptsDetails SET ExportID = 2 WHERE GeneralID = " & GeneralID
                        TotalAdd = MySQLCommand1.ExecuteNonQuery()
                        PCH("Set Web DocumentBranch: " & GeneralID & " ExportID = 2", True, False, "")

                    Catch ex As MySql.Data.MySqlClient.MySqlException
                        ' Per-document errors go only to the log and never into _ErrorText, unlike
                        ' the catches around the whole pass below.
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    End Try

                Next
                PCH("Web ADD DocumentBranch finish Ok! ", True, False, "")

            Catch ex As MySql.Data.MySqlClient.MySqlException
                ' These catch failures outside the per-document Try, such as an error in the
                ' header query itself. Only the MySQL case is logged at once. The other two only
                ' add to _ErrorText.
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                PCH(_ErrorText, True, False, "")
            Catch ex As SqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            End Try
        Else ' in Branch
            ' clear false inserts


            SQLString1 = "DELETE FROM DocumentsBranches WHERE ExportID = 0 AND GeneralID > " & _
                          BranchGeneralID & " AND GeneralID < " & (ModuleMain.Branch + 1) * 1000000 & ";" & vbCrLf & _
                         "DELETE FROM DocumentBranchDetails WHERE GeneralID NOT IN (SELECT GeneralID FROM DocumentsBranches) ;" & vbCrLf & _
                         "DELETE FROM DocumentBranchReceiptsDetails WHERE GeneralID NOT IN (SELECT GeneralID FROM DocumentsBranches) ;"

            ' Branch cleanup on the web before pushing. The code below writes a header with
            ' ExportID 0 when it has lines and raises it to 1 once they are written. A header
            ' still at 0 in this branch's range is therefore one whose lines were cut off in an
            ' earlier run. For Branch 7 the range is GeneralID 7000001 to 7999999, and 7000000
            ' itself is never deleted. Line rows whose header no longer exists, for any branch,
            ' are removed next.
            MySQLCommand1.CommandText = SQLString1
            ' This block has no Try, so a failure here leaves the method and no documents are
            ' pushed in this run.
            TotalAdd = MySQLCommand1.ExecuteNonQuery()
            PCH("DELETE No Correct rows in Web:" & TotalAdd, True, False, "")

            'IsBranchOrders = Enable & IsCenter = False 
            'Invoices, InvoicesReceipts, Receipts, Credits    FROM Branch    INTO Web 

            ' take rows for insert into Web
            SQLAdapter1.SelectCommand = New SqlCommand
            ' Local reads use a 600-second timeout. Each of the four passes replaces CommandText
            ' on this same command.
            SQLAdapter1.SelectCommand.CommandTimeout = 600
            SQLAdapter1.SelectCommand.Connection = conCopyM_Exec

            ' Invoices
            Try
                ' Invoices pass. It takes at most 1000 unsent invoices per run, lowest InvoiceID
                ' first, so a large backlog is worked off over several runs. The INNER JOIN to
                ' CashDesksZet leaves out any invoice whose ZetID has no matching row there, and
                ' such an invoice stays at ExportID 0. CountNN counts the invoice's item lines and
                ' is 0 when there are none.
                SQLAdapter1.SelectCommand.CommandText = "SELECT TOP 1000 0 As TypeDocument, InvoiceID, ClientID, TotalSum, Discount, DiscountSum, DiscountPercent, " & _
                                "TaxPercent, TaxSum, ToPay, Original, InvoiceDate, ReceiptID, ToName, ProjectID, ExportID, " & _
                                "ExportDate, Comments, Address, IdentityNumber, City, IndexCode, InfoID, LogDebitID, IsScan, EMail, IsDigital, " & _
                                "Invoices.ZetID, ISNULL(CountNN, 0) AS CountNN, CashDesksZet.ZetDate FROM  Invoices INNER JOIN" & _
                                " CashDesksZet ON Invoices.ZetID = CashDesksZet.ZetID" & _
                                " LEFT JOIN (SELECT InvoiceRandomID, COUNT(NN) AS CountNN" & _
                                " FROM InvoicesRandomDetails GROUP BY InvoiceRandomID) AS ID " & _
                                "    ON Invoices.InvoiceID = ID.InvoiceRandomID" & _
                                " WHERE (ExportID = 0)" & _
                                " ORDER BY Invoices.InvoiceID"

                ' The Fill count bounds the loop. With no unsent invoices the loop is skipped and
                ' only the finish line is logged.
                CountWebDocumentsBranches = SQLAdapter1.Fill(DS, "Invoices")
                PCH("Invoices count: " & CountWebDocumentsBranches, True, False, "")
                For RowCount = 0 To CountWebDocumentsBranches - 1

                    ' Per-invoice Try. If any step fails before the local flag is set at the end,
                    ' the invoice keeps ExportID 0 and is selected again on the next run.
                    Try
                        DocID = DS.Tables("Invoices").Rows(RowCount).Item("InvoiceID")
                        ' GeneralID puts the local ID inside the branch's block of one million.
                        ' Branch 7 with invoice 1234 gives 7001234. Invoice 1000000 of Branch 7
                        ' would give 8000000, the start of Branch 8's block.
                        GeneralID = DocID + BranchGeneralID
                        PCH("Invoice: " & DocID & "(" & DS.Tables("Invoices").Rows(RowCount).Item("CountNN") & ")", True, False, "")

                        ' INSERT IGNORE adds nothing and reports 0 affected rows when the row is
                        ' rejected, for example when this GeneralID already exists on the web.
                        ' ExportID is 0 when item lines still have to follow and 1 when there are
                        ' none. Text is escaped for MySQL by doubling backslashes first and then
                        ' turning each quote into \', so O'Ne\l becomes O\'Ne\\l. With the two
                        ' Replace calls swapped, the backslash added before the quote would itself
                        ' be doubled.
                        SQLString1 = "INSERT IGNORE INTO DocumentsBranches(GeneralID, TypeDocument, DocumentID, BranchID, ClientID, " & _
                                        "TotalSum, Discount, DiscountSum, DiscountPercent, TaxPercent, TaxSum, ToPay, Original, " & _
                                        "DocumentDate, ReceiptID, ToName, ProjectID, ExportID, Comments, Address, IdentityNumber, " & _
                                        "City, IndexCode, InfoID, LogDebitID, IsScan, EMail, IsDigital, ZetID, ZetDate) " & vbCrLf & _
                                          "VALUES(" & GeneralID & ", " & DS.Tables("Invoices").Rows(RowCount).Item("TypeDocument") & ", " & _
                                                      DocID & ", " & ModuleMain.Branch & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("ClientID") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("TotalSum") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("Discount") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("DiscountSum") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("DiscountPercent") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("TaxPercent") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("TaxSum") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("ToPay") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("Original") & ", '" & _
                                                      Format(DS.Tables("Invoices").Rows(RowCount).Item("InvoiceDate"), "yyyy-MM-dd HH:mm:ss") & "', " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("ReceiptID") & ", " & _
                                                      "N'" & Replace(Replace(DS.Tables("Invoices").Rows(RowCount).Item("ToName"), "\", "\\"), "'", "\'") & "', " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("ProjectID") & ", " & _
                                                      IIf(DS.Tables("Invoices").Rows(RowCount).Item("CountNN") > 0, 0, 1) & ", " & _
                                                      "N'" & Replace(Replace(DS.Tables("Invoices").Rows(RowCount).Item("Comments"), "\", "\\"), "'", "\'") & "', " & _
                                                      "N'" & Replace(Replace(DS.Tables("Invoices").Rows(RowCount).Item("Address"), "\", "\\"), "'", "\'") & "', " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("IdentityNumber") & ", " & _
                                                      "N'" & Replace(Replace(DS.Tables("Invoices").Rows(RowCount).Item("City"), "\", "\\"), "'", "\'") & "', " & _
                                                      "N'" & Replace(Replace(DS.Tables("Invoices").Rows(RowCount).Item("IndexCode"), "\", "\\"), "'", "\'") & "', " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("InfoID") & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("LogDebitID") & ", " & _
                                                      IIf(DS.Tables("Invoices").Rows(RowCount).Item("IsScan"), 1, 0) & ", " & _
                                                      IIf(DS.Tables("Invoices").Rows(RowCount).Item("EMail"), 1, 0) & ", " & _
                                                      IIf(DS.Tables("Invoices").Rows(RowCount).Item("IsDigital"), 1, 0) & ", " & _
                                                      DS.Tables("Invoices").Rows(RowCount).Item("ZetID") & ", '" & _
                                                      Format(DS.Tables("Invoices").Rows(RowCount).Item("ZetDate"), "yyyy-MM-dd HH:mm:ss") & _
                                                      "') "

                        ' The flag columns IsScan, EMail and IsDigital are written as 1 or 0
                        ' through IIf. Both dates use the yyyy-MM-dd HH:mm:ss form, which MySQL
                        ' reads as DATETIME text.
                        MySQLCommand1.CommandText = SQLString1
                        ' TotalAdd is 1 when the header was added and 0 when it was ignored.
                        TotalAdd = MySQLCommand1.ExecuteNonQuery()
                        ' Lines are sent only for a header added just now that has lines. When the
                        ' header already existed, its web lines are left as they are, and the
                        ' invoice is still marked sent below.
                        If TotalAdd > 0 And DS.Tables("Invoices").Rows(RowCount).Item("CountNN") > 0 Then
                            ' Clears any lines left under this GeneralID before inserting, so the
                            ' web lines end up matching the local invoice.
                            MySQLCommand1.CommandText = "DELETE FROM DocumentBranchDetails WHERE GeneralID = " & GeneralID
                            TotalAdd = MySQLCommand1.ExecuteNonQuery()


                            ' The key is computed in SQL the same way as GeneralID, and BranchID
                            ' is a constant column taken from Branch. The insert below uses the
                            ' row's BranchID, but it uses the GeneralID and DocID variables for
                            ' the keys.
                            SQLAdapter1.SelectCommand.CommandText = "SELECT " & BranchGeneralID &
                                        " + InvoiceRandomID AS GeneralID, InvoiceRandomID, " & _
                                       "ProductName, ProductPrice, [Length], Width, Quantity, Sources, TotalSum, ToPay, " & _
                                       "DimensionID, Discount, ProductID, " & ModuleMain.Branch & " AS BranchID " & _
                                       "FROM InvoicesRandomDetails " & _
                                       "WHERE  InvoiceRandomID = " & DocID & _
                                       "Order By NN "

                            ' Same clear-before-refill step as on the center, because Fill appends
                            ' and Rows(i) must start at this invoice's first line. On first use
                            ' the table does not exist, and the error is ignored.
                            Try
                                DS.Tables("InvoicesRandomDetails").Clear()
                            Catch ex As Exception

                            End Try

                            ' Because of the Clear above, rowsDetails counts only this invoice's
                            ' lines.
                            rowsDetails = SQLAdapter1.Fill(DS, "InvoicesRandomDetails")
                            SQLString1 = ""
                            ' All lines are chained into one text, each INSERT ending in a
                            ' semicolon, and the text is sent in one MySQL call.
                            For i = 0 To rowsDetails - 1

                                ' ProductName is escaped like the header text, and the numeric
                                ' columns are written in their text form.
                                SQLString1 = SQLString1 & "INSERT INTO DocumentBranchDetails(GeneralID, DocumentID, " & _
                                                           "ProductName, ProductPrice, Length, Width, Quantity, Sources, TotalSum, " & _
                                                           "ToPay, DimensionID, Discount, ProductID, BranchID) " & vbCrLf & _
                                                            "VALUES(" & _
                                                            GeneralID & ", " & DocID & _
                                                            ", N'" & Replace(Replace(DS.Tables("InvoicesRandomDetails").Rows(i).Item("ProductName"), "\", "\\"), "'", "\'") & "', " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("ProductPrice") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Length") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Width") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Quantity") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Sources") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("TotalSum") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("ToPay") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("DimensionID") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Discount") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("ProductID") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("BranchID") & _
                                                           "); " & vbCrLf

                            Next
                            MySQLCommand1.CommandText = SQLString1
                            ' A failing insert throws here and leaves the header at ExportID 0
                            ' with the local invoice unflagged. The cleanup at the start of the
                            ' next branch run deletes that header, and the invoice is then sent
                            ' again in full.
                            RowCountAll = MySQLCommand1.ExecuteNonQuery

                            ' The header is raised to 1 only after all its lines are in. That is
                            ' what makes it visible to the center's ExportID = 1 query.
                            MySQLCommand1.CommandText = "UPDATE DocumentsBranches SET ExportID = 1 WHERE GeneralID = " & GeneralID
                            RowCountAll = MySQLCommand1.ExecuteNonQuery
                        End If

                        ' The local flag is set last. Reaching this step means the web header is
                        ' in place, either added now or found already there. A failure in any
                        ' earlier step skips this step.
                        SQLCommand1.CommandText = "UPDATE Invoices SET ExportID = 1 WHERE InvoiceID = " & DocID
                        SQLCommand1.ExecuteNonQuery()
                        PCH("Invoice: " & DocID & " load to web!", True, False, "")
                    Catch ex As MySql.Data.MySqlClient.MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    End Try

                Next
                PCH("Invoices finish Ok! ", True, False, "")
                ' Empties the invoices table once the pass ends. The next passes fill tables under
                ' their own names.
                DS.Tables("Invoices").Clear()

            Catch ex As SqlException
                ' A failure of the invoice query, or of anything outside the per-invoice Try, is
                ' only added to _ErrorText, and the passes after it still run.
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            End Try

            ' InvoicesReceipts
            Try
                ' insert DocumentsBranches And DocumentBranchDetails
                SQLAdapter1.SelectCommand.CommandText = "SELECT TOP 1000 1 As TypeDocument, InvoiceReceiptID, " & _
                         "ClientID, TotalSum, Discount, DiscountSum, 0 as DiscountPercent, " & _
                         "TaxPercent, TaxSum, ToPay, Original, InvoiceReceiptDate, 0 as ReceiptID, " & _
                         "ToName, Comments, [Address], IdentityNumber, City, IndexCode, IsScan, EMail, IsDigital, " & _
                         "0 as InfoID, 0 as LogDebitID, InvoicesReceipts.ZetID, ProjectID, CashDesksZet.ZetDate, ISNULL(CountNN, 0) As CountNN," & _
                         " ISNULL(CountRNN, 0) As CountRNN" & _
                         " FROM InvoicesReceipts INNER JOIN CashDesksZet On InvoicesReceipts.ZetID = CashDesksZet.ZetID " & _
                         " LEFT JOIN (SELECT InvoiceRandomID, COUNT(NN) As CountNN" & _
                         " FROM InvoicesRandomDetails GROUP BY InvoiceRandomID) As ID " & _
                         "   ON InvoicesReceipts.InvoiceReceiptID = ID.InvoiceRandomID" & _
                         "  LEFT JOIN (SELECT ReceiptID, COUNT(NN) As CountRNN" & _
                         " FROM ReceiptsDetails GROUP BY ReceiptID) As RD " & _
                         "    ON InvoicesReceipts.InvoiceReceiptID = RD.ReceiptID" & _
                         " WHERE (InvoicesReceipts.ExportID = 0)" & _
                         " ORDER BY InvoicesReceipts.InvoiceReceiptID"

                ' Invoice-receipts pass. Its query sets DiscountPercent, ReceiptID, InfoID and
                ' LogDebitID to 0 and counts two kinds of lines: item lines from
                ' InvoicesRandomDetails keyed by InvoiceRandomID, and payment lines from
                ' ReceiptsDetails keyed by ReceiptID, both matched to InvoiceReceiptID. The same
                ' 1000-row limit and CashDesksZet join apply as for invoices.
                CountWebDocumentsBranches = SQLAdapter1.Fill(DS, "InvoicesReceipts")
                PCH("InvoicesReceipts count: " & CountWebDocumentsBranches, True, False, "")
                For RowCount = 0 To CountWebDocumentsBranches - 1

                    Try
                        DocID = DS.Tables("InvoicesReceipts").Rows(RowCount).Item("InvoiceReceiptID")
                        GeneralID = DocID + BranchGeneralID
                        PCH("InvoicesReceipts: " & DocID & "(" & DS.Tables("InvoicesReceipts").Rows(RowCount).Item("CountNN") & ")", True, False, "")

                        ' The header waits at ExportID 0 when either item lines or payment lines
                        ' exist, and it starts at 1 only when both counts are 0. For example,
                        ' CountNN 0 with CountRNN 2 still gives 0, because payment lines follow.
                        SQLString1 = "INSERT IGNORE INTO DocumentsBranches(GeneralID, TypeDocument, DocumentID, BranchID, ClientID, " & _
                                                              "TotalSum, Discount, DiscountSum, DiscountPercent, TaxPercent, TaxSum, " & _
                                                              "ToPay, Original, DocumentDate, ReceiptID, ToName, ProjectID, " & _
                                                              "ExportID, Comments, Address, IdentityNumber, " & _
                                                              "City, IndexCode, InfoID, LogDebitID, IsScan, EMail, IsDigital, ZetID, ZetDate) " & _
                                                              vbCrLf & _
                                                              "VALUES(" & GeneralID & ", " & DS.Tables("InvoicesReceipts").Rows(RowCount).Item("TypeDocument") & ", " & _
                                                              DocID & ", " & ModuleMain.Branch & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("ClientID") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("TotalSum") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("Discount") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("DiscountSum") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("DiscountPercent") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("TaxPercent") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("TaxSum") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("ToPay") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("Original") & ", '" & _
                                                              Format(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("InvoiceReceiptDate"), "yyyy-MM-dd HH:mm:ss") & "', " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("ReceiptID") & ", " & _
                                                              "N'" & Replace(Replace(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("ToName"), "\", "\\"), "'", "\'") & "', " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("ProjectID") & ", " & _
                                                              IIf(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("CountNN") > 0 Or DS.Tables("InvoicesReceipts").Rows(RowCount).Item("CountRNN") > 0, 0, 1) & ", " & _
                                                              "N'" & Replace(Replace(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("Comments"), "\", "\\"), "'", "\'") & "', " & _
                                                              "N'" & Replace(Replace(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("Address"), "\", "\\"), "'", "\'") & "', " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("IdentityNumber") & ", " & _
                                                              "N'" & Replace(Replace(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("City"), "\", "\\"), "'", "\'") & "', " & _
                                                              "N'" & Replace(Replace(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("IndexCode"), "\", "\\"), "'", "\'") & "', " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("InfoID") & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("LogDebitID") & ", " & _
                                                              IIf(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("IsScan"), 1, 0) & ", " & _
                                                              IIf(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("EMail"), 1, 0) & ", " & _
                                                              IIf(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("IsDigital"), 1, 0) & ", " & _
                                                              DS.Tables("InvoicesReceipts").Rows(RowCount).Item("ZetID") & ", '" & _
                                                              Format(DS.Tables("InvoicesReceipts").Rows(RowCount).Item("ZetDate"), "yyyy-MM-dd HH:mm:ss") & _
                                                              "') "


                        MySQLCommand1.CommandText = SQLString1
                        TotalAdd = MySQLCommand1.ExecuteNonQuery()

                        ' Item lines follow the same delete-then-insert steps as in the invoices
                        ' pass and are read from the same detail table.
                        If TotalAdd > 0 And DS.Tables("InvoicesReceipts").Rows(RowCount).Item("CountNN") > 0 Then
                            MySQLCommand1.CommandText = "DELETE FROM DocumentBranchDetails WHERE GeneralID = " & GeneralID
                            RowCountAll = MySQLCommand1.ExecuteNonQuery()

                            SQLAdapter1.SelectCommand.CommandText = "SELECT " & BranchGeneralID &
                                        " + InvoiceRandomID AS GeneralID, InvoiceRandomID, " & _
                                       "ProductName, ProductPrice, [Length], Width, Quantity, Sources, TotalSum, ToPay, " & _
                                       "DimensionID, Discount, ProductID, " & ModuleMain.Branch & " AS BranchID " & _
                                       "FROM InvoicesRandomDetails " & _
                                       "WHERE  InvoiceRandomID = " & DocID & _
                                       "Order By NN "

                            ' The DataSet table is shared with the invoices pass. Without this
                            ' Clear, the last invoice's lines would still be in it and would be
                            ' read here.
                            Try
                                DS.Tables("InvoicesRandomDetails").Clear()
                            Catch ex As Exception

                            End Try
                            rowsDetails = SQLAdapter1.Fill(DS, "InvoicesRandomDetails")
                            SQLString1 = ""
                            For i = 0 To rowsDetails - 1

                                SQLString1 = SQLString1 & "INSERT INTO DocumentBranchDetails(GeneralID, DocumentID, " & _
                                                           "ProductName, ProductPrice, Length, Width, Quantity, Sources, TotalSum, " & _
                                                           "ToPay, DimensionID, Discount, ProductID, BranchID) " & vbCrLf & _
                                                            "VALUES(" & _
                                                            GeneralID & ", " & DocID & _
                                                            ", N'" & Replace(Replace(DS.Tables("InvoicesRandomDetails").Rows(i).Item("ProductName"), "\", "\\"), "'", "\'") & "', " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("ProductPrice") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Length") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Width") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Quantity") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Sources") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("TotalSum") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("ToPay") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("DimensionID") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("Discount") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("ProductID") & ", " & _
                                                            DS.Tables("InvoicesRandomDetails").Rows(i).Item("BranchID") & _
                                                           "); " & vbCrLf

                            Next
                            MySQLCommand1.CommandText = SQLString1
                            RowCountAll = MySQLCommand1.ExecuteNonQuery
                            PCH("InvoicesReceipts: " & GeneralID & ", Add DocumentBranchDetails: " & RowCountAll, True, False, "")
                        End If


                        ' Payment lines are sent under the same condition, using TotalAdd from the
                        ' header insert. No DELETE runs before them, so any earlier partial set
                        ' must already have been removed by the cleanup at the start of the run.
                        If TotalAdd > 0 And DS.Tables("InvoicesReceipts").Rows(RowCount).Item("CountRNN") > 0 Then

                            ' The payment query also builds the key in SQL and adds BranchID as a
                            ' constant column, in the same way as the item query.
                            SQLAdapter1.SelectCommand.CommandText = "Select " & BranchGeneralID & _
                                                                    " + ReceiptID As GeneralID, " & _
                                                                    "ReceiptID, DatePayment, " & _
                                                                    "TypePayment, TotalSum, Account, Branch, Bank, TypeCreditCard, " & _
                                                                    "NumberDocument, Valid, Status, DateModifStatus, CheckDepositsID, " & _
                                                                    "NumberPayments, FirstPayment, " & ModuleMain.Branch & " As BranchID" & _
                                                                    " FROM ReceiptsDetails " & _
                                                                    "WHERE  ReceiptID = " & DocID & _
                                                                    " ORDER BY NN "

                            ' Clear before refill, as for item lines. On first use the table does
                            ' not exist and the error is ignored.
                            Try

                                DS.Tables("ReceiptsDetails").Clear()
                            Catch ex As Exception

                            End Try
                            rowsDetails = SQLAdapter1.Fill(DS, "ReceiptsDetails")
                            SQLString1 = ""
                            ' The inserts are built only when rows came back. Payment text is
                            ' escaped the same way but written without the N prefix used on the
                            ' header. Status and CheckDepositsID come from the local row, and are
                            ' not forced to 0 as on the center.
                            If rowsDetails > 0 Then
                                For i = 0 To rowsDetails - 1

                                    SQLString1 = SQLString1 & "INSERT INTO DocumentBranchReceiptsDetails(GeneralID, DocumentID, " & _
                                                               "DatePayment, TypePayment, TotalSum, Account, Branch, Bank, TypeCreditCard, " & _
                                                               "NumberDocument, Valid, Status, DateModifStatus, CheckDepositsID, NumberPayments, FirstPayment, " & _
                                                               "BranchID) " & vbCrLf & _
                                                               "VALUES(" & GeneralID & ", " & _
                                                               DocID & ", '" & _
                                                               Format(DS.Tables("ReceiptsDetails").Rows(i).Item("DatePayment"), "yyyy-MM-dd HH:mm:ss") & "', '" & _
                                                               Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("TypePayment"), "\", "\\"), "'", "\'") & "', " & _
                                                               DS.Tables("ReceiptsDetails").Rows(i).Item("TotalSum") & ", '" & _
                                                               Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("Account"), "\", "\\"), "'", "\'") & "', '" & _
                                                               Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("Branch"), "\", "\\"), "'", "\'") & "', '" & _
                                                               Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("Bank"), "\", "\\"), "'", "\'") & "', '" & _
                                                               Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("TypeCreditCard"), "\", "\\"), "'", "\'") & "', '" & _
                                                               Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("NumberDocument"), "\", "\\"), "'", "\'") & "', '" & _
                                                               Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("Valid"), "\", "\\"), "'", "\'") & "', " & _
                                                               DS.Tables("ReceiptsDetails").Rows(i).Item("Status") & ", '" & _
                                                               Format(DS.Tables("ReceiptsDetails").Rows(i).Item("DateModifStatus"), "yyyy-MM-dd HH:mm:ss") & "', " & _
                                                               DS.Tables("ReceiptsDetails").Rows(i).Item("CheckDepositsID") & ", " & _
                                                               DS.Tables("ReceiptsDetails").Rows(i).Item("NumberPayments") & ", " & _
                                                               DS.Tables("ReceiptsDetails").Rows(i).Item("FirstPayment") & ", " & _
                                                               DS.Tables("ReceiptsDetails").Rows(i).Item("BranchID") & _
                                                               "); " & vbCrLf

                                Next

                            End If

                            MySQLCommand1.CommandText = SQLString1
                            RowCountAll = MySQLCommand1.ExecuteNonQuery()
                            PCH("InvoicesReceipts: " & GeneralID & ", Add DocumentBranchReceiptsDetails: " & RowCountAll, True, False, "")
                        End If

                        ' Runs every time this point is reached, even when the header was ignored
                        ' as a duplicate. An existing header is then set to 1 again.
                        MySQLCommand1.CommandText = "UPDATE DocumentsBranches SET ExportID = 1 WHERE GeneralID = " & GeneralID

                        RowCountAll = MySQLCommand1.ExecuteNonQuery()

                        ' The local flag is set last, in the same order as in the invoices pass.
                        SQLCommand1.CommandText = "UPDATE InvoicesReceipts SET ExportID = 1 WHERE InvoiceReceiptID = " & DocID
                        SQLCommand1.ExecuteNonQuery()
                        PCH("InvoicesReceipts: " & DocID & " load to web!", True, False, "")
                    Catch ex As MySql.Data.MySqlClient.MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    End Try

                Next
                DS.Tables("InvoicesReceipts").Clear()
                PCH("InvoicesReceipts finish Ok! ", True, False, "")
            Catch ex As SqlException
                ' Errors outside the per-document Try end only this pass, and the receipts and
                ' credits passes still run.
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            End Try

            ' Receipts
            Try
                ' insert DocumentsBranches And DocumentBranchReceiptsDetails
                SQLAdapter1.SelectCommand.CommandText = "SELECT TOP 1000 2 As TypeDocument, Receipts.ReceiptID, " & _
                             "ClientID, TotalSum, 0 as Discount, 0 as DiscountSum, 0 as DiscountPercent, " & _
                             "0 as TaxPercent, 0 as TaxSum, 0 as ToPay, Original, DatetReceipt, " & _
                             "ToName, Comments, [Address], IdentityNumber, City, IndexCode, IsScan, " & _
                             "EMail, 0 as IsDigital, 0 as InfoID, 0 as LogDebitID, Receipts.ZetID," & _
                             " 0 as ProjectID, CashDesksZet.ZetDate, " & _
                             "0 As CountNN, ISNULL(CountRNN, 0) As CountRNN" & _
                             " FROM Receipts INNER Join CashDesksZet On Receipts.ZetID = CashDesksZet.ZetID " & _
                             " LEFT JOIN (SELECT ReceiptID, COUNT(NN) As CountRNN" & _
                             " FROM ReceiptsDetails GROUP BY ReceiptID) As RD " & _
                             "    ON Receipts.ReceiptID = RD.ReceiptID" & _
                             " WHERE (Receipts.ExportID = 0)" & _
                             " ORDER BY Receipts.ReceiptID"

                ' Receipts pass. It uses TypeDocument 2 with the tax, discount, project and info
                ' columns forced to 0 and CountNN fixed at 0, so only payment lines from
                ' ReceiptsDetails can follow the header.
                CountWebDocumentsBranches = SQLAdapter1.Fill(DS, "Receipts")
                PCH("Receipts count: " & CountWebDocumentsBranches, True, False, "")
                For RowCount = 0 To CountWebDocumentsBranches - 1

                    Try
                        DocID = DS.Tables("Receipts").Rows(RowCount).Item("ReceiptID")
                        GeneralID = DocID + BranchGeneralID
                        PCH("Receipts: " & DocID & "(" & DS.Tables("Receipts").Rows(RowCount).Item("CountRNN") & ")", True, False, "")

                        ' ReceiptID is written as a literal 0 for a receipt. The header waits at
                        ' ExportID 0 only when CountRNN is above 0.
                        SQLString1 = "INSERT IGNORE INTO DocumentsBranches(GeneralID, TypeDocument, DocumentID, BranchID, ClientID, " & _
                                                              "TotalSum, Discount, DiscountSum, DiscountPercent, TaxPercent, TaxSum, " & _
                                                              "ToPay, Original, DocumentDate, ReceiptID, ToName, ProjectID, " & _
                                                              "ExportID, Comments, Address, IdentityNumber, " & _
                                                              "City, IndexCode, InfoID, LogDebitID, IsScan, EMail, IsDigital, ZetID, ZetDate) " & _
                                                              vbCrLf & _
                                                              "VALUES(" & GeneralID & ", " & DS.Tables("Receipts").Rows(RowCount).Item("TypeDocument") & ", " & _
                                                              DocID & ", " & ModuleMain.Branch & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("ClientID") & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("TotalSum") & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("Discount") & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("DiscountSum") & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("DiscountPercent") & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("TaxPercent") & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("TaxSum") & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("ToPay") & ", " & _
                                                              DS.Tables("Receipts").Rows(RowCount).Item("Original") & ", '" & _
                                                              Format(DS.Tables("Receipts").Rows(RowCount).Item("DatetReceipt"), "yyyy-MM-dd HH:mm:ss") & "', " & _
                                                               "0, N'" & Replace(Replace(DS.Tables("Receipts").Rows(RowCount).Item("ToName"), "\", "\\"), "'", "\'") & "', " & _
                                                               DS.Tables("Receipts").Rows(RowCount).Item("ProjectID") & ", " & _
                                                               IIf(DS.Tables("Receipts").Rows(RowCount).Item("CountNN") > 0 Or DS.Tables("Receipts").Rows(RowCount).Item("CountRNN") > 0, 0, 1) & ", " & _
                                                               "N'" & Replace(Replace(DS.Tables("Receipts").Rows(RowCount).Item("Comments"), "\", "\\"), "'", "\'") & "', " & _
                                                               "N'" & Replace(Replace(DS.Tables("Receipts").Rows(RowCount).Item("Address"), "\", "\\"), "'", "\'") & "', " & _
                                                               DS.Tables("Receipts").Rows(RowCount).Item("IdentityNumber") & ", " & _
                                                               "N'" & Replace(Replace(DS.Tables("Receipts").Rows(RowCount).Item("City"), "\", "\\"), "'", "\'") & "', " & _
                                                               "N'" & Replace(Replace(DS.Tables("Receipts").Rows(RowCount).Item("IndexCode"), "\", "\\"), "'", "\'") & "', " & _
                                                               DS.Tables("Receipts").Rows(RowCount).Item("InfoID") & ", " & _
                                                               DS.Tables("Receipts").Rows(RowCount).Item("LogDebitID") & ", " & _
                                                               IIf(DS.Tables("Receipts").Rows(RowCount).Item("IsScan"), 1, 0) & ", " & _
                                                               IIf(DS.Tables("Receipts").Rows(RowCount).Item("EMail"), 1, 0) & ", " & _
                                                               IIf(DS.Tables("Receipts").Rows(RowCount).Item("IsDigital"), 1, 0) & ", " & _
                                                               DS.Tables("Receipts").Rows(RowCount).Item("ZetID") & ", '" & _
                                                               Format(DS.Tables("Receipts").Rows(RowCount).Item("ZetDate"), "yyyy-MM-dd HH:mm:ss") & _
                                                               "') "


                        MySQLCommand1.CommandText = SQLString1
                        TotalAdd = MySQLCommand1.ExecuteNonQuery()

                        ' Only the payment-line query and the text building are inside this If.
                        ' The execute below is outside it.
                        If TotalAdd > 0 And DS.Tables("Receipts").Rows(RowCount).Item("CountRNN") > 0 Then


                            ' Reads payment lines in the same way as the invoice-receipts pass,
                            ' into the same ReceiptsDetails table of the DataSet.
                            SQLAdapter1.SelectCommand.CommandText = "Select " & BranchGeneralID & _
                                                                    " + ReceiptID As GeneralID, " & _
                                                                    "ReceiptID, DatePayment, " & _
                                                                    "TypePayment, TotalSum, Account, Branch, Bank, TypeCreditCard, " & _
                                                                    "NumberDocument, Valid, Status, DateModifStatus, CheckDepositsID, " & _
                                                                    "NumberPayments, FirstPayment, " & ModuleMain.Branch & " As BranchID" & _
                                                                    " FROM ReceiptsDetails " & _
                                                                    "WHERE  ReceiptID = " & DocID & _
                                                                    "ORDER BY NN "
                            Try

                                ' Drops the rows left from the invoice-receipts pass or from the
                                ' previous receipt. On first use the table does not exist and the
                                ' error is ignored.
                                DS.Tables("ReceiptsDetails").Clear()
                            Catch ex As Exception

                            End Try
                            rowsDetails = SQLAdapter1.Fill(DS, "ReceiptsDetails")
                            SQLString1 = ""
                            If rowsDetails > 0 Then
                                For i = 0 To rowsDetails - 1

                                    SQLString1 = SQLString1 & "INSERT INTO DocumentBranchReceiptsDetails(GeneralID, DocumentID, " & _
                                                                "DatePayment, TypePayment, TotalSum, Account, Branch, Bank, TypeCreditCard, " & _
                                                                "NumberDocument, Valid, Status, DateModifStatus, CheckDepositsID, NumberPayments, FirstPayment, " & _
                                                                "BranchID) " & vbCrLf & _
                                                                "VALUES(" & GeneralID & ", " & _
                                                                DocID & ", '" & _
                                                                Format(DS.Tables("ReceiptsDetails").Rows(i).Item("DatePayment"), "yyyy-MM-dd HH:mm:ss") & "', '" & _
                                                                Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("TypePayment"), "\", "\\"), "'", "\'") & "', " & _
                                                                DS.Tables("ReceiptsDetails").Rows(i).Item("TotalSum") & ", '" & _
                                                                Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("Account"), "\", "\\"), "'", "\'") & "', '" & _
                                                                Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("Branch"), "\", "\\"), "'", "\'") & "', '" & _
                                                                Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("Bank"), "\", "\\"), "'", "\'") & "', '" & _
                                                                Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("TypeCreditCard"), "\", "\\"), "'", "\'") & "', '" & _
                                                                Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("NumberDocument"), "\", "\\"), "'", "\'") & "', '" & _
                                                                Replace(Replace(DS.Tables("ReceiptsDetails").Rows(i).Item("Valid"), "\", "\\"), "'", "\'") & "', " & _
                                                                DS.Tables("ReceiptsDetails").Rows(i).Item("Status") & ", '" & _
                                                                Format(DS.Tables("ReceiptsDetails").Rows(i).Item("DateModifStatus"), "yyyy-MM-dd HH:mm:ss") & "', " & _
                                                                DS.Tables("ReceiptsDetails").Rows(i).Item("CheckDepositsID") & ", " & _
                                                                DS.Tables("ReceiptsDetails").Rows(i).Item("NumberPayments") & ", " & _
                                                                DS.Tables("ReceiptsDetails").Rows(i).Item("FirstPayment") & ", " & _
                                                                DS.Tables("ReceiptsDetails").Rows(i).Item("BranchID") & _
                                                                "); " & vbCrLf

                                Next

                            End If

                        End If

                        ' This runs even when the If above was skipped. SQLString1 then still
                        ' holds the header INSERT IGNORE, which finds the row already there and
                        ' adds nothing, so the log shows 0.
                        MySQLCommand1.CommandText = SQLString1
                        RowCountAll = MySQLCommand1.ExecuteNonQuery()
                        PCH("Receipts: " & GeneralID & ", Add DocumentBranchReceiptsDetails: " & RowCountAll, True, False, "")

                        ' The web header is raised to 1 and the local receipt is flagged after it,
                        ' in the same order as the other passes.
                        MySQLCommand1.CommandText = "UPDATE DocumentsBranches SET ExportID = 1 WHERE GeneralID = " & GeneralID

                        RowCountAll = MySQLCommand1.ExecuteNonQuery()

                        SQLCommand1.CommandText = "UPDATE Receipts SET ExportID = 1 WHERE ReceiptID = " & DocID
                        SQLCommand1.ExecuteNonQuery()
                        PCH("Receipts: " & DocID & " load to web!", True, False, "")
                    Catch ex As MySql.Data.MySqlClient.MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    End Try

                Next
                DS.Tables("Receipts").Clear()
                PCH("Receipts finish Ok! ", True, False, "")
            Catch ex As SqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            End Try

            ' Credits
            Try
                ' insert DocumentsBranches And DocumentBranchDetails
                SQLAdapter1.SelectCommand.CommandText = "SELECT TOP 1000 3 As TypeDocument, " & BranchGeneralID & _
                                                            " + CreditID AS GeneralID, CreditID, ClientID, TotalSum, 0 as LogDebitID, " & _
                         "Discount, DiscountSum, 0 as DiscountPercent, TaxPercent, TaxSum, ToPay, Original, " & _
                         "CreditDate, ToName, Comments, [Address], IdentityNumber, City, IndexCode, " & _
                         "IsScan, EMail, 0 as IsDigital, 0 as InfoID,Credits.ZetID, 0 as ProjectID, CashDesksZet.ZetDate, ISNULL(CountNN, 0) As CountNN" & _
                         " FROM Credits INNER JOIN CashDesksZet On Credits.ZetID = CashDesksZet.ZetID " & _
                         " LEFT JOIN (SELECT GeneralID - " & BranchGeneralID & " AS DocID, 1 As CountNN" & _
                         "    FROM DocumentsBranches WHERE TypeDocument = 3) As CD" & _
                         "    On Credits.CreditID = CD.DocID" & _
                         " WHERE (Credits.ExportID = 0)" & _
                         " ORDER BY Credits.CreditID"

                ' Credits pass. The select builds GeneralID in SQL, but CountNN here is not a line
                ' count. It is 1 when the local DocumentsBranches table already holds a type-3 row
                ' whose GeneralID minus BranchGeneralID equals the CreditID, and 0 otherwise. For
                ' Branch 7, credit 42 gets CountNN 1 only if local row 7000042 with TypeDocument 3
                ' exists.
                CountWebDocumentsBranches = SQLAdapter1.Fill(DS, "Credits")
                PCH("Credits count: " & CountWebDocumentsBranches, True, False, "")

                For RowCount = 0 To CountWebDocumentsBranches - 1
                    Try
                        DocID = DS.Tables("Credits").Rows(RowCount).Item("CreditID")
                        GeneralID = DocID + BranchGeneralID
                        PCH("Credits: " & DocID, True, False, "")
                        ' Written like the receipt header, with ReceiptID 0. The header waits at
                        ' ExportID 0 only when that local type-3 row exists, because one built
                        ' line is then sent.
                        SQLString1 = "INSERT IGNORE INTO DocumentsBranches(GeneralID, TypeDocument, DocumentID, BranchID, ClientID, " & _
                                                              "TotalSum, Discount, DiscountSum, DiscountPercent, TaxPercent, TaxSum, " & _
                                                              "ToPay, Original, DocumentDate, ReceiptID, ToName, ProjectID, " & _
                                                              "ExportID, Comments, Address, IdentityNumber, " & _
                                                              "City, IndexCode, InfoID, LogDebitID, IsScan, EMail, IsDigital, ZetID, ZetDate) " & _
                                                              vbCrLf & _
                                                              "VALUES(" & GeneralID & ", " & DS.Tables("Credits").Rows(RowCount).Item("TypeDocument") & ", " & _
                                                              DocID & ", " & ModuleMain.Branch & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("ClientID") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("TotalSum") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("Discount") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("DiscountSum") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("DiscountPercent") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("TaxPercent") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("TaxSum") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("ToPay") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("Original") & ", '" & _
                                                              Format(DS.Tables("Credits").Rows(RowCount).Item("CreditDate"), "yyyy-MM-dd HH:mm:ss") & "', " & _
                                                               "0, N'" & Replace(Replace(DS.Tables("Credits").Rows(RowCount).Item("ToName"), "\", "\\"), "'", "\'") & "', " & _
                                                               DS.Tables("Credits").Rows(RowCount).Item("ProjectID") & ", " & _
                                                              IIf(DS.Tables("Credits").Rows(RowCount).Item("CountNN") > 0, 0, 1) & ", " & _
                                                              "N'" & Replace(Replace(DS.Tables("Credits").Rows(RowCount).Item("Comments"), "\", "\\"), "'", "\'") & "', " & _
                                                              "N'" & Replace(Replace(DS.Tables("Credits").Rows(RowCount).Item("Address"), "\", "\\"), "'", "\'") & "', " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("IdentityNumber") & ", " & _
                                                              "N'" & Replace(Replace(DS.Tables("Credits").Rows(RowCount).Item("City"), "\", "\\"), "'", "\'") & "', " & _
                                                              "N'" & Replace(Replace(DS.Tables("Credits").Rows(RowCount).Item("IndexCode"), "\", "\\"), "'", "\'") & "', " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("InfoID") & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("LogDebitID") & ", " & _
                                                              IIf(DS.Tables("Credits").Rows(RowCount).Item("IsScan"), 1, 0) & ", " & _
                                                              IIf(DS.Tables("Credits").Rows(RowCount).Item("EMail"), 1, 0) & ", " & _
                                                              IIf(DS.Tables("Credits").Rows(RowCount).Item("IsDigital"), 1, 0) & ", " & _
                                                              DS.Tables("Credits").Rows(RowCount).Item("ZetID") & ", '" & _
                                                              Format(DS.Tables("Credits").Rows(RowCount).Item("ZetDate"), "yyyy-MM-dd HH:mm:ss") & _
                                                              "') "


                        MySQLCommand1.CommandText = SQLString1
                        TotalAdd = MySQLCommand1.ExecuteNonQuery()

                        ' A single item line is built from the local DocumentsBranches row and not
                        ' from a detail table.
                        If TotalAdd > 0 And DS.Tables("Credits").Rows(RowCount).Item("CountNN") > 0 Then

                            ' The line uses a fixed product name, copies TotalSum into
                            ' ProductPrice, ToPay and TotalSum, sets DimensionID to 2, and sets
                            ' every other value to 0. It selects the row under the same
                            ' TypeDocument and key condition that produced CountNN, so at least
                            ' one row comes back.
                            SQLAdapter1.SelectCommand.CommandText = "SELECT GeneralID, DocumentID, BranchID, 'זיכוי' as ProductName, " & _
                                                                    "0 as [Length], 0 as Width, 0 as Discount, 0 as ProductID, 0 as Quantity, " & _
                                                                    "0 as Sources, TotalSum as ProductPrice, " & _
                                                                    "TotalSum as ToPay, " & _
                                                                    "TotalSum, 2 as DimensionID " & _
                                                                    "FROM DocumentsBranches " & _
                                                                    "WHERE TypeDocument = 3 AND GeneralID = " & GeneralID

                            ' The rows go into the DataSet's InvoicesRandomDetails table, so this
                            ' Clear also drops lines left from the invoice passes.
                            Try
                                DS.Tables("InvoicesRandomDetails").Clear()
                            Catch ex As Exception

                            End Try
                            rowsDetails = SQLAdapter1.Fill(DS, "InvoicesRandomDetails")
                            SQLString1 = ""

                            ' Only Rows(0) is read, so each credit gets exactly one line.
                            ' DocumentID comes from the local row and not from DocID. No DELETE
                            ' comes first, so an earlier partial set is left to the cleanup at the
                            ' start of the run.
                            SQLString1 = SQLString1 & "INSERT INTO DocumentBranchDetails(GeneralID, DocumentID, " & _
                                                       "ProductName, ProductPrice, Length, Width, Quantity, Sources, TotalSum, " & _
                                                       "ToPay, DimensionID, Discount, ProductID, BranchID) " & vbCrLf & _
                                                        "VALUES(" & _
                                                        GeneralID & ", " & DS.Tables("InvoicesRandomDetails").Rows(0).Item("DocumentID") & _
                                                        ", N'" & Replace(Replace(DS.Tables("InvoicesRandomDetails").Rows(0).Item("ProductName"), "\", "\\"), "'", "\'") & "', " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("ProductPrice") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("Length") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("Width") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("Quantity") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("Sources") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("TotalSum") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("ToPay") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("DimensionID") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("Discount") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("ProductID") & ", " & _
                                                        DS.Tables("InvoicesRandomDetails").Rows(0).Item("BranchID") & _
                                                       ") " & vbCrLf

                            MySQLCommand1.CommandText = SQLString1
                            RowCountAll = MySQLCommand1.ExecuteNonQuery
                            PCH("Credits: " & GeneralID & ", Add DocumentBranchDetails: " & RowCountAll, True, False, "")

                        End If

                        ' The web header is raised to 1 and the local credit is flagged after it,
                        ' in the same order as the other passes.
                        MySQLCommand1.CommandText = "UPDATE DocumentsBranches SET ExportID = 1 WHERE GeneralID = " & GeneralID

                        RowCountAll = MySQLCommand1.ExecuteNonQuery

                        SQLCommand1.CommandText = "UPDATE Credits SET ExportID = 1 WHERE CreditID = " & DocID
                        SQLCommand1.ExecuteNonQuery()
                        PCH("Credits: " & DocID & " load to web!", True, False, "")
                    Catch ex As MySql.Data.MySqlClient.MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    End Try

                Next
                DS.Tables("Credits").Clear()
                PCH("Credits finish Ok! ", True, False, "")
            Catch ex As SqlException
                ' Unlike the other passes, a failure here leaves the method at once, which also
                ' skips the Dispose calls below.
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ") & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                Exit Sub
            End Try

            ' Reached only when the credits pass ends normally. These calls are inside the branch
            ' path, so the center path does not reach them.
            SQLAdapter1.SelectCommand.Dispose()
            SQLAdapter1.Dispose()
            MySQLAdapter1.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Adds a parameter by name and widens the types that SqlClient cannot infer. SByte, UInt16,
    ''' UInt32 and UInt64 become Decimal, which holds every value of each of them. Every other
    ''' value, DBNull included, goes to AddWithValue unchanged. It is used on the center path, where
    ''' unsigned MySQL columns are read as unsigned .NET types.
    ''' </summary>
    Private Shared Sub AddSqlValue(ByVal Command As SqlCommand, ByVal Name As String, ByVal Value As Object)
        If TypeOf Value Is SByte OrElse TypeOf Value Is UInt16 OrElse TypeOf Value Is UInt32 OrElse TypeOf Value Is UInt64 Then
            ' For example, a UInt32 of 4000000000 becomes the Decimal 4000000000, a value that
            ' Integer could not hold.
            Value = Convert.ToDecimal(Value)
        End If
        Command.Parameters.AddWithValue(Name, Value)
    End Sub


End Class
End Namespace
