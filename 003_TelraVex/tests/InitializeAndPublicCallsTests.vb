''' <summary>
''' Tests Initialize and the importer's public calls against the local and web databases. An
''' importer made with Importer(False) has not been initialised, so these tests either call
''' Initialize themselves or show that calls fail without it. Each test disposes its importer.
''' </summary>
Public Class InitializeAndPublicCallsTests
    ' Initialize reads the centre flag from the web service and runs the base updates the web hands out.
    <Fact>
    Sub InitializeRunsUpdatesAndReadsCentre()
        Dim DI = Importer(False)
        Branches(1, 2)
        ' UpdateBase holds the ID of the last update script applied, so new scripts are numbered
        ' after it.
        Dim Done = CInt(Local("SELECT ParamValue FROM Param WHERE ParamName = 'UpdateBase'"))
        Web($"INSERT INTO UpdateBase (ID, CommandText, Status, Comment, ModifDate) VALUES ({Done + 1}, 'CREATE TABLE TestUpd{Done + 1} (ID int)', 1, 'test', NOW()), " &
            $"({Done + 2}, 'CREATE PROCEDURE TestUpdProc AS SELECT {Done + 2}', 1, 'test', NOW())")
        Local("IF object_id('TestUpdProc') IS NULL EXEC('CREATE PROCEDURE TestUpdProc AS SELECT 0')")
        ' Clearing the last check time makes Initialize look for updates now.
        LastCheckUpdateBase = Date.MinValue
        Assert.True(DI.Initialize(), DI.ErrorText)
        Assert.True(IsCenter)
        Assert.Equal(2, BranchCount)
        Assert.Equal(CStr(Done + 2), CStr(Local("SELECT ParamValue FROM Param WHERE ParamName = 'UpdateBase'")))
        Assert.Equal(0, CInt(Local($"SELECT COUNT(*) FROM TestUpd{Done + 1}")))
        Assert.Equal(Done + 2, CInt(Local("EXEC TestUpdProc")))
        Assert.Equal("1", CStr(Local("SELECT ParamValue FROM Param WHERE ParamName = 'IsCenter'")))
        DI.Dispose()
    End Sub

    ' The public calls change and read the rows they name.
    <Fact>
    Sub PublicCallsChangeTheirRows()
        Branches(1, 2)
        Dim DI = Importer()
        ' The trailing SELECT MAX(ID) makes ExecSQL return the new order's ID.
        Dim Id = CInt(DI.ExecSQL("INSERT INTO TblBlanks (BranchId, Status, Sent, IsCancelled, FileInfo, DocInfo) VALUES (1, 1, GETDATE(), 0, '', '') SELECT MAX(ID) FROM TblBlanks", 0))
        Assert.Equal(Id, CInt(DI.ExecSQL("SELECT MIN(ID) FROM TblBlanks WHERE FileDownloadStatus = 0 AND ID >= " & Id, 0)))
        ' Every other pending order is marked loaded, so GetNotLoadedOrderID can only return this
        ' one.
        Local("UPDATE TblBlanks SET FileDownloadStatus = 2 WHERE FileDownloadStatus = 0 AND ID <> " & Id)
        Assert.Equal(CLng(Id), DI.GetNotLoadedOrderID())
        ' ReloadBlank depends on the current status: from 0 it stays 0, but from 2 (loaded) it
        ' becomes 4.
        DI.SetFileDownloadStatus(Id, DataImport.DatabaseImporter.FileDownloadStatus.ReloadBlank)
        Assert.Equal(0, CInt(Local("SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & Id)))
        DI.SetFileDownloadStatus(Id, DataImport.DatabaseImporter.FileDownloadStatus.Loaded)
        Assert.Equal(2, CInt(Local("SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & Id)))
        DI.SetFileDownloadStatus(Id, DataImport.DatabaseImporter.FileDownloadStatus.ReloadBlank)
        Assert.Equal(4, CInt(Local("SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & Id)))
        DI.SetCodesChanged(Id, 1)
        Assert.Equal(1, CInt(Local("SELECT CodesChanged FROM TblBlanks WHERE ID = " & Id)))
        Assert.Equal("", DI.ErrorText)
        ' Both connections are rebuilt here, and the calls after this use them.
        DI.ReConnectMSSQL()
        DI.ReConnectMySQL()
        Web($"UPDATE TblBranches SET Name = 'Branch {Id}' WHERE ID = 2")
        DI.CheckBranchTable()
        Assert.Equal("Branch " & Id, CStr(Local("SELECT Name FROM TblBranches WHERE ID = 2")))
        Assert.Equal(Id, CInt(DI.ExecSQL("SELECT ID FROM TblBlanks WHERE CodesChanged = 1 AND ID = " & Id, 0)))
        DI.Dispose()
    End Sub

    ' An importer that did not initialise refuses the calls that need it.
    <Fact>
    Sub CallsBeforeInitializeFail()
        Dim DI = Importer(False)
        ' Before Initialize, SetCodesChanged records an error in ErrorText, while StartImport
        ' throws.
        DI.SetCodesChanged(1, 1)
        Assert.Contains("Initialization failed!", DI.ErrorText)
        Assert.Throws(Of Exception)(Sub() DI.StartImport())
    End Sub
End Class
