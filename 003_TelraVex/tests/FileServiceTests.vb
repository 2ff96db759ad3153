Public Class FileServiceTests
    ' A branch uploads its new scans from ScanImageFolder (also the first time, with no scan known yet on either side);
    ' the centre downloads those waiting for it and, in the full check, the recent ones it lacks.
    <Fact>
    Sub BranchUploadsScansAndCentreDownloadsThem()
        Web("DELETE FROM ScanFiles")
        Local("DELETE FROM ScanFiles")
        Branches(2, 1)
        Dim DI = Importer()
        Dim Id = OldOrdersTests.NewID(), Remote = OldOrdersTests.Store & OldOrdersTests.Scans, Scan = ScanImageFolder & "/" & Id & ".jpg"
        OldOrdersTests.LocalOrder(Id, Now)
        Directory.CreateDirectory(ScanImageFolder)
        File.WriteAllText(Scan, "scan " & Id)
        DI.CheckScansFiles()
        DI.Dispose()
        Assert.Equal("scan " & Id, File.ReadAllText(Remote & Id & ".jpg"))
        Assert.Equal(0, CInt(Web($"SELECT Status FROM ScanFiles WHERE FileName = '{Id}.jpg'")))
        File.Delete(Scan)
        File.WriteAllText(Remote & Id & ".pdf", "scan pdf")
        Web($"INSERT INTO ScanFiles (FileName, Status, ModifDate, OrderNum) VALUES ('{Id}.pdf', 2, NOW(), {Id})")
        Branches(1, 2)
        DI = Importer()
        DI.CheckScansFiles()
        Assert.Equal("scan " & Id, File.ReadAllText(Scan))
        Assert.Equal(2, CInt(Web($"SELECT Status FROM ScanFiles WHERE FileName = '{Id}.jpg'")))
        DI.CheckScansFilesFull()
        Assert.Equal("scan pdf", File.ReadAllText(ScanImageFolder & "/" & Id & ".pdf"))
        Assert.Equal(2, CInt(Local($"SELECT Status FROM ScanFiles WHERE FileName = N'{Id}.pdf'")))
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' A branch's first run with no scan known locally takes the web's list of its scans since its first order; a scan
    ' file it holds gives its own row its date (both older than three days), so it is not sent again.
    <Fact>
    Sub BranchFirstRunTakesTheWebScanList()
        Branches(2, 1)
        Web("DELETE FROM ScanFiles")
        Local("DELETE FROM ScanFiles")
        Dim DI = Importer()
        Dim Id = OldOrdersTests.NewID(), WebDay = Now.Date.AddDays(-10), FileDay = Now.Date.AddDays(-5).AddHours(9)
        OldOrdersTests.LocalOrder(Id, Now.AddDays(-20))
        Web($"INSERT INTO TblBlanks (ID, BranchId, Status, Sent) VALUES ({Id}, 1, 1, NOW()), ({Id + 1}, 1, 1, NOW())")
        Web($"INSERT INTO ScanFiles (FileName, Status, ModifDate, OrderNum) VALUES ('{Id + 1}.jpg', 2, '{Format(WebDay, "yyyy-MM-dd")}', {Id + 1}), ('{Id}.jpg', 2, '{Format(WebDay, "yyyy-MM-dd")}', {Id})")
        Directory.CreateDirectory(ScanImageFolder)
        File.WriteAllText(ScanImageFolder & "/" & Id & ".jpg", "scan")
        File.SetLastWriteTime(ScanImageFolder & "/" & Id & ".jpg", FileDay)
        DI.CheckScansFiles()
        Assert.Equal({FileDay, WebDay}, {Id, Id + 1}.Select(Function(i) CDate(Local($"SELECT FileDate FROM ScanFiles WHERE FileName = N'{i}.jpg'"))))
        Assert.False(File.Exists(OldOrdersTests.Store & OldOrdersTests.Scans & Id & ".jpg"))
        DI.Dispose()
    End Sub

    ' While the file service cannot be reached a branch's scan is not marked as sent, and goes up on the next run;
    ' a waiting scan the file service does not have stays waiting at the centre.
    <Fact>
    Sub ScansWaitWhileFileServiceFails()
        Branches(2, 1)
        Dim DI = Importer()
        Dim Id = OldOrdersTests.NewID()
        OldOrdersTests.LocalOrder(Id, Now)
        Directory.CreateDirectory(ScanImageFolder)
        File.WriteAllText(ScanImageFolder & "/" & Id & ".jpg", "scan")
        FTP_Server = "down.files.example"
        DI.CheckScansFiles()
        Assert.Null(Web($"SELECT Status FROM ScanFiles WHERE FileName = '{Id}.jpg'"))
        Assert.Null(Local($"SELECT Status FROM ScanFiles WHERE FileName = N'{Id}.jpg'"))
        FTP_Server = GetParamINI("FTP_Server", "")
        DI.CheckScansFiles()
        Assert.Equal(0, CInt(Web($"SELECT Status FROM ScanFiles WHERE FileName = '{Id}.jpg'")))
        DI.Dispose()
        Web($"INSERT INTO ScanFiles (FileName, Status, ModifDate, OrderNum) VALUES ('{Id}.pdf', 0, NOW(), {Id})")
        Branches(1, 2)
        DI = Importer()
        DI.CheckScansFiles()
        Assert.False(File.Exists(ScanImageFolder & "/" & Id & ".pdf"))
        Assert.Equal(0, CInt(Web($"SELECT Status FROM ScanFiles WHERE FileName = '{Id}.pdf'")))
        DI.Dispose()
    End Sub

    ' UploadFileForClient: a document goes into the client's folder FTP_Dir/docs/<ClientNum> of the file service; FTP.UploadFile
    ' takes a file with its folder.
    <Fact>
    Sub DocumentForClientGoesToItsFolder()
        Dim DI = Importer()
        Dim Num = CInt(Local("SELECT ISNULL(MAX(ClientNum), 0) + 1 FROM Clients"))
        Dim ClientID = CInt(Local($"INSERT INTO Clients (ClientNum, ClientName) VALUES ({Num}, N'Client {Num}') SELECT MAX(ClientID) FROM Clients"))
        File.WriteAllText(TempDir & "invoice " & Num & ".pdf", "invoice")
        DI.UploadFileForClient(TempDir & "invoice " & Num & ".pdf", 0, ClientID)
        Assert.Equal("invoice", File.ReadAllText(OldOrdersTests.Store & FTP_Dir & "/docs/" & Num & "/invoice " & Num & ".pdf"))
        ' FTP.UploadFile takes the file with its folder and keeps only its name on the server
        Dim Files As New DataImport.FTP With {.RemoteHostFTPServer = FTP_Server, .RemotePath = FTP_Dir & "/docs"}
        Files.UploadFile(TempDir & "invoice " & Num & ".pdf", True)
        Assert.Equal("invoice", File.ReadAllText(OldOrdersTests.Store & FTP_Dir & "/docs/invoice " & Num & ".pdf"))
        DI.Dispose()
    End Sub
End Class
