Public Class OldOrdersTests
    ' The file store of the web stand-in, and its folder of this site's scans (UploadFile's RemotePath).
    Friend Shared ReadOnly Store As String = Path.GetFullPath(AppDir() & "../../../../../.servers/files/")
    Friend Const Scans As String = "telravex/Scans/cm.copier_cm.copier.example/"

    ' An ID past every order, archived order and document of CopyMaster and the web.
    Friend Shared Function NewID() As Integer
        Return Math.Max(OrderImportTests.NewOrderID(), CInt(Local("SELECT ISNULL(MAX(M), 0) + 1 FROM (SELECT MAX(ID) AS M FROM TblBlanksArc UNION SELECT MAX(OrderID) FROM Orders UNION SELECT MAX(BillID) FROM Bills UNION SELECT MAX(InvoiceID) FROM Invoices UNION SELECT MAX(InvoiceReceiptID) FROM InvoicesReceipts) U")))
    End Function

    ' An order of CopyMaster sent on the given date.
    Friend Shared Sub LocalOrder(Id As Integer, Sent As Date)
        Local($"SET IDENTITY_INSERT TblBlanks ON INSERT INTO TblBlanks (ID, BranchId, Status, Sent, State) VALUES ({Id}, 1, 1, '{Format(Sent, "yyyyMMdd HH:mm:ss")}', 1) SET IDENTITY_INSERT TblBlanks OFF")
    End Sub

    Shared Sub Put(Remote As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Store & Remote))
        File.WriteAllText(Store & Remote, Remote)
    End Sub

    ' At the centre: the pages and scans on the file service of orders sent more than DeleteOldOrders days ago go;
    ' an archived order is looked up in its archive database, and its scan is kept while that database is not there.
    <Fact>
    Sub CentreDeletesOldPagesAndScans()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = NewID(), Old = Now.AddDays(-100), Arc = "CopyMaster_" & Old.Year
        LocalOrder(Id, Old)
        LocalOrder(Id + 1, Now)
        Local($"EXEC CreateArcBase N'{Arc}'")
        Local($"SET IDENTITY_INSERT {Arc}.dbo.TblBlanks ON INSERT INTO {Arc}.dbo.TblBlanks (ID, Sent, State) VALUES ({Id + 2}, '{Format(Old, "yyyyMMdd")}', 1) SET IDENTITY_INSERT {Arc}.dbo.TblBlanks OFF")
        Local($"IF NOT EXISTS(SELECT * FROM ArcBases WHERE BaseName = N'CopyMaster_1990') INSERT INTO ArcBases (BaseName) VALUES (N'CopyMaster_1990') " &
              $"INSERT INTO TblBlanksArc (ID, BaseID) SELECT {Id + 2}, BaseID FROM ArcBases WHERE BaseName = N'{Arc}' UNION SELECT {Id + 3}, BaseID FROM ArcBases WHERE BaseName = N'CopyMaster_1990'")
        For i = Id To Id + 3
            Put(FTP_Dir & "/orders/" & i & ".html")
            Put(Scans & i & ".jpg")
        Next
        DI.DeleteOldOrders()
        Assert.Equal({False, True, True, True}, Enumerable.Range(Id, 4).Select(Function(i) File.Exists(Store & FTP_Dir & "/orders/" & i & ".html")))
        Assert.Equal({False, True, True, True}, Enumerable.Range(Id, 4).Select(Function(i) File.Exists(Store & Scans & i & ".jpg")))
        ' settings that are not numbers fall back to 300 seconds and 60 days
        Dim Saved = {"MaxWorkTimeS", "DeleteOldOrders"}.ToDictionary(Function(k) k, Function(k) GetParamINI(k, Nothing))
        SetParamINI("MaxWorkTimeS", "five") : SetParamINI("DeleteOldOrders", "sixty")
        Try
            DI.AutoDeleteOldOrders()
        Finally
            PutBack(Saved)
        End Try
        Assert.Equal({False, True, False, True}, Enumerable.Range(Id, 4).Select(Function(i) File.Exists(Store & Scans & i & ".jpg")))
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' With FTP_Dir under copiers/, DeleteOldOrders looks for an old scan where UploadFile put it.
    <Fact>
    Sub OldScanUnderCopiersFolderGoes()
        Branches(1, 2)
        Dim DI = Importer()
        FTP_Dir = "copiers/" & FTP_Dir
        Dim Id = NewID(), Remote = Store & "telravex/Scans/cm.copier_cm.copier.example.hosting.example/" & Id & ".jpg"
        LocalOrder(Id, Now.AddDays(-100))
        Directory.CreateDirectory(ScanImageFolder)
        File.WriteAllText(ScanImageFolder & "/" & Id & ".jpg", "scan")
        DI.UploadFile(Id & ".jpg")
        File.Delete(ScanImageFolder & "/" & Id & ".jpg")
        Assert.True(File.Exists(Remote))
        DI.DeleteOldOrders()
        Assert.False(File.Exists(Remote))
        DI.Dispose()
    End Sub

    ' At a branch: with DeleteRedTableDay set, it deletes the forms and clears the codes of orders sent before the
    ' cut-off (also of an order whose form is missing), and keeps the cut-off.
    <Fact>
    Sub BranchTakesSettingsAndClearsOldForms()
        SetParamINI("DeleteRedTableDay", "6")
        SetParamINI("FirstKeepDateRedTable", "20000101")
        Branches(2, 1)
        Dim DI = Importer()
        Dim Id = NewID(), Forms = OrdersFolder & "/OrderForms/"
        LocalOrder(Id, Now.AddMonths(-3))
        LocalOrder(Id + 1, Now.AddMonths(-3))
        LocalOrder(Id + 2, Now)
        Local($"UPDATE TblBlanks SET Codes = N'codes' WHERE ID IN ({Id}, {Id + 1}, {Id + 2})")
        Directory.CreateDirectory(Forms)
        File.WriteAllText(Forms & Id & ".html", "form")
        File.WriteAllText(Forms & Id + 2 & ".html", "form")
        DI.DeleteOldRedTable()
        Assert.False(File.Exists(Forms & Id & ".html"))
        Assert.True(File.Exists(Forms & Id + 2 & ".html"))
        Assert.Equal(2, CInt(Local($"SELECT COUNT(*) FROM TblBlanks WHERE Codes IS NULL AND ID IN ({Id}, {Id + 1}, {Id + 2})")))
        Assert.Equal(Format(DateAdd(DateInterval.Month, If(Now > DateSerial(Now.Year, Now.Month, 6), -1, -2), DateSerial(Now.Year, Now.Month, 1)), "yyyyMMdd"), GetParamINI("FirstKeepDateRedTable", ""))
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
        SetParamINI("DeleteRedTableDay", "0")
    End Sub
End Class
