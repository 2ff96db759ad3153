Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports MySql.Data.MySqlClient
Imports BRIVABEX.MailTools
Imports BRIVABEX.FtpWebProxy
Imports C1.C1Zip
Imports System.Data.Common

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Keeps only the newest CopyMaster_&lt;number&gt;.exe in OrdersFolder\Programm. It downloads
    ''' any higher-numbered copies from the FTP update folder, deletes lower-numbered local copies,
    ''' and then pushes the version value stored in SQL to the web parameter store. Every failure
    ''' inside the outer Try ends the whole method and is logged through _ErrorText.
    ''' </summary>
    Sub CheckNewVersionCopyMaster()
        Dim tAppExe As String = My.Application.Info.DirectoryPath
        Try
            PCH("Check new version for CopyMaster.exe", True, False, "")

            ' The folder is created up front so that the Directory.GetFiles calls below find a
            ' directory instead of throwing.
            If Not Directory.Exists(OrdersFolder + "\Programm") Then
                Directory.CreateDirectory(OrdersFolder + "\Programm")
            End If

            Dim s3 As String
            Dim tFileName As String
            Dim tVer As String
            Dim tVerDB As String = ""
            Dim i As Int32
            Dim sizeFile As Int64
            Dim nVerCopyMaster As Long = 0
            Dim FilesDisk As String()
            FilesDisk = Directory.GetFiles(OrdersFolder + "\Programm", "CopyMaster_*.exe")
            ' This is an ordinal string sort, not a numeric one, so "CopyMaster_10.exe" comes
            ' before "CopyMaster_9.exe". That is why this loop only deletes a file whose number is
            ' below the largest number seen so far, and why the rescan after the download makes a
            ' second, order-independent cleanup.
            Array.Sort(FilesDisk)
            'проверяем все текущие файлы на версию
            For i = FilesDisk.Length - 1 To 0 Step -1
                tFileName = FilesDisk(i)
                ' The version is taken from the text after "CopyMaster_" (11 characters, matched
                ' case-insensitively) up to the first dot. For example, "...\CopyMaster_1203.exe"
                ' becomes "1203.exe" and then "1203". Names whose part is not numeric are neither
                ' counted nor deleted.
                tVer = Strings.Mid(tFileName, InStr(tFileName, "CopyMaster_", CompareMethod.Text) + 11)
                tVer = Strings.Left(tVer, InStr(tVer, ".", CompareMethod.Binary) - 1)
                If IsNumeric(tVer) Then
                    ' The walk runs backwards with nVerCopyMaster starting at 0. With 5 and 7 on
                    ' disk, 7 becomes the maximum and 5 is deleted. With 9 and 10, the 9 is seen
                    ' first, then 10 raises the maximum, so 9 survives until the second cleanup.
                    If CLng(tVer) < nVerCopyMaster Then
                        File.Delete(tFileName)
                    Else
                        nVerCopyMaster = CLng(tVer)
                    End If
                End If
            Next

            s3 = ""
            ' A login and close on the shared objFTP settles any previous session before its
            ' target is reconfigured. Any exception here is swallowed, so the settings below are
            ' always applied.
            Try
                If objFTP.Login() Then
                    objFTP.CloseConnection()
                End If
            Catch ex As Exception

            End Try
            objFTP.RemoteHostFTPServer = "updates.example"
            objFTP.RemotePassword = FTP_Password
            objFTP.RemoteUser = FTP_Login
            objFTP.RemotePath = "../telravex_ftp2/updates.example/htdocs/software/TelraVex"
            objFTP.RemotePort = 21

            ' FilesFTP holds bare file names from RemotePath that match the pattern. Those names
            ' are reused below as the local file names in Temp and in Programm.
            objFTP.FilesFTP = objFTP.GetFtpFileList("CopyMaster_*.exe")
            ' Newest name first, as the loop below stops at the first version that is not newer.
            Array.Sort(objFTP.FilesFTP)
            Array.Reverse(objFTP.FilesFTP)
            For i = 0 To objFTP.FilesFTP.Length - 1
                ' "CopyMaster_" plus ".exe" is 15 characters, so only names of 21 or more
                ' characters pass. That means the version part must be at least six characters
                ' long; shorter names are skipped silently.
                If objFTP.FilesFTP(i).Length > 20 Then
                    ' Only the first occurrence of the prefix is removed (count 1). The text is
                    ' then cut at the first dot, as in the local scan.
                    s3 = Replace(objFTP.FilesFTP(i), "CopyMaster_", "", 1, 1)
                    s3 = Strings.Left(s3, InStr(s3, ".", CompareMethod.Binary) - 1)
                    If IsNumeric(s3) Then
                        ' nVerCopyMaster is not raised after a download, so every remote version
                        ' above the local maximum is fetched in turn. For example, with a local
                        ' maximum of 100 and remote versions 102, 101 and 100, versions 102 and
                        ' 101 are downloaded, and the loop stops at 100.
                        If CLng(s3) > nVerCopyMaster Then
                            If File.Exists(tAppExe + "\Temp\" + objFTP.FilesFTP(i)) Then
                                File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                PCH("Delete old file: " + tAppExe + "\Temp\" + objFTP.FilesFTP(i), True, False, "")
                            End If
                            ' The file is staged in the application's Temp folder and checked
                            ' before it touches Programm. A size mismatch with the FTP-reported
                            ' size deletes the partial file and leaves Programm unchanged.
                            objFTP.DownloadFile(objFTP.FilesFTP(i), tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                            DoWait()
                            sizeFile = objFTP.GetFtpFileSize(objFTP.FilesFTP(i))
                            DoWait()
                            If GetFileSize(tAppExe + "\Temp\" + objFTP.FilesFTP(i)) <> sizeFile Then
                                File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                PCH("Download: " + tAppExe + "\Temp\" + objFTP.FilesFTP(i) + " is not complete! Error size!", True, False, "")
                            Else
                                ' Any existing target is removed first because File.Copy without
                                ' the overwrite flag throws when the destination exists.
                                If File.Exists(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i)) Then
                                    File.Delete(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i))
                                    PCH("Delete old file: " + OrdersFolder + "\Programm\" + objFTP.FilesFTP(i), True, False, "")
                                    DoWait()
                                End If
                                File.Copy(tAppExe + "\Temp\" + objFTP.FilesFTP(i), OrdersFolder + "\Programm\" + objFTP.FilesFTP(i))
                                DoWait()
                                File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                PCH("New version CopyMaster download complete!", True, False, "")
                                ' A line break is added only when NotifyMessage already has text,
                                ' so messages pile up one per line.
                                NotifyMessage = IIf(NotifyMessage.Length > 0, NotifyMessage + vbCrLf, "") & "New version CopyMaster download complete!"
                                Application.DoEvents()
                            End If
                        Else
                            PCH("This is last version CopyMaster!", True, False, "")
                            Exit For
                        End If
                    End If
                End If
            Next

            'проверяем все текущие файлы на версию
            FilesDisk = Directory.GetFiles(OrdersFolder + "\Programm", "CopyMaster_*.exe")
            Array.Sort(FilesDisk)
            For Each tFileName In FilesDisk
                tVer = Strings.Mid(tFileName, InStr(tFileName, "CopyMaster_", CompareMethod.Text) + 11)
                tVer = Strings.Left(tVer, InStr(tVer, ".", CompareMethod.Binary) - 1)
                If IsNumeric(tVer) Then
                    ' This first pass finds the true maximum regardless of sort order, because >=
                    ' keeps any equal or larger value. The second pass then deletes every
                    ' numeric-named file below it. For example, with 101 and 102 on disk, 101 is
                    ' removed.
                    If CLng(tVer) >= nVerCopyMaster Then
                        nVerCopyMaster = CLng(tVer)
                    End If
                End If
            Next
            For Each tFileName In FilesDisk
                tVer = Strings.Mid(tFileName, InStr(tFileName, "CopyMaster_", CompareMethod.Text) + 11)
                tVer = Strings.Left(tVer, InStr(tVer, ".", CompareMethod.Binary) - 1)
                If IsNumeric(tVer) Then
                    If CLng(tVer) < nVerCopyMaster Then
                        File.Delete(tFileName)
                    End If
                End If
            Next

            ' An empty value from the SQL parameter store means nothing is published to the web.
            tVerDB = GetParamSQL("CopyMasterVersion2019", "", False, "Version CopyMaster")
            If tVerDB.Length > 0 Then
                If IsUpdateSynchronizationStatusWEB Then
                    If Branch = 0 Then
                        SetParamWEB("CopyMasterVersion", tVerDB, "Version CopyMaster")
                    Else
                        ' Branch 0 uses the plain name. Other branches append the branch number
                        ' padded to three digits, so Branch 7 writes "CopyMasterVersion007".
                        SetParamWEB("CopyMasterVersion" + Format(Branch, "000"), tVerDB, "Version CopyMaster")
                    End If
                End If
            End If
        Catch exception As System.Exception
            _Error = True
            ' _ErrorText is appended to and never cleared here, so it collects one timestamped
            ' block per failure across calls.
            _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" + vbCrLf + exception.Message + vbCrLf + exception.StackTrace + vbCrLf + exception.Source
            PCH(_ErrorText, True, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors versioned "name_version.ext" files from the FTP update folder into
    ''' OrdersFolder\Programm, excluding the CopyMaster, TelraVex and LoaderCM families. It then
    ''' installs their dll, exe and other files into AppDir and swaps in a staged LoaderCM_new.exe.
    ''' </summary>
    Sub CheckNewVersionOther()

        Dim tAppExe As String = My.Application.Info.DirectoryPath
        Try
            PCH("Check new version", True, False, "")

            If Not Directory.Exists(OrdersFolder + "\Programm") Then
                Directory.CreateDirectory(OrdersFolder + "\Programm")
            End If

            Dim tFilePath As String
            Dim FD_Ver As Version
            Dim FD_Version As Long
            Dim i As Int32
            Dim i2 As Int32
            Dim FIzCount As Int32
            Dim sizeFile As Int64
            Dim FilesDisk As String()
            ' Slot 0 of FIDisk stays unused. Entries are stored from index 1, which is why the
            ' matching loop below runs from 1 to UBound.
            Dim FIDisk As FI() = New FI(0) {}
            Dim FIFTP As FI()
            Dim FIFile As FI
            Dim tFileSP As Boolean
            Dim IsCopyFileDL As Boolean

            FilesDisk = Directory.GetFiles(OrdersFolder + "\Programm", "*_*.*")
            Array.Sort(FilesDisk)
            'проверяем все текущие файлы на версию
            For i = 0 To FilesDisk.Length - 1
                ' The array grows by one slot per file, so file i lands at index i + 1.
                ReDim Preserve FIDisk(i + 1)
                FIDisk(i + 1) = GetFileVersionInfo(FilesDisk(i))
            Next

            Try
                If objFTP.Login() Then
                    objFTP.CloseConnection()
                End If
            Catch ex As Exception

            End Try
            objFTP.RemoteHostFTPServer = "updates.example"
            objFTP.RemotePassword = FTP_Password
            objFTP.RemoteUser = FTP_Login
            objFTP.RemotePath = "../telravex_ftp2/updates.example/htdocs/software/TelraVex"
            objFTP.RemotePort = 21

            objFTP.FilesFTP = objFTP.GetFtpFileList("*_*.*")
            IsCopyFileDL = False
            FIzCount = 0
            ' FIFTP also starts with an unused slot 0. FIzCount counts the entries held in
            ' 1..FIzCount and is later used as the bound of the cleanup loop.
            ReDim FIFTP(0)
            For i = 0 To objFTP.FilesFTP.Length - 1
                If objFTP.FilesFTP(i).Length > 13 Then

                    PCH("Check:" + objFTP.FilesFTP(i), True, False, "")
                    ' A remote name that already exists exactly in Programm is skipped entirely.
                    ' Only names not yet present are compared or downloaded.
                    If Not File.Exists(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i)) Then
                        FIzCount += 1
                        ReDim Preserve FIFTP(FIzCount)
                        FIFTP(FIzCount) = GetFileVersionInfo(objFTP.FilesFTP(i))

                        If UCase(FIFTP(FIzCount).Name) Like UCase("CopyMaster*") _
                           OrElse UCase(FIFTP(FIzCount).Name) Like UCase("TelraVex*") _
                           OrElse UCase(FIFTP(FIzCount).Name) Like UCase("LoaderCM*") Then
                            ' These families are dropped from FIFTP by shrinking the array back
                            ' one slot, so they are never downloaded or counted here.
                            FIzCount -= 1
                            ReDim Preserve FIFTP(FIzCount)
                            Continue For
                        End If

                        tFileSP = False
                        For i2 = 1 To UBound(FIDisk)
                            ' Both sides are upper-cased and the local name acts as the Like
                            ' pattern, so wildcard characters such as * or ? in a local name would
                            ' match more names. A Version that CLng cannot convert throws into the
                            ' outer Catch and ends the method.
                            If UCase(FIFTP(FIzCount).Name) Like UCase(FIDisk(i2).Name) _
                               AndAlso UCase(FIFTP(FIzCount).Extension) Like UCase(FIDisk(i2).Extension) Then
                                ' tFileSP is set on any name and extension match, even an older
                                ' remote version. So an existing family never falls through to the
                                ' "new file" download below.
                                tFileSP = True
                                If CLng(FIFTP(FIzCount).Version) > CLng(FIDisk(i2).Version) Then


                                    If File.Exists(tAppExe + "\Temp\" + objFTP.FilesFTP(i)) Then
                                        File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                        DoWait()
                                        PCH("Deleted file: " + tAppExe + "\Temp\" + objFTP.FilesFTP(i), True, False, "")
                                    End If
                                    ' Each matching local entry with a lower version triggers its
                                    ' own download pass. If several old versions exist, the same
                                    ' remote file is fetched again and the copy in Programm is
                                    ' replaced each time.
                                    objFTP.DownloadFile(objFTP.FilesFTP(i), tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                    DoWait()
                                    sizeFile = objFTP.GetFtpFileSize(objFTP.FilesFTP(i))
                                    DoWait()
                                    If GetFileSize(tAppExe + "\Temp\" + objFTP.FilesFTP(i)) <> sizeFile Then
                                        File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                        DoWait()
                                        PCH("Download: " + tAppExe + "\Temp\" + objFTP.FilesFTP(i) + " is not complete! Error size!", True, False, "")
                                    Else
                                        Application.DoEvents()
                                        If File.Exists(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i)) Then
                                            File.Delete(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i))
                                            DoWait()
                                            PCH("Deleted file: " + OrdersFolder + "\Programm\" + objFTP.FilesFTP(i), True, False, "")
                                        End If
                                        File.Copy(tAppExe + "\Temp\" + objFTP.FilesFTP(i), OrdersFolder + "\Programm\" + objFTP.FilesFTP(i))
                                        IsCopyFileDL = True
                                        DoWait()
                                        If File.Exists(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i)) Then
                                            PCH("New version " + objFTP.FilesFTP(i) + " download complete!", True, False, "")
                                            Try
                                                ' The old version is removed only after the new file
                                                ' is confirmed in Programm. A failure to delete it
                                                ' is ignored.
                                                File.Delete(FIDisk(i2).FullPath)
                                                PCH("Delete old version " + FIDisk(i2).FullPath, True, False, "")
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                    End If
                                End If
                            End If
                        Next
                        ' Nothing local shares this name and extension, so the file is treated as
                        ' brand new and downloaded with the same size check.
                        If Not tFileSP Then
                            If File.Exists(tAppExe + "\Temp\" + objFTP.FilesFTP(i)) Then
                                File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                DoWait()
                                PCH("Deleted file: " + tAppExe + "\Temp\" + objFTP.FilesFTP(i), True, False, "")
                            End If
                            objFTP.DownloadFile(objFTP.FilesFTP(i), tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                            DoWait()
                            sizeFile = objFTP.GetFtpFileSize(objFTP.FilesFTP(i))
                            DoWait()
                            If GetFileSize(tAppExe + "\Temp\" + objFTP.FilesFTP(i)) <> sizeFile Then
                                File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                                PCH("Download: " + OrdersFolder + "\Programm\" + objFTP.FilesFTP(i) + " is not complete! Error size!", True, False, "")
                            Else
                                If File.Exists(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i)) Then
                                    File.Delete(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i))
                                    DoWait()
                                    PCH("Deleted file: " + OrdersFolder + "\Programm\" + objFTP.FilesFTP(i), True, False, "")
                                End If
                                File.Copy(tAppExe + "\Temp\" + objFTP.FilesFTP(i), OrdersFolder + "\Programm\" + objFTP.FilesFTP(i))
                                Application.DoEvents()
                                IsCopyFileDL = True
                                If File.Exists(OrdersFolder + "\Programm\" + objFTP.FilesFTP(i)) Then
                                    PCH("New file " + objFTP.FilesFTP(i) + " download complete!", True, False, "")
                                End If
                                File.Delete(tAppExe + "\Temp\" + objFTP.FilesFTP(i))
                            End If

                        End If
                    End If
                End If
            Next


            If IsCopyFileDL Then
                ' This runs only if something was copied. For every collected remote entry, it
                ' deletes local files of the same name and extension with a lower version. For
                ' example, with remote Foo at version 5 and Foo_3.dll and Foo_5.dll on disk,
                ' Foo_3.dll is deleted.
                For i = 1 To FIzCount
                    ReDim FIDisk(0)
                    FilesDisk = Directory.GetFiles(OrdersFolder + "\Programm", FIFTP(i).Name + "_*." + FIFTP(i).Extension)
                    Array.Sort(FilesDisk)
                    For Each tFilePath In FilesDisk
                        FIDisk(0) = GetFileVersionInfo(tFilePath)
                        If CLng(FIDisk(0).Version) < CLng(FIFTP(i).Version) Then
                            PCH("Delete old file:" + tFilePath, True, False, "")
                            File.Delete(tFilePath)
                        End If
                    Next
                Next
            End If

            ReDim FIDisk(0)
            ' ReDim to -1 gives an empty array. FIFTP is reused from index 0 to hold the local
            ' Programm entries that will be installed, again without the three excluded families.
            ReDim FIFTP(-1)
            FilesDisk = Directory.GetFiles(OrdersFolder + "\Programm", "*_*.*")
            Array.Sort(FilesDisk)
            FIzCount = -1
            For Each tFilePath In FilesDisk
                FIFile = GetFileVersionInfo(tFilePath)
                If Not UCase(FIFile.Name) Like UCase("CopyMaster*") Then
                    If Not UCase(FIFile.Name) Like UCase("TelraVex*") Then
                        If Not UCase(FIFile.Name) Like UCase("LoaderCM*") Then
                            FIzCount += 1
                            ReDim Preserve FIFTP(FIzCount)
                            FIFTP(FIzCount) = GetFileVersionInfo(tFilePath)
                        End If
                    End If
                End If
            Next
            ' dll and exe files are compared with the file version of the installed copy. Any
            ' other extension is copied only when absent and is never updated afterwards.
            For Each FI_File In FIFTP
                If UCase(FI_File.Extension) Like UCase("dll") _
                OrElse UCase(FI_File.Extension) Like UCase("exe") Then
                    ' IsCopyFileDL is reused here as a per-file flag that decides whether a staged
                    ' copy must be written.
                    IsCopyFileDL = False
                    ' The pattern has no wildcard, so this returns either the installed file or
                    ' nothing.
                    FilesDisk = Directory.GetFiles(AppDir(), FI_File.Name + "." + FI_File.Extension)
                    If FilesDisk.Length > 0 Then
                        Array.Sort(FilesDisk)
                        For Each tFilePath In FilesDisk
                            PCH("Check1:" + tFilePath, True, False, "")
                            FD_Ver = CommonNET.GetFileVersion(tFilePath)
                            FD_Version = FD_Ver.Major * 1000000000L + FD_Ver.Minor * 1000000L _
                                                          + FD_Ver.Build * 1000L + FD_Ver.Revision
                            If FD_Version < CLng(FI_File.Version) Then
                                Try
                                    ' IsReloadTelraVex is set whenever an installed file is older,
                                    ' even when a current staged copy already exists.
                                    IsReloadTelraVex = True
                                    IsCopyFileDL = True
                                    ' The newer file is staged next to the installed one as
                                    ' Name_new.ext rather than overwriting it.
                                    Dim newFN = AppDir() + FI_File.Name + "_new." + FI_File.Extension
                                    If File.Exists(newFN) Then
                                        FD_Ver = CommonNET.GetFileVersion(newFN)
                                        FD_Version = FD_Ver.Major * 1000000000L + FD_Ver.Minor * 1000000L _
                                                                      + FD_Ver.Build * 1000L + FD_Ver.Revision
                                        ' A staged copy that is itself outdated is deleted and
                                        ' replaced. One that is current is kept, and the copy is
                                        ' skipped.
                                        If FD_Version < CLng(FI_File.Version) Then
                                            File.Delete(newFN)
                                            Application.DoEvents()
                                            PCH("Delete old file:" + newFN, True, False, "")
                                        Else
                                            IsCopyFileDL = False
                                        End If
                                    End If
                                    If IsCopyFileDL Then
                                        File.Copy(FI_File.FullPath, newFN)
                                        Application.DoEvents()
                                        If File.Exists(AppDir() + FI_File.Name + "." + FI_File.Extension) Then
                                            PCH("Copy file: " + FI_File.FullPath + " to " + newFN, True, False, "")
                                        Else
                                            PCH("Error! Copy file: " + FI_File.FullPath + " to " + newFN, True, False, "")
                                        End If
                                    End If

                                Catch exception As System.Exception
                                    _Error = True
                                    _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
                                    _ErrorText = _ErrorText + "Error!" + vbCrLf + exception.Message + vbCrLf + exception.StackTrace + vbCrLf + exception.Source
                                    PCH(_ErrorText, True, False, "")

                                End Try
                            End If
                        Next
                    Else
                        ' There is no installed copy, so the file goes straight into AppDir under
                        ' its plain name.
                        File.Copy(FI_File.FullPath, AppDir() + FI_File.Name + "." + FI_File.Extension)
                        Application.DoEvents()
                        If File.Exists(AppDir() + FI_File.Name + "." + FI_File.Extension) Then
                            PCH("Copy file: " + FI_File.FullPath + " to " + AppDir() + FI_File.Name + "." + FI_File.Extension, True, False, "")
                        Else
                            PCH("Error! Copy file: " + FI_File.FullPath + " to " + AppDir() + FI_File.Name + "." + FI_File.Extension, True, False, "")
                        End If
                    End If
                Else
                    If File.Exists(AppDir() + FI_File.Name + "." + FI_File.Extension) Then
                        Continue For
                    End If
                    File.Copy(FI_File.FullPath, AppDir() + FI_File.Name + "." + FI_File.Extension)
                    Application.DoEvents()
                    If File.Exists(AppDir() + FI_File.Name + "." + FI_File.Extension) Then
                        PCH("Copy file: " + FI_File.FullPath + " to " + AppDir() + FI_File.Name + "." + FI_File.Extension, True, False, "")
                    Else
                        PCH("Error! Copy file: " + FI_File.FullPath + " to " + AppDir() + FI_File.Name + "." + FI_File.Extension, True, False, "")
                    End If
                End If
            Next

            Try
                ' Rotation order: the previous _old copy is deleted first because File.Move fails
                ' when the destination exists. Then the live loader moves to _old, and the staged
                ' _new becomes live. A failure is logged and returns early, skipping the
                ' CopyMaster.exe removal below.
                If File.Exists(AppDir() + "LoaderCM_new.exe") Then
                    If File.Exists(AppDir() + "LoaderCM_old.exe") Then
                        File.Delete(AppDir() + "LoaderCM_old.exe")
                        PCH("Delete old file:" + AppDir() + "LoaderCM_old.exe", True, False, "")
                        Application.DoEvents()
                    End If
                    If File.Exists(AppDir() + "LoaderCM.exe") Then
                        File.Move(AppDir() + "LoaderCM.exe", AppDir() + "LoaderCM_old.exe")
                        PCH("Move: " + AppDir() + "LoaderCM.exe to " + AppDir() + "LoaderCM_old.exe", True, False, "")
                        Application.DoEvents()
                    End If
                    File.Move(AppDir() + "LoaderCM_new.exe", AppDir() + "LoaderCM.exe")
                    PCH("Move: " + AppDir() + "LoaderCM_new.exe to " + AppDir() + "LoaderCM.exe", True, False, "")
                    Application.DoEvents()
                End If
            Catch exception As System.Exception
                _Error = True
                _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Error!" + vbCrLf + exception.Message + vbCrLf + exception.StackTrace + vbCrLf + exception.Source
                PCH(_ErrorText, True, False, "")
                Return
            End Try

            Try
                ' Any CopyMaster.exe in AppDir is removed. Errors are ignored.
                If File.Exists(AppDir() + "CopyMaster.exe") Then
                    File.Delete(AppDir() + "CopyMaster.exe")
                    Application.DoEvents()
                End If
            Catch exception As System.Exception

            End Try

        Catch exception As System.Exception
            _Error = True
            _ErrorText = _ErrorText + Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText + "Error!" + vbCrLf + exception.Message + vbCrLf + exception.StackTrace + vbCrLf + exception.Source
            PCH(_ErrorText, True, False, "")
        End Try

    End Sub
End Class
End Namespace
