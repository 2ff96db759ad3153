''' <summary>
''' Tests the checks that match the local database against the web one, each on its own importer.
''' Each test seeds rows through Local and Web, runs one check and reads the result back on the
''' other side. The tests cover a mail approval copied into Confirmations, version reports stored as
''' web Param rows, and a popup raised by a stale heartbeat.
''' </summary>
Public Class HealthChecksTests
    ' A document approved by mail is recorded once in Confirmations, with the approver's name and time, by ConfirmationDocument.
    <Fact>
    Sub ApprovedDocumentIsRecordedOnce()
        Branches(1, 2)
        Dim DI = Importer()
        Dim Doc = CInt(Local("SELECT ISNULL(MAX(DocID), 5000) + 1 FROM Confirmations"))
        Local($"DELETE FROM Information; INSERT INTO Information (CompanyID) VALUES (7); INSERT INTO Confirmations (DocID, IsEMail, TypeDoc, EMail) VALUES ({Doc}, 1, 0, 'anna@client.example')")
        ' The doubled quote stores the surname O'Neil, so the copied name must keep its
        ' apostrophe.
        Web($"INSERT INTO mailservice.approvals (companyID, email, docID, approveDate, name, surname) VALUES (7, 'anna@client.example', '{Doc}', NOW() - INTERVAL 1 HOUR, 'Anna', 'O''Neil')")
        Assert.True(DI.CheckConfirmDocs())
        Web($"UPDATE mailservice.approvals SET surname = 'Later' WHERE docID = '{Doc}'")
        DI.CheckConfirmDocs()
        Assert.Equal("Anna O'Neil", CStr(Local($"SELECT ConfirmName FROM Confirmations WHERE DocID = {Doc}")))
        Assert.Equal(CDate(Web($"SELECT approveDate FROM mailservice.approvals WHERE docID = '{Doc}'")), CDate(Local($"SELECT ReceiptDate FROM Confirmations WHERE DocID = {Doc}")))
        DI.Dispose()
    End Sub

    ' The versions of SQL Server, .NET and the base level land as this branch's web parameters; the web base check answers.
    <Fact>
    Sub VersionReportsLandAsWebParameters()
        Dim DI = Importer()
        ' Each parameter is seeded with 'old', so an equal value afterwards shows the check
        ' overwrote it.
        Web("REPLACE INTO Param (ParamName, ParamValue, Comment) VALUES ('MSSQL_VERSION_001', 'old', ''), ('NET_VERSION_001', 'old', ''), ('BASE_LEVEL_001', 'old', '')")
        DI.CheckVersionMSSQL()
        DI.CheckVersionNet()
        DI.CheckParamMSSQL()
        DI.CheckMySqlBase()
        Assert.Equal(CStr(Local("SELECT @@VERSION")), CStr(Web("SELECT ParamValue FROM Param WHERE ParamName = 'MSSQL_VERSION_001'")))
        Assert.Equal(CommonNET.CheckFramework(), CStr(Web("SELECT ParamValue FROM Param WHERE ParamName = 'NET_VERSION_001'")))
        Assert.Equal(CStr(Local("SELECT compatibility_level FROM sys.databases WHERE name = DB_NAME()")), CStr(Web("SELECT ParamValue FROM Param WHERE ParamName = 'BASE_LEVEL_001'")))
        ' There is no space before OK, so the match is on that exact log text.
        Assert.Contains("Check MySQL Base tablesOK", TextMessage)
        Assert.Equal("", DI.ErrorText)
        DI.Dispose()
    End Sub

    ' CheckStartCM warns through MsgBoxEx only when CopyMaster's heartbeat is older than CheckStartCM minutes.
    <Fact>
    Sub StaleHeartbeatWarns()
        Dim DI = Importer()
        Local("DELETE FROM Param WHERE ParamName IN ('LastCheckOnlinePay', 'SendMailExCompName'); INSERT INTO Param (ParamName, ParamValue, Comment) VALUES ('SendMailExCompName', 'FRONTDESK', ''), " &
              $"('LastCheckOnlinePay', '{Now.AddMinutes(-30):yyyyMMdd HH:mm:ss}', '')")
        Assert.Equal({"Check Start CopyMaster in computer FRONTDESK"}, Popups(AddressOf DI.CheckStartCM))
        Local($"UPDATE Param SET ParamValue = '{Now.AddMinutes(-5):yyyyMMdd HH:mm:ss}' WHERE ParamName = 'LastCheckOnlinePay'")
        Assert.Empty(Popups(AddressOf DI.CheckStartCM))
        DI.Dispose()
    End Sub
End Class
