' Wraps remote file transfer for data import by delegating every list, size, transfer, delete and
' directory call to the shared FtpWebProxy.WebFileManager instance, which this class initializes
' in the RemoteHostFTPServer setter. The remote working directory lives only in m_sRemotePath and
' is joined to file names with "/", while local paths are joined with "\". TransfertFile drives
' batch work: it turns a file name or wildcard mask into a list, then uploads or downloads each
' entry, retrying and checking sizes on download. Transfer failures are caught rather than thrown;
' most of them set the shared _Error flag and are logged through AddMessage, so callers read
' ErrorFTP afterwards.
Imports System
Imports System.IO
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Threading
Imports BRIVABEX
Namespace DataImport
''' <summary>
''' Class wrapping FTP functionality
''' </summary>
Public Class FTP
    Private strSendFileName As String
    Private strRemotePath As String
    Private bSendMode As Boolean
    Private byteTypeTransfert As Byte
    Private FilesLocal() As String
    Public FilesFTP() As String
    '
    Private PathIn As String
    Private PathOut As String
    ''' <summary>
    ''' Expected file names supplied by callers; a wildcard download reports each nonblank name here
    ''' that is absent from the server listing, and Nothing entries are replaced in place by empty
    ''' strings.
    ''' </summary>
    Public FilesFTPfromBase() As String
    Private LocalDirForFTP As String
    ''' <summary>
    ''' Reset to zero at the start of each TransfertFile call and raised once per file handled, so
    ''' it only reflects the latest batch.
    ''' </summary>
    Private _TransfertFileCount As Integer

    Private m_sRemoteHost As String
    ''' <summary>
    ''' Current remote directory; ChangeFtpDirectory, the RemotePath property and TransfertFile all
    ''' write it, and every remote path built by the list, size, download, single-file upload and
    ''' delete methods starts with it.
    ''' </summary>
    Private m_sRemotePath As String
    Private m_sRemoteUser As String
    Private m_sRemotePassword As String
    Private m_sMess As String
    Private m_iRemotePort As Integer
    Private m_iBytes As Integer
    Private m_objClientSocket As Socket

    Private m_iRetValue As Int32
    Private m_bLoggedIn As Boolean
    Public m_sMes, m_sReply As String
    ''' <summary>
    ''' Shared, so an error set by one FTP object is seen by every other instance until something
    ''' clears it.
    ''' </summary>
    Private Shared _Error As Boolean
    Public Const BLOCK_SIZE As Integer = 512
    ''' <summary>
    ''' A Visual Basic array bound is an upper index, so this buffer holds BLOCK_SIZE + 1 = 513
    ''' bytes.
    ''' </summary>
    Private m_aBuffer(BLOCK_SIZE) As [Byte]
    Private ASCII As System.Text.Encoding = System.Text.Encoding.ASCII
    Private HEB As System.Text.Encoding = System.Text.Encoding.GetEncoding(1255)  ' 1255: Hebrew; 1252: Windows-1252
    ''' <summary>
    ''' Selects which closing routine TransfertFile calls in its Finally block.
    ''' </summary>
    Public flag_bool As Boolean
    Private m_sMessageString As String
    Private i_UploadByte As Integer
    Private i_DownloadByte As Integer
    Private i_UploadTicks As Long
    Private i_DownloadTicks As Long
    Private i_TypeProcess As Byte
    Private i_UploadFileSize As Long
    Private i_DownloadFileSize As Long
    Private Shared receiveDone As ManualResetEvent = New ManualResetEvent(False)
    Private Shared response As String = String.Empty
    Public m_AllMessage As Boolean = True
    ''' <summary>
    ''' Text appended to the rotating log file by SaveFTPLog and emptied by ClearLogFTP.
    ''' </summary>
    Private _LogFTP As String
    Private _PassiveMode As Boolean
    Private _IsUnicode As Boolean
    Private Shared FileOutput As FileStream
    Private Shared readclose As System.Threading.Mutex

    ''' <summary>
    ''' Routes log text to PCH with the fixed arguments True, False and ""; the size note in
    ''' TransfertFile calls PCH directly with the two flags reversed.
    ''' </summary>
    Public Shared Sub AddMessage(ByVal strMessage As String)
        PCH(strMessage, True, False, "")
    End Sub
    '''  <summary>
    '''  Accessor for 'RemoteHostFTPServer' property. RemoteHostFTPServer contains the
    '''  network name of the remote host server.
    '''  </summary>
    Public Property RemoteHostFTPServer() As String
        Get
            Return m_sRemoteHost
        End Get
        Set(ByVal value As String)
            ' Resolving the name first means an unknown host throws from Dns.GetHostEntry before
            ' the transfer manager is initialized or the stored host changes.
            Dim address As IPAddress
            address = Net.Dns.GetHostEntry(value).AddressList(0)
            ' The manager is initialized with the host that FindMatchingHost returns for the given
            ' name, not necessarily with the raw value.
            Dim Server = New FtpWebProxy.HostHelper().FindMatchingHost(value)
            FtpWebProxy.WebFileManager.GetInstance().Initialize(Server)
            AddMessage("WebFileManager server:" & Server & "  dll:" & verFtpWebProxy)
            m_sRemoteHost = value
            ' The shared error flag is cleared only after initialization succeeds, so choosing a
            ' server starts a clean error state.
            _Error = False
        End Set
    End Property

    '''  <summary>
    '''  Accessor for 'RemotePort' propery. RemotePort contains the
    '''  port number on the remote host server to connect
    '''  </summary>
    Public Property RemotePort() As Integer
        Get
            Return m_iRemotePort
        End Get
        Set(ByVal value As Integer)
            m_iRemotePort = value
        End Set
    End Property

    '''  <summary>
    '''  Accessor for 'RemotePath' property. RemotePath contains the
    '''  path to the working directory.
    '''  </summary>
    Public Property RemotePath() As String
        Get
            Return m_sRemotePath
        End Get
        Set(ByVal value As String)
            m_sRemotePath = value
        End Set
    End Property

    '''  <summary>
    '''  Accessor for 'RemotePassword' property
    '''  </summary>
    Public Property RemotePassword() As String
        Get
            Return m_sRemotePassword
        End Get
        Set(ByVal value As String)
            m_sRemotePassword = value
        End Set
    End Property
    Public Property RemoteUser() As String
        Get
            Return m_sRemoteUser
        End Get
        Set(ByVal value As String)
            m_sRemoteUser = value
        End Set
    End Property

    Public Property MessageString() As String
        Get
            Return m_sMessageString
        End Get
        Set(ByVal value As String)
            m_sMessageString = value
        End Set
    End Property
    Public Property DownloadByte() As Integer
        Get
            Return i_DownloadByte
        End Get
        Set(ByVal value As Integer)
            i_DownloadByte = value
        End Set
    End Property
    Public ReadOnly Property TransfertFileCount() As Integer
        Get
            Return _TransfertFileCount
        End Get
    End Property
    Public ReadOnly Property LogFTP() As String
        Get
            Return _LogFTP
        End Get
    End Property
    ''' <summary>
    ''' Accessor for 'PassiveMode' property
    ''' </summary>
    Public Property PassiveMode() As Boolean
        Get
            Return _PassiveMode
        End Get
        Set(ByVal Value As Boolean)
            _PassiveMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the shared _Error flag; TransfertFile clears it before each download
    ''' attempt and tests it to stop a batch.
    ''' </summary>
    Public Property ErrorFTP() As Boolean
        Get
            Return _Error
        End Get
        Set(ByVal value As Boolean)
            _Error = value
        End Set
    End Property

    Public Property IsUnicode() As Boolean
        Get
            Return _IsUnicode
        End Get
        Set(ByVal value As Boolean)
            _IsUnicode = value
        End Set
    End Property

    ''' <summary>
    ''' State object for reading FTP data
    ''' </summary>
    Public Class StateObject
        Public workSocket As Socket 'Socket object for the state object
        Public Const BufferSize As Integer = 512 'Maximum size of data that can be read
        ''' <summary>
        ''' Declared with bound BufferSize, so it holds 513 bytes.
        ''' </summary>
        Public buffer(BufferSize) As Byte
        Public sb As New StringBuilder 'Contains data read from server
        Public Sub New()
            workSocket = Nothing
        End Sub
    End Class 'StateObject
    ''' <summary>
    ''' On any exception, returns an empty array (UBound -1) and sets the error flag, which
    ''' TransfertFile treats as "no files".
    ''' </summary>
    Public Function GetFtpFileList(ByVal sMask As String) As String()
        Try
            Return FtpWebProxy.WebFileManager.GetInstance().GetRemoteFileList(m_sRemotePath, sMask)
        Catch exp As Exception
            AddMessage("GetFtpFileList " & exp.Message)
            ErrorFTP = True
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Returns -1 when the size cannot be read; unlike the other wrappers, it logs the failure but
    ''' leaves the error flag untouched, and TransfertFile skips the size check for -1.
    ''' </summary>
    Public Function GetFtpFileSize(ByVal sFileName As String) As Long
        Dim FileSize As Long = -1
        Try
            FileSize = FtpWebProxy.WebFileManager.GetInstance().GetRemoteFileSize(m_sRemotePath + "/" + sFileName)
        Catch exp As Exception
            AddMessage(exp.Message)
        End Try
        Return FileSize
    End Function

    '''<summary>
    '''  Method to mark the connection as logged in
    '''</summary>
    '''
    '''  <returns>
    '''  Always True
    '''  </returns>
    '''
    Public Function Login() As Boolean
        ' Only sets the flag that Cleanup resets; no server contact happens here.
        m_bLoggedIn = True
        Return m_bLoggedIn
    End Function

    Public Sub SetBinaryMode(ByVal bMode As Boolean)
    End Sub

    Public Sub SetPassiveMode()
    End Sub

    'Download file from FTP server

    ''' <summary>
    ''' Download the file from remote host
    ''' </summary>
    Public Sub DownloadFile(ByVal sFileName As String)
        ' Downloads to a local file of the same name, overwriting.
        DownloadFile(sFileName, "", True)
    End Sub

    Public Sub DownloadFile(ByVal sFileName As String, ByVal bOverwrite As Boolean)
        DownloadFile(sFileName, "", bOverwrite)
    End Sub

    ''' <summary>
    ''' Downloads the specified file to the user-specified filename. If the
    ''' local file name if blank, the file is downloaded to the current
    ''' working directory.
    ''' </summary>
    ''' <param name="sFileName">Remote file name</param>
    ''' <param name="sLocalFileName">Local file name to be written</param>
    Public Sub DownloadFile(ByVal sFileName As String, ByVal sLocalFileName As String)
        Try
            DownloadFile(sFileName, sLocalFileName, True)
        Catch exp As Exception
            _Error = True
            AddMessage(exp.Message)
        End Try
    End Sub


    Private Shared Sub ReceiveCallback(ByVal ar As IAsyncResult)
    End Sub
    ''' <summary>
    ''' Downloads the specified file to the user-specified filename. If the
    ''' local file name if blank, the file is downloaded to the current
    ''' working directory.
    ''' </summary>
    ''' <param name="sFileName">Remote file name</param>
    ''' <param name="sLocalFileName">Local file name to be written</param>
    Public Sub DownloadFile(ByVal sFileName As String, ByVal sLocalFileName As String, ByVal bOverwrite As Boolean)
        ' sLocalFileName must not be Nothing, since Equals is called on it outside the Try block.
        If sLocalFileName.Equals("") Then
            sLocalFileName = sFileName
        End If
        Try
            ' Arguments are local path, remote path, a direction flag (False here, True in the
            ' upload methods) and the overwrite choice; the remote path is the stored directory
            ' plus "/" plus the name.
            FtpWebProxy.WebFileManager.GetInstance().TransferFile(sLocalFileName, m_sRemotePath + "/" + sFileName, False, bOverwrite)
            ' Lets the Windows Forms message loop run so the UI stays responsive between
            ' transfers.
            Windows.Forms.Application.DoEvents()
        Catch exp As Exception
            _Error = True
            AddMessage("FTP.DownloadFile: " & sFileName & vbCrLf & exp.Message)
        End Try
    End Sub

    ' Upload file on FTP server
    ''' <summary>
    ''' Uploads the specified file to the remote host
    ''' </summary>
    ''' <param name="sFileName">File to be upload, with optional path</param>
    Public Sub UploadFile(ByVal sFileName As String)
        UploadFile(sFileName, True)
    End Sub

    ''' <summary>
    ''' Uploads the specified file to the remote host
    ''' </summary>
    ''' <param name="sFileName">File to be upload, with optional path</param>
    ''' <param name="bOverwrite"> Overwrite file or resume if it exists </param>
    Public Sub UploadFile(ByVal sFileName As String, ByVal bOverwrite As Boolean)
        ' Example: with the stored directory "in", "C:\out\a.txt" is sent as "in/a.txt".
        Try
            ' The file is read from the given path and keeps only its name on the server.
            FtpWebProxy.WebFileManager.GetInstance().TransferFile(sFileName, m_sRemotePath + "/" + IO.Path.GetFileName(sFileName), True, bOverwrite)
        Catch exp As Exception
            _Error = True
            AddMessage(exp.Message)
        End Try
    End Sub
    Public Sub UploadFile(ByVal sFileName As String, ByVal LocalPath As String, ByVal RemotePath As String, Optional ByVal bOverwrite As Boolean = True)
        Try
            ' Uses the RemotePath argument rather than the stored directory; sFileName must be a
            ' bare name, since it is appended to both paths, e.g. "C:\out" and "a.txt" give
            ' "C:\out\a.txt" and "in/a.txt".
            FtpWebProxy.WebFileManager.GetInstance().TransferFile(LocalPath + "\" + sFileName, RemotePath + "/" + sFileName, True, bOverwrite)
        Catch exp As Exception
            _Error = True
            AddMessage(exp.Message)
            Dim fSize As Long
            fSize = CommonNET.GetFileSize(LocalPath + "\" + sFileName)
            ' After a failure, the local size is logged only for files above 1,000,000 bytes, e.g.
            ' a 2,500,000-byte file adds a size line.
            If fSize > 1000000 Then
                AddMessage("Size " & LocalPath + "\" + sFileName & " : " & fSize)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the specified file from the remote host
    ''' </summary>
    ''' <param name="sFileName">Name of the file to be deleted</param>
    Public Function DeleteFtpFile(ByVal sFileName As String) As Boolean
        Try
            ' Returns the manager's result, or False after an exception.
            Return FtpWebProxy.WebFileManager.GetInstance().DeleteRemoteFile(m_sRemotePath + "/" + sFileName)
        Catch exp As Exception
            _Error = True
            AddMessage(exp.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Creates the specified directory on the remote host
    ''' </summary>
    ''' <param name="sDirName">Name of the directory to be created</param>
    Public Function CreateFtpDirectory(ByVal sDirName As String) As Boolean
        Try
            ' The directory name is passed as given, not joined with the stored remote directory.
            Return FtpWebProxy.WebFileManager.GetInstance().CreateDirectory(sDirName)
        Catch exp As Exception
            _Error = True
            AddMessage(exp.Message)
        End Try
        Return False
    End Function

    '''<summary>
    '''  Method to change the current working DIR on the FTP server
    '''</summary>
    '''
    '''<param name="sDirName">
    '''  String containing the directory name to change to
    '''</param>
    '''
    '''<returns>
    '''  Boolean value, always true
    '''</returns>
    Public Function ChangeFtpDirectory(ByVal sDirName As String) As Boolean
        ' Only stores the new path; nothing checks that it exists, and it takes effect on the next
        ' list, size, download, single-file upload or delete call.
        m_sRemotePath = sDirName
        Return True
    End Function

    '''<summary>
    '''  Method to obtain the current working directory from the remote host
    '''</summary>
    '''
    '''<returns>String value containing the remote working directory.</returns>
    Public Function GetCurrentFtpDirectory() As String
        Return m_sRemotePath
    End Function

    Public Sub CloseConnection()
    End Sub

    Public Sub CheckCloseConnection()
    End Sub

    Private Sub ReadReply()
    End Sub

    '''<summary>
    '''  Member function to reset the login state for the next connection
    '''</summary>
    Private Sub Cleanup()
        ' Clears the flag that Login sets.
        m_bLoggedIn = False
    End Sub

    Private Function ReadLine(Optional ByVal bClearMes As Boolean = False) As String
        Return ""
    End Function

    Private Sub SendCommand(ByVal sCommand As String)
    End Sub

    Private Function CreateDataSocket() As Socket
        Return Nothing
    End Function
    Public Property SendFileName() As String
        Get
            Return strSendFileName
        End Get
        Set(ByVal value As String)
            strSendFileName = value
        End Set
    End Property

    Public Property SendMode() As Boolean
        Get
            Return bSendMode
        End Get
        Set(ByVal value As Boolean)
            bSendMode = value
        End Set
    End Property
    Private Sub Initialize()
        Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub TransfertFile(ByVal LocalPath As String, ByVal RemotePath As String, _
                             Optional ByVal FileName As String = "*", _
                             Optional ByVal SendFile As Boolean = False, _
                             Optional ByVal Overwrite As Boolean = True, _
                             Optional ByVal CreateFTPDir As Boolean = False)
        ' Counting restarts for every call, so TransfertFileCount never spans two batches.
        _TransfertFileCount = 0
        AddMessage("TF " & IIf(SendFile, "send ", "download ") & FileName)
        Try
            Dim i, j, k As Integer
            Dim Exist As Boolean
            Dim FileNameLoc As String
            FileNameLoc = ""
            ' The parameter shadows the property, so Me. is needed to store it as the remote
            ' directory used by GetFtpFileList, GetFtpFileSize and DownloadFile.
            Me.RemotePath = RemotePath
            If SendFile Then 'send
                AddMessage("Start send!")
                ' A "*" or "?" anywhere in the name marks a mask to be expanded; any other value
                ' is treated as one exact file name.
                If InStr(FileName, "*") > 0 Or InStr(FileName, "?") > 0 Then  'send file group
                    FilesLocal = Directory.GetFiles(LocalPath, FileName)
                    For i = 0 To UBound(FilesLocal)
                        FilesLocal(i) = CommonNET.GetFileName(FilesLocal(i))
                    Next
                Else
                    ReDim FilesLocal(0)
                    FilesLocal(0) = FileName
                End If
                ' An empty match leaves UBound at -1, so the send loop below does not run.
                If UBound(FilesLocal) < 0 Then AddMessage("Files not found!")
                For i = 0 To UBound(FilesLocal)
                    ' A missing local file shows a message box and stops the rest of the batch,
                    ' not just that file.
                    If File.Exists(LocalPath & "\" & FilesLocal(i)) = False Then
                        MsgBox("File " & LocalPath & "\" & FilesLocal(i) & " is not found!", MsgBoxStyle.Critical)
                        Exit For
                    End If
                    If Login() Then
                        Windows.Forms.Application.DoEvents()
                        If _PassiveMode Then SetPassiveMode()
                        SetBinaryMode(True)
                        AddMessage("Start send file: " & LocalPath & "\" & FilesLocal(i))
                        UploadFile(FilesLocal(i), LocalPath, RemotePath)
                        ' When the first upload leaves the error flag set and CreateFTPDir is on,
                        ' the flag is cleared, the remote directory is created and the upload is
                        ' tried once more.
                        If _Error And CreateFTPDir Then
                            _Error = False
                            CreateFtpDirectory(RemotePath)
                            UploadFile(FilesLocal(i), LocalPath, RemotePath)
                        End If
                        ' Raised for each file that reached the upload, whatever the outcome of
                        ' the retry.
                        _TransfertFileCount += 1
                        AddMessage("Ok!")
                    End If
                Next
                AddMessage("Send complete!")
                AddMessage("--------")
            Else ' download file
                Dim CountFiles As Integer
                CountFiles = 0
                If _Error Then PCH("Error! Download!", True, False, "")
                ' A wildcard download lists the server directly with the mask.
                If InStr(FileName, "*") > 0 Or InStr(FileName, "?") > 0 Then  'download file group
                    FilesFTP = GetFtpFileList(FileName)
                    ' Returning inside Try still runs the Finally block, so the connection routine
                    ' is called.
                    If m_sRemotePath = "" Then
                        AddMessage("Directory is not found!")
                        Return
                    End If
                    ' The expected-name check runs only when the listing has no more entries than
                    ' FilesFTPfromBase, e.g. 3 listed against 5 expected runs it, 6 listed against
                    ' 5 skips it.
                    If UBound(FilesFTP) <= UBound(FilesFTPfromBase) Then
                        For i = 0 To UBound(FilesFTPfromBase)
                            FilesFTPfromBase(i) = IIf(FilesFTPfromBase(i) Is Nothing, "", FilesFTPfromBase(i))
                            If FilesFTPfromBase(i).Trim <> "" Then
                                Exist = False
                                For j = 0 To UBound(FilesFTP)
                                    If FilesFTP(j) = FilesFTPfromBase(i) Then
                                        Exist = True
                                        Exit For
                                    End If
                                Next
                                If Exist = False Then
                                    PCH("File: " & FilesFTPfromBase(i) & " is not found!", True, False, "")
                                End If
                            End If
                        Next
                    End If
                Else
                    ReDim FilesFTP(0)
                    ' For an HTML name under a path containing "upload/orders" (both
                    ' case-insensitive), the listing mask swaps the extension, e.g. "a.html" lists
                    ' "a.*"; otherwise the whole directory is listed.
                    If InStr(FileName, ".HTML", CompareMethod.Text) > 0 AndAlso InStr(RemotePath, "upload/orders", CompareMethod.Text) > 0 Then
                        FilesFTP = GetFtpFileList(Replace(FileName, ".html", ".*", , , CompareMethod.Text))
                    Else
                        FilesFTP = GetFtpFileList("*.*")
                    End If
                    PCH("FTP-Directory: " & UBound(FilesFTP) & " files.", True, False, "")
                    ' BinarySearch needs a sorted array; it returns a negative index when the
                    ' exact name is absent.
                    Array.Sort(FilesFTP)
                    i = Array.BinarySearch(FilesFTP, FileName)
                    If i < 0 Then
                        ' Not found becomes a single empty entry, which the loop below skips and
                        ' which triggers the "Files not found!" message.
                        ReDim FilesFTP(0)
                        FilesFTP(0) = ""
                    Else
                        ' The match is moved to slot 0 and the array is cut to that one element.
                        FilesFTP(0) = FilesFTP(i)
                        ReDim Preserve FilesFTP(0)
                    End If
                End If
                ' Covers both an empty listing and the single blank entry left by a failed
                ' exact-name search.
                If UBound(FilesFTP) < 0 OrElse (UBound(FilesFTP) = 0 AndAlso FilesFTP(0) = "") Then AddMessage("Files not found!")
                If _Error Then PCH("Error! Download1!", True, False, "")
                k = 0
                For i = 0 To UBound(FilesFTP)
                    If FilesFTP(i).Trim <> "" Then
                        ' Path separators in server names become underscores, e.g. "sub/a.txt" is
                        ' saved locally as "sub_a.txt".
                        FileNameLoc = Replace(FilesFTP(i), "\", "_")
                        FileNameLoc = Replace(FileNameLoc, "/", "_")
                        ' With Overwrite set, an existing local copy is deleted before the download.
                        If Overwrite AndAlso File.Exists(LocalPath & "\" & FileNameLoc) Then
                            File.Delete(LocalPath & "\" & FileNameLoc)
                            AddMessage(vbCrLf & "File " & LocalPath & "\" & FileNameLoc & " deleted (duplicate)!")
                        End If
                        AddMessage("Start download file: " & FilesFTP(i))
                        If FileNameLoc <> FilesFTP(i) Then
                            AddMessage("Local name: " & FileNameLoc)
                        End If
                        ' Exist is reused to hold the error flag from before this file; it is
                        ' merged back after the retries, so an earlier error survives the clearing
                        ' inside the loop.
                        Exist = _Error
                        Dim fileSize As Integer
                        ' The Long size is stored in an Integer; -1 still means the server gave no
                        ' size.
                        fileSize = GetFtpFileSize(FilesFTP(i))
                        PCH(" (Size: " & fileSize & ")", False, True, "")
                        ' The threshold is in megabytes, e.g. a 15,728,640-byte file is reported
                        ' as 15 MB once it exceeds MinFileSizeMbForMessage MB.
                        If fileSize > MinFileSizeMbForMessage * 1024 * 1024 Then
                            PCH("File: " & FilesFTP(i) & " is very large(" & Math.Round(fileSize / (1024 * 1024), 1) & " MB)!", True, False, "")
                            Windows.Forms.Application.DoEvents()
                        End If
                        If Overwrite Then
                            ' Up to three attempts, but only a missing local file with no error
                            ' flag leads to another try; any flagged error ends the whole transfer
                            ' after the pause below.
                            For j = 0 To 2
                                ErrorFTP = False
                                DownloadFile(FilesFTP(i), LocalPath & "\" & FileNameLoc)
                                If File.Exists(LocalPath & "\" & FileNameLoc) Then
                                    ' A size mismatch is not retried; it ends the whole transfer. A size the
                                    ' server could not give (-1) is not compared.
                                    ' Non-HTML files are deleted, but an HTML file is kept.
                                    If fileSize >= 0 AndAlso CommonNET.GetFileSize(LocalPath & "\" & FileNameLoc) <> fileSize Then
                                        _Error = True
                                        PCH("File: " & LocalPath & "\" & FileNameLoc & " no correct size! (<> " & fileSize & ")", True, False, "")
                                        Try
                                            Windows.Forms.Application.DoEvents()
                                            If InStr(FileNameLoc, ".html", CompareMethod.Text) = 0 Then  ' HTML
                                                System.IO.File.Delete(LocalPath & "\" & FileNameLoc)
                                            End If
                                            Windows.Forms.Application.DoEvents()
                                        Catch exp As Exception
                                            PCH("Error delete file: " & LocalPath & "\" & FileNameLoc, True, False, "")
                                        End Try
                                        Exit Sub
                                    ElseIf Not _Error Then
                                        Exit For
                                    End If
                                End If
                                ' Pauses and collects before the next attempt or before deciding
                                ' to stop.
                                CommonNET.SleepTime(2)
                                GC.Collect(0)
                                Windows.Forms.Application.DoEvents()
                                ' An error here ends the whole TransfertFile call, so later files
                                ' in the list are not downloaded.
                                If _Error Then
                                    PCH("Error download! Exit TransfertFile!", True, False, "")
                                    Exit Sub
                                End If
                            Next
                            If _Error Then PCH("Error! Download " & FilesFTP(i), True, False, "")
                            ' j holds the index where the loop stopped, e.g. success on the second
                            ' try leaves j = 1 and logs "Attempt: 2".
                            If j > 0 Then AddMessage("Attempt: " & j + 1)
                            ' Restores any error flag that was set before this file.
                            _Error = Exist Or _Error
                            CountFiles += 1
                            _TransfertFileCount += 1
                        Else
                            ' Without Overwrite, no download is made; the entry is only logged.
                            AddMessage(LocalPath & "\" & FileNameLoc & " is found!")
                        End If
                        ' Counts nonblank entries handled, whether downloaded or only logged, and
                        ' decides whether "Download complete!" is written.
                        k += 1
                    End If
                    Windows.Forms.Application.DoEvents()
                Next
                ' For "*.*" and for "*" the count is compared with the number of files listed.
                If CountFiles <> FilesFTP.Length And FileName = "*.*" Then
                    AddMessage("Error! In FTP~Directory " & UBound(FilesFTP) & " files. Download " & CountFiles & " files!")
                End If
                If CountFiles <> FilesFTP.Length And FileName = "*" Then
                    AddMessage("Error! In FTP~Directory " & UBound(FilesFTP) & " files. Download " & CountFiles & " files!")
                End If
                If k > 0 Then AddMessage("Download complete!")
            End If

        Catch exp As Exception
            ' Any unexpected exception in either branch is logged and turned into the shared error
            ' flag instead of reaching the caller.
            AddMessage("Specific Error= " & exp.Message & vbCrLf)
            _Error = True
        Finally
            ' Runs on every exit path, including the early Returns and Exit Subs above.
            If flag_bool Then
                CloseConnection()
            Else
                CheckCloseConnection()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Appends _LogFTP to one of three rotating files, FTPLog_1.txt to FTPLog_3.txt, in the startup
    ''' folder; the current index is kept in the INI setting FTPLog_Num.
    ''' </summary>
    Private Sub SaveFTPLog()
        Dim strFile, rez As String
        Dim i_FileLog As Integer

        Try
            ' A numeric setting outside 1 to 3 is reset to 1.
            rez = CommonNET.GetParamINI("FTPLog_Num", "1")
            If IsNumeric(rez) Then
                i_FileLog = CInt(rez)
                If i_FileLog > 3 Or i_FileLog < 1 Then i_FileLog = 1
            End If
            strFile = Application.StartupPath & "\FTPLog_" & Format(i_FileLog, "0") & ".txt"
            If File.Exists(strFile) Then
                ' Over 5,000,000 bytes, the index moves on and wraps 3 to 1, then is saved, e.g. a
                ' 6 MB FTPLog_3.txt sends writing to FTPLog_1.txt; the next file is appended to,
                ' not emptied.
                If CommonNET.GetFileSize(strFile) > 5000000 Then 'more 5Mb
                    i_FileLog += 1
                    i_FileLog = IIf(i_FileLog > 3, 1, i_FileLog)
                    CommonNET.SetParamINI("FTPLog_Num", Format(i_FileLog, "0"))
                    strFile = Application.StartupPath & "\FTPLog_" & Format(i_FileLog, "0") & ".txt"
                End If
            End If
            Dim sw As StreamWriter
            ' AppendText creates the file if it does not exist.
            sw = File.AppendText(strFile)
            sw.WriteLine(_LogFTP)
            sw.Close()
        Catch E As Exception
            ' Errors are shown to the user in a message box instead of being logged.
            MsgBox(E.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the lowercase form of the hex string that the MD5 object's DigestStrToHexStr
    ''' produces for the text.
    ''' </summary>
    Private Function GetMD5(ByVal Text As String) As String
        Dim oMD5 As New MD5()
        GetMD5 = LCase(oMD5.DigestStrToHexStr(Text))
    End Function
    ''' <summary>
    ''' Empties the text SaveFTPLog writes, so the next save starts from new entries only.
    ''' </summary>
    Public Sub ClearLogFTP()
        _LogFTP = ""
    End Sub
End Class
End Namespace
