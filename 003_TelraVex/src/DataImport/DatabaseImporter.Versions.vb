' Runs per-branch maintenance checks and uploads a file for a client, using the shared SQL Server
' connection conCopyM_Exec and the _Error and _ErrorText fields of DatabaseImporter. The two check
' routines read a value (the .NET framework text, or the current database's compatibility level)
' and store it with SetParamWEB under a key suffixed by the three-digit Branch number, but only
' when GetParamWEB returns something different. The upload resolves a client number, checks
' FTP_Dir and sends the file through objFTP. A last function calls a web endpoint and reports
' success from the response body.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports BRIVABEX.MailTools
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports C1.C1Zip

Namespace DataImport
    Partial Public Class DatabaseImporter



        ''' <summary>
        ''' Failures here are appended to _ErrorText with a timestamp; only the MySqlException
        ''' branch also passes the text to PCH.
        ''' </summary>
        Public Sub CheckVersionNet()
            Dim cmdSQLSrvExec As New SqlCommand
            PCH("Check Version .Net", True, False, "")
            Try
                ' Truncated to at most 250 characters, so the compare below works on the same text
                ' that gets stored.
                Dim Version_NET = Left(CommonNET.CheckFramework, 250)
                ' The key pads Branch to three digits, e.g. Branch 7 gives "NET_VERSION_007", so
                ' each branch keeps its own value.
                If GetParamWEB("NET_VERSION_" & Format(Branch, "000"), "", False, "") <> Version_NET Then
                    SetParamWEB("NET_VERSION_" & Format(Branch, "000"), Version_NET, ".NET version")
                End If

            Catch MyEx As MySqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQL  Error!" & vbNewLine & MyEx.Message & vbNewLine & MyEx.StackTrace & vbNewLine & MyEx.Source
                PCH(_ErrorText, True, False, "")
            Catch ExSQL As SqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error! Error N " & ExSQL.Number & vbNewLine & ExSQL.Message & vbNewLine & ExSQL.Procedure
            Catch ExOrcl As OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ExOrcl.Message & vbNewLine & ExOrcl.StackTrace & vbNewLine & ExOrcl.Source
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            End Try

        End Sub
        ''' <summary>
        ''' Stores the current database's compatibility level per branch, in the same
        ''' write-only-on-change way as CheckVersionNet.
        ''' </summary>
        Public Sub CheckParamMSSQL()
            Dim cmdSQLSrvExec As New SqlCommand
            PCH("Check Param MS SQL", True, False, "")
            Try

                ' _Error is cleared before ConnectMSSQL so that a value left by an earlier call
                ' cannot look like a failed connect.
                If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                    _Error = False
                    ConnectMSSQL(False)
                    If _Error Then Exit Sub
                End If

                cmdSQLSrvExec.Connection = conCopyM_Exec
                ' DB_NAME() restricts the query to the database the open connection is using.
                cmdSQLSrvExec.CommandText = "SELECT compatibility_level FROM sys.databases WHERE name Like DB_NAME()"
                ' ExecuteScalar returns a number, which is converted to text for the compare, e.g.
                ' 150 becomes "150".
                Dim Compatibility_level As String = cmdSQLSrvExec.ExecuteScalar()
                If GetParamWEB("BASE_LEVEL_" & Format(Branch, "000"), "", False, "") <> Compatibility_level Then
                    SetParamWEB("BASE_LEVEL_" & Format(Branch, "000"), Compatibility_level, "compatibility_level")
                End If


            Catch MyEx As MySqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQL  Error!" & vbNewLine & MyEx.Message & vbNewLine & MyEx.StackTrace & vbNewLine & MyEx.Source
                PCH(_ErrorText, True, False, "")
            Catch ExSQL As SqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error! Error N " & ExSQL.Number & vbNewLine & ExSQL.Message & vbNewLine & ExSQL.Procedure
            Catch ExOrcl As OleDbException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ExOrcl.Message & vbNewLine & ExOrcl.StackTrace & vbNewLine & ExOrcl.Source
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            End Try

        End Sub
        Public Sub CheckUploadFileForClients()
        End Sub
        ''' <summary>
        ''' Either ClientNum is given or it is looked up from ClientID; any failure sets _Error or
        ''' appends to _ErrorText and ends the call early.
        ''' </summary>
        Public Sub UploadFileForClient(PathFile As String, Optional ClientNum As Integer = 0, Optional ClientID As Integer = 0)
            Dim cmdSQLSrvExec As New SqlCommand
            ' Checked before any connection is opened, so a missing file never touches the
            ' database.
            If Not File.Exists(PathFile) Then
                PCH("Upload File for Client: " & PathFile & " is not found!", True, False, "")
                _Error = True
                Exit Sub
            End If
            Try

                If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
                    _Error = False
                    ConnectMSSQL(False)
                    If _Error Then Exit Sub
                End If


                ' The lookup runs only when no ClientNum was passed and ClientID is positive; an
                ' explicit ClientNum wins.
                If ClientNum = 0 AndAlso ClientID > 0 Then
                    cmdSQLSrvExec.Connection = conCopyM_Exec
                    cmdSQLSrvExec.CommandText = "SELECT ClientNum FROM Clients WHERE ClientID = " & ClientID
                    ' When no row matches, ExecuteScalar returns Nothing, which becomes 0 and is
                    ' rejected by the check below.
                    ClientNum = cmdSQLSrvExec.ExecuteScalar()

                End If
                If Not IsNumeric(ClientNum) Then ClientNum = 0
            Catch ExSQL As SqlException
                ' Database and conversion errors end the upload here, with _Error left unchanged.
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error! Error N " & ExSQL.Number & vbNewLine & ExSQL.Message & vbNewLine & ExSQL.Procedure
                Exit Sub
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                Exit Sub
            End Try


            ' Rejects zero and negative numbers, including the default 0 when neither argument was
            ' given.
            If ClientNum <= 0 Then
                PCH("Upload File for Client. ClientNum not correct! ClientNum :" & ClientNum & " ClientID:" & ClientID, True, False, "")
                _Error = True
                Exit Sub
            End If
            Dim Dirfile As String = CommonNET.GetFileDirectoryName(PathFile)

            Dim FileName As String = CommonNET.GetFileName(PathFile)
            ' Upload is refused unless FTP_Dir contains "/htdocs/" in any letter case.
            If InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) < 1 Then
                PCH("FTP_DIR :" & FTP_Dir & " is not correct!", True, False, "")
                _Error = True
                Exit Sub
            End If


            objFTP.RemoteHostFTPServer = FTP_Server
            objFTP.RemotePassword = FTP_Password
            objFTP.RemoteUser = FTP_Login
            objFTP.RemotePort = 21

            ' Adds a slash only when FTP_Dir lacks one, e.g. "/htdocs/site" with ClientNum 42
            ' gives "/htdocs/site/docs/42", and "/htdocs/" gives "/htdocs/docs/42".
            Dim FTP_FullPath As String = FTP_Dir & IIf(Right(FTP_Dir, 1) = "/", "", "/") & "docs/" & ClientNum
            PCH("Start upload File:" & PathFile, True, False, "")
            ' The local folder and file name are split from PathFile above and passed separately.
            objFTP.TransfertFile(Dirfile, FTP_FullPath, FileName, True, True, True)

        End Sub
        ''' <summary>
        ''' Returns True only when the call succeeds and the body reports 200; every failure path
        ''' returns False.
        ''' </summary>
        Private Function EnableMySqlServerConnection() As Boolean

            ' Both error fields are reset, so a caught exception below leaves only its own message
            ' in _ErrorText.
            _Error = False
            _ErrorText = ""
            Dim ReturnEnableMySqlServerConnection As Boolean = False
            Try
                Dim request As WebRequest = WebRequest.Create("https://srv1.synchro-portal.example/ipenable.php?securityToken=YOUR_SECURITY_TOKEN")

                request.Credentials = CredentialCache.DefaultCredentials
                ' GetResponse throws WebException for error HTTP statuses, so those reach the
                ' WebException branch rather than the check below.
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Console.WriteLine(response.StatusDescription)
                Dim dataStream As Stream = response.GetResponseStream()
                Dim reader As New StreamReader(dataStream)
                Dim responseFromServer As String = reader.ReadToEnd()
                Console.WriteLine(responseFromServer)
                reader.Close()
                dataStream.Close()
                response.Close()

                ' Success is read from the body text, not the HTTP status; any occurrence of "200"
                ' in the body counts.
                If InStr(responseFromServer, "200", CompareMethod.Text) > 0 Then
                    ReturnEnableMySqlServerConnection = True
                    PCH("EnableMySqlServerConnection - Ok!", True, False, "")
                Else
                    PCH("EnableMySqlServerConnection - Error!" & vbNewLine & responseFromServer, True, False, "")
                End If

            Catch UEx As UriFormatException
                ' Only these three exception types are caught; others propagate to the caller.
                _Error = True
                _ErrorText = UEx.Message
            Catch WEX As WebException
                _Error = True
                _ErrorText = WEX.Message
            Catch IOEx As IOException
                _Error = True
                _ErrorText = IOEx.Message
            End Try


            Return ReturnEnableMySqlServerConnection

        End Function


    End Class
End Namespace
