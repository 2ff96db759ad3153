Imports System.IO.Compression

' DataImport.DP as the start's cycle makes it, against the vendor stand-in (store dpvendor, shop dpshop) and CopyMaster.
Public Class DigitalPrintTests
    ' The file store of the web stand-in; the photo uploader serves vendor/photos/ from it.
    Shared ReadOnly Store As String = Path.GetFullPath(AppDir() & "../../../../../.servers/files/")

    ' The sample INI's vendor with digital print (and photos) on, and a DP made as RunCycle makes it; the INI is left as it was.
    Shared Function Dp(Optional Init As Boolean = True, Optional Photos As Boolean = False, Optional Server As String = "dp.vendor.example") As DataImport.DP
        SetParamINI("DpEnabled", "1") : SetParamINI("ApEnabled", If(Photos, "1", "0")) : SetParamINI("DpServerName", Server)
        procSetup()
        StartCount += 1
        Directory.CreateDirectory(OrdersFolder & "/OrderForms")
        Dim DPI As New DataImport.DP
        DPI.localConnectionString = SQL_ConnectionString
        Dim Ok = Not Init OrElse DPI.Initialize()
        DelParamINI("DpEnabled") : DelParamINI("ApEnabled") : SetParamINI("DpServerName", "dp.vendor.example")
        Assert.True(Ok, DPI.ErrorText)
        Return DPI
    End Function

    ' A vendor order of the shop, ready for export at Ready; ClientID 0 is an occasional client.
    Shared Function VendorOrder(Optional ClientID As Integer = 0, Optional Ready As String = "NOW()") As Integer
        Dim Id = Math.Max(CInt(Vendor("SELECT IFNULL(MAX(ID), 100000) FROM orders")), CInt(Local("SELECT ISNULL(MAX(ID), 0) FROM TblBlanks"))) + 1
        Vendor("INSERT INTO orders (ID, RealID, Shop, ClientID, ClientName, ClientPhone, ClientCity, ClientAddress, ClientEMail, ClientCompany, Branch, PaymentName, PaymentPhone, PaymentAddress, PaymentProject, Description, FinalOrderPrice, OrderVat, ReadyToExportDate) " &
               $"VALUES ({Id}, {Id + 9000000}, 'dpshop', {ClientID}, 'Client {Id}', '050-{Id}', 'Haifa', '{Id}', 'c{Id}@shop.example', 'Company {Id}', {Branch}, 'Payer {Id}', '04-{Id}', 'Street {Id}', 'Project {Id}', 'Posters', 117, 17, {Ready})")
        Return Id
    End Function

    ' A registered client's order comes in with the client added (and the vendor told), an occasional client's order
    ' is linked to the shop's client of the RandomClientNum, and both forms are written.
    <Fact>
    Sub LoadNewOrdersImportsOrdersClientsAndForms()
        Dim DPI = Dp()
        Dim ClientDP = CInt(Vendor("SELECT IFNULL(MAX(ClientID), 0) + 1 FROM clients"))
        Vendor($"INSERT INTO clients (Shop, ClientID) VALUES ('dpshop', {ClientDP})")
        Dim Num = CInt(Local("SELECT ISNULL(MAX(ClientNum), 0) + 1 FROM Clients"))
        Local($"INSERT INTO Clients (ClientNum, ClientName) VALUES ({Num}, N'Occasional clients')")
        Vendor($"UPDATE settings SET RandomClientNum = {Num} WHERE Shop = 'dpshop'")
        Dim Id = VendorOrder(ClientDP), Id2 = VendorOrder()
        DPI.LoadNewOrders()
        Assert.Equal("Payer " & Id, CStr(Local("SELECT Client FROM TblBlanks WHERE DigitalPrint = 1 AND ID = " & Id)))
        Assert.Equal(100.0, CDbl(Local("SELECT SumDP FROM TblBlanks WHERE ID = " & Id)), 3)
        Dim ClientID = CInt(Local("SELECT ClientID FROM Clients WHERE ClientDP = " & ClientDP))
        Assert.Equal("Client " & Id, CStr(Local("SELECT ClientName FROM Clients WHERE ClientID = " & ClientID)))
        Assert.Equal(ClientID, CInt(Local("SELECT ClientID FROM TblBlanks WHERE ID = " & Id)))
        Assert.Equal(CInt(Local("SELECT ClientNum FROM Clients WHERE ClientID = " & ClientID)), CInt(Vendor($"SELECT ClientNum FROM clients WHERE ClientID = {ClientDP} AND OriginalID = {ClientID}")))
        Assert.Equal(CInt(Local("SELECT ClientID FROM Clients WHERE ClientNum = " & Num)), CInt(Local("SELECT ClientID FROM TblBlanks WHERE ID = " & Id2)))
        Assert.Equal(2, CInt(Local($"SELECT COUNT(*) FROM TblBlanks WHERE FileDownloadStatus = 2 AND ID IN ({Id}, {Id2})")))
        Assert.Contains("Order " & Id2, File.ReadAllText(OrdersFolder & "/OrderForms/" & Id2 & ".html"))
        Assert.Equal("", DPI.ErrorText)
        DPI.Dispose()
    End Sub

    ' An order of the last week missing locally comes in with its form; a local order already archived is marked done.
    <Fact>
    Sub CheckLostOrdersImportsMissedOrdersAndMarksArchived()
        Dim DPI = Dp()
        Dim Id = VendorOrder(0, "NOW() - INTERVAL 3 DAY"), Arc = VendorOrder()
        Local($"SET IDENTITY_INSERT TblBlanks ON INSERT INTO TblBlanks (ID, DigitalPrint, State, FileDownloadStatus) VALUES ({Arc}, 1, 0, 2) SET IDENTITY_INSERT TblBlanks OFF INSERT INTO TblBlanksArc (ID, BaseID) VALUES ({Arc}, 1)")
        DPI.CheckLostOrders()
        Assert.Equal("Payer " & Id, CStr(Local("SELECT Client FROM TblBlanks WHERE FileDownloadStatus = 2 AND ID = " & Id)))
        Assert.Contains("Order " & Id, File.ReadAllText(OrdersFolder & "/OrderForms/" & Id & ".html"))
        Assert.Equal(1, CInt(Local("SELECT State FROM TblBlanks WHERE ID = " & Arc)))
        Assert.Equal("", DPI.ErrorText)
        DPI.Dispose()
    End Sub

    ' The receipt of an internet-paid DP order is reported to the vendor; other document types are not.
    <Fact>
    Sub CheckInternetOrdersReceiptReportsReceipts()
        Dim DPI = Dp()
        Dim Id = VendorOrder(), Id2 = VendorOrder()
        Dim R = CInt(Local("SELECT ISNULL(MAX(ReceiptID), 0) + 1 FROM OnlineReceiptsDetails"))
        Local($"INSERT INTO CalculationSummary (OrderID, IsRenesi) VALUES ({Id}, 1), ({Id2}, 1) INSERT INTO OnlineReceiptsDetails (ReceiptID, OrderID, DocID, DocType) VALUES ({R}, 1, {Id}, 4), ({R + 1}, 1, {Id2}, 3)")
        DPI.CheckInternetOrdersReceipt()
        Assert.Equal(R, CInt(Vendor($"SELECT ReceiptID FROM orders WHERE InBookkeeping = 1 AND ID = {Id}")))
        Assert.False(CBool(Vendor($"SELECT InBookkeeping FROM orders WHERE ID = {Id2}")))
        Assert.Equal(CStr(R), CStr(Local("SELECT ParamValue FROM Param WHERE ParamName = 'LastNumDPReceiptID'")))
        DPI.Dispose()
    End Sub

    ' CheckPaidOrders sends the invoice receipt, the receipt and the outside invoice of DP orders; CheckPaidOrdersFull
    ' sends again a document the vendor lost.
    <Fact>
    Sub CheckPaidOrdersSendsDocumentsAndFullResendsLostOnes()
        Dim DPI = Dp()
        Dim Id = VendorOrder(), Id2 = VendorOrder(), Id3 = VendorOrder()
        Dim Inv = CInt(Local("SELECT ISNULL(MAX(InvoiceReceiptID), 0) FROM InvoicesReceipts")) + CInt(Local("SELECT ISNULL(MAX(InvoiceID), 0) FROM Invoices")) + 1
        Dim Rc = CInt(Local("SELECT ISNULL(MAX(ReceiptID), 0) + 1 FROM Receipts")), Bill = CInt(Local("SELECT ISNULL(MAX(BillID), 0) + 1 FROM Bills"))
        Dim Ord = CInt(Local("SELECT ISNULL(MAX(OrderID), 0) + 1 FROM Orders"))
        Local($"INSERT INTO InvoicesReceipts (InvoiceReceiptID) VALUES ({Inv}) INSERT INTO Receipts (ReceiptID) VALUES ({Rc}) INSERT INTO Invoices (InvoiceID, ReceiptID) VALUES ({Inv + 1}, {Rc}) " &
              $"INSERT INTO Bills (BillID, OutsiderInvoice) VALUES ({Bill}, N'X{Bill}') INSERT INTO Orders (OrderID, OrderNum, InvoiceID, BillID, IsDigital) VALUES ({Ord}, {Id}, {Inv}, NULL, 1), ({Ord + 1}, {Id2}, {Inv + 1}, NULL, 1), ({Ord + 2}, {Id3}, NULL, {Bill}, 1)")
        DPI.CheckPaidOrders()
        Assert.Equal(Inv & ".חק", CStr(Vendor($"SELECT DocText FROM orders WHERE Paid = 1 AND ID = {Id}")))
        Assert.Equal(Rc & ".ק", CStr(Vendor($"SELECT DocTextAlternate FROM orders WHERE Paid = 1 AND ID = {Id2}")))
        Assert.Equal($"X{Bill} .מ.ח", CStr(Vendor($"SELECT DocTextAlternate FROM orders WHERE Paid = 1 AND ID = {Id3}")))
        Vendor($"UPDATE orders SET Paid = 0, DocText = '' WHERE ID = {Id}")
        DPI.CheckPaidOrdersFull()
        Assert.Equal(Inv & ".חק", CStr(Vendor($"SELECT DocText FROM orders WHERE Paid = 1 AND ID = {Id}")))
        DPI.Dispose()
    End Sub

    ' An order returned in the shop (State 3) is returned to the vendor and leaves TblBlanks; others stay.
    <Fact>
    Sub ReturnOrdersDPReturnsAndDeletes()
        Dim DPI = Dp()
        Dim Id = VendorOrder(), Id2 = VendorOrder()
        Local($"SET IDENTITY_INSERT TblBlanks ON INSERT INTO TblBlanks (ID, DigitalPrint, State) VALUES ({Id}, 1, 3), ({Id2}, 1, 0) SET IDENTITY_INSERT TblBlanks OFF")
        DPI.ReturnOrdersDP()
        Assert.True(CBool(Vendor($"SELECT Returned FROM orders WHERE ID = {Id}")))
        Assert.Equal(0, CInt(Local("SELECT COUNT(*) FROM TblBlanks WHERE ID = " & Id)))
        Assert.False(CBool(Vendor($"SELECT Returned FROM orders WHERE ID = {Id2}")))
        Assert.Equal(1, CInt(Local("SELECT COUNT(*) FROM TblBlanks WHERE ID = " & Id2)))
        DPI.Dispose()
    End Sub

    ' A new photo order's zip is fetched and unpacked under Files\<order>\<product>, its copies folders renamed as FormatAP asks.
    <Fact>
    Sub LoadAmazonPhotoUnpacksAndRenames()
        Dim DPI = Dp(True, True)
        Dim Order = CInt(Vendor("SELECT IFNULL(MAX(orderID), 0) + 1 FROM photo_orders"))
        Directory.CreateDirectory(Store & "vendor/photos")
        Using z = ZipFile.Open(Store & $"vendor/photos/ap{Order}.zip", ZipArchiveMode.Create)
            For Each e In {"x1/one.jpg", "x2/two.jpg"}
                Using w As New StreamWriter(z.CreateEntry(e).Open()) : w.Write(e) : End Using
            Next
        End Using
        ' the second order's zip is not there yet
        Vendor($"INSERT INTO photo_orders (Shop, orderID, productNum, updated, ZipFile) VALUES ('dpshop', {Order}, 3, NOW(), 'ap{Order}.zip'), ('dpshop', {Order + 1}, 1, NOW(), 'ap{Order + 1}.zip')")
        SetParamINI("FormatAP", "1")
        Try
            DPI.LoadAmazonPhoto()
        Finally
            DelParamINI("FormatAP")
        End Try
        Dim Folder = OrdersFolder & $"/Files/{Order}/3/"
        Assert.Equal("x1/one.jpg", File.ReadAllText(Folder & "x1/one.jpg"))
        Assert.Equal("x2/two.jpg", File.ReadAllText(Folder & "x2/2_x_two.jpg"))
        Assert.Equal(1, CInt(Local($"SELECT State FROM AmazonPhoto WHERE orderID = {Order} AND productNum = 3")))
        Assert.Equal(0, CInt(Local($"SELECT State FROM AmazonPhoto WHERE orderID = {Order + 1} AND productNum = 1")))
        DPI.Dispose()
    End Sub

    ' The DP calls refuse to run before Initialize; a vendor that does not answer stops the import and leaves the returned order and
    ' the receipt mark as they were.
    <Fact>
    Sub JobsNeedInitializeAndKeepStateWhenVendorDoesNotAnswer()
        Assert.Throws(Of Exception)(Sub() Dp(False).LoadNewOrders())
        Dim Id = VendorOrder()
        Local($"SET IDENTITY_INSERT TblBlanks ON INSERT INTO TblBlanks (ID, DigitalPrint, State) VALUES ({Id}, 1, 3) SET IDENTITY_INSERT TblBlanks OFF")
        Dim R = CInt(Local("SELECT ISNULL(MAX(ReceiptID), 0) + 1 FROM OnlineReceiptsDetails"))
        Local($"INSERT INTO CalculationSummary (OrderID, IsRenesi) VALUES ({Id}, 1) INSERT INTO OnlineReceiptsDetails (ReceiptID, OrderID, DocID, DocType) VALUES ({R}, 1, {Id}, 4)")
        Dim DPI = Dp(Server:="127.0.0.2")
        DPI.LoadNewOrders()
        DPI.ReturnOrdersDP()
        DPI.CheckInternetOrdersReceipt()
        DPI.Dispose()
        Assert.Contains("StartNumber in Digital Print(WEB) is empty!", TextMessage)
        Assert.Equal(1, CInt(Local("SELECT COUNT(*) FROM TblBlanks WHERE ID = " & Id)))
        Assert.NotEqual(CStr(R), CStr(Local("SELECT ParamValue FROM Param WHERE ParamName = 'LastNumDPReceiptID'")))
    End Sub
End Class
