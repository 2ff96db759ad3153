Imports System.Data.SqlClient

' T-SQL as the program sends it, through DatabaseImporter.ExecSQL and SqlClient, against the SQL Server stand-in.
Public Class SqlServerStandInTests
    Private DI As New DataImport.DatabaseImporter

    Sub New()
        procSetup()
        DI.localConnectionString = SQL_ConnectionString
        DI.ReConnectMSSQL()
    End Sub

    <Fact>
    Sub ControlFlowVariablesAndLoops()
        Assert.Equal("6:big", CStr(DI.ExecSQL(
            "DECLARE @I int, @S int SET @I = 0 SET @S = 0 " &
            "WHILE @I < 3 BEGIN SET @I = @I + 1 SET @S = @S + @I END " &
            "DECLARE @T NVARCHAR(10) IF @S > 5 BEGIN SELECT @T = N'big' END ELSE SET @T = N'small' " &
            "IF NOT EXISTS (SELECT ParamID FROM Param WHERE ParamName LIKE N'NoSuchParam') SELECT CONVERT(NVARCHAR(10), @S) + ':' + @T", "")))
    End Sub

    <Fact>
    Sub TempTablesAndTableVariables()
        Assert.Equal(3, CInt(DI.ExecSQL(
            "IF object_id('tempdb..##SOrders') IS NOT NULL DROP TABLE ##SOrders " &
            "CREATE TABLE ##SOrders (ID int NOT NULL DEFAULT(0) PRIMARY KEY, FileName nvarchar(50)) " &
            "INSERT INTO ##SOrders (ID, FileName) VALUES (1, N'a.jpg') " &
            "CREATE TABLE #L (ID int) INSERT INTO #L VALUES (2) " &
            "DECLARE @TB table (ID int DEFAULT 0 PRIMARY KEY) INSERT INTO @TB(ID) SELECT ID FROM ##SOrders UNION SELECT ID FROM #L " &
            "SELECT SUM(ID) FROM @TB DROP TABLE ##SOrders", -1)))
        Assert.True(IsDBNull(DI.ExecSQL("SELECT object_id('tempdb..##SOrders')", 0)))
    End Sub

    <Fact>
    Sub CursorsAndTransactions()
        DI.ExecSQL("IF object_id('TestCur') IS NOT NULL DROP TABLE TestCur CREATE TABLE TestCur (ID int)", Nothing)
        Assert.Equal(0, CInt(DI.ExecSQL(
            "SET XACT_ABORT ON; DECLARE @N int; DECLARE @OF table (OrderID int DEFAULT 0 PRIMARY KEY); " &
            "INSERT INTO @OF(OrderID) SELECT 1 UNION SELECT 2 " &
            "BEGIN TRANSACTION DECLARE cur CURSOR FOR SELECT OrderID FROM @OF ORDER BY OrderID FOR READ ONLY " &
            "OPEN cur FETCH cur INTO @N WHILE @@FETCH_STATUS = 0 BEGIN INSERT INTO TestCur (ID) VALUES (@N) FETCH NEXT FROM cur INTO @N END " &
            "CLOSE cur DEALLOCATE cur ROLLBACK TRANSACTION SELECT COUNT(*) FROM TestCur", -1)))
        Assert.Equal(3, CInt(DI.ExecSQL(
            "DECLARE @N int, @S int SET @S = 0 DECLARE c2 CURSOR FOR SELECT 1 UNION SELECT 2 OPEN c2 FETCH c2 INTO @N " &
            "WHILE @@FETCH_STATUS = 0 BEGIN BEGIN TRANSACTION INSERT INTO TestCur (ID) VALUES (@N) COMMIT TRANSACTION SET @S = @S + @N FETCH c2 INTO @N END " &
            "CLOSE c2 DEALLOCATE c2 SELECT SUM(ID) FROM TestCur", -1)))
    End Sub

    <Fact>
    Sub ProceduresWithOutputParameters()
        DI.ExecSQL("IF object_id('TestAdd') IS NOT NULL DROP PROCEDURE TestAdd", Nothing)
        DI.ExecSQL("CREATE PROCEDURE TestAdd @A int, @B int = 10, @Sum int OUTPUT AS BEGIN SET @Sum = @A + @B RETURN 7 END", Nothing)
        Assert.Equal("12/7", CStr(DI.ExecSQL("DECLARE @S int, @R int EXEC @R = TestAdd 2, @Sum = @S OUTPUT SELECT CONVERT(NVARCHAR(5), @S) + '/' + CONVERT(NVARCHAR(5), @R)", "")))
        Using con As New SqlConnection(SQL_ConnectionString), cmd As New SqlCommand("TestAdd", con)
            con.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@A", 5)
            cmd.Parameters.AddWithValue("@B", 6)
            cmd.Parameters.Add("@Sum", SqlDbType.Int).Direction = ParameterDirection.Output
            cmd.Parameters.Add("@RETURN_VALUE", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
            cmd.ExecuteNonQuery()
            Assert.Equal(11, cmd.Parameters("@Sum").Value)
            Assert.Equal(7, cmd.Parameters("@RETURN_VALUE").Value)
        End Using
    End Sub

    <Fact>
    Sub TopInUnionBranchesAndOrder()
        DI.ExecSQL("IF object_id('TestTop') IS NOT NULL DROP TABLE TestTop CREATE TABLE TestTop (ID int, Name nvarchar(10)) " &
                   "INSERT INTO TestTop VALUES (1, 'a') INSERT INTO TestTop VALUES (2, 'b') INSERT INTO TestTop VALUES (3, 'c')", Nothing)
        Dim Names As New List(Of String)
        Using con As New SqlConnection(SQL_ConnectionString), cmd As New SqlCommand(
            "SELECT TOP 1 Name FROM TestTop WHERE ID > 2 UNION SELECT TOP 1 Name FROM TestTop WHERE ID < 2 ORDER BY Name DESC", con)
            con.Open()
            Using r = cmd.ExecuteReader()
                While r.Read() : Names.Add(r.GetString(0)) : End While
            End Using
        End Using
        Assert.Equal({"c", "a"}, Names.ToArray)
        Assert.Equal(2, CInt(DI.ExecSQL("SELECT COUNT(*) FROM (SELECT TOP 2 ID FROM TestTop ORDER BY ID DESC) T WHERE ID > 1", -1)))
    End Sub

    <Fact>
    Sub DatesAndConversions()
        Assert.Equal(#1/15/2024 10:30:00 AM#, DI.ExecSQL("SELECT DATEADD(mm, 1, CONVERT(DATETIME, '20231215 10:30:00'))", Nothing))
        Assert.Equal(1, CInt(DI.ExecSQL("SELECT DATEDIFF(d, '20240101 23:00:00', '20240102 01:00:00')", -1)))
        Assert.Equal("2024-01-02 03:04:05", DI.ExecSQL("SELECT CONVERT(NVARCHAR(19), CONVERT(DATETIME, '2024-01-02 03:04:05'), 120)", ""))
        Assert.Equal(1, CInt(DI.ExecSQL("SELECT ISDATE(REPLACE('2024-01-02 03:04:05', '-', ''))", -1)))
        Assert.Equal(0, CInt(DI.ExecSQL("SELECT ISDATE('not a date')", -1)))
    End Sub

    ' A wrong password is refused as SQL Server does (18456), and the error is recorded.
    <Fact>
    Sub WrongPasswordFailsLogin()
        Dim Bad As New DataImport.DatabaseImporter
        Bad.localConnectionString = ChangeParamString(SQL_ConnectionString, "Password", "wrong")
        Assert.Equal(0, CInt(Bad.GetNotLoadedOrderID()))
        Assert.Contains("18456", Bad.ErrorText)
    End Sub
End Class
