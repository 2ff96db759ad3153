' Moves old files whose names start with a number from the scan folder and from OrderForms into an
' Archive tree grouped by thousands of that number. Depending on BatchMode, files are moved at
' once or written as del/move lines into a timestamped .bat file in TempDir, which is then passed
' to StartProgramm. Both methods follow one flow: read limits from INI settings, open the local
' SQL Server connection, walk the sorted file list, decide per file whether it is old, then move
' it. They also rewrite the shared fields ScanImageFolder, OrdersFolder and KeepMonthOldFiles.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Namespace DataImport
Partial Public Class DatabaseImporter


    ''' <summary>
    ''' Archives every file in ScanImageFolder, of any extension, whose name up to the first dot is
    ''' an integer of at most nine characters. CountFiles = 0 means the limit comes from the
    ''' CountMoveFilesToArchive INI setting; any other value is used as the limit directly.
    ''' </summary>
    Public Sub MoveOldScanToArchive(Optional ByVal BatchMode As Boolean = False, Optional ByVal CountFiles As Integer = 0)

        ' Created outside the Try so the Finally block can always close and dispose them, even
        ' after the early Exit Sub, when the connection was never opened.
        Dim _SQLConnect  As New SqlConnection
        Dim _SQLcmd As New SqlClient.SqlCommand

        Try
            ' The trimmed value is written back to the shared field, so later readers of
            ' ScanImageFolder also see it trimmed.
            ScanImageFolder = ScanImageFolder.Trim

            Dim i As Integer
            Dim sFolder As String
            Dim sArchFolder As String
            Dim mdate As Integer
            Dim Files() As String
            Dim sFileName As String, sFileNumber As String
            Dim iFileNumber As Integer
            Dim NumberDir As Integer
            Dim CountProcessedFiles As Integer
            Dim CountFilesLimit As Integer
            Dim ArchiveFolder As String
            Dim objCount As Object
            Dim DateForDeleteFiles As Date
            Dim strCmd As String
            ' The name carries the time to the minute, so two runs in the same minute produce the
            ' same batch file name.
            Dim BatchFileName As String = TempDir & "MoveOld_" & Format(Now, "yyyyMMddHHmm") & ".bat"
            Dim IsAppendBatch As Boolean = False
            Dim BatchText As String = ""
            Dim quotes As String = Chr(34)


            If ScanImageFolder.Length = 0 OrElse Not IO.Directory.Exists(ScanImageFolder) Then
                PCH("ScanImageFolder: " & IIf(ScanImageFolder.Length = 0, "EMPTY", ScanImageFolder) & " not found!", True, False, "")
                Exit Sub
            End If

            ' Dropping a trailing backslash keeps the separator single, e.g. "D:\Scan\" becomes
            ' "D:\Scan" and the archive root becomes "D:\Scan\Archive".
            If Right(ScanImageFolder, 1) <> "\" Then
                sFolder = ScanImageFolder
            Else
                sFolder = Left(ScanImageFolder, ScanImageFolder.Length - 1)
            End If

            sArchFolder = sFolder & "\Archive"

            PCH("Start MoveOldScanToArchive!", True, False, "")

            If Not IO.Directory.Exists(sArchFolder) Then IO.Directory.CreateDirectory(sArchFolder)

            ' GetFiles reads only the top level, so files already inside Archive and its number
            ' subfolders are not picked up again.
            Files = IO.Directory.GetFiles(sFolder, "*.*")

            CountProcessedFiles = 0

            PCH("Folder:" & sFolder & "  Count files:" & Files.Length, True, False, "")

            If Files.Length > 1 Then
                ' The sort is by string, not by number, so "10.tif" comes before "9.tif"; the time
                ' limit therefore cuts the run at a point in name order.
                Array.Sort(Files)
                PCH("First:" & Files(0) & "  Last:" & Files(Files.Length - 1), True, False, "")
            End If

            If CountFiles = 0 Then
                ' A setting that is not numeric falls back to 1000 files.
                objCount = GetParamINI("CountMoveFilesToArchive", "1000")
                If IsNumeric(objCount) Then
                    CountFilesLimit = CInt(objCount)
                Else
                    CountFilesLimit = 1000
                End If

            Else
                CountFilesLimit = CountFiles
            End If

            objCount = GetParamINI("KeepMonthOldFiles", "6")
            ' Any value outside 0 to 17 months becomes 6, e.g. 24 gives 6 and 0 gives a cutoff of
            ' now.
            objCount = IIf(IsNumeric(objCount), CInt(objCount), 6)
            KeepMonthOldFiles = IIf(objCount >= 0 And objCount < 18, objCount, 6)
            ' Files last written before this moment count as old when the machine is not the
            ' center.
            DateForDeleteFiles = DateAdd(DateInterval.Month, -1 * KeepMonthOldFiles, Now)

            _SQLConnect.ConnectionString = _localConnectionString
            _SQLConnect.Open()

            For i = 0 To Files.Length - 1
                sFileName = My.Computer.FileSystem.GetName(Files(i))
                ' For "123456.tif", InStr gives 7 and Left keeps "123456." with the dot; the next
                ' line strips it, leaving "123456".
                If InStr(sFileName, ".") > 0 Then
                    sFileNumber = Left(sFileName, InStr(sFileName, "."))
                Else
                    sFileNumber = sFileName
                End If
                ' The Len > 1 check leaves a lone "." alone; TryParse then rejects it, and the
                ' file is skipped.
                If Right(sFileNumber, 1) = "." And Len(sFileNumber) > 1 Then sFileNumber = Left(sFileNumber, Len(sFileNumber) - 1)

                ' The limit of nine characters keeps every accepted number below Integer.MaxValue,
                ' so the parse cannot overflow on long names.
                If Len(sFileNumber) < 10 AndAlso Integer.TryParse(sFileNumber, iFileNumber) Then

                    ' Lets the Windows Forms message loop run during long folders so the UI does
                    ' not freeze.
                    System.Windows.Forms.Application.DoEvents()

                    If IsCenter Then

                        _SQLcmd.Connection = _SQLConnect
                        If Not IsMoveOldFilesCheckInOrders Then
                            ' The query returns 1 only when the number is an ID in TblBlanksArc.
                            _SQLcmd.CommandText = "IF EXISTS(SELECT ID FROM TblBlanksArc WHERE ID = " & iFileNumber & ") SELECT 1 ELSE SELECT 0"
                        Else
                            ' With the orders check, an order number dated before the
                            ' KeepMonthOldFiles cutoff also qualifies; the cutoff is sent as a
                            ' yyyyMMdd string.
                            _SQLcmd.CommandText = "IF EXISTS(SELECT ID FROM TblBlanksArc WHERE ID = " & iFileNumber & " UNION SELECT OrderNum FROM  Orders WHERE OrderNum = " & iFileNumber & " AND OrderDate < '" & Format(DateAdd(DateInterval.Month, -1 * KeepMonthOldFiles, Now), "yyyyMMdd") & "' ) SELECT 1 ELSE SELECT 0     "
                        End If
                        mdate = _SQLcmd.ExecuteScalar()
                    Else
                        mdate = IIf(GetFileLastWriteDate(Files(i)) < DateForDeleteFiles, 1, 0)
                    End If

                    If mdate = 1 Then

                        ' Integer division groups files by thousands: 123456 goes to Archive\123
                        ' and 999 goes to Archive\0.
                        NumberDir = iFileNumber \ 1000
                        ArchiveFolder = sArchFolder & "\" & NumberDir
                        If Not IO.Directory.Exists(ArchiveFolder) Then
                            IO.Directory.CreateDirectory(ArchiveFolder)
                        End If
                        ' Checked again after the create attempt so a folder that could not be
                        ' made is logged and the file left in place.
                        If IO.Directory.Exists(ArchiveFolder) Then
                            ArchiveFolder &= "\" & sFileName

                            If BatchMode Then

                                ' An existing copy in the archive is deleted first, because
                                ' File.Move and the shell move refuse to overwrite an existing
                                ' target.
                                If IO.File.Exists(ArchiveFolder) Then
                                    strCmd = "del " & quotes & GetFileDirectoryName(ArchiveFolder) & quotes & "\" & GetFileName(ArchiveFolder)
                                    BatchText &= (strCmd & vbNewLine)

                                    PCH("Batch Delete old file:" & ArchiveFolder, True, False, "")
                                End If

                                ' The target folder is built the same way as ArchiveFolder:
                                ' sArchFolder, then NumberDir, then the file name.
                                strCmd = "move " & quotes & GetFileDirectoryName(Files(i)) & quotes & "\" & GetFileName(Files(i)) & " " & quotes & sArchFolder & "\" & NumberDir & quotes & "\" & GetFileName(Files(i))
                                BatchText &= (strCmd & vbNewLine)

                                PCH("Batch Move " & Files(i) & " to " & ArchiveFolder, True, False, "")
                            Else

                                If IO.File.Exists(ArchiveFolder) Then
                                    IO.File.Delete(ArchiveFolder)
                                    PCH("Delete old file:" & ArchiveFolder, True, False, "")
                                End If

                                ' On the direct path, a failing move raises an exception; the
                                ' Catch blocks log it and the rest of the files in this run are
                                ' not handled.
                                IO.File.Move(Files(i), ArchiveFolder)

                                PCH("Move " & Files(i) & " to " & ArchiveFolder, True, False, "")
                            End If

                            CountProcessedFiles += 1

                            ' The limit only stops the loop between 07:00 and 17:59; at night,
                            ' processing continues past it. With a limit of 1000, a daytime run
                            ' stops after the 1001st file.
                            If CountProcessedFiles > CountFilesLimit Then
                                If Now.Hour < 18 And Now.Hour > 6 Then
                                    PCH("Time limit!", True, False, "")
                                    Exit For
                                End If
                            End If

                        Else
                            PCH("Directory " & ArchiveFolder & " not created!", True, False, "")
                        End If

                    End If


                End If
            Next i

            If BatchMode Then

                ' The batch file is written and started only when at least one file qualified, so
                ' an empty run leaves no .bat behind.
                If CountProcessedFiles > 0 Then

                    If BatchText.Length > 0 Then

                        ' IsAppendBatch stays False in this method, so the whole batch is written
                        ' in one call at the end.
                        Text_to_File(BatchFileName, BatchText, IsAppendBatch)
                        BatchText = ""
                    End If

                    StartProgramm(BatchFileName, False)
                End If

                PCH("Batch Moved FormFiles from " & sFolder & " to " & sArchFolder & " - " & CountProcessedFiles & " files!", True, False, "")
            Else
                PCH("Moved FormFiles from " & sFolder & " to " & sArchFolder & " - " & CountProcessedFiles & " files!", True, False, "")
            End If

            PCH("Moved ScanFiles from " & sFolder & " to " & sArchFolder & " - " & CountProcessedFiles & " files!", True, False, "")

        Catch ex As SqlException
            ' SQL errors and other errors are both only logged, and the Finally block still
            ' releases the connection.
            PCH(ex.Message, True, False, "")
        Catch ex As Exception
            PCH(ex.Message, True, False, "")
        Finally
            _SQLConnect.Close()
            _SQLConnect.Dispose()
            _SQLcmd.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Archives the *.html order forms in OrdersFolder\OrderForms using the same number, age and
    ''' archive-folder rules as MoveOldScanToArchive. This method additionally exits early when
    ''' TblBlanksArc has no rows, and it writes the batch text in chunks of 100 files.
    ''' </summary>
    Public Sub MoveOldFormToArchive(Optional ByVal BatchMode As Boolean = False, Optional ByVal CountFiles As Integer = 0)

        Dim _SQLConnect As New SqlConnection
        Dim _SQLcmd As New SqlClient.SqlCommand

        Try
            ' The trimmed value is written back to the shared OrdersFolder field.
            OrdersFolder = OrdersFolder.Trim

            Dim i As Integer
            Dim sFolder As String = OrdersFolder & "\OrderForms"
            Dim sArchFolder As String
            Dim mdate As Integer
            Dim Files() As String
            Dim sFileName As String, sFileNumber As String
            Dim iFileNumber As Integer
            Dim NumberDir As Integer
            Dim CountFilesLimit As Integer
            Dim CountProcessedFiles As Integer
            Dim ArchiveFolder As String
            Dim objCount As Object
            Dim DateForDeleteFiles As Date
            Dim strCmd As String
            Dim BatchFileName As String = TempDir & "MoveOld_" & Format(Now, "yyyyMMddHHmm") & ".bat"
            Dim IsAppendBatch As Boolean = False
            Dim BatchText As String = ""
            Dim quotes As String = Chr(34)

            ' The existence check is on the OrderForms subfolder, not on OrdersFolder itself.
            If OrdersFolder.Length = 0 OrElse Not IO.Directory.Exists(sFolder) Then
                PCH("FormFolder: " & IIf(OrdersFolder.Length = 0, "EMPTY", sFolder) & " not found!", True, False, "")
                Exit Sub
            End If

            sArchFolder = sFolder & "\Archive"

            PCH("Start MoveOldFormToArchive!", True, False, "")

            If Not IO.Directory.Exists(sArchFolder) Then IO.Directory.CreateDirectory(sArchFolder)

            Files = IO.Directory.GetFiles(sFolder, "*.html")

            PCH("Folder:" & sFolder & "  Count files:" & Files.Length, True, False, "")

            If Files.Length > 1 Then
                Array.Sort(Files)
                PCH("First:" & Files(0) & "  Last:" & Files(Files.Length - 1), True, False, "")
            End If

            CountProcessedFiles = 0

            If CountFiles = 0 Then
                ' The INI default is 0 here. A 0 stores 1000, for this run and later ones.
                objCount = GetParamINI("CountMoveFilesToArchive", "0")
                If IsNumeric(objCount) Then
                    CountFilesLimit = CInt(objCount)
                    ' Unlike the scan method, a numeric 0 is replaced and persisted, while a
                    ' non-numeric value only falls back for this run.
                    If CountFilesLimit = 0 Then
                        SetParamINI("CountMoveFilesToArchive", "1000")
                        CountFilesLimit = 1000
                    End If
                Else
                    CountFilesLimit = 1000
                End If

            Else
                CountFilesLimit = CountFiles
            End If

            _SQLConnect.ConnectionString = _localConnectionString
            _SQLConnect.Open()

            ' Without the orders check, every file lookup only asks TblBlanksArc, so when the
            ' table is empty on the center no file could qualify and the run stops.
            If Not IsMoveOldFilesCheckInOrders Then

                _SQLcmd.CommandText = "SELECT COUNT(ID) FROM TblBlanksArc"
                _SQLcmd.Connection = _SQLConnect

                mdate = _SQLcmd.ExecuteScalar()

                If mdate = 0 And IsCenter Then

                    PCH("TblBlanksArc is empty!", True, False, "")
                    ' Exit Sub inside Try still runs Finally, so the open connection is closed.
                    Exit Sub
                End If
            End If

            objCount = GetParamINI("KeepMonthOldFiles", "6")
            objCount = IIf(IsNumeric(objCount), CInt(objCount), 6)
            KeepMonthOldFiles = IIf(objCount >= 0 And objCount < 18, objCount, 6)
            DateForDeleteFiles = DateAdd(DateInterval.Month, -1 * KeepMonthOldFiles, Now)

            For i = 0 To Files.Length - 1

                ' Clears the row count left in mdate from the TblBlanksArc check before each file
                ' is evaluated.
                mdate = 0

                sFileName = My.Computer.FileSystem.GetName(Files(i))
                If InStr(sFileName, ".") > 0 Then
                    sFileNumber = Left(sFileName, InStr(sFileName, "."))
                Else
                    sFileNumber = sFileName
                End If
                If Right(sFileNumber, 1) = "." And Len(sFileNumber) > 1 Then
                    sFileNumber = Left(sFileNumber, Len(sFileNumber) - 1)
                End If
                If Len(sFileNumber) < 10 AndAlso Integer.TryParse(sFileNumber, iFileNumber) Then
                    System.Windows.Forms.Application.DoEvents()

                    If IsCenter Then

                        _SQLcmd.Connection = _SQLConnect
                        If Not IsMoveOldFilesCheckInOrders Then
                            _SQLcmd.CommandText = "IF EXISTS(SELECT ID FROM TblBlanksArc WHERE ID = " & iFileNumber & ") SELECT 1 ELSE SELECT 0"
                        Else
                            _SQLcmd.CommandText = "IF EXISTS(SELECT ID FROM TblBlanksArc WHERE ID = " & iFileNumber & " UNION SELECT OrderNum FROM  Orders WHERE OrderNum = " & iFileNumber & " AND OrderDate < '" & Format(DateAdd(DateInterval.Month, -1 * KeepMonthOldFiles, Now), "yyyyMMdd") & "' ) SELECT 1 ELSE SELECT 0     "
                        End If

                        mdate = _SQLcmd.ExecuteScalar()
                    Else
                        mdate = IIf(GetFileLastWriteDate(Files(i)) < DateForDeleteFiles, 1, 0)
                    End If

                    If mdate = 1 Then
                        NumberDir = iFileNumber \ 1000
                        ArchiveFolder = sArchFolder & "\" & NumberDir
                        If Not IO.Directory.Exists(ArchiveFolder) Then IO.Directory.CreateDirectory(ArchiveFolder)
                        If IO.Directory.Exists(ArchiveFolder) Then
                            ArchiveFolder &= "\" & sFileName

                            If BatchMode Then

                                If IO.File.Exists(ArchiveFolder) Then
                                    strCmd = "del " & quotes & GetFileDirectoryName(ArchiveFolder) & quotes & "\" & GetFileName(ArchiveFolder)
                                    BatchText &= (strCmd & vbNewLine)

                                    PCH("Batch Delete old file:" & ArchiveFolder, True, False, "")
                                End If

                                strCmd = "move " & quotes & GetFileDirectoryName(Files(i)) & quotes & "\" & GetFileName(Files(i)) & " " & quotes & sArchFolder & "\" & NumberDir & quotes & "\" & GetFileName(Files(i))
                                BatchText &= (strCmd & vbNewLine)
                                PCH("Batch Move " & Files(i) & " to " & ArchiveFolder, True, False, "")
                            Else

                                If IO.File.Exists(ArchiveFolder) Then
                                    IO.File.Delete(ArchiveFolder)
                                    PCH("Delete old file:" & ArchiveFolder, True, False, "")
                                End If

                                IO.File.Move(Files(i), ArchiveFolder)
                                PCH("Move " & Files(i) & " to " & ArchiveFolder, True, False, "")
                            End If
                            CountProcessedFiles += 1
                            ' Writes at counts 1, 101, 201 and so on; after the first write
                            ' IsAppendBatch becomes True, so later chunks are passed with the
                            ' append flag.
                            If CountProcessedFiles Mod 100 = 1 Then
                                Text_to_File(BatchFileName, BatchText, IsAppendBatch)
                                IsAppendBatch = True
                                BatchText = ""
                            End If
                        Else
                            PCH("Directory " & ArchiveFolder & " not created!", True, False, "")
                        End If

                        ' Here the limit check sits outside the directory test, so it also runs
                        ' when the archive folder could not be created; it applies only between
                        ' 07:00 and 17:59.
                        If CountProcessedFiles > CountFilesLimit Then
                            If Now.Hour < 18 And Now.Hour > 6 Then
                                PCH("*** Time limit! ***", True, False, "")
                                Exit For
                            End If
                        End If

                    End If


                End If
            Next i

            If BatchMode Then
                If CountProcessedFiles > 0 Then
                    If BatchText.Length > 0 Then
                        ' Flushes whatever accumulated since the last 100-file chunk, using the
                        ' append flag when an earlier chunk was already written.
                        Text_to_File(BatchFileName, BatchText, IsAppendBatch)
                        BatchText = ""
                    End If

                    StartProgramm(BatchFileName, True)

                End If

                PCH("Batch Moved FormFiles from " & sFolder & " to " & sArchFolder & " - " & CountProcessedFiles & " files!", True, False, "")
            Else
                PCH("Moved FormFiles from " & sFolder & " to " & sArchFolder & " - " & CountProcessedFiles & " files!", True, False, "")
            End If

        Catch ex As SqlException
            ' Errors end the loop early and are only logged; files already moved stay in the
            ' archive.
            PCH(ex.Message, True, False, "")

        Catch ex As Exception
            PCH(ex.Message, True, False, "")
        Finally
            ' Close runs on every path, including the early exits before or after the connection
            ' was opened.
            _SQLConnect.Close()
            _SQLConnect.Dispose()
            _SQLcmd.Dispose()
        End Try

    End Sub

End Class
End Namespace
