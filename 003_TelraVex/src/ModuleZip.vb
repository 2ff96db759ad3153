' Wraps the C1Zip library to build a one-file archive, extract one entry or all entries, check
' entry CRCs, list entry names, and deflate or inflate strings in memory. Each archive routine
' trims its arguments, checks them in a fixed order, reports each problem through PCH, and returns
' an integer code where 0 means success. ExtractAllFromZip, TestZip and GetFileNameFromZip first
' confirm the file is a zip, then open it and walk its entries. Each call uses its own C1ZipFile
' with UTF-8 entry names, so the functions share no state and can be called in any order.
Option Strict Off
Imports System.IO
Imports C1.C1Zip


Module ModuleZip

    ' "d:\1\111.zip" "d:\1\333.txt"
    Function CreateToZip(ByVal ZipFileName As String, ByVal AddFileName As String) As Integer ' 1 - ошибка имени архива.
        '                                              2 - ошибка имени добавляемого файла.
        '                                              3 - ошибка файла добавляемого файла.
        '                                              10, 20 - ошибки операций
        ZipFileName = Trim(ZipFileName)
        AddFileName = Trim(AddFileName)
        If ZipFileName = "" Then
            PCH("Zip File name is not found!", True, False, "")
            Return 1
        End If
        If AddFileName = "" Then
            PCH("Add File name is not found!", True, False, "")
            Return 2
        End If
        ' Dir returns an empty string when no file matches, so a missing source file stops here
        ' with code 3 before any archive is touched.
        If Dir(AddFileName) = "" Then
            PCH("Add File " & AddFileName & " is not found!", True, False, "")
            Return 3
        End If
        ' An existing archive is deleted so that Create starts a new one. If deletion raises an
        ' IOException, only a console message is written and execution continues, so a locked
        ' archive usually surfaces as code 10 from Create.
        If Dir(ZipFileName) <> "" Then
            Try
                Kill(ZipFileName)
            Catch ioEx As IOException
                Console.WriteLine("{0}: The write operation could not be performed " +
                                  "because the specified part of the file is locked.",
                                  ioEx.GetType().Name)
            End Try
        End If

        Dim ZipFile As C1ZipFile = New C1ZipFile()
        ' UTF-8 entry names keep non-ASCII file names readable by the other functions here, which
        ' also open archives with UTF-8.
        ZipFile.UseUtf8Encoding = True
        ZipFile.CompressionLevel = C1.C1Zip.CompressionLevelEnum.BestCompression
        Try
            ZipFile.Create(ZipFileName)
        Catch ex As Exception
            PCH("Error Create Zip!" & vbCrLf & ex.Message, True, False, "")
            Return 10
        End Try
        Try
            ZipFile.Entries.Add(AddFileName)
        Catch ex As Exception
            PCH("Error Add File!" & vbCrLf & ex.Message, True, False, "")
            Return 20
        End Try

        Return 0
    End Function

    Function ExtractFromZip(ByVal ZipFileName As String, ByVal ExtFileName As String, ByVal ExtPath As String, Optional dstFileName As String = "") As Integer ' 1 - ошибка имени архива.
        '                                              2 - ошибка имени извлекаемого файла.
        '                                              3 - ошибка пути назначения извлекаемого файла.
        '                                              4 - ошибка пути архива.
        '                                              20 - ошибки операций
        ZipFileName = Trim(ZipFileName)
        ExtFileName = Trim(ExtFileName)
        ExtPath = Trim(ExtPath)
        ' With no destination name the entry keeps its own name. For example, ("a.zip", "x.txt",
        ' "d:\out") extracts to "d:\out\x.txt".
        dstFileName = IIf(dstFileName = "", ExtFileName, dstFileName)
        If ZipFileName = "" Then
            PCH("Zip File name is not found!", True, False, "")
            Return 1
        End If
        If ExtFileName = "" Then
            PCH("Extract File name is not found!", True, False, "")
            Return 2
        End If
        If ExtPath = "" Then
            PCH("Extract Path name is not found!", True, False, "")
            Return 3
        End If
        ' A trailing backslash is added so that plain concatenation with the file name forms a
        ' valid path.
        If Right(ExtPath, 1) <> "\" Then
            ExtPath = ExtPath & "\"
        End If
        If Dir(ZipFileName) = "" Then
            PCH("Zip File " & ZipFileName & " is not found!", True, False, "")
            Return 4
        End If

        Try
            Dim zipFile As New C1ZipFile() With {.UseUtf8Encoding = True}
            zipFile.Open(ZipFileName)
            ' The entry name must match the name stored in the archive; a missing entry throws and
            ' returns code 20.
            zipFile.Entries.Extract(ExtFileName, ExtPath & dstFileName)
        Catch ex As Exception
            PCH("Error Extract Zip!" & vbCrLf & ex.Message, True, False, "")
            Return 20
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Return codes: 1 empty archive name, 3 empty path, 4 archive not found, 6 more than five
    ''' damaged entries, 11 not a zip, 20 exception, 0 done.
    ''' </summary>
    Public Function ExtractAllFromZip(ZipFileName As String, ExtPath As String) As Integer
        ZipFileName = Trim(ZipFileName)
        ExtPath = ExtPath.Trim
        If ZipFileName = "" Then
            PCH("Zip File name is not found!", True, False, "")
            Return 1
        End If
        If ExtPath = "" Then
            PCH("Extract Path name is not found!", True, False, "")
            Return 3
        End If
        If Right(ExtPath, 1) <> "\" Then
            ExtPath = ExtPath & "\"
        End If
        If Dir(ZipFileName) = "" Then
            PCH("Zip File " & ZipFileName & " is not found!", True, False, "")
            Return 4
        End If

        Try
            If Not C1.C1Zip.C1ZipFile.IsZipFile(ZipFileName) Then
                PCH("Error!" & vbCrLf & "Test zip file: " & ZipFileName, True, False, "")
                Return 11
            End If
            Dim zipFile As New C1ZipFile() With {.UseUtf8Encoding = True}
            zipFile.Open(ZipFileName)
            ' Counts entries that fail the CRC check. Up to five bad entries are reported and
            ' still extracted; the sixth ends the call with return value 6.
            Dim cnt As Integer = 0
            For Each ze As C1.C1Zip.C1ZipEntry In zipFile.Entries
                If Not ze.CheckCRC32 Then
                    PCH("TestZip! Entry " & ze.FileName & " has errors.", True, False, "")
                    cnt += 1
                    If cnt > 5 Then
                        zipFile.Close()
                        Return cnt
                    End If
                End If
                ' Entries with zero uncompressed size, such as folder entries or empty files, are
                ' not written. Folders are created only as parents of non-empty files.
                If ze.SizeUncompressed > 0 Then
                    ' Zip entries use forward slashes. They are converted so that folder splitting
                    ' and path checks work with Windows separators.
                    Dim fn = Replace(ze.FileName, "/", "\")
                    ' Rejects entries that resolve outside the target. For example, with ExtPath
                    ' "d:\out\", the entry "../x.txt" becomes "d:\x.txt", which does not start
                    ' with "d:\out\", so it is skipped.
                    If Not IsInsideFolder(ExtPath, ExtPath & fn) Then
                        PCH("Entry " & ze.FileName & " is outside the extract path.", True, False, "")
                        Continue For
                    End If
                    Dim ep As String
                    If InStr(fn, "\") > 0 Then
                        ' Keeps everything up to and including the last backslash. For
                        ' "sub\a\f.txt" this gives "sub\a\", and the missing folders are created
                        ' before extraction.
                        ep = Left(fn, InStrRev(fn, "\"))
                        ep = ExtPath & ep
                        If Not Directory.Exists(ep) Then
                            Directory.CreateDirectory(ep)
                        End If
                    Else
                        ep = ExtPath
                    End If
                    zipFile.Entries.Extract(ze.FileName, ExtPath & fn)
                End If
            Next
            zipFile.Close()
        Catch ex As Exception
            PCH("Error Extract Zip!" & vbCrLf & ex.Message, True, False, "")
            Return 20
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Both paths are normalised with GetFullPath, so ".." segments are resolved before the prefix
    ''' test.
    ''' </summary>
    Private Function IsInsideFolder(ByVal basePath As String, ByVal targetPath As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(basePath)
        ' The appended separator stops a sibling such as "d:\out2\f" from matching the base
        ' "d:\out". The comparison ignores case, as Windows paths do.
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= Path.DirectorySeparatorChar
        End If
        Dim targetFull As String = Path.GetFullPath(targetPath)
        Return targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns 1 for an empty name, 11 if the file is not a zip, and 20 on an exception. Otherwise
    ''' it returns the number of entries that failed the CRC check, from 0 to 5, or 6 once a sixth
    ''' failure is found.
    ''' </summary>
    Public Function TestZip(ZipFileName As String) As Integer
        Dim CntErr As Integer = 0
        ZipFileName = Trim(ZipFileName)
        If ZipFileName = "" Then
            PCH("Zip File is not found!", True, False, "")
            Return 1
        End If

        Try
            If Not C1.C1Zip.C1ZipFile.IsZipFile(ZipFileName) Then
                PCH("Error!" & vbCrLf & "Test zip file: " & ZipFileName, True, False, "")
                Return 11
            End If
            Dim zipFile As New C1ZipFile() With {.UseUtf8Encoding = True}
            zipFile.Open(ZipFileName)
            For Each ze As C1.C1Zip.C1ZipEntry In zipFile.Entries
                If Not ze.CheckCRC32 Then
                    PCH("TestZip! Entry " & ze.FileName & " has errors.", True, False, "")
                    CntErr += 1
                    If CntErr > 5 Then
                        Return CntErr
                    End If
                End If
            Next
            zipFile.Close()
        Catch ex As Exception
            PCH("Error Test Zip!" & vbCrLf & ex.Message, True, False, "")
            Return 20
        End Try

        Return CntErr
    End Function

    ''' <summary>
    ''' ExpandString reverses this: the StreamWriter encodes the text as UTF-8, and C1ZStreamWriter
    ''' compresses those bytes into the memory stream.
    ''' </summary>
    Function CompressString(ByVal str As String) As Byte()
        Dim CompressedStream = New MemoryStream()
        Dim Compressor = New C1.C1Zip.C1ZStreamWriter(CompressedStream)
        Dim ZWriter = New StreamWriter(Compressor)
        ZWriter.Write(str)
        ' Flush pushes the writer's buffered text into the compressor, and Close finishes the
        ' compressed data before the bytes are copied out.
        ZWriter.Flush()
        ZWriter.Close()
        Return CompressedStream.ToArray()
    End Function
    ''' <summary>
    ''' Expects bytes produced by CompressString. The StreamReader decodes the inflated bytes back
    ''' to text by reading to the end.
    ''' </summary>
    Function ExpandString(ByVal buffer() As Byte) As String
        Dim SourceStream = New MemoryStream(buffer)
        Dim DeCompressor = New C1.C1Zip.C1ZStreamReader(SourceStream)
        Dim ZReader = New StreamReader(DeCompressor)
        Dim ExpandedString = ZReader.ReadToEnd()
        Return ExpandedString
    End Function
    Function GetFileNameFromZip(ZipFileName As String) As String()
        Text.Encoding.GetEncoding(1255)
        Text.Encoding.GetEncoding(862)
        ' The result starts as a one-element array holding an empty string, so an empty name, a
        ' non-zip file or an archive without entries all return {""}.
        Dim Ret(0) As String
        Ret(0) = ""
        GetFileNameFromZip = Ret
        Dim i = 0

        ZipFileName = Trim(ZipFileName)
        If ZipFileName = "" Then
            PCH("ZipFileName is empty!", True, False, "")
            Return Ret
        End If

        Try
            If Not C1.C1Zip.C1ZipFile.IsZipFile(ZipFileName) Then
                PCH("Error!" & vbCrLf & "Test zip file: " & ZipFileName, True, False, "")
                Return Ret
            End If
            Dim zipFile As New C1ZipFile() With {.UseUtf8Encoding = True}
            zipFile.Open(ZipFileName)
            For Each ze As C1.C1Zip.C1ZipEntry In zipFile.Entries
                If Not ze.CheckCRC32 Then
                    PCH("TestZip. Entry " & ze.FileName & " has errors.", True, False, "")
                    ' Exit Function returns whatever was assigned to the function name at the
                    ' start, not the names collected so far.
                    Exit Function
                End If
                ' The array grows by one slot for each entry, so its length equals the number of
                ' entries read.
                ReDim Preserve Ret(i)
                Ret(i) = ze.FileName
                i += 1
            Next
            zipFile.Close()
        Catch ex As Exception
            PCH("Error Test Zip!" & vbCrLf & ex.Message, True, False, "")
            Exit Function
        End Try
        Return Ret
    End Function
End Module
