' The order-state syncs between CopyMaster's TblBlanks and the web's, for the centre and a branch.
Public Class OrderStateSyncTests
    ' An order on both sides, as StartImport leaves it: the web row and its local copy.
    Shared Function BothOrder(Branch As Integer, Optional Sent As String = "NOW()") As Integer
        Dim Id = OrderImportTests.NewOrderID()
        Web($"INSERT INTO TblBlanks (ID, BranchId, Client, Status, Sent, SynchronizationStatus) VALUES ({Id}, {Branch}, 'Client {Id}', 1, {Sent}, 2)")
        Local($"SET IDENTITY_INSERT TblBlanks ON INSERT INTO TblBlanks (ID, BranchId, Client, Status, Sent, FileDownloadStatus) VALUES ({Id}, {Branch}, N'Client {Id}', 1, GETDATE(), 2) SET IDENTITY_INSERT TblBlanks OFF")
        Return Id
    End Function

    ' The centre sends its own cancellations and takes the other branches'; a branch sends its own, cancelled or restored.
    <Fact>
    Sub CheckCanceledMovesCancellations()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Own = BothOrder(1), Other = BothOrder(2)
        Local($"UPDATE TblBlanks SET IsCancelled = 1, CancelReason = N'late' WHERE ID = {Own}")
        Web($"UPDATE TblBlanks SET IsCancelled = 1, CancelReason = 'no money' WHERE ID = {Other}")
        DI.CheckCanceled()
        Assert.Equal("1 late", CStr(Web($"SELECT CONCAT(IsCancelled, ' ', CancelReason) FROM TblBlanks WHERE ID = {Own}")))
        Assert.Equal("True no money", CStr(Local($"SELECT IsCancelled FROM TblBlanks WHERE ID = {Other}")) & " " & CStr(Local($"SELECT CancelReason FROM TblBlanks WHERE ID = {Other}")))
        DI.Dispose()
        Branches(2, 1)
        DI = Importer()
        Local($"UPDATE TblBlanks SET IsCancelled = 0, CancelReason = N'found' WHERE ID = {Own}")
        DI.CheckCanceled()
        Assert.Equal("0 found", CStr(Web($"SELECT CONCAT(IsCancelled, ' ', CancelReason) FROM TblBlanks WHERE ID = {Own}")))
        Assert.Equal("", DI.ErrorText)
        ' a web update that fails stops the run, and the next run on the same connections goes through
        Local($"UPDATE TblBlanks SET IsCancelled = 1, CancelReason = N'again' WHERE ID = {Own}")
        Web("ALTER TABLE TblBlanks CHANGE CancelReason Reason VARCHAR(500) NULL DEFAULT ''")
        Try
            DI.CheckCanceled()
        Finally
            Web("ALTER TABLE TblBlanks CHANGE Reason CancelReason VARCHAR(500) NULL DEFAULT ''")
        End Try
        DI.CheckCanceled()
        Assert.Equal("1 again", CStr(Web($"SELECT CONCAT(IsCancelled, ' ', CancelReason) FROM TblBlanks WHERE ID = {Own}")))
        DI.Dispose()
    End Sub

    ' Web orders sent over an hour ago that CopyMaster lacks get a placeholder row to download; loaded ones are reported to the web.
    <Fact>
    Sub CheckLostOrdersRestoresMissingOrders()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Loaded = BothOrder(1, "NOW() - INTERVAL 2 HOUR")
        Web($"UPDATE TblBlanks SET SynchronizationStatus = 0 WHERE ID = {Loaded}")
        Dim Lost = OrderImportTests.NewOrderID()
        Web($"INSERT INTO TblBlanks (ID, BranchId, Status, Sent, SynchronizationStatus) VALUES ({Lost}, 2, 1, NOW() - INTERVAL 2 HOUR, 0), ({Lost + 1}, 1, 1, NOW() - INTERVAL 2 HOUR, 2)")
        DI.CheckLostOrders()
        Assert.Equal(2, CInt(Web($"SELECT SynchronizationStatus FROM TblBlanks WHERE ID = {Loaded}")))
        Assert.Equal(2, CInt(Local($"SELECT COUNT(*) FROM TblBlanks WHERE ID IN ({Lost}, {Lost + 1}) AND FileDownloadStatus = 0 AND Status = 0")))
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' The centre sends the local states to the web; a branch takes the web states of its orders.
    <Fact>
    Sub CheckStateMovesStates()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = BothOrder(1)
        Local($"UPDATE TblBlanks SET State = 3 WHERE ID = {Id}")
        DI.CheckState()
        Assert.Equal(3, CInt(Web($"SELECT State FROM TblBlanks WHERE ID = {Id}")))
        DI.Dispose()
        Branches(2, 1)
        DI = Importer()
        Web($"UPDATE TblBlanks SET State = 5 WHERE ID = {Id}")
        DI.CheckState()
        Assert.Equal(5, CInt(Local($"SELECT State FROM TblBlanks WHERE ID = {Id}")))
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' A confirm date set or cleared in CopyMaster goes to the web.
    <Fact>
    Sub CheckConfirmDateSendsLocalDates()
        Dim DI = Importer()
        Dim Id = BothOrder(1), Cleared = BothOrder(1)
        Local($"UPDATE TblBlanks SET ConfirmDate = '20261210 10:30:00' WHERE ID = {Id}")
        Web($"UPDATE TblBlanks SET ConfirmDate = '2026-12-01 09:00:00' WHERE ID = {Cleared}")
        DI.CheckConfirmDate()
        Assert.Equal(#12/10/2026 10:30:00 AM#, CDate(Web($"SELECT ConfirmDate FROM TblBlanks WHERE ID = {Id}")))
        Assert.IsType(Of DBNull)(Web($"SELECT ConfirmDate FROM TblBlanks WHERE ID = {Cleared}"))
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' Web payments set the local payment flag and state; a cancelled payment (status 4) clears the flag.
    <Fact>
    Sub CheckInternetPayTakesWebPayments()
        Dim DI = Importer()
        Dim Paid = BothOrder(1), Refunded = BothOrder(1)
        Local($"UPDATE TblBlanks SET IsInternetPayment = 1, State = 1 WHERE ID = {Refunded}")
        Web($"INSERT INTO InternetPay (OrderID, IsInternetPayment, Status) VALUES ({Paid}, 1, 0), ({Refunded}, 1, 4)")
        DI.CheckInternetPay()
        Assert.Equal("1 1", CStr(Local($"SELECT CONCAT(IsInternetPayment, ' ', State) FROM TblBlanks WHERE ID = {Paid}")))
        Assert.Equal("0 0", CStr(Local($"SELECT CONCAT(IsInternetPayment, ' ', State) FROM TblBlanks WHERE ID = {Refunded}")))
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' The centre sends paid-online flags to the web; a branch takes them from it.
    <Fact>
    Sub CheckIsPaidOnlineMovesFlags()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = BothOrder(1), Other = BothOrder(2)
        Local($"UPDATE TblBlanks SET IsPaidOnline = 1 WHERE ID = {Id}")
        DI.CheckIsPaidOnline()
        Assert.True(CBool(Web($"SELECT IsPaidOnline FROM TblBlanks WHERE ID = {Id}")))
        DI.Dispose()
        Branches(2, 1)
        DI = Importer()
        Web($"UPDATE TblBlanks SET IsPaidOnline = 1 WHERE ID = {Other}")
        DI.CheckIsPaidOnline()
        Assert.True(CBool(Local($"SELECT IsPaidOnline FROM TblBlanks WHERE ID = {Other}")))
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' TerminateImport stops the payment sync at its first row, leaving its time; the next run takes the row.
    <Fact>
    Sub TerminateStopsInternetPayOnce()
        Dim DI = Importer()
        Dim Paid = BothOrder(1)
        Web($"INSERT INTO InternetPay (OrderID, IsInternetPayment, Status) VALUES ({Paid}, 1, 0)")
        DI.TerminateImport()
        DI.CheckInternetPay()
        Assert.Contains("Terminate!", DI.ErrorText)
        DI.CheckInternetPay()
        Assert.Equal("1 1", CStr(Local($"SELECT CONCAT(IsInternetPayment, ' ', State) FROM TblBlanks WHERE ID = {Paid}")))
        DI.Dispose()
    End Sub
End Class
