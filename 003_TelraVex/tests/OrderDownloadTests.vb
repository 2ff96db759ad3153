' The rules and error paths of StartImport and LoadFiles: other branches, missing files, forms to regenerate, orders sent later, terminate.
Public Class OrderDownloadTests
    Shared Function FormOf(Id As Integer) As String
        Return File.ReadAllText(OrdersFolder & "/OrderForms/" & Id & ".html")
    End Function

    ' The centre takes only the form of another branch's order; an order whose file is missing stays partly loaded on both sides, and one whose form is missing gets a stand-in form.
    <Fact>
    Sub OtherBranchGetsFormOnlyAndMissingFileKeepsOrderPending()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = OrderImportTests.NewOrderID()
        OrderImportTests.WebOrder(Id, 2, {"other.txt"})
        OrderImportTests.WebOrder(Id + 1, 1, {"here.txt", "lost.txt"})
        Dim Folder = OrderImportTests.Store & FTP_Dir & "/" & GetHashMD5(CStr(Id + 1)) & "/"
        File.Delete(Folder & "lost.txt")
        File.Delete(Folder & Id + 1 & ".html")
        DI.StartImport()
        Assert.Equal("2 1", CStr(Local($"SELECT CONCAT(FileDownloadStatus, ' ', (SELECT FileDownloadStatus FROM TblBlanks WHERE ID = {Id + 1})) FROM TblBlanks WHERE ID = {Id}")))
        Assert.Equal("<html>order " & Id & "</html>", FormOf(Id))
        Assert.False(Directory.Exists(OrdersFolder & "/Files/" & Id))
        Assert.True(File.Exists(OrdersFolder & "/Files/" & Id + 1 & "/here.txt"))
        Assert.Contains("Order unavailable", FormOf(Id + 1))
        Assert.Equal("2 1", CStr(Web($"SELECT GROUP_CONCAT(SynchronizationStatus ORDER BY ID SEPARATOR ' ') FROM TblBlanks WHERE ID IN ({Id}, {Id + 1})")))
        DI.Dispose()
    End Sub

    ' An order set to reload its form (status 4) has it made again on the site and fetched alone.
    <Fact>
    Sub ReloadBlankRegeneratesTheForm()
        Dim DI = Importer()
        Dim Id = OrderImportTests.NewOrderID()
        OrderImportTests.WebOrder(Id, Branch, {"plan.txt"})
        DI.StartImport()
        File.Delete(OrdersFolder & "/Files/" & Id & "/plan.txt")
        DI.SetFileDownloadStatus(Id, DataImport.DatabaseImporter.FileDownloadStatus.ReloadBlank)
        DI.LoadFiles()
        Assert.Contains("<h1>Order " & Id & "</h1>", FormOf(Id))
        Assert.Equal(2, CInt(Local("SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & Id)))
        Assert.False(File.Exists(OrdersFolder & "/Files/" & Id & "/plan.txt"))
        DI.Dispose()
    End Sub

    ' A placeholder of an order the web had not sent yet (as CheckLostOrders makes it) takes the web's values once sent, and is loaded.
    <Fact>
    Sub PlaceholderIsRefreshedFromTheWeb()
        Dim DI = Importer()
        Dim Id = OrderImportTests.NewOrderID() + 1
        OrderImportTests.WebOrder(Id, Branch, {"plan.txt"})
        Web($"UPDATE TblBlanks SET Thickness = '0.5', ColourNumber = '4', ConfirmDate = '2026-12-10 10:30:00' WHERE ID = {Id}")
        Local($"SET IDENTITY_INSERT TblBlanks ON INSERT INTO TblBlanks (ID, Status, Sent) VALUES ({Id}, 0, GETDATE()) SET IDENTITY_INSERT TblBlanks OFF")
        DI.StartImport()
        Assert.Equal("Client " & Id & " 0.5 4 1 2", CStr(Local($"SELECT CONCAT(Client, ' ', Thickness, ' ', ColourNumber, ' ', Status, ' ', FileDownloadStatus) FROM TblBlanks WHERE ID = {Id}")))
        Assert.Equal(#12/10/2026 10:30:00 AM#, CDate(Local($"SELECT ConfirmDate FROM TblBlanks WHERE ID = {Id}")))
        Assert.True(File.Exists(OrdersFolder & "/Files/" & Id & "/plan.txt"))
        DI.Dispose()
    End Sub

    ' An order without files (empty FileInfo) gets its form, and no files folder is left.
    <Fact>
    Sub OrderWithoutFilesGetsItsForm()
        Dim DI = Importer()
        Dim Id = OrderImportTests.NewOrderID()
        OrderImportTests.WebOrder(Id, Branch, {})
        Web($"UPDATE TblBlanks SET FileInfo = '' WHERE ID = {Id}")
        DI.StartImport()
        Assert.Equal(2, CInt(Local("SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & Id)))
        Assert.Equal("<html>order " & Id & "</html>", FormOf(Id))
        Assert.False(Directory.Exists(OrdersFolder & "/Files/" & Id))
        DI.Dispose()
    End Sub

    ' TerminateImport stops the next import before its first order; the run after it imports again.
    <Fact>
    Sub TerminateStopsOneImport()
        Dim DI = Importer()
        Dim Id = OrderImportTests.NewOrderID()
        OrderImportTests.WebOrder(Id, Branch, {"plan.txt"})
        DI.TerminateImport()
        DI.StartImport()
        Assert.Contains("Terminate!", DI.ErrorText)
        Assert.Equal(0, CInt(Local("SELECT COUNT(*) FROM TblBlanks WHERE ID = " & Id)))
        DI.StartImport()
        Assert.Equal(2, CInt(Local("SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & Id)))
        DI.Dispose()
    End Sub

    ' After an hour of running, orders left undownloaded for three hours are skipped; the run stamps LastSynchro on the web.
    <Fact>
    Sub LongRunSkipsStaleOrders()
        Dim DI = Importer()
        Dim Id = OrderImportTests.NewOrderID()
        Local($"SET IDENTITY_INSERT TblBlanks ON INSERT INTO TblBlanks (ID, Status, Sent) VALUES ({Id}, 0, DATEADD(hh, -4, GETDATE())) SET IDENTITY_INSERT TblBlanks OFF")
        StartCount = 11 : StartTime = Now.AddHours(-2)
        Dim Started = Now.AddSeconds(-1)
        DI.StartImport()
        Assert.Equal(3, CInt(Local("SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & Id)))
        Assert.True(CDate(Web("SELECT ParamValue FROM Param WHERE ParamName = 'LastSynchro" & Format(Branch, "000") & "'")) >= Started)
        DI.Dispose()
    End Sub
End Class
