Imports System.Data.SqlClient
Imports C1.C1Zip
Imports System.IO

Namespace DataImport

Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Works in two phases on TblBlanks through SQLCommand1. First it regenerates blanks for rows
    ''' with FileDownloadStatus 4 and DigitalPrint 0. Then it walks candidate orders in ascending ID
    ''' order: it downloads their files, moves the order form, marks the row as status 2 locally and
    ''' on the web, and can unpack archives. Errors are appended to _ErrorText with a timestamp. A
    ''' failure in the first phase ends the call before any download starts.
    ''' </summary>
    Public Sub LoadFiles()
        _Error = False
        ' The SQL Server connection is opened only when it is missing or not open. If ConnectMSSQL
        ' reports failure through _Error, nothing else runs.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If (_Error) Then Exit Sub

        End If

        Dim obj1 As Object
        Dim OrderID As Integer
        Dim DownloadStatus As Short

        Dim intACounter, intBCounter As Integer
        Dim strFiles() As String
        Dim strNewDirectory As String

        Dim ReloadReader As SqlClient.SqlDataReader

        Dim CheckPassOrder As Boolean
        ' OrderIDBlank keeps slot 0 unused and stores IDs from index 1, so three rows give an
        ' array of length 4 holding them at 1..3. CurentBranch keeps its last value between orders
        ' when the branch lookup is skipped.
        Dim OrderIDBlank(), CurentBranch As Integer
        Dim Complete As Boolean

        ''''''''''''''''''''''''''''''''''''''''''''''''''' Генерация бланков!!!!!!!!!!!!!!!

        Try


            SQLCommand1.CommandText = "SELECT ID FROM TblBlanks WHERE FileDownloadStatus = 4 AND DigitalPrint = 0 "

            ReloadReader = SQLCommand1.ExecuteReader
            ' Each Read grows the array by one and writes the new last slot, which is why the loop
            ' below starts at 1 instead of 0.
            ReDim OrderIDBlank(0)
            While ReloadReader.Read
                ReDim Preserve OrderIDBlank(OrderIDBlank.Length)

                OrderIDBlank(OrderIDBlank.Length - 1) = ReloadReader.GetValue(0)

            End While
            ' The reader is closed before any generation runs, so the shared connection has no
            ' open reader while the IDs are processed.
            ReloadReader.Close()
            ReloadReader = Nothing

            For intACounter = 1 To OrderIDBlank.Length - 1

                GenerationBlank(OrderIDBlank(intACounter))

                ' A 404 or 500 in _ErrorText after generation is taken as a wrong web path. The
                ' path is rewritten and generation is retried once. The new path is kept only if
                ' the retry leaves _Error clear.
                If InStr(_ErrorText, "404") > 0 Or InStr(_ErrorText, "500") > 0 Then

                    ' The original value is saved so it can be restored when the retry also fails.
                    Dim ServerPath As String = Web_ServerPath

                    Web_ServerPath = Web_ServerPath.ToLower


                    ' The path is lowercased, everything from the first /upload on is cut, and
                    ' then the first /htdocs is removed. For example, Site/htdocs/upload/blanks
                    ' becomes site/htdocs and then site.
                    If InStr(Web_ServerPath, "/upload", CompareMethod.Text) > 0 Then
                        Web_ServerPath = Left(Web_ServerPath, InStr(Web_ServerPath, "/upload", CompareMethod.Text) - 1)
                    End If
                    If InStr(Web_ServerPath, "/htdocs", CompareMethod.Text) > 0 Then
                        Web_ServerPath = Replace(Web_ServerPath, "/htdocs", "", 1, 1)
                    End If

                    ' For the first host suffix the path is rebuilt from FTP_Dir instead: trimmed,
                    ' lowercased, a leading cm. removed, cut at /upload and stripped of /htdocs,
                    ' so " cm.a.b/htdocs/upload " becomes a.b. For the second suffix only the host
                    ' part is swapped to the first suffix. Any other host is retried with only the
                    ' cuts above.
                    If InStr(Web_ServerPath, ".webhost.example", CompareMethod.Text) > 0 Then
                        Web_ServerPath = FTP_Dir.Trim.ToLower
                        Web_ServerPath = CStr(IIf(Left(Web_ServerPath, 3).ToLower = "cm.", Mid(Web_ServerPath, 4), Web_ServerPath))
                        If InStr(Web_ServerPath, "/upload", CompareMethod.Text) > 0 Then Web_ServerPath = Left(Web_ServerPath, InStr(Web_ServerPath, "/upload", CompareMethod.Text) - 1)
                        Web_ServerPath = Replace(Web_ServerPath, "/htdocs", "", 1, 1)
                    ElseIf InStr(Web_ServerPath, ".legacyhost.example", CompareMethod.Text) > 0 Then
                        Web_ServerPath = Replace(Web_ServerPath, ".legacyhost.example", ".webhost.example", 1, 1)
                    Else
                        'Если указанный выше ServerPath работает хорошо - ошибки 500 или 404 быть не должно ...
                    End If

                    GenerationBlank(OrderIDBlank(intACounter))

                    ' On a second failure the saved path is restored; otherwise the rewritten path
                    ' is stored with SetParamINI.
                    If _Error = True Then
                        Web_ServerPath = ServerPath
                    Else
                        SetParamINI("Web_ServerPath ", Web_ServerPath)
                    End If

                End If

                ' DoEvents lets the form handle pending messages between blanks.
                Application.DoEvents()

            Next

        Catch objException As System.Data.SqlClient.SqlException

            ' Any error while reading the list or generating blanks appends a timestamped entry
            ' and leaves the method, so no order download happens in this call.
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error ! Error N " & objException.Number & vbCrLf & objException.Message & vbCrLf & objException.Procedure & vbCrLf


            Exit Sub

        Catch objException As Exception


            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source & vbCrLf

            Exit Sub
        End Try

        ' A _Error still set after all generations is only logged; the download loop runs anyway.
        If _Error = True Then PCH("Error! FileDownloadStatus=4", True, False, "")


        ' OrderID is a cursor: each pass asks for the smallest matching ID above the last one
        ' handled. Every order is therefore visited at most once per call, in ascending order,
        ' even when its status does not change.
        OrderID = 0
        Do
            ' PauseWork is read once per order, before the next ID is fetched, so an order already
            ' started runs to the end of its pass.
            If PauseWork Then Exit Do

            _Error = False

            ' Candidates are rows with FileDownloadStatus 0 or 1 and Status 1, or any row with
            ' FileDownloadStatus above 3; rows at 2 or 3 are never picked. Starting at 0 with IDs
            ' 5 and 9 matching, the passes pick 5, then 9, then get NULL.
            SQLCommand1.CommandText = "SELECT MIN([ID]) FROM TblBlanks WHERE ((FileDownloadStatus < 2 AND Status = 1) OR FileDownloadStatus > 3) AND [ID] > " & OrderID


            Try


                obj1 = SQLCommand1.ExecuteScalar()


            Catch objException As System.Data.SqlClient.SqlException


                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error! Error N " & objException.Number & vbCrLf & objException.Message & vbCrLf & objException.Procedure & vbCrLf

                ' Each failed query in the loop logs and leaves the loop with Exit Do, which ends
                ' the method for all remaining orders.
                PCH(_ErrorText, True, False, "")

                Exit Do

            Catch objException As Exception


                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source & vbCrLf

                PCH(_ErrorText, True, False, "")
                Exit Do
            End Try

            ' MIN over no rows returns NULL, which is not numeric, so running out of candidates is
            ' the normal way the method ends.
            If IsNumeric(obj1) Then
                OrderID = CLng(obj1)
            Else
                OrderID = 0
                Exit Sub
            End If

            If _Error Then PCH("Error! MIN([ID])", True, False, "")

            _Error = False

            SQLCommand1.CommandText = "SELECT FileDownloadStatus FROM TblBlanks  WHERE [ID] = " & OrderID


            Try

                obj1 = SQLCommand1.ExecuteScalar()

            Catch objException As System.Data.SqlClient.SqlException


                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error! Error N " & objException.Number & vbCrLf & objException.Message & vbCrLf & objException.Procedure & vbCrLf

                PCH(_ErrorText, True, False, "")

                Exit Do

            Catch objException As Exception


                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source & vbCrLf

                PCH(_ErrorText, True, False, "")

                Exit Do
            End Try

            DownloadStatus = 0
            ' A NULL or non-numeric status is treated as 0, NotLoaded.
            If IsNumeric(obj1) Then
                DownloadStatus = CLng(obj1)
            Else
                DownloadStatus = 0
            End If
            If _Error Then PCH("Error! FileDownloadStatus", True, False, "")

            _Error = False

            If DownloadStatus = FileDownloadStatus.ReloadBlank Then
                Try
                    ' The message without obj1 is used if building the first message throws.
                    PCH("FileDownloadStatus = " & DownloadStatus & ", OrderID = " & OrderID & ", obj1 = " & obj1, True, False, "")
                Catch ex As Exception
                    PCH("FileDownloadStatus = " & DownloadStatus & ", OrderID = " & OrderID, True, False, "")
                End Try
            End If

            If FullMessage Then PCH("Start download Order " & OrderID, True, False, "")

            If DownloadStatus = FileDownloadStatus.NotLoaded Then
                ' The FileDownloadStatus = 0 condition changes the row only while it is still at
                ' 0. DownloadStatus keeps the 0 read above, and later checks use that value.
                SQLCommand1.CommandText = "Update TblBlanks SET FileDownloadStatus = 1 WHERE FileDownloadStatus = 0 AND [ID] = " & OrderID


                Try

                    SQLCommand1.ExecuteNonQuery()


                Catch objException As System.Data.SqlClient.SqlException


                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & objException.Number & vbCrLf & objException.Message & vbCrLf & objException.Procedure & vbCrLf

                    PCH(_ErrorText, True, False, "")

                    Exit Do

                Catch objException As Exception


                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source & vbCrLf

                    PCH(_ErrorText, True, False, "")

                    Exit Do
                End Try
            End If
            If _Error Then PCH("Error! FileDownloadStatus = 1", True, False, "")

            _Error = False
            CheckPassOrder = False

            Application.DoEvents()

            ' The branch lookup runs only on a center that is not set to download other branches'
            ' files. An order whose BranchID differs from Branch still goes to DownloadFTP, but
            ' with the same arguments as a reload and without the file list check. A BranchID of
            ' NULL or 0 counts as this branch.
            If IsCenter And Not IsDownloadOtherBranchFiles Then


                SQLCommand1.CommandText = "SELECT BranchID FROM TblBlanks WHERE [ID] = " & OrderID

                Try

                    obj1 = SQLCommand1.ExecuteScalar
                    If IsNumeric(obj1) Then
                        CurentBranch = CLng(obj1)
                    Else
                        CurentBranch = 0
                    End If

                    If Branch <> CurentBranch And CurentBranch <> 0 Then
                        CheckPassOrder = True
                        PCH("Other branch - skip download files!", True, False, "")
                    Else
                        CheckPassOrder = False
                    End If

                Catch objException As System.Data.SqlClient.SqlException


                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & objException.Number & vbCrLf & objException.Message & vbCrLf & objException.Procedure & vbCrLf

                    PCH(_ErrorText, True, False, "")

                    Exit Do

                Catch objException As Exception


                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source & vbCrLf

                    PCH(_ErrorText, True, False, "")

                    Exit Do
                End Try

            End If


            Application.DoEvents()


            Try
                Complete = False


                _Error = False

                ' Resetting to one element clears the previous order's list; as with OrderIDBlank,
                ' entries live from index 1.
                ReDim objFTP.FilesFTPfromBase(0)
                ' The C1 to C7 messages show in the log which step left _Error set.
                If _Error Then PCH("Error! C1", True, False, "")

                ' Reload blanks, order-only mode and other-branch orders take this path, where
                ' Complete is set True right after DownloadFTP without checking any file on disk.
                If DownloadStatus = FileDownloadStatus.ReloadBlank Or IsDownloadOrderOnly Or CheckPassOrder Then
                    PCH("FDS=" & DownloadStatus & ", DOO=" & IsDownloadOrderOnly & ", NDF=" & CheckPassOrder, True, False, "")
                    If _Error Then PCH("Error! C2", True, False, "")
                    DownloadFTP(OrderID, True, True)
                    Complete = True
                    If _Error Then PCH("Error! C2", True, False, "")

                Else

                    ' Otherwise the expected file names come from the serialized FileInfo column
                    ' of the row. The first field of row i-1 goes to index i, so two rows fill
                    ' indices 1 and 2.
                    SQLCommand1.CommandText = "SELECT     FileInfo " & _
                "FROM         TblBlanks " & _
                " WHERE    [ID] = " & OrderID

                    Try

                        If _Error Then PCH("Error! C3", True, False, "")

                        obj1 = SQLCommand1.ExecuteScalar()

                        If IsNothing(FileInfo) Then
                            PCH("Error LoadFiles! FileInfo is Nothing!", True, False, "")

                            FileInfo = Nothing

                        End If

                        UnSerilization(FileInfo, obj1)


                        For intACounter = 1 To FileInfo.RowCount


                            ReDim Preserve objFTP.FilesFTPfromBase(intACounter)

                            objFTP.FilesFTPfromBase(intACounter) = FileInfo.Rows(intACounter - 1).Fields(0).FieldValue

                        Next

                        PCH("FileCount from DB: " & FileInfo.RowCount, True, False, "")

                    Catch objException As System.Data.SqlClient.SqlException


                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & objException.Number & vbCrLf & objException.Message & vbCrLf & objException.Procedure & vbCrLf

                        PCH(_ErrorText, True, False, "")

                        Exit Do

                    Catch objException As Exception


                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source & vbCrLf

                        PCH(_ErrorText, True, False, "")

                        Exit Do
                    End Try
                    If _Error Then PCH("Error! C4", True, False, "")
                    objFTP.IsUnicode = _IsUnicode
                    ' After the download, each expected name must exist in
                    ' OrdersFolder\Files\<OrderID>. One missing file sets Complete False, which
                    ' later keeps the row from being marked 2.
                    DownloadFTP(OrderID, False, True)
                    Complete = True
                    If _Error Then PCH("Error! C5", True, False, "")

                    For intBCounter = 1 To objFTP.FilesFTPfromBase.Length - 1
                        If Not File.Exists(OrdersFolder & "\Files\" & OrderID & "\" & objFTP.FilesFTPfromBase(intBCounter)) Then
                            Complete = False
                            PCH("File " & OrdersFolder & "\Files\" & OrderID & "\" & objFTP.FilesFTPfromBase(intBCounter) & " is not found!", True, False, "")
                        End If
                    Next

                    PCH("Download " & objFTP.FilesFTPfromBase.Length - 1 & " files " & IIf(Complete, "", "not ") & "complete!", True, False, "")

                End If

            Catch ex As Exception
                ' An error in the download step ends the loop and the method, leaving later orders
                ' for a next call.
                _Error = True
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error! Download files for Order " & OrderID & "!" & vbCrLf
                _ErrorText &= ex.Message & vbCrLf
                PCH(_ErrorText, True, False, "")
                Exit Do
            End Try
            If _Error Then PCH("Error! C6", True, False, "")

            ' When no folder exists for the order, the checks, the status update and unpacking are
            ' all skipped, and the loop goes on to the next ID.
            If Directory.Exists(OrdersFolder & "\Files\" & OrderID) Then


                Try

                    'Issue 410 24/06/2014
                    If Not _Error AndAlso objFTP.FilesFTP IsNot Nothing Then
                        For intACounter = 1 To UBound(objFTP.FilesFTP)


                            If Not (objFTP.FilesFTP(intACounter) = "") Then


                                ' A non-empty name is required when this is not order-only mode
                                ' and the order was below Loaded, or when the name contains
                                ' "<OrderID>.html". The first required name missing from the
                                ' folder sets _Error, which blocks the status update. In
                                ' order-only mode, for example, only the form file is required.
                                If ((Not IsDownloadOrderOnly And DownloadStatus < FileDownloadStatus.Loaded) _
                                        OrElse InStr(objFTP.FilesFTP(intACounter), OrderID & ".html", CompareMethod.Text) > 0) AndAlso Not File.Exists(OrdersFolder & "\Files\" & OrderID & "\" & objFTP.FilesFTP(intACounter)) Then

                                    _Error = True
                                    Exit For
                                End If
                            End If

                            Application.DoEvents()


                        Next intACounter

                        ' Outside ReloadFiles, the downloaded form replaces any earlier copy in
                        ' OrderForms. The delete comes first because File.Move does not overwrite
                        ' an existing file. With no downloaded form, CreateFileBlankOrder is
                        ' called for the order.
                        If DownloadStatus <> FileDownloadStatus.ReloadFiles Then

                            If File.Exists(OrdersFolder & "\Files\" & OrderID & "\" & OrderID & ".html") Then

                                If File.Exists(OrdersFolder & "\OrderForms\" & OrderID & ".html") Then
                                    File.Delete(OrdersFolder & "\OrderForms\" & OrderID & ".html")
                                End If

                                File.Move(OrdersFolder & "\Files\" & OrderID & "\" & OrderID & ".html", OrdersFolder & "\OrderForms\" & OrderID & ".html")

                            Else
                                CreateFileBlankOrder(OrderID)

                            End If

                        Else

                            ' In ReloadFiles mode an existing form in OrderForms is kept and the
                            ' downloaded copy is deleted; the downloaded copy is moved only when
                            ' no form is there yet.
                            If File.Exists(OrdersFolder & "\Files\" & OrderID & "\" & OrderID & ".html") Then


                                If File.Exists(OrdersFolder & "\OrderForms\" & OrderID & ".html") Then

                                    File.Delete(OrdersFolder & "\Files\" & OrderID & "\" & OrderID & ".html")

                                Else
                                    File.Move(OrdersFolder & "\Files\" & OrderID & "\" & OrderID & ".html", OrdersFolder & "\OrderForms\" & OrderID & ".html")

                                End If

                            End If

                        End If
                    End If

                    ' A folder left without files and subfolders, for example after the form was
                    ' moved out, is deleted. A failure here is only logged and does not set
                    ' _Error. Later steps then find no folder and skip unpacking.
                    If Directory.GetFiles(OrdersFolder & "\Files\" & OrderID, "*.*").Length = 0 _
                        AndAlso Directory.GetDirectories(OrdersFolder & "\Files\" & OrderID, "*.*").Length = 0 Then

                        PCH("Delete empty folder: " & OrdersFolder & "\Files\" & OrderID & _
                            IIf(Branch <> 0 AndAlso IsCenter, " (Branch: " & CurentBranch & ")", ""), True, False, "")
                        Try
                            Directory.Delete(OrdersFolder & "\Files\" & OrderID)

                            Application.DoEvents()

                        Catch Er As Exception
                            PCH("Error delete folder: " & OrdersFolder & "\Files\" & OrderID & vbCrLf & Er.Message, True, False, "")

                        End Try


                    End If

                Catch ex As Exception
                    _Error = True


                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source & vbCrLf

                    PCH(_ErrorText, True, False, "")

                    Exit Do
                End Try

                ' Not Complete = False reads as Not (Complete = False), so the row is marked 2
                ' only when no error is set and Complete is True.
                If (_Error = False And Not Complete = False) Then

                    SQLCommand1.CommandText = "UPDATE TblBlanks SET FileDownloadStatus = 2 WHERE  [ID] = " & OrderID


                    Try

                        obj1 = SQLCommand1.ExecuteNonQuery()

                        Application.DoEvents()

                    Catch objException As System.Data.SqlClient.SqlException


                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & objException.Number & vbCrLf & objException.Message & vbCrLf & objException.Procedure & vbCrLf

                        PCH(_ErrorText, True, False, "")

                        Exit Do

                    Catch objException As Exception


                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source & vbCrLf

                        PCH(_ErrorText, True, False, "")

                        Exit Do
                    End Try

                    ' The web side gets status 2 too. If that sets _Error, the MySQL connection is
                    ' reopened with ConnectMySQL(True) and the call is made once more. A second
                    ' failure leaves _Error set, which skips unpacking and logs the order as not
                    ' complete.
                    SetSynchronizationStatusWEB(OrderID, 2, True)
                    If _Error Then
                        _Error = False
                        ConnectMySQL(True)
                        SetSynchronizationStatusWEB(OrderID, 2, True)
                    End If
                End If

                Application.DoEvents()
                If _Error Then PCH("Error! C7", True, False, "")

                ' Unpacking runs after the row is marked 2, so its result changes only the log and
                ' _Error, not the stored status.
                If IsOpenZip And Not _Error And Directory.Exists(OrdersFolder & "\Files\" & OrderID) Then


                    Try

                        ' Only archives directly in the order folder are taken. Each is extracted
                        ' into a folder named like the archive without its last four characters,
                        ' so ...\123\scan.zip goes to ...\123\scan.
                        strFiles = Directory.GetFiles(OrdersFolder & "\Files\" & OrderID, "*.zip", SearchOption.TopDirectoryOnly)

                        If strFiles.Length > 0 Then

                            For intACounter = 0 To UBound(strFiles)
                                PCH("UnZip file " & strFiles(intACounter), True, False, "")

                                strFiles(intACounter) = strFiles(intACounter).Trim

                                strNewDirectory = Left(strFiles(intACounter), strFiles(intACounter).Length - 4)

                                If Not Directory.Exists(strNewDirectory) Then
                                    Directory.CreateDirectory(strNewDirectory)
                                End If

                                ' Success is logged only when ExtractAllFromZip returns 0; any
                                ' other return value is passed over without a message.
                                If ModuleZip.ExtractAllFromZip(strFiles(intACounter), strNewDirectory) = 0 Then
                                    PCH("File " & strFiles(intACounter) & " unziped. Ok!", True, False, "")
                                End If


                                Application.DoEvents()

                            Next

                        End If

                    Catch ex As Exception
                        ' A zip error sets _Error without leaving the loop. The RAR step is then
                        ' skipped and the order is logged as not complete, but the next order is
                        ' still processed.
                        _Error = True


                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Unzip files." & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source & vbCrLf

                        PCH(_ErrorText, True, False, "")

                    End Try
                End If

                If IsOpenRar And Not _Error And Directory.Exists(OrdersFolder & "\Files\" & OrderID) Then

                    Try

                        strFiles = Directory.GetFiles(OrdersFolder & "\Files\" & OrderID, "*.rar", SearchOption.TopDirectoryOnly)

                        If strFiles.Length > 0 Then

                            For intACounter = 0 To UBound(strFiles)
                                PCH("UnRar file " & strFiles(intACounter), True, False, "")

                                strFiles(intACounter) = strFiles(intACounter).Trim

                                strNewDirectory = Left(strFiles(intACounter), strFiles(intACounter).Length - 4)

                                If Not Directory.Exists(strNewDirectory) Then
                                    Directory.CreateDirectory(strNewDirectory)
                                End If

                                ' A new Decompressor is made for each archive, with UnpackedRar
                                ' attached to its OnUnpack event before UnPackAll extracts into
                                ' the target folder.
                                Dim dec As New Decompressor(strFiles(intACounter))

                                AddHandler dec.OnUnpack, AddressOf UnpackedRar

                                dec.UnPackAll(strNewDirectory)

                            Next

                        End If

                    Catch ex As Exception

                        _Error = True


                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! UnRar files." & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source & vbCrLf

                        PCH(_ErrorText, True, False, "")

                    End Try
                End If

                ' The whole _ErrorText is logged again before the order's result line.
                If _Error Then
                    PCH(_ErrorText, True, False, "")
                    PCH("Order: " & OrderID & " not complete!", True, False, "")
                Else
                    PCH("Order: " & OrderID & " complete!", True, False, "")
                End If

                PCH("__________________________________", True, False, "")

                Application.DoEvents()
            End If

        Loop

    End Sub

End Class

End Namespace
