Imports System.IO.Compression

Public Class OrderImportTests
    ' The file store of the web stand-in, where the site keeps each order's files under FTP_Dir/<md5(id)>.
    Friend Shared ReadOnly Store As String = Path.GetFullPath(AppDir() & "../../../../../.servers/files/")

    Shared Function NewOrderID() As Integer
        Return Math.Max(CInt(Web("SELECT IFNULL(MAX(ID), 0) FROM TblBlanks")), CInt(Local("SELECT ISNULL(MAX(ID), 0) FROM TblBlanks"))) + 1
    End Function

    ' An order as the site makes it: the web row, its files and its form in the file store.
    Shared Sub WebOrder(Id As Integer, Branch As Integer, Files As String(), Optional Cancelled As Integer = 0)
        Dim FileInfo = "[" & String.Join(",", Files.Select(Function(f) "{""FileName"":""" & f & """}")) & "]"
        Web($"INSERT INTO TblBlanks (ID, BranchId, Client, Project, Email, FileInfo, Status, Sent, IsCancelled) VALUES ({Id}, {Branch}, 'Client {Id}', 'Project {Id}', 'c{Id}@copier.example', '{FileInfo}', 1, NOW(), {Cancelled})")
        Dim Folder = Store & FTP_Dir & "/" & GetHashMD5(CStr(Id)) & "/"
        Directory.CreateDirectory(Folder)
        For Each f In Files
            Select Case Path.GetExtension(f)
                Case ".zip"
                    Using z = ZipFile.Open(Folder & f, ZipArchiveMode.Create)
                        Using w As New StreamWriter(z.CreateEntry("sheets/sheet1.txt").Open()) : w.Write("sheet") : End Using
                    End Using
                Case ".rar" : File.Copy(AppDir() & "data/photos.rar", Folder & f, True)
                Case Else : File.WriteAllText(Folder & f, "file " & f)
            End Select
        Next
        File.WriteAllText(Folder & Id & ".html", "<html>order " & Id & "</html>")
    End Sub

    ' New web orders of this branch come into TblBlanks with their files, unpacked, and their forms.
    <Fact>
    Sub StartImportLoadsNewOrdersWithFiles()
        Branches(2, 1)
        Dim DI = Importer()
        Dim Id = NewOrderID()
        WebOrder(Id, Branch, {"plan.txt", "drawings.zip", "photos.rar"})
        WebOrder(Id + 1, Branch + 1, {"other.txt"})
        DI.StartImport()
        Assert.Equal("Client " & Id, CStr(Local("SELECT Client FROM TblBlanks WHERE ID = " & Id)))
        Assert.Equal(2, CInt(Local("SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & Id)))
        Assert.Equal(0, CInt(Local("SELECT COUNT(*) FROM TblBlanks WHERE ID = " & Id + 1)))
        Dim Files = OrdersFolder & "/Files/" & Id & "/"
        Assert.Equal("file plan.txt", File.ReadAllText(Files & "plan.txt"))
        Assert.Equal("sheet", File.ReadAllText(Files & "drawings/sheets/sheet1.txt"))
        Assert.Equal("second photo" & vbLf, File.ReadAllText(Files & "photos/photo2.txt"))
        Assert.Equal("<html>order " & Id & "</html>", File.ReadAllText(OrdersFolder & "/OrderForms/" & Id & ".html"))
        Assert.Equal(2, CInt(Web("SELECT SynchronizationStatus FROM TblBlanks WHERE ID = " & Id)))
        ' a download that must not overwrite keeps the local copy
        File.WriteAllText(Files & "plan.txt", "edited")
        DI.DownloadFTP(Id, False, False)
        Assert.Equal("edited", File.ReadAllText(Files & "plan.txt"))
        DI.Dispose()
    End Sub
End Class
