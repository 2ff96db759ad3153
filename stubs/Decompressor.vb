' Stand-in for the RAR library DatabaseImporter uses (Decompressor, RAREntry, OnUnpack, UnPackAll), handing on to SharpCompress.
Imports SharpCompress.Archives
Imports SharpCompress.Archives.Rar
Imports SharpCompress.Common

Public Class Decompressor
    Public Class RAREntry
        Public Property FileName As String
    End Class

    Public Event OnUnpack(entry As RAREntry)
    Private ReadOnly archivePath As String

    Public Sub New(archivePath As String)
        Me.archivePath = archivePath
    End Sub

    Public Sub UnPackAll(folder As String)
        Using archive = RarArchive.Open(archivePath)
            For Each e In archive.Entries
                If e.IsDirectory Then Continue For
                e.WriteToDirectory(folder, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
                RaiseEvent OnUnpack(New RAREntry With {.FileName = e.Key})
            Next
        End Using
    End Sub
End Class
