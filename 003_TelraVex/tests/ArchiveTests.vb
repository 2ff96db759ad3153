Public Class ArchiveTests
    ' An order of a document (column InvoiceID or BillID of Orders) dated Old, with its form.
    Shared Sub DocOrder(Id As Integer, Old As Date, Column As String, Doc As Integer)
        OldOrdersTests.LocalOrder(Id, Old)
        Local($"INSERT INTO Orders (OrderID, OrderNum, OrderDate, {Column}) VALUES ({Id}, {Id}, '{Format(Old, "yyyyMMdd")}', {Doc}) INSERT INTO OrderForms (OrderID, Form, State) VALUES ({Id}, N'form {Id}', 1)")
    End Sub

    ' Invoices, and bills with an outside invoice, older than CountMonthNoSendToArc months move with their orders and
    ' forms into the archive database of their year, which CreateArcBase makes; SendAnulOrdersToArc moves them the same way.
    <Fact>
    Sub OldDocumentsMoveToTheirArchiveDatabase()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = OldOrdersTests.NewID(), Old = Now.AddMonths(-8), Arc = "CopyMaster_" & Old.Year, Ids = $"({Id}, {Id + 1}, {Id + 2})"
        Local($"INSERT INTO Invoices (InvoiceID, InvoiceDate) VALUES ({Id}, '{Format(Old, "yyyyMMdd")}'), ({Id + 2}, '{Format(Old, "yyyyMMdd")}') " &
              $"INSERT INTO Bills (BillID, BillDate, OutsiderInvoice) VALUES ({Id + 1}, '{Format(Old, "yyyyMMdd")}', N'X{Id}')")
        DocOrder(Id, Old, "InvoiceID", Id)
        DocOrder(Id + 1, Old, "BillID", Id + 1)
        ' a batch size that is not a number is taken as 1000
        Local("DELETE FROM Param WHERE ParamName IN ('ToArcAuto', 'LimitDocCountSendToArc') INSERT INTO Param (ParamName, ParamValue) VALUES ('ToArcAuto', '1'), ('LimitDocCountSendToArc', 'all')")
        DI.SendOrdersToArc()
        DocOrder(Id + 2, Old, "InvoiceID", Id + 2)
        DI.SendAnulOrdersToArc()
        Assert.Equal(0, CInt(Local("SELECT COUNT(*) FROM TblBlanks WHERE ID IN " & Ids)))
        Assert.Equal(0, CInt(Local("SELECT COUNT(*) FROM OrderForms WHERE OrderID IN " & Ids)))
        Assert.Equal(3, CInt(Local($"SELECT COUNT(*) FROM {Arc}.dbo.TblBlanks WHERE ID IN {Ids}")))
        Assert.Equal("form " & Id + 2, CStr(Local($"SELECT Form FROM {Arc}.dbo.OrderForms WHERE OrderID = {Id + 2}")))
        Assert.Equal(3, CInt(Local($"SELECT COUNT(*) FROM TblBlanksArc INNER JOIN ArcBases ON TblBlanksArc.BaseID = ArcBases.BaseID WHERE BaseName = N'{Arc}' AND ID IN {Ids}")))
        Local("DELETE FROM Param WHERE ParamName = 'LimitDocCountSendToArc'")
        DI.Dispose()
    End Sub

    ' A document whose move fails half way (its second order is already in the archive) stays whole in CopyMaster.
    <Fact>
    Sub FailedMoveLeavesTheDocumentInCopyMaster()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = OldOrdersTests.NewID(), Old = Now.AddMonths(-8), Arc = "CopyMaster_" & Old.Year
        Local($"INSERT INTO Invoices (InvoiceID, InvoiceDate) VALUES ({Id}, '{Format(Old, "yyyyMMdd")}')")
        DocOrder(Id, Old, "InvoiceID", Id)
        DocOrder(Id + 1, Old, "InvoiceID", Id)
        Local($"EXEC CreateArcBase N'{Arc}'")
        Local($"SET IDENTITY_INSERT {Arc}.dbo.TblBlanks ON INSERT INTO {Arc}.dbo.TblBlanks (ID) VALUES ({Id + 1}) SET IDENTITY_INSERT {Arc}.dbo.TblBlanks OFF")
        Local("DELETE FROM Param WHERE ParamName = 'ToArcAuto' INSERT INTO Param (ParamName, ParamValue) VALUES ('ToArcAuto', '1')")
        DI.SendOrdersToArc()
        Assert.Equal(2, CInt(Local($"SELECT COUNT(*) FROM TblBlanks WHERE ID IN ({Id}, {Id + 1})")))
        Assert.Equal(2, CInt(Local($"SELECT COUNT(*) FROM OrderForms WHERE OrderID IN ({Id}, {Id + 1})")))
        Assert.Equal(0, CInt(Local($"SELECT COUNT(*) FROM TblBlanksArc WHERE ID IN ({Id}, {Id + 1})")))
        Assert.Equal(0, CInt(Local($"SELECT COUNT(*) FROM {Arc}.dbo.OrderForms WHERE OrderID = {Id}")))
        Local($"DELETE FROM {Arc}.dbo.TblBlanks WHERE ID = {Id + 1}")
        DI.Dispose()
    End Sub

    ' The day's first archive run finds an order that stands both in CopyMaster and in its archive database, and
    ' an archive entry of an order its archive database lacks; MoveLostArcRecordToDup leaves the order only in the archive
    ' and drops the entry.
    <Fact>
    Sub LostArchiveRecordsAreCleared()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Id = OldOrdersTests.NewID(), Arc = "CopyMaster_" & Now.AddMonths(-8).Year
        OldOrdersTests.LocalOrder(Id, Now.AddMonths(-8))
        Local($"EXEC CreateArcBase N'{Arc}'")
        Local($"SET IDENTITY_INSERT {Arc}.dbo.TblBlanks ON INSERT INTO {Arc}.dbo.TblBlanks (ID) VALUES ({Id}) SET IDENTITY_INSERT {Arc}.dbo.TblBlanks OFF " &
              $"INSERT INTO TblBlanksArc (ID, BaseID) SELECT {Id}, BaseID FROM ArcBases WHERE BaseName = N'{Arc}' UNION SELECT {Id + 1}, BaseID FROM ArcBases WHERE BaseName = N'{Arc}' " &
              "UPDATE Param SET ParamValue = '2000-01-01' WHERE ParamName = 'CheckIncorectRecordInArcBase'")
        DI.SendOrdersToArc()
        Assert.Equal(0, CInt(Local("SELECT COUNT(*) FROM TblBlanks WHERE ID = " & Id)))
        Assert.Equal(1, CInt(Local($"SELECT COUNT(*) FROM {Arc}.dbo.TblBlanks WHERE ID = {Id}")))
        Assert.Equal(CStr(Id), CStr(Local($"SELECT MAX(ID) FROM TblBlanksArc WHERE ID IN ({Id}, {Id + 1})")))
        Assert.Equal(1, CInt(Local($"SELECT COUNT(*) FROM TblBlanksArc WHERE ID IN ({Id}, {Id + 1})")))
        DI.Dispose()
    End Sub
End Class
