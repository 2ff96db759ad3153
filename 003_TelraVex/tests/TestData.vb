Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

' Data the tests put into the web database and CopyMaster, through the program's own connection strings.
Module TestData
    Function Web(Sql As String) As Object
        Using con As New MySqlConnection(MySQL_ConnectionString), cmd As New MySqlCommand(Sql, con)
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Function Local(Sql As String) As Object
        Using con As New SqlConnection(SQL_ConnectionString), cmd As New SqlCommand(Sql, con)
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' The vendor stand-in's store (database dpvendor), through the web login.
    Function Vendor(Sql As String) As Object
        Using con As New MySqlConnection(ChangeParamString(MySQL_ConnectionString, "Initial Catalog", "dpvendor")), cmd As New MySqlCommand(Sql, con)
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' The web's branches: which one is the centre.
    Sub Branches(Centre As Integer, ParamArray Others As Integer())
        procSetup()
        Web("DELETE FROM TblBranches; INSERT INTO TblBranches (ID, Name, IsCentral) VALUES (" & Centre & ", 'Centre', 1)" & String.Concat(Others.Select(Function(b) ", (" & b & ", 'Branch " & b & "', 0)")))
    End Sub

    ' The program's settings from the sample INI, and a DatabaseImporter as the start creates it.
    Function Importer(Optional Init As Boolean = True) As DataImport.DatabaseImporter
        procSetup()
        StartCount += 1
        NotifyMessage = ""
        Dim DI As New DataImport.DatabaseImporter
        DI.localConnectionString = SQL_ConnectionString
        DI.remoteConnectionString = MySQL_ConnectionString
        If Init Then Assert.True(DI.Initialize(), DI.ErrorText)
        Return DI
    End Function

    ' Puts back the INI keys a test saved (Nothing: the key was missing), and reads the settings again.
    Sub PutBack(Saved As Dictionary(Of String, String))
        For Each k In Saved
            If k.Value Is Nothing Then DelParamINI(k.Key) Else SetParamINI(k.Key, k.Value)
        Next
        procSetup()
    End Sub

    ' Runs Work, closing at once each popup it shows through the WScript.Shell stand-in; returns their texts.
    Function Popups(Work As Action) As List(Of String)
        Dim Texts As New List(Of String)
        Using T As New Timer With {.Interval = 100}
            AddHandler T.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(w) w.Text = "Windows Script Host").ToList()
                                       Texts.Add(f.Controls.OfType(Of Label)().First().Text) : f.Close()
                                   Next
                               End Sub
            T.Start()
            Work()
        End Using
        Return Texts
    End Function
End Module
