Public Class ArchiveFoldersTests
    ' At the centre: the scans and forms of archived orders move into Archive\<n \ 1000>, all of them also on the first
    ' run (no CountMoveFilesToArchive yet); the automatic pass moves those numbered below the oldest order of the last
    ' KeepMonthOldFiles months (0 here), and files left in an Archive folder go into their sub-folder.
    <Fact>
    Sub OldFilesMoveIntoArchiveSubFolders()
        Branches(1, 2)
        Dim DI = Importer()
        SetParamINI("DeleteRedTableDay", "0")
        DelParamINI("CountMoveFilesToArchive")
        Dim Id = OldOrdersTests.NewID()
        Local($"INSERT INTO TblBlanksArc (ID, BaseID) VALUES ({Id}, 1), ({Id + 3}, 1)")
        OldOrdersTests.LocalOrder(Id + 1, Now)
        For Each Folder In {ScanImageFolder & "/", OrdersFolder & "/OrderForms/"}
            Dim Ext = If(Folder.EndsWith("Forms/"), ".html", ".jpg")
            Directory.CreateDirectory(Folder & "Archive")
            For Each f In {Id & Ext, Id + 1 & Ext, Id + 3 & Ext, "0" & Ext, "Archive/" & Id + 2 & Ext}
                File.WriteAllText(Folder & f, f)
            Next
        Next
        DI.MoveOldScanToArchive()
        DI.MoveOldFormToArchive()
        DI.AutoMoveOldFilesToArchive()
        DI.AutoMoveOldFilesFromArchiveToSubFolder()
        For Each Folder In {ScanImageFolder & "/", OrdersFolder & "/OrderForms/"}
            Dim Ext = If(Folder.EndsWith("Forms/"), ".html", ".jpg")
            Assert.True(File.Exists(Folder & "Archive/" & Id \ 1000 & "/" & Id & Ext))
            Assert.True(File.Exists(Folder & "Archive/" & (Id + 3) \ 1000 & "/" & Id + 3 & Ext))
            Assert.True(File.Exists(Folder & Id + 1 & Ext))
            Assert.True(File.Exists(Folder & "Archive/0/0" & Ext))
            Assert.True(File.Exists(Folder & "Archive/" & (Id + 2) \ 1000 & "/" & Id + 2 & Ext))
        Next
        DI.Dispose()
    End Sub
End Class
