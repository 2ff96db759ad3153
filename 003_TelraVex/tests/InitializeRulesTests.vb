' The rules Initialize rests on: which update scripts run, and a site that refuses the program.
Public Class InitializeRulesTests
    ' Scripts of status 2 are skipped, status 1 run, and status 0 stops the list until the site changes it.
    <Fact>
    Sub UpdateScriptsSkipRunAndStop()
        Dim DI = Importer(False)
        Dim Done = CInt(Local("SELECT ParamValue FROM Param WHERE ParamName = 'UpdateBase'"))
        Web($"INSERT INTO UpdateBase (ID, CommandText, Status, Comment, ModifDate) VALUES ({Done + 1}, 'CREATE TABLE Skipped{Done} (ID int)', 2, 'skip', NOW()), " &
            $"({Done + 2}, 'CREATE TABLE Run{Done} (ID int)', 1, 'run', NOW()), ({Done + 3}, 'SELECT 1', 0, 'stop', NOW()), ({Done + 4}, 'CREATE TABLE After{Done} (ID int)', 1, 'after', NOW())")
        LastCheckUpdateBase = Date.MinValue
        Assert.True(DI.Initialize(), DI.ErrorText)
        Assert.Equal(CStr(Done + 2), CStr(Local("SELECT ParamValue FROM Param WHERE ParamName = 'UpdateBase'")))
        Assert.Equal("0 1 0", String.Join(" ", {"Skipped", "Run", "After"}.Select(Function(t) CStr(Local($"SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = '{t}{Done}'")))))
        Web($"DELETE FROM UpdateBase WHERE ID > {Done + 2}")
        DI.Dispose()
    End Sub

    ' With the site's services refusing the program, Initialize fails.
    <Fact>
    Sub WebServiceDownFailsInitialize()
        Dim DI = Importer(False)
        CmWebServiceCodeMD5 = "refused"
        Assert.False(DI.Initialize())
        DI.Dispose()
    End Sub
End Class
