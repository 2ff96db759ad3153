' Moves old order-form HTML files and scan images into an Archive folder, and sorts the files
' already there into numbered subfolders. AutoMoveOldFilesToArchive checks the branch and INI
' settings, then asks MSSQL for the lowest TblBlanks ID sent within the last KeepMonthOldFiles
' months. Files whose numeric name is below that ID move to Archive\<ID \ 1000>, first under
' OrdersFolder\OrderForms and then under ScanImageFolder. AutoMoveOldFilesFromArchiveToSubFolder
' uses the same layout for files lying directly in each Archive folder, with no age check and no
' database. In both methods the forms pass runs first: if the forms folder is missing, Exit Sub
' also skips the scan pass.
Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports TelraVex.CommonNET

Namespace DataImport
Partial Public Class DatabaseImporter

#Region " Data "

    ' Ошибка

#End Region

#Region " Automove files "

    ''' <summary>
    ''' Runs only when the order table is empty and the branch settings pass. Order forms are moved
    ''' before scans so that the scan pass can reuse FirstKeepOrderID and MaxCountMove.
    ''' </summary>
    Public Sub AutoMoveOldFilesToArchive()
        Dim FirstKeepOrderID As Integer
        Dim idx, Cnt As Integer
        Dim FileNameRaw, ExtractName, Path As String
        Dim ArcFiles() As String
        Dim p As Object = GetParamINI("DeleteRedTableDay", "0")

        ' A missing or non-numeric DeleteRedTableDay counts as 0, so only an explicit value above
        ' 5 blocks the run below.
        Dim DeleteRedTableDay As Integer = If(IsNumeric(p), CType(p, Integer), 0)

        ' On a center with orders still present, the method leaves without writing anything to the
        ' log.
        If IsCenter And CountRecordsTableOrders > 0 Then Exit Sub     ' On Center brinch after truncate TableOrders

        ' Each rejected case is written to the log together with the values that decided it,
        ' including the CheckIsBranch() result.
        If Branch < 0 OrElse (Branch = 0 And Not IsCenter) OrElse CountRecordsTableOrders > 0 OrElse DeleteRedTableDay > 5 Then
            PCH("AutoMoveOldFilesToArchive. Operation is not correct! CountRecordsTableOrders = " & CountRecordsTableOrders & ", Branch = " & Branch & _
                      ", CheckIsBranch = " & CheckIsBranch() & ", IsCenter = " & IsCenter & _
                      ", DeleteRedTableDay = " & DeleteRedTableDay, True, False, "")
            Exit Sub
        End If

        Dim MaxCountMove As Integer = 1000

        p = GetParamINI("KeepMonthOldFiles", "6")
        p = If(IsNumeric(p), CType(p, Integer), 6)
        ' Values 0 to 17 are kept. Anything else, such as 24 or -1, falls back to 6 months.
        KeepMonthOldFiles = IIf(p >= 0 And p < 18, p, 6)

        PCH("Start AutoMoveOldFilesToArchive. KeepMonthOldFiles = " & KeepMonthOldFiles & " month.", True, False, "")

        ' Zero turns archiving off completely. The scan pass is skipped as well.
        If KeepMonthOldFiles = 0 Then
            PCH("KeepMonthOldFiles = 0. Skip move old files to archive!", True, False, "")
            Exit Sub
        End If

        Dim MaxWorkTimeS As Integer
        p = GetParamINI("MaxWorkTimeS", "300")
        p = If(IsNumeric(p), CType(p, Integer), 300)
        ' Clamped to 300..3600 seconds: 5000 becomes 3600 and 100 becomes 300.
        p = IIf(p > 3600, 3600, p)       ' Максимальное время работы - 3600 секунд, минимальное - 300 секунд
        p = IIf(p < 300, 300, p)
        MaxWorkTimeS = p

        ' Reconnects only when the connection is missing or closed. _Error is cleared first so
        ' that only a failure inside ConnectMSSQL stops the run.
        If (conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open) Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then
                Exit Sub
            End If
        End If

        Try
            OrdersFolder = OrdersFolder.Trim
            ' Trimming first means a folder setting made only of blanks fails the emptiness test
            ' below.
            Path = OrdersFolder & "\OrderForms"

            ' Exit Sub here ends the whole method, so the scan-image pass never runs in this case.
            If OrdersFolder.Length = 0 OrElse Not IO.Directory.Exists(Path) Then
                PCH("FormFolder: " & IIf(OrdersFolder.Length = 0, "EMPTY", Path) & " not found!", True, False, "")
                Exit Sub
            End If

            ' The Archive folder sits inside OrderForms. GetFiles without a recursion option reads
            ' only the top level, so archived files are not listed again.
            Dim NewPath As String = Path & "\Archive"
            If Not IO.Directory.Exists(NewPath) Then
                IO.Directory.CreateDirectory(NewPath)
            End If

            ' Get array of FileInfo.
            ArcFiles = IO.Directory.GetFiles(Path, "*.html")
            PCH("Folder:" & Path & "  Count files:" & ArcFiles.Length, True, False, "")
            If ArcFiles.Length > 1 Then
                ' The sort is by string and only decides the first and last names written to the
                ' log. For example, "10.html" sorts before "9.html".
                Array.Sort(ArcFiles)
                PCH("First:" & ArcFiles(0) & "  Last:" & ArcFiles(ArcFiles.Length - 1), True, False, "")
            End If

            ' Параметры:  Максимальное коиличество перемещаемых файлов и заявок (за один запуск)

            p = GetParamINI("CountMoveFilesToArchive", "1000")
            ' A non-numeric setting leaves the default of 1000. A numeric value replaces it as
            ' given.
            If IsNumeric(p) Then
                MaxCountMove = CType(p, Integer)
            End If

            Dim CountMoveOrders As Integer = 0

            ' Принимаем первый ID заявки, вторая дата отправки уже меньше чем 6 месяцев от текущей
            SQLCommand1.CommandText = "SELECT MIN([ID]) FROM TblBlanks WHERE  Sent > '" & Format(DateAdd(DateInterval.Month, -1 * KeepMonthOldFiles, Date.Now), "yyyyMMdd") & "' "
            ' MIN returns DBNull when no blank was sent after the cutoff. IsNumeric then fails and
            ' FirstKeepOrderID becomes 0, so no file with a non-negative number qualifies.
            p = SQLCommand1.ExecuteScalar()
            If IsNumeric(p) Then
                FirstKeepOrderID = CType(p, Integer)
            Else
                FirstKeepOrderID = 0
            End If
            PCH("FirstKeepOrderID = " & FirstKeepOrderID, True, False, "")

            ' Перебираем найденные файлы, если номер заявки меньше Первой заявки, формируем её как старую и перемещаем в архив
            For idx = 0 To ArcFiles.Length - 1
                ' The stem is the text before the first dot. For example, "12345.html" gives
                ' "12345".
                FileNameRaw = My.Computer.FileSystem.GetName(ArcFiles(idx))
                If InStr(FileNameRaw, ".") > 0 Then
                    ExtractName = Left(FileNameRaw, InStr(FileNameRaw, ".") - 1)
                Else
                    ExtractName = FileNameRaw       ' Если почему то нет расширения понимаем что весь файл это гуид
                End If

                ' Stems of 10 or more characters, or stems that are not integers, are skipped.
                ' This leaves GUID-style and other non-order names in place.
                If Len(ExtractName) < 10 AndAlso Integer.TryParse(ExtractName, Cnt) Then    ' Это имя заявки, все остальное отбрасываем
                    ' ID

                    Application.DoEvents()
                    ' Age is judged only by the number in the file name against the first ID still
                    ' kept, not by file dates.
                    If Cnt < FirstKeepOrderID Then          ' Старая заявка ? - Перемещаем

                        ' Files are grouped a thousand IDs per folder: ID 123456 goes to
                        ' Archive\123, and ID 999 goes to Archive\0.
                        Dim FolderArc As Integer = Cnt \ 1000
                        Dim ArchiveDir As String = NewPath & "\" & FolderArc
                        If Not IO.Directory.Exists(ArchiveDir) Then
                            IO.Directory.CreateDirectory(ArchiveDir)

                        End If
                        If IO.Directory.Exists(ArchiveDir) Then
                            Dim DestFile As String = ArchiveDir & "\" & FileNameRaw
                            ' File.Move fails when the target exists, so an older archived copy is
                            ' deleted first and the newer file replaces it.
                            If IO.File.Exists(DestFile) Then
                                IO.File.Delete(DestFile)
                                PCH("Delete previous archive file:" & DestFile, True, False, "")
                            End If
                            ' Any exception from a move is caught outside the loop, so one failed
                            ' file ends the forms pass and the method goes on to scans.
                            IO.File.Move(ArcFiles(idx), DestFile)
                            PCH("Move " & ArcFiles(idx) & " to " & DestFile, True, False, "")
                            CountMoveOrders += 1

                        Else
                            PCH("Directory " & ArchiveDir & " not created!", True, False, "")
                        End If

                        ' The loop stops once more than MaxCountMove files have been moved. With
                        ' the default 1000, that is after the 1001st move.
                        If CountMoveOrders > MaxCountMove Then          'обрабатываем заданное количество
                            If Date.Now.Hour < 18 Or Date.Now.Hour > 6 Then
                                PCH("*** Time limit! ***", True, False, "")
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next

            PCH("AutoMoved FormFiles from " & Path & " to " & NewPath & " - " & CountMoveOrders & " files!", True, False, "")

        Catch oExc As SqlException
            PCH(oExc.Message, True, False, "")
        Catch oExc As Exception
            PCH(oExc.Message, True, False, "")
        End Try


        ' Uses FirstKeepOrderID from the forms pass. If the SQL query threw, the value is still 0
        ' and no scan file is moved.
        Try
            ScanImageFolder = ScanImageFolder.Trim
            If ScanImageFolder.Length = 0 OrElse Not IO.Directory.Exists(ScanImageFolder) Then
                PCH("ScanImageFolder: " & IIf(ScanImageFolder.Length = 0, "EMPTY", ScanImageFolder) & " not found!", True, False, "")
                Exit Sub
            End If
            ' A trailing backslash is removed so that "\Archive" is appended without a doubled
            ' separator. For example, "D:\Scans\" becomes "D:\Scans".
            Path = IIf(Right(ScanImageFolder, 1) <> "\", ScanImageFolder, Left(ScanImageFolder, ScanImageFolder.Length - 1))
            Dim NewPath As String = Path & "\Archive"

            PCH("Start AutoMoveOldScanToArchive!", True, False, "")

            If Not IO.Directory.Exists(NewPath) Then
                IO.Directory.CreateDirectory(NewPath)
            End If

            ' Get array of FileInfo.
            ArcFiles = IO.Directory.GetFiles(Path, "*.*")
            Dim CountMoveScan As Integer = 0
            PCH("Folder:" & Path & "  Count files:" & ArcFiles.Length, True, False, "")
            ' As in the forms pass, this sort only decides which first and last file names are
            ' logged.
            If ArcFiles.Length > 1 Then
                Array.Sort(ArcFiles)
                PCH("First:" & ArcFiles(0) & "  Last:" & ArcFiles(ArcFiles.Length - 1), True, False, "")
            End If

            ' Перебираем найденные файлы, если номер заявки меньше Первой заявки, формируем её как старую и перемещаем в архив
            For idx = 0 To ArcFiles.Length - 1
                FileNameRaw = My.Computer.FileSystem.GetName(ArcFiles(idx))
                ' Берем только имя и расширение
                If InStr(FileNameRaw, ".") > 0 Then
                    ' Here the stem keeps its dot: "4567.jpg" gives "4567.". IsNumeric accepts
                    ' that text and CInt reads it as 4567. Because the dot counts toward the
                    ' length limit, at most 8 digits pass the next test.
                    ExtractName = Left(FileNameRaw, InStr(FileNameRaw, "."))
                Else
                    ExtractName = FileNameRaw       ' Если почему то нет расширения понимаем что весь файл это гуид
                End If

                ' Any extension is accepted in this folder. Only the numeric stem decides whether
                ' a file is moved.
                If Len(ExtractName) < 10 AndAlso IsNumeric(ExtractName) Then    ' Это имя заявки, все остальное отбрасываем
                    ' ID
                    Cnt = CInt(ExtractName)
                    Application.DoEvents()
                    ' The same ID threshold as for order forms applies, so a scan and its form are
                    ' archived together by number.
                    If Cnt < FirstKeepOrderID Then          ' Старая заявка ? - Перемещаем

                        Dim FolderArc As Integer = Cnt \ 1000
                        Dim ArchiveDir As String = NewPath & "\" & FolderArc
                        If Not IO.Directory.Exists(ArchiveDir) Then
                            IO.Directory.CreateDirectory(ArchiveDir)
                        End If
                        If IO.Directory.Exists(ArchiveDir) Then
                            Dim DestFile As String = ArchiveDir & "\" & FileNameRaw
                            If IO.File.Exists(DestFile) Then
                                IO.File.Delete(DestFile)
                                PCH("Delete previous archive file:" & DestFile, True, False, "")
                            End If
                            IO.File.Move(ArcFiles(idx), DestFile)
                            PCH("Move " & ArcFiles(idx) & " to " & DestFile, True, False, "")
                            CountMoveScan += 1
                        Else
                            PCH("Directory " & ArchiveDir & " not created!", True, False, "")
                        End If

                        ' The scan count starts at zero, so the scan pass has its own limit
                        ' separate from the forms pass.
                        If CountMoveScan > MaxCountMove Then          'обрабатываем заданное количество
                            If Date.Now.Hour < 18 Or Date.Now.Hour > 6 Then
                                PCH("*** Time limit! ***", True, False, "")
                                Exit For
                            End If
                        End If
                    End If


                End If
            Next

            PCH("AutoMoved ScanFiles from " & Path & " to " & NewPath & " - " & CountMoveScan & " files!", True, False, "")

        Catch oExc As SqlException
            PCH(oExc.Message, True, False, "")
        Catch oExc As Exception
            PCH(oExc.Message, True, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Tidies each Archive folder by moving every numerically named file at its top level into the
    ''' subfolder for ID \ 1000, whatever its age. Unlike the first method, each file has its own
    ''' Try, so one failed move doesn't stop the loop.
    ''' </summary>
    Public Sub AutoMoveOldFilesFromArchiveToSubFolder()
        PCH("Start AutoMoveOldFilesFromArchiveToSubFolder.", True, False, "")
        Dim num As Integer
        Dim SubFolder As Integer
        Dim MaxCountMove As Integer

        Dim FileNameRaw, ExtractName, Path As String

        ' An early Exit Sub inside this block also skips the scan-archive pass below.
        Try
            OrdersFolder = OrdersFolder.Trim
            Path = OrdersFolder & "\OrderForms"

            If OrdersFolder.Length = 0 OrElse Not IO.Directory.Exists(Path) Then
                PCH("FormFolder: " & IIf(OrdersFolder.Length = 0, "EMPTY", Path) & " not found!", True, False, "")
                Exit Sub
            End If

            Dim NewPath As String = Path & "\Archive"
            If Not IO.Directory.Exists(NewPath) Then
                IO.Directory.CreateDirectory(NewPath)
            End If

            ' Get array of FileInfo.
            Dim ArcFiles() As String = IO.Directory.GetFiles(NewPath, "*.html")
            ' Only files at the top level of Archive are read, so files already placed in
            ' subfolders are not touched again.
            PCH("Folder:" & NewPath & "  Count files:" & ArcFiles.Length, True, False, "")

            MaxCountMove = 1000
            Dim p As Object

            ' MaxCountMove is set only at this point. If the code above throws first, it stays 0
            ' and the scan pass stops after its first move.
            p = GetParamINI("CountMoveFilesToArchive", "1000")
            If IsNumeric(p) Then
                MaxCountMove = CType(p, Integer)
            End If

            Dim CountMoveOrders As Integer = 0

            ' The forms stem keeps its trailing dot: "777.html" gives "777.", which IsNumeric
            ' accepts and CInt turns into 777.
            For idx As Integer = 0 To ArcFiles.Length - 1
                FileNameRaw = My.Computer.FileSystem.GetName(ArcFiles(idx))
                If InStr(FileNameRaw, ".") > 0 Then
                    ExtractName = Left(FileNameRaw, InStr(FileNameRaw, "."))
                Else
                    ExtractName = FileNameRaw       ' Если почему то нет расширения понимаем что весь файл это гуид
                End If

                ' A failure on one file is logged, and the loop continues with the next file.
                Try
                    If Len(ExtractName) < 10 AndAlso IsNumeric(ExtractName) Then    ' Это имя заявки, все остальное отбрасываем
                        num = CInt(ExtractName)
                        Application.DoEvents()
                        ' Для формирования имени подкаталога
                        SubFolder = num \ 1000
                        ' Разрешаем перемещать все имеющиеся файлы
                        Dim ArchiveDir As String = NewPath & "\" & SubFolder
                        If Not IO.Directory.Exists(ArchiveDir) Then
                            IO.Directory.CreateDirectory(ArchiveDir)
                        End If
                        If IO.Directory.Exists(ArchiveDir) Then
                            Dim DestFile As String = ArchiveDir & "\" & FileNameRaw
                            ' Replaces any copy already in the subfolder, because File.Move will
                            ' not overwrite an existing file.
                            If IO.File.Exists(DestFile) Then
                                IO.File.Delete(DestFile)
                                PCH("Delete previous archive file:" & DestFile, True, False, "")
                            End If
                            IO.File.Move(ArcFiles(idx), DestFile)
                            PCH("Move " & ArcFiles(idx) & " to " & DestFile, True, False, "")
                            CountMoveOrders += 1
                        Else
                            PCH("Directory " & ArchiveDir & " not created!", True, False, "")
                        End If

                        ' This is the same limit as for the first method: the loop ends after
                        ' MaxCountMove + 1 moves in this folder.
                        If CountMoveOrders > MaxCountMove Then          'обрабатываем заданное количество
                            If Date.Now.Hour < 18 Or Date.Now.Hour > 6 Then
                                PCH("*** Time limit! ***", True, False, "")
                                Exit For
                            End If
                        End If
                    End If
                Catch ex As Exception
                    PCH(ex.Message, True, False, "")
                End Try
            Next
            PCH("AutoMoved FormFiles To SubFolder from " & Path & " to " & NewPath & " - " & CountMoveOrders & " files!", True, False, "")
        Catch oExc As Exception
            PCH(oExc.Message, True, False, "")
        End Try


        ' The scan pass has no age threshold; every numeric name qualifies. For example, "88.tif"
        ' goes to Archive\0.
        Try
            ScanImageFolder = ScanImageFolder.Trim
            If ScanImageFolder.Length = 0 OrElse Not IO.Directory.Exists(ScanImageFolder) Then
                PCH("ScanImageFolder: " & IIf(ScanImageFolder.Length = 0, "EMPTY", ScanImageFolder) & " not found!", True, False, "")
                Exit Sub
            End If
            ' Removes a single trailing backslash before building the Archive path, as the first
            ' method does.
            Path = IIf(Right(ScanImageFolder, 1) <> "\", ScanImageFolder, Left(ScanImageFolder, ScanImageFolder.Length - 1))

            Dim NewPath As String = Path & "\Archive"
            If Not IO.Directory.Exists(NewPath) Then
                IO.Directory.CreateDirectory(NewPath)
            End If

            ' Get array of FileInfo.
            Dim ArcFiles() As String = IO.Directory.GetFiles(NewPath, "*.*")
            Dim CountMoveScan As Integer = 0
            PCH("Folder:" & NewPath & "  Count files:" & ArcFiles.Length, True, False, "")
            ' Here the Try covers the name parsing as well, so an unexpected file name affects
            ' only that one file.
            For idx As Integer = 0 To ArcFiles.Length - 1
                Try
                    FileNameRaw = My.Computer.FileSystem.GetName(ArcFiles(idx))
                    ' Берем только имя и расширение
                    If InStr(FileNameRaw, ".") > 0 Then
                        ' This stem drops the dot, and Integer.TryParse then checks it and sets
                        ' num in the same step.
                        ExtractName = Left(FileNameRaw, InStr(FileNameRaw, ".") - 1)
                    Else
                        ExtractName = FileNameRaw       ' Если почему то нет расширения понимаем что весь файл это гуид
                    End If

                    ' Names of 10 or more characters, or names that don't parse as integers, stay
                    ' at the top level of Archive.
                    If Len(ExtractName) < 10 AndAlso Integer.TryParse(ExtractName, num) Then    ' Это имя заявки, все остальное отбрасываем
                        Application.DoEvents()
                        ' Для формирования имени подкаталога
                        SubFolder = num \ 1000

                        Dim ArchiveDir As String = NewPath & "\" & SubFolder
                        If Not IO.Directory.Exists(ArchiveDir) Then
                            IO.Directory.CreateDirectory(ArchiveDir)
                        End If
                        If IO.Directory.Exists(ArchiveDir) Then
                            Dim DestFile As String = ArchiveDir & "\" & FileNameRaw
                            If IO.File.Exists(DestFile) Then
                                IO.File.Delete(DestFile)
                                PCH("Delete previous archive file:" & DestFile, True, False, "")
                            End If
                            IO.File.Move(ArcFiles(idx), DestFile)
                            PCH("Move " & ArcFiles(idx) & " to " & DestFile, True, False, "")
                            CountMoveScan += 1
                        Else
                            PCH("Directory " & ArchiveDir & " not created!", True, False, "")
                        End If

                        ' CountMoveScan starts from zero but is compared with the MaxCountMove set
                        ' in the forms pass.
                        If CountMoveScan > MaxCountMove Then          'обрабатываем заданное количество
                            If Date.Now.Hour < 18 Or Date.Now.Hour > 6 Then
                                PCH("*** Time limit! ***", True, False, "")
                                Exit For
                            End If
                        End If

                    End If
                Catch ex As Exception
                    PCH(ex.Message, True, False, "")
                End Try
            Next

            PCH("AutoMoved ScanFiles to SubFolder " & Path & " to " & NewPath & " - " & CountMoveScan & " files!", True, False, "")
        Catch oExc As SqlException
            PCH(oExc.Message, True, False, "")
        Catch oExc As Exception
            PCH(oExc.Message, True, False, "")
        End Try

    End Sub

#End Region


End Class
End Namespace
