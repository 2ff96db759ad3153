' Stand-in for ComponentOne's C1.C1Zip: the members ModuleZip calls, handing on to System.IO.Compression.
Imports System.IO.Compression

Namespace C1.C1Zip

    Public Enum CompressionLevelEnum
        NoCompression = 0
        BestSpeed = 1
        DefaultCompression = 6
        BestCompression = 9
    End Enum

    Public Class C1ZipFile
        ''' <summary>
        ''' UseUtf8Encoding is never read in this stub, so setting it does not change how entry
        ''' names are written, unlike C1Zip, where it chooses UTF-8 for entry names.
        ''' </summary>
        Public Property UseUtf8Encoding As Boolean
        Public Property CompressionLevel As CompressionLevelEnum = CompressionLevelEnum.DefaultCompression
        Friend FileName As String
        Public ReadOnly Property Entries As New C1ZipEntryCollection(Me)

        Public Shared Function IsZipFile(fileName As String) As Boolean
            Try
                Using z = ZipFile.OpenRead(fileName)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Sub Create(fileName As String)
            Using z = ZipFile.Open(fileName, ZipArchiveMode.Create)
            End Using
            Me.FileName = fileName
        End Sub

        Public Sub Open(fileName As String)
            Using z = ZipFile.OpenRead(fileName)
            End Using
            Me.FileName = fileName
        End Sub

        Public Sub Close()
            FileName = Nothing
        End Sub

        Friend Function Level() As System.IO.Compression.CompressionLevel
            Select Case CompressionLevel
                Case CompressionLevelEnum.NoCompression : Return System.IO.Compression.CompressionLevel.NoCompression
                Case CompressionLevelEnum.BestSpeed : Return System.IO.Compression.CompressionLevel.Fastest
            End Select
            ' BestCompression falls through to Optimal, the same as DefaultCompression, so this
            ' stub has no stronger level than the default, unlike C1Zip, where level 9 compresses
            ' harder than level 6.
            Return System.IO.Compression.CompressionLevel.Optimal
        End Function
    End Class

    Public Class C1ZipEntryCollection
        Implements IEnumerable(Of C1ZipEntry)
        Private ReadOnly owner As C1ZipFile

        Friend Sub New(owner As C1ZipFile)
            Me.owner = owner
        End Sub

        Public Sub Add(fileName As String)
            Using z = ZipFile.Open(owner.FileName, ZipArchiveMode.Update)
                z.CreateEntryFromFile(fileName, Path.GetFileName(fileName.Replace("\", "/")), owner.Level())
            End Using
        End Sub

        ' Destination is the path of the file to write.
        Public Sub Extract(entryName As String, destination As String)
            Using z = ZipFile.OpenRead(owner.FileName)
                Dim e = z.GetEntry(entryName)
                If e Is Nothing Then Throw New ArgumentException("Entry not found: " & entryName)
                e.ExtractToFile(destination, True)
            End Using
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of C1ZipEntry) Implements IEnumerable(Of C1ZipEntry).GetEnumerator
            Dim list As New List(Of C1ZipEntry)
            Using z = ZipFile.OpenRead(owner.FileName)
                For Each e In z.Entries
                    list.Add(New C1ZipEntry(owner.FileName, e))
                Next
            End Using
            Return list.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class C1ZipEntry
        Private ReadOnly zipName As String
        Public ReadOnly Property FileName As String
        Public ReadOnly Property SizeUncompressed As Long

        Friend Sub New(zipName As String, e As ZipArchiveEntry)
            Me.zipName = zipName
            FileName = e.FullName
            SizeUncompressed = e.Length
        End Sub

        ' Reads the entry through, computing its CRC-32, and compares it with the CRC stored for the entry.
        Public Function CheckCRC32() As Boolean
            Try
                Using z = SharpCompress.Archives.Zip.ZipArchive.Open(zipName), crc As New SharpCompress.Crypto.Crc32Stream(Stream.Null)
                    Dim e = z.Entries.First(Function(x) x.Key = FileName)
                    Using s = e.OpenEntryStream()
                        s.CopyTo(crc)
                    End Using
                    Return crc.Crc = e.Crc
                End Using
            Catch
                Return False
            End Try
        End Function
    End Class

    ' Compresses what is written; Close completes the compressed data.
    Public Class C1ZStreamWriter
        Inherits Stream
        Private ReadOnly baseStream As Stream
        Private deflate As DeflateStream

        Public Sub New(baseStream As Stream)
            Me.baseStream = baseStream
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            If deflate Is Nothing Then deflate = New DeflateStream(baseStream, CompressionMode.Compress, True)
            deflate.Write(buffer, offset, count)
        End Sub

        Public Overrides Sub Flush()
            If deflate IsNot Nothing Then deflate.Flush()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso deflate IsNot Nothing Then deflate.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean = False
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = True
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Throw New NotSupportedException()
        End Function
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class

    Public Class C1ZStreamReader
        Inherits DeflateStream
        Public Sub New(baseStream As Stream)
            MyBase.New(baseStream, CompressionMode.Decompress, True)
        End Sub
    End Class

End Namespace
