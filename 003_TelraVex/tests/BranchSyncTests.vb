''' <summary>
''' Tests the two-way sync between the local SQL Server database and the web MySQL database:
''' red-table codes and forms, the branch table, the catalogue, the price list, web update scripts,
''' settings and branch documents. Each test sets a centre or branch role with Branches, gets an
''' importer from Importer, seeds rows through Local and Web (and form files in OrdersFolder or in
''' the web file Store), runs one sync method and checks both sides. Order, Rows, Catalogue,
''' FillCatalogue and AssertCatalogueEqual are shared by several tests. Rows turns a query result
''' into text, so that a local query and a web query can be compared with one Assert.Equal. Some
''' tests change shared globals such as FTP_Dir, CmWebServiceCodeMD5, IsUploadRedTableFromCenter or
''' INI values; procSetup or Finally blocks put several of these back.
''' </summary>
Public Class BranchSyncTests
    ''' <summary>
    ''' The web file store, resolved from the test binary folder; a form on the web side is the file
    ''' Store &amp; FTP_Dir &amp; "/orders/&lt;ID&gt;.html".
    ''' </summary>
    Shared ReadOnly Store As String = Path.GetFullPath(AppDir() & "../../../../../.servers/files/")

    ' An order on both sides, as after its import: the web row and the local row with the same ID.
    Shared Function Order(Optional Codes As String = "NULL", Optional WebCodes As String = "NULL") As Integer
        ' The same ID is used on both sides, so later web and local queries can select the order
        ' by one value.
        Dim Id = OrderImportTests.NewOrderID()
        ' Codes and WebCodes are pasted into the SQL unquoted, so callers pass literals such as
        ' "'B-22'", and the default "NULL" leaves the column empty.
        Web($"INSERT INTO TblBlanks (ID, BranchId, Client, Status, Sent, SynchronizationStatus, Codes) VALUES ({Id}, {Branch}, 'Client {Id}', 1, NOW(), 2, {WebCodes})")
        ' IDENTITY_INSERT lets the local row take the web row's ID. It is switched off in the same
        ' batch so that later inserts get generated IDs again.
        Local($"SET IDENTITY_INSERT TblBlanks ON INSERT INTO TblBlanks (ID, BranchId, Client, Status, Sent, FileDownloadStatus, Codes) VALUES ({Id}, {Branch}, N'Client {Id}', 1, GETDATE(), 2, {Codes}) SET IDENTITY_INSERT TblBlanks OFF")
        Return Id
    End Function

    ' A query's rows as text, from CopyMaster or from the web database.
    Shared Function Rows(Sql As String, Optional FromWeb As Boolean = False) As String
        ' The table is filled with Fill, which opens and closes its own connection from the shared
        ' connection string for that side.
        Dim T As New System.Data.DataTable
        If FromWeb Then
            Using A As New MySql.Data.MySqlClient.MySqlDataAdapter(Sql, MySQL_ConnectionString) : A.Fill(T) : End Using
        Else
            Using A As New System.Data.SqlClient.SqlDataAdapter(Sql, SQL_ConnectionString) : A.Fill(T) : End Using
        End If
        ' Values are joined with "," and rows with ";". For example, rows (1, 'a') and (2, NULL)
        ' give "1,a;2,"; a NULL becomes an empty string, which is why some expected strings start
        ' with a comma.
        Return String.Join(";", T.Rows.Cast(Of System.Data.DataRow).Select(Function(r) String.Join(",", r.ItemArray)))
    End Function

    ' Branch: an order whose codes changed sends its form and codes up and gets web status 3.
    <Fact>
    Sub RedTableBranchUploadsCodesAndForm()
        Branches(2, 1)
        Dim DI = Importer()
        ' The local side starts with codes A-17 and the web side with none, so codes on the web
        ' can only come from the upload.
        Dim Id = Order("N'A-17'")
        Local($"UPDATE TblBlanks SET CodesChanged = 1, CommentsRt = N'red {Id}' WHERE ID = {Id}")
        ' The form is written where the upload reads it; the assertion below expects the same text
        ' at Store & FTP_Dir/orders.
        Directory.CreateDirectory(OrdersFolder & "/OrderForms")
        File.WriteAllText(OrdersFolder & "/OrderForms/" & Id & ".html", "<html>form " & Id & "</html>")
        DI.StartImport()
        ' The web row must hold the local codes and remark together with SynchronizationStatus 3.
        Assert.Equal("A-17,red " & Id & ",3", Rows("SELECT Codes, CommentsRt, SynchronizationStatus FROM TblBlanks WHERE ID = " & Id, True))
        Assert.Equal("<html>form " & Id & "</html>", File.ReadAllText(Store & FTP_Dir & "/orders/" & Id & ".html"))
        ' Clearing CodesChanged keeps the next run from sending the order again.
        Assert.Equal(0, CInt(Local("SELECT CodesChanged FROM TblBlanks WHERE ID = " & Id)))
        DI.Dispose()
    End Sub

    ' Centre: an order with web status 3 brings its form and codes down and gets web status 2.
    <Fact>
    Sub RedTableCentreDownloadsCodesAndForm()
        Branches(1, 2)
        Dim DI = Importer()
        ' Both orders start with empty local codes; only Id is flagged in the first run, while
        ' Down is flagged after StartImport and is handled by CheckRedTable alone.
        Dim Id = Order(, "'B-22'"), Down = Order(, "'C-5'")
        Web($"UPDATE TblBlanks SET SynchronizationStatus = 3, CommentsRt = 'red {Id}' WHERE ID = {Id}")
        Directory.CreateDirectory(Store & FTP_Dir & "/orders")
        File.WriteAllText(Store & FTP_Dir & "/orders/" & Id & ".html", "<html>red " & Id & "</html>")
        DI.StartImport()
        Assert.Equal("B-22,red " & Id, Rows("SELECT Codes, CommentsRt FROM TblBlanks WHERE ID = " & Id))
        Assert.Equal("<html>red " & Id & "</html>", File.ReadAllText(OrdersFolder & "/OrderForms/" & Id & ".html"))
        ' After the download the web status goes back from 3 to 2.
        Assert.Equal(2, CInt(Web("SELECT SynchronizationStatus FROM TblBlanks WHERE ID = " & Id)))
        ' with the file service down the form stays there, but the codes still come down
        Web("UPDATE TblBlanks SET SynchronizationStatus = 3 WHERE ID = " & Down)
        ' The process-wide proxy is replaced. Requests whose address matches the bypass pattern go
        ' direct, and all others go to a port with no listener and fail. Finally restores the
        ' saved proxy so later tests are not affected.
        Dim Saved = Net.WebRequest.DefaultWebProxy
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:9", False, {"copier\.example"}) ' nothing listens there
        Try
            DI.CheckRedTable()
        Finally
            Net.WebRequest.DefaultWebProxy = Saved
        End Try
        ' The codes still arrive while the form cannot be fetched.
        Assert.Equal("C-5", CStr(Local("SELECT Codes FROM TblBlanks WHERE ID = " & Down)))
        ' Status 3 stays on the web, so a later run picks up the form again.
        Assert.Equal(3, CInt(Web("SELECT SynchronizationStatus FROM TblBlanks WHERE ID = " & Down)))
        ' an order the web does not hold keeps its codes and remarks
        Dim Gone = Order("N'E-1'")
        Local("UPDATE TblBlanks SET CommentsRt = N'kept' WHERE ID = " & Gone)
        ' The web row is removed after the order is made, so UpdateCodes finds nothing to copy.
        Web("DELETE FROM TblBlanks WHERE ID = " & Gone)
        DI.UpdateCodes(Gone, False)
        ' The local codes and remark must survive a missing web row unchanged.
        Assert.Equal("E-1,kept", Rows("SELECT Codes, CommentsRt FROM TblBlanks WHERE ID = " & Gone))
        DI.Dispose()
    End Sub

    ' The centre, set to upload, sends the codes of its own flagged orders once.
    <Fact>
    Sub RedTableUploadFromCenterSendsCodesOnce()
        Branches(1, 2)
        Dim DI = Importer()
        ' The global flag turns on the centre-upload path that CheckRedTable_UploadFromCenter
        ' runs.
        IsUploadRedTableFromCenter = True
        Dim Id = Order("N'C-3'")
        Local("UPDATE TblBlanks SET CodesChanged = 1 WHERE ID = " & Id)
        DI.CheckRedTable_UploadFromCenter()
        Assert.Equal("C-3", CStr(Web("SELECT Codes FROM TblBlanks WHERE ID = " & Id)))
        Assert.Equal(0, CInt(Local("SELECT CodesChanged FROM TblBlanks WHERE ID = " & Id)))
        ' The order is flagged again with new codes C-4.
        Local($"UPDATE TblBlanks SET CodesChanged = 1, Codes = N'C-4' WHERE ID = {Id}")
        DI.CheckRedTable_UploadFromCenter()
        ' The web still holds C-3, so a second call must not send the order again, even though
        ' CodesChanged is set once more.
        Assert.Equal("C-3", CStr(Web("SELECT Codes FROM TblBlanks WHERE ID = " & Id)))
        DI.Dispose()
    End Sub

    ' The centre fetches the codes and form of a loaded order without codes once the web has them.
    <Fact>
    Sub RedTableForCentreFullFetchesMissingCodes()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = Order(, "'D-4'")
        ' This order has no codes on either side and shows that the check only fetches codes the
        ' web already holds.
        Dim NoCodes = Order()
        Directory.CreateDirectory(Store & FTP_Dir & "/orders")
        File.WriteAllText(Store & FTP_Dir & "/orders/" & Id & ".html", "<html>full " & Id & "</html>")
        DI.CheckRedTableForCentrFull()
        Assert.Equal("D-4", CStr(Local("SELECT Codes FROM TblBlanks WHERE ID = " & Id)))
        Assert.Equal("<html>full " & Id & "</html>", File.ReadAllText(OrdersFolder & "/OrderForms/" & Id & ".html"))
        ' The local codes stay NULL because the web has none.
        Assert.True(IsDBNull(Local("SELECT Codes FROM TblBlanks WHERE ID = " & NoCodes)))
        DI.Dispose()
    End Sub

    ' The centre's TblBranches becomes the web's.
    <Fact>
    Sub BranchTableMirrorsTheWeb()
        Branches(1, 2, 5)
        ' The local table starts with a renamed row 2 and an extra row 9, so the check must both
        ' update rows and delete rows.
        Local("DELETE FROM TblBranches INSERT INTO TblBranches (ID, Name) VALUES (2, N'Old'), (9, N'Gone')")
        Dim DI = Importer()
        DI.CheckBranchTable()
        ' Both sides are read ordered by ID, so equal text means the same set of rows with the
        ' same names.
        Assert.Equal(Rows("SELECT ID, Name FROM TblBranches ORDER BY ID", True), Rows("SELECT ID, Name FROM TblBranches ORDER BY ID"))
        DI.Dispose()
    End Sub

    ''' <summary>
    ''' Each entry is "table|columns|values" and is split on "|". The values include a doubled quote
    ''' (O''Neil) and decimal prices, so quoting and number formats must survive the copy.
    ''' </summary>
    Shared ReadOnly Catalogue As String() = {
        "Products|ProductID, ProductName, ProductPrice, DimensionID, DrawingSizeID, JobTypeID, DiscountNo, ModifDate|(3, N'Plan A3', 12.5, 1, 2, 3, 0, '2024-01-01 10:00:00'), (5, N'Plan O''Neil', 20.25, 1, 3, 3, 1, '2024-01-02 11:30:00')",
        "Dimension|DimensionID, DimensionName, ModifDate|(1, N'm2', '2024-01-01 10:00:00'), (4, N'sheet', '2024-01-01 10:00:00')",
        "DrawingSizes|DrawingSizeID, DrawingSizeName, ModifDate|(2, N'A3', '2024-01-01 10:00:00'), (3, N'A1', '2024-01-01 10:00:00')",
        "JobTypes|JobTypeID, JobTypeName, ModifDate|(3, N'Print', '2024-01-01 10:00:00'), (6, N'Scan', '2024-01-01 10:00:00')",
        "JobTypesForSize|JobTypeID, DrawingSizeID, JobTypeName, ModifDate|(3, 2, N'Print A3', '2024-01-01 10:00:00'), (6, 3, N'Scan A1', '2024-01-01 10:00:00')"}

    ' The five catalogue tables: one side filled as given, the other with rows the sync must replace or remove.
    Shared Sub FillCatalogue(FromWeb As Boolean)
        For Each T In Catalogue.Select(Function(c) c.Split("|"c))
            ' Only DrawingSizes gets IDENTITY_INSERT on the local side so that its rows keep their
            ' IDs there.
            Dim Identity = If(T(0) = "DrawingSizes", "; SET IDENTITY_INSERT DrawingSizes ON", "")
            Dim Given = $"INSERT INTO {T(0)} ({T(1)}) VALUES {T(2)}"
            ' Stale rows come from the given ones. IDs 3, 5 and 6 at the start of a row become 1,
            ' 9 and 4, and each name gets "old " in front. For example, "(3, N'Plan A3', ..."
            ' becomes "(1, N'old Plan A3', ...", and "(2, N'A3', ..." keeps ID 2 with the name
            ' "old A3". The sync must therefore rename rows with matching IDs and remove rows with
            ' other IDs.
            Dim Stale = $"INSERT INTO {T(0)} ({T(1)}) VALUES {T(2).Replace("(3,", "(1,").Replace("N'", "N'old ").Replace("(5,", "(9,").Replace("(6,", "(4,")}"
            ' The side being synced from gets the given rows, and the other side gets the stale
            ' rows.
            Web($"DELETE FROM {T(0)}; " & If(FromWeb, Given, Stale))
            Local($"DELETE FROM {T(0)}{Identity}; " & If(FromWeb, Stale, Given))
        Next
    End Sub

    Shared Sub AssertCatalogueEqual()
        For Each T In Catalogue.Select(Function(c) c.Split("|"c))
            ' ORDER BY 1 sorts by the first listed column, the ID, so both sides list their rows
            ' in the same order.
            Assert.Equal(Rows($"SELECT {T(1)} FROM {T(0)} ORDER BY 1", True), Rows($"SELECT {T(1)} FROM {T(0)} ORDER BY 1"))
        Next
    End Sub

    ' Centre: the local catalogue goes to the web.
    <Fact>
    Sub ProductsCentrePushes()
        Branches(1, 2)
        Dim DI = Importer()
        FillCatalogue(False)
        ' The local LUpdate% and WebSynchroProducts params are cleared, so values left by earlier
        ' tests do not shape this run.
        Local("DELETE FROM Param WHERE ParamName LIKE 'LUpdate%' OR ParamName = 'WebSynchroProducts'")
        ' a web write that fails stops the run, and the next run on the same connections goes through
        Web("ALTER TABLE Products CHANGE DiscountNo Discount TINYINT(1) NOT NULL DEFAULT 0")
        ' There is no Catch here. The failing run must return without throwing, or the test fails;
        ' Finally puts the column name back either way.
        Try
            DI.SynchroProducts()
        Finally
            Web("ALTER TABLE Products CHANGE Discount DiscountNo TINYINT(1) NOT NULL DEFAULT 0")
        End Try
        ' The second run uses the same importer and must complete the push.
        DI.SynchroProducts()
        AssertCatalogueEqual()
        DI.Dispose()
    End Sub

    ' Branch: the web catalogue, newer than the branch's last sync, comes down.
    <Fact>
    Sub ProductsBranchPulls()
        Branches(2, 1)
        Dim DI = Importer()
        FillCatalogue(True)
        ' Each catalogue table's Update param is set to the web's current time, which makes all
        ' five tables newer than the branch's last sync.
        Web("REPLACE INTO Param (ParamName, ParamValue) VALUES ('UpdateProducts', NOW()), ('UpdateDimension', NOW()), ('UpdateDrawingSizes', NOW()), ('UpdateJobTypes', NOW()), ('UpdateJobTypesForSize', NOW())")
        Local("DELETE FROM Param WHERE ParamName = 'WebSynchroProducts'")
        DI.SynchroProducts()
        AssertCatalogueEqual()
        DI.Dispose()
    End Sub

    ' The centre's casual-customer price list goes to the web with its items.
    <Fact>
    Sub PriceListCentrePushes()
        Branches(1, 2)
        Dim DI = Importer()
        Local("DELETE FROM PriceListItem DELETE FROM PriceList DELETE FROM Param WHERE ParamName = 'RandomPriceListID'")
        ' The list carries the name used by the casual-customer list. The second test shows that a
        ' list with another name is not sent.
        Local("INSERT INTO PriceList (PriceListID, PriceName, ModifDate, ConID) VALUES (7, N'מזדמן', '20240305 11:00:00', 2)")
        Local("INSERT INTO PriceListItem (NN, PriceListID, ProductID, ProductName, ProductPrice, DiscountNo) VALUES (70, 7, 3, N'Plan A3', 12.5, 0), (71, 7, 5, N'Plan A1', 20.25, 1)")
        ' The web starts with item 71 at an older price and an extra item 72, so the push must
        ' update rows and remove rows.
        Web("DELETE FROM PriceListItem; INSERT INTO PriceListItem (NN, PriceListID, ProductID, ProductName, ProductPrice, DiscountNo) VALUES (71, 7, 5, 'Plan A1', 19, 1), (72, 7, 6, 'Gone', 1, 0)")
        DI.SynchroPriceList()
        Assert.Equal(Rows("SELECT * FROM PriceList"), Rows("SELECT * FROM PriceList", True))
        Assert.Equal(Rows("SELECT * FROM PriceListItem ORDER BY NN"), Rows("SELECT * FROM PriceListItem ORDER BY NN", True))
        ' The web stores the list's ModifDate, given here as 20240305 11:00:00 and read back as
        ' "2024-03-05 11:00:00".
        Assert.Equal("2024-03-05 11:00:00", CStr(Web("SELECT ParamValue FROM Param WHERE ParamName = 'LastRandomPriceList'")))
        DI.Dispose()
    End Sub

    ' The centre runs the web database's new update scripts and counts them.
    <Fact>
    Sub UpdateMySQLBaseRunsNewScripts()
        Branches(1, 2)
        Dim DI = Importer()
        Dim N = CInt(Web("SELECT IFNULL(MAX(ID), 0) + 1 FROM UpdateMySQLBase"))
        ' The param is set to N - 1, so exactly scripts N and N + 1 are new. Script N + 1 inserts
        ' into the table that script N creates, so the scripts must run in ID order. For example,
        ' if the highest ID was 40, the scripts are 41 and 42 and the param ends at "42".
        Web($"REPLACE INTO Param (ParamName, ParamValue) VALUES ('UpdateMySQLBase', '{N - 1}'); INSERT INTO UpdateMySQLBase (ID, CommandText, Status) VALUES ({N}, 'CREATE TABLE TestMy{N} (ID int)', 1), ({N + 1}, 'INSERT INTO TestMy{N} VALUES ({N})', 1)")
        DI.CheckUpdateMySQLBase()
        Assert.Equal(N, CInt(Web($"SELECT ID FROM TestMy{N}")))
        Assert.Equal(CStr(N + 1), CStr(Web("SELECT ParamValue FROM Param WHERE ParamName = 'UpdateMySQLBase'")))
        DI.Dispose()
    End Sub

    ' CheckSynchroParams: the centre's settings go to the web, a branch takes the web's.
    <Fact>
    Sub SynchroParamsCentrePushesBranchPulls()
        Branches(1, 2)
        ' The INI value in place before the test is kept, so that Finally can restore it or delete
        ' it.
        Dim DI = Importer(), Old = GetParamINI("DeleteOldOrders", Nothing)
        Try
            SetParamINI("DeleteOldOrders", "90")
            DI.CheckSynchroParams()
            Assert.Equal("90", CStr(Web("SELECT ParamValue FROM Param WHERE ParamName = 'DeleteOldOrders'")))
            ' The centre importer is disposed, and a new one is made after switching to the branch
            ' role.
            DI.Dispose()
            Branches(2, 1)
            DI = Importer()
            Web("UPDATE Param SET ParamValue = '120' WHERE ParamName = 'DeleteOldOrders'")
            DI.CheckSynchroParams()
            Assert.Equal("120", GetParamINI("DeleteOldOrders", ""))
        Finally
            ' An INI key that did not exist before the test is deleted rather than left behind.
            If Old Is Nothing Then DelParamINI("DeleteOldOrders") Else SetParamINI("DeleteOldOrders", Old)
            Web("DELETE FROM Param WHERE ParamName = 'DeleteOldOrders'")
        End Try
        ' This disposes the branch importer, because DI was reassigned.
        DI.Dispose()
    End Sub

    ' Branch: its invoices, invoice-receipts (one free, without payments), receipts and credits go to the web with
    ' their lines, each line once, and are marked sent.
    <Fact>
    Sub BranchOrdersBranchSendsDocuments()
        Branches(2, 1)
        Dim DI = Importer()
        ' Using NewID for both the document IDs and the line keys keeps them past rows that other
        ' tests have made.
        Dim Zet = CInt(Local("SELECT ISNULL(MAX(ZetID), 0) + 1 FROM CashDesksZet")), Id = OldOrdersTests.NewID(), NN = Id   ' past the documents other tests made
        Local($"INSERT INTO CashDesksZet (ZetID, ZetDate) VALUES ({Zet}, '2024-03-01 20:00:00')")
        ' Each entry opens a column list up to its date column, and the loop closes it. Document
        ' Id + i is an invoice, an invoice-receipt, a receipt and a credit for i = 0 to 3, each
        ' with total 117.
        Dim Tables = {"Invoices (InvoiceID, InvoiceDate", "InvoicesReceipts (InvoiceReceiptID, InvoiceReceiptDate", "Receipts (ReceiptID, DatetReceipt", "Credits (CreditID, CreditDate"}
        For i = 0 To 3
            Local($"INSERT INTO {Tables(i)}, ClientID, TotalSum, ToName, ZetID) VALUES ({Id + i}, '2024-03-01 10:00:00', 4, 117, N'O''Neil', {Zet})")
        Next
        ' Id + 4 is the free invoice-receipt, with no client, total or payments.
        Local($"INSERT INTO InvoicesReceipts (InvoiceReceiptID, InvoiceReceiptDate, ZetID) VALUES ({Id + 4}, '2024-03-01 10:00:00', {Zet})")
        ' The invoice and the invoice-receipt get two lines each, and the free invoice-receipt
        ' gets one.
        Local($"INSERT INTO InvoicesRandomDetails (NN, InvoiceRandomID, ProductName, ProductPrice, Quantity, TotalSum) VALUES ({NN}, {Id}, N'Plan A3', 12.5, 2, 25), ({NN + 1}, {Id}, N'Plan A1', 46, 2, 92), ({NN + 2}, {Id + 1}, N'Scan', 100, 1, 100), ({NN + 3}, {Id + 1}, N'Copy', 17, 1, 17), ({NN + 4}, {Id + 4}, N'Free', 0, 1, 0)")
        ' Two payments go to the invoice-receipt and one to the receipt.
        Local($"INSERT INTO ReceiptsDetails (NN, ReceiptID, DatePayment, TypePayment, TotalSum, DateModifStatus) VALUES ({NN}, {Id + 1}, '2024-03-01 10:00:00', N'Cash', 100, '2024-03-01 10:00:00'), " &
              $"({NN + 1}, {Id + 1}, '2024-03-01 10:00:00', N'Card', 17, '2024-03-01 10:00:00'), ({NN + 2}, {Id + 2}, '2024-03-01 10:00:00', N'Cash', 117, '2024-03-01 10:00:00')")
        DI.SynchroBranchOrders()
        ' The expected web GeneralID is 1000000 plus the local document ID.
        Dim G = 1000000 + Id
        ' Each row reads GeneralID, TypeDocument, ExportID, line count, payment count. The
        ' expected rows tie TypeDocument 0 to 3 to the order of Tables. Counts equal to the
        ' inserted lines show that no line went twice.
        Assert.Equal($"{G},0,1,2,0;{G + 1},1,1,2,2;{G + 2},2,1,0,1;{G + 3},3,1,0,0;{G + 4},1,1,1,0", Rows("SELECT GeneralID, TypeDocument, ExportID, (SELECT COUNT(*) FROM DocumentBranchDetails D WHERE D.GeneralID = B.GeneralID), " &
            $"(SELECT COUNT(*) FROM DocumentBranchReceiptsDetails R WHERE R.GeneralID = B.GeneralID) FROM DocumentsBranches B WHERE GeneralID BETWEEN {G} AND {G + 4} ORDER BY GeneralID", True))
        ' All four local documents must show ExportID 1 after the send.
        Assert.Equal("1,1,1,1", Rows($"SELECT (SELECT ExportID FROM Invoices WHERE InvoiceID = {Id}), (SELECT ExportID FROM InvoicesReceipts WHERE InvoiceReceiptID = {Id + 1}), (SELECT ExportID FROM Receipts WHERE ReceiptID = {Id + 2}), (SELECT ExportID FROM Credits WHERE CreditID = {Id + 3})"))
        DI.Dispose()
    End Sub

    ' Centre: the branches' finished documents come into the local DocumentsBranches with their lines, and are marked taken on the web.
    <Fact>
    Sub BranchOrdersCentreTakesDocuments()
        Branches(1, 2)
        Dim DI = Importer()
        ' G is the next free GeneralID in the band from 2000001 up to, but not including, 3000000,
        ' and DocumentID is G - 2000000. For example, if the highest GeneralID in that band is
        ' 2000010, G is 2000011 and DocumentID is 11; with none in the band, G is 2000001.
        Dim G = CInt(Web("SELECT GREATEST(IFNULL(MAX(GeneralID), 0), 2000000) + 1 FROM DocumentsBranches WHERE GeneralID < 3000000"))
        Web($"INSERT INTO DocumentsBranches (GeneralID, DocumentID, BranchID, TypeDocument, TotalSum, DocumentDate, ToName, ExportID, ZetDate, ZetID) VALUES ({G}, {G - 2000000}, 2, 1, 117, '2024-03-01 10:00:00', 'O''Neil', 1, '2024-03-01 20:00:00', 5); " &
            $"INSERT INTO DocumentBranchDetails (GeneralID, DocumentID, BranchID, ProductName, ProductPrice, Quantity, TotalSum) VALUES ({G}, {G - 2000000}, 2, 'Plan A3', 50, 2, 100), ({G}, {G - 2000000}, 2, 'Copy', 17, 1, 17); " &
            $"INSERT INTO DocumentBranchReceiptsDetails (GeneralID, BranchID, DocumentID, DatePayment, TypePayment, TotalSum, DateModifStatus, ExportID) VALUES ({G}, 2, {G - 2000000}, '2024-03-01 10:00:00', 'Cash', 117, '2024-03-01 10:00:00', 1)")
        DI.SynchroBranchOrders()
        ' The local copy carries ExportID 0 and both of its lines.
        Assert.Equal($"{G},1,117.0000,O'Neil,0,2", Rows($"SELECT GeneralID, TypeDocument, TotalSum, ToName, ExportID, (SELECT COUNT(*) FROM DocumentBranchDetails D WHERE D.GeneralID = B.GeneralID) FROM DocumentsBranches B WHERE GeneralID = {G}"))
        Assert.Equal("Cash,117.0000", Rows($"SELECT TypePayment, TotalSum FROM DocumentBranchReceiptsDetails WHERE GeneralID = {G}"))
        ' On the web, the document and its payment both move from ExportID 1 to 2.
        Assert.Equal("2,2", Rows($"SELECT B.ExportID, R.ExportID FROM DocumentsBranches B JOIN DocumentBranchReceiptsDetails R ON R.GeneralID = B.GeneralID WHERE B.GeneralID = {G}", True))
        DI.Dispose()
    End Sub

    ' Error paths: a branch order whose form is missing, or whose form has no htdocs folder to go to, stays flagged
    ' with nothing sent, and goes on a later cycle.
    <Fact>
    Sub RedTableBranchKeepsUnsentOrdersFlagged()
        Branches(2, 1)
        Dim DI = Importer()
        Dim Id = Order("N'F-6'")
        Local("UPDATE TblBlanks SET CodesChanged = 1 WHERE ID = " & Id)
        File.Delete(OrdersFolder & "/OrderForms/" & Id & ".html")
        DI.StartImport()
        ' With the form missing, nothing reaches the web: the codes stay empty and the status
        ' stays 2.
        Assert.Equal(",2", Rows("SELECT Codes, SynchronizationStatus FROM TblBlanks WHERE ID = " & Id, True))
        ' CodesChanged stays 1 so a later run retries the order.
        Assert.Equal(1, CInt(Local("SELECT CodesChanged FROM TblBlanks WHERE ID = " & Id)))
        Directory.CreateDirectory(OrdersFolder & "/OrderForms")
        File.WriteAllText(OrdersFolder & "/OrderForms/" & Id & ".html", "<html>late " & Id & "</html>")
        ' FTP_Dir points at another upload target; the test comment says it has no folder for the
        ' form.
        FTP_Dir = "cm.copier_cm.copier.example/upload/orders"
        DI.StartImport()
        Assert.Equal(",2", Rows("SELECT Codes, SynchronizationStatus FROM TblBlanks WHERE ID = " & Id, True))
        procSetup()
        DI.StartImport()
        ' After procSetup the third run sends the codes, sets status 3 and clears the flag. The
        ' two failed runs left the order ready to go.
        Assert.Equal("F-6,3", Rows("SELECT Codes, SynchronizationStatus FROM TblBlanks WHERE ID = " & Id, True))
        Assert.Equal(0, CInt(Local("SELECT CodesChanged FROM TblBlanks WHERE ID = " & Id)))
        DI.Dispose()
    End Sub

    ' Error path: while the web service refuses, the centre's full check fetches nothing.
    <Fact>
    Sub RedTableForCentreFullWaitsForWebService()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = Order(, "'G-7'")
        Directory.CreateDirectory(Store & FTP_Dir & "/orders")
        File.WriteAllText(Store & FTP_Dir & "/orders/" & Id & ".html", "<html>full " & Id & "</html>")
        ' This value stands for the web service refusing; procSetup afterwards resets the settings
        ' for later tests.
        CmWebServiceCodeMD5 = "refused"
        DI.CheckRedTableForCentrFull()
        ' The codes stay NULL even though the web has both codes and a form.
        Assert.True(IsDBNull(Local("SELECT Codes FROM TblBlanks WHERE ID = " & Id)))
        procSetup()
        DI.Dispose()
    End Sub

    ' Rules: a branch runs no web scripts; the centre stops at a failing one and counts only those that ran.
    <Fact>
    Sub UpdateMySQLBaseStopsAtFailingScript()
        Branches(2, 1)
        Dim DI = Importer()
        Dim N = CInt(Web("SELECT IFNULL(MAX(ID), 0) + 1 FROM UpdateMySQLBase"))
        Web($"REPLACE INTO Param (ParamName, ParamValue) VALUES ('UpdateMySQLBase', '{N - 1}'); INSERT INTO UpdateMySQLBase (ID, CommandText, Status) VALUES " &
            $"({N}, 'CREATE TABLE TestMy{N} (ID int)', 1), ({N + 1}, 'INSERT INTO NoSuchTable VALUES (1)', 1), ({N + 2}, 'INSERT INTO TestMy{N} VALUES ({N})', 1)")
        DI.CheckUpdateMySQLBase()
        ' A branch run leaves the counter at N - 1, so no script counts as run.
        Assert.Equal(CStr(N - 1), CStr(Web("SELECT ParamValue FROM Param WHERE ParamName = 'UpdateMySQLBase'")))
        DI.Dispose()
        Branches(1, 2)
        DI = Importer()
        DI.CheckUpdateMySQLBase()
        Assert.Equal(CStr(N), CStr(Web("SELECT ParamValue FROM Param WHERE ParamName = 'UpdateMySQLBase'")))
        ' Script N created the table, which is why this count can run. The failure at N + 1
        ' stopped the run before N + 2 could insert, and the counter stops at N.
        Assert.Equal(0, CInt(Web($"SELECT COUNT(*) FROM TestMy{N}")))
        DI.Dispose()
    End Sub

    ' Rules: a branch sends no price list, nor a centre without its casual-customer list, which then stops looking for it.
    <Fact>
    Sub PriceListGoesOnlyFromCentreWithItsList()
        Branches(2, 1)
        Dim DI = Importer()
        Local("DELETE FROM PriceListItem DELETE FROM PriceList DELETE FROM Param WHERE ParamName = 'RandomPriceListID'")
        Local("INSERT INTO PriceList (PriceListID, PriceName, ModifDate, ConID) VALUES (8, N'מזדמן', '20240305 11:00:00', 2)")
        Web("DELETE FROM PriceList")
        DI.SynchroPriceList()
        ' A branch run sends nothing, even with a matching list present.
        Assert.Equal(0, CInt(Web("SELECT COUNT(*) FROM PriceList")))
        DI.Dispose()
        Branches(1, 2)
        DI = Importer()
        ' Renaming the list leaves the centre without a list by the casual-customer name.
        Local("UPDATE PriceList SET PriceName = N'Other'")
        DI.SynchroPriceList()
        Assert.Equal(0, CInt(Web("SELECT COUNT(*) FROM PriceList")))
        ' The centre turns SynchPriceList to Disable, so later runs stop looking for the list.
        Assert.Equal(TypeCheck.Disable, SynchPriceList)
        DI.Dispose()
    End Sub
End Class
