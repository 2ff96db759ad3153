' Links a desktop client to a local SQL Server database and a remote MySQL database, keeping one
' open connection and one reusable command for each in shared fields. Most failures are recorded
' by appending timestamped text to _ErrorText rather than by throwing. Initialize must run first:
' it checks both connection strings, opens MySQL and then SQL Server, measures clock offsets,
' syncs settings with the Param table and recreates the MD5 and FTP helpers. It also sets the
' _Initialize flag that the TblBlanks status updates check. Status updates, time sync and
' parameter sync all share SQLCommand1, so their calls must not overlap; Dispose closes
' everything.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports BRIVABEX.MailTools
Imports BRIVABEX.FtpWebProxy
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports System.Math
Imports C1.C1Zip
Imports TelraVex.CommonNET
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Linq

Namespace DataImport
Partial Public Class DatabaseImporter
    Public Event PercentImport As PercentImportEventHandler
    ''' <summary>
    ''' Both helpers are replaced with fresh instances in Initialize and released in Dispose,
    ''' closing an open FTP session first.
    ''' </summary>
    Private objFTP As New FTP
    Private objMD5 As New MD5
    Private MailSend As New MailSender
    Private DocInfo As FieldSer ' Field doocuments Orders
    Public FileInfo As FieldSer ' Field files
    Private SendTo As FieldSer
    ''' <summary>
    ''' Opened by ConnectMSSQL from _localConnectionString; SQLCommand1 is bound to it and carries
    ''' every SQL Server statement in this class.
    ''' </summary>
    Private conCopyM_Exec As New SqlConnection
    ''' <summary>
    ''' Opened by ConnectMySQL from _remoteConnectionString; MySQLCommand1 is bound to it with a
    ''' 20-second timeout.
    ''' </summary>
    Private conMySQL As New MySqlConnection()
    Private MySQLCommand1 As New MySqlCommand
    Private SQLCommand1 As New SqlCommand
    Private _localMaxID As Int32
    Private _localConnectionString As String
    Private _remoteMaxID As Int32
    Private _remoteConnectionString As String
    ''' <summary>
    ''' Set to True by TerminateImport as a request to stop.
    ''' </summary>
    Private _terminate As Boolean
    Private _CountLoadRecords As Int32
    ''' <summary>
    ''' Some methods clear this on entry and others only append, so it can hold messages from
    ''' several calls; each entry begins with a dd/MM/yy HH:mm:ss stamp.
    ''' </summary>
    Private _ErrorText As String
    ''' <summary>
    ''' Only ever set to True by the routines that fail; callers clear it before the step they want
    ''' to check.
    ''' </summary>
    Private _Error As Boolean
    ''' <summary>
    ''' True only after Initialize reaches its success branch and passes the centre and price-list
    ''' checks; SetCodesChanged and SetFileDownloadStatus refuse to run without it.
    ''' </summary>
    Private _Initialize As Boolean
    Private _IsUnicode As Boolean
    Private strPasw As String
    Private MyBaseName As String

    ''' <summary>
    ''' Taken from the StartNumberDP parameter only when that value is numeric and
    ''' ModuleMain.DpEnabled is set; otherwise 0.
    ''' </summary>
    Private _StartNumberDP As Long

    Private wr As ModuleMain.WResponce

    Private DT As DataTable
    Private DS As New DataSet
    Private LastID As Int32
#Region "Public Properties"

    Public Property remoteConnectionString() As String
        Get
            Return _remoteConnectionString
        End Get
        Set(ByVal value As String)
            ' Trimmed on assignment, so a whitespace-only string becomes empty and Initialize
            ' rejects it; assigning Nothing throws here.
            _remoteConnectionString = value.Trim()
        End Set
    End Property

    Public Property localConnectionString() As String
        Get
            Return _localConnectionString
        End Get
        Set(ByVal value As String)
            _localConnectionString = value.Trim()
        End Set
    End Property

    Public ReadOnly Property remoteMaxID() As Int32
        Get
            Return _remoteMaxID
        End Get
    End Property

    Public ReadOnly Property localMaxID() As Int32
        Get
            Return _localMaxID
        End Get
    End Property

    Public ReadOnly Property ErrorText() As String
        Get
            Return _ErrorText
        End Get
    End Property

    ''' <summary>
    ''' Shifts each character whose code is 129 to 255 up by 1264 and leaves every other code as is,
    ''' e.g. code 224 becomes 1488 while 128 and 65 are unchanged.
    ''' </summary>
    Private Function ConvertHebToUni(ByVal Heb As String) As String
        Dim Cod As Int32
        Dim Result As String = ""
        For lll As Int32 = 1 To Len(Heb)
            Cod = AscW(Mid(Heb, lll, 1))
            Result = Result & ChrW(IIf(Cod > 128 And Cod < 256, Cod + 1264, Cod))
        Next lll
        Return Result
    End Function
    ''' <summary>
    ''' Overwrites _ErrorText instead of appending, so earlier messages are lost.
    ''' </summary>
    Private Sub MsgErSQL(ByVal er As SqlException, Optional ByVal intMsgBoxStyle As Int32 = MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        _ErrorText = "Error! Error N " & er.Number & vbCrLf & _
        er.Message & vbCrLf & _
        er.Procedure
    End Sub
    Public Sub ErrorTextClear()
        _ErrorText = ""
    End Sub
    ''' <summary>
    ''' Clears _ErrorText, then writes Status to CodesChanged of one TblBlanks row; unlike
    ''' SetFileDownloadStatus, a failure here does not raise _Error.
    ''' </summary>
    Public Sub SetCodesChanged(ByVal OrderID As Integer, ByVal Status As Byte)
        If _Initialize Then
            _ErrorText = ""
            SQLCommand1.CommandText = "UPDATE  TblBlanks SET CodesChanged = " & Status & " WHERE  ID = " & OrderID
            Try
                Dim rowAffected As Object = SQLCommand1.ExecuteNonQuery()
            Catch er As SqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error! Error N " & er.Number & vbCrLf & _
                er.Message & vbCrLf & _
                er.Procedure
            Catch exp As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbCrLf & _
                exp.Message & vbCrLf & _
                exp.StackTrace & vbCrLf & _
                exp.Source
            End Try
        Else
            ' Without a successful Initialize nothing is cleared; the message is appended to
            ' whatever is already there.
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Initialization failed!"
        End If 'If Initialize
    End Sub
    Public Sub SetFileDownloadStatus(ByVal OrderID As Integer, ByVal FileDownStatus As FileDownloadStatus)
        If _Initialize Then
            _ErrorText = ""
            ' Reload statuses are applied only to a row whose current FileDownloadStatus is above
            ' 1, so a row at 0 or 1 keeps its value.
            If (FileDownStatus = DatabaseImporter.FileDownloadStatus.ReloadBlank) Or (FileDownStatus = DatabaseImporter.FileDownloadStatus.ReloadFiles) Then
                SQLCommand1.CommandText = "UPDATE  TblBlanks SET FileDownloadStatus = " & FileDownStatus & " WHERE  ID = " & OrderID & " AND FileDownloadStatus > 1"
            Else
                SQLCommand1.CommandText = "UPDATE  TblBlanks SET FileDownloadStatus = " & FileDownStatus & " WHERE  ID = " & OrderID
            End If
            Try
                ' The heartbeat update is prepended so both statements run as one batch,
                ' refreshing LastSynchroActive on each status change.
                SQLCommand1.CommandText = "UPDATE Param SET ParamValue = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "' WHERE ParamName LIKE N'LastSynchroActive'" & vbCrLf & SQLCommand1.CommandText

                Dim rowAffected As Object = SQLCommand1.ExecuteNonQuery()
            Catch er As SqlException
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error! Error N " & er.Number & vbCrLf & _
                er.Message & vbCrLf & _
                er.Procedure
            Catch exp As Exception
                _Error = True
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbCrLf & _
                exp.Message & vbCrLf & _
                exp.StackTrace & vbCrLf & _
                exp.Source
            End Try
        Else
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Initialization failed!"
        End If 'If Initialize
    End Sub
    Public Sub TerminateImport()
        _terminate = True
    End Sub
    ''' <summary>
    ''' Runs only when StartCount is 1 or leaves remainder 1 modulo 1000, e.g. 1, 1001, 2001. The
    ''' offset is local time minus server time in seconds, clamped at 0: a server at 10:00:00 and a
    ''' local clock at 10:00:05 give 5, while a local clock behind the server gives 0.
    ''' </summary>
    Public Sub GetDeltaTimeServer()
        If ModuleMain.StartCount = 1 OrElse (ModuleMain.StartCount Mod 1000) = 1 Then

            Dim LocTime As Object
            Try
                SQLCommand1.CommandText = "SELECT getdate() "
                LocTime = SQLCommand1.ExecuteScalar()
                If IsDate(LocTime) Then

                    ModuleMain.DeltaTimeLocServerSec = DateDiff(DateInterval.Second, CDate(LocTime), Now())

                    ModuleMain.DeltaTimeLocServerSec = IIf(ModuleMain.DeltaTimeLocServerSec < 0, 0, ModuleMain.DeltaTimeLocServerSec)
                End If
            Catch er As SqlException
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MS SQL Error! Error N " & er.Number & vbCrLf & _
                er.Message & vbCrLf & _
                er.Procedure
                ' A SQL Server failure closes the shared connection and skips the web-time check,
                ' so later SQL work needs ReConnectMSSQL first.
                conCopyM_Exec.Close()

                Exit Sub
            Catch exp As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MS SQL Error!" & vbCrLf & _
                exp.Message & vbCrLf & _
                exp.StackTrace & vbCrLf & _
                exp.Source
                conCopyM_Exec.Close()
                Exit Sub
            End Try
            Dim WebTime As Object
            Dim WebT As DateTime
            Try
                ' Fixed fallback value; a parsed result equal to it means the first web request or
                ' parse failed.
                WebT = New DateTime(630822816000000000)

                ModuleMain.WParams = New ModuleMain.WParam(0) {}
                wr = ModuleMain.GetPostCM("System", "time", ModuleMain.WParams, "telravex", False)
                wr.JsonStr = ModuleMain.ReplQuotes(wr.JsonStr)
                If wr.ReturnCode = 200 AndAlso IsDate(wr.JsonStr) Then
                    WebTime = ModuleMain.GetDateTimeFromString(wr.JsonStr, WebT)
                Else
                    ModuleMain.PCH("Error! WebService MySQL(GetDeltaTimeServer) time is error!", True, False, "")
                    WebTime = WebT
                End If


                ' Second attempt parses the reply through GetParamDateSQL; if the request fails
                ' again the method returns and DeltaTimeWebServerSec keeps its old value.
                If WebTime = WebT Then
                    ModuleMain.WParams = New ModuleMain.WParam(0) {}

                    wr = ModuleMain.GetPostCM("System", "time", ModuleMain.WParams, "telravex", False)
                    wr.JsonStr = ModuleMain.ReplQuotes(wr.JsonStr)
                    If wr.ReturnCode = 200 AndAlso IsDate(wr.JsonStr) Then
                        WebTime = GetParamDateSQL(wr.JsonStr, CStr(New DateTime(630822816000000000)), False, "")
                    Else
                        ModuleMain.PCH("Error! WebService  MySQL(GetDeltaTimeServer2) time is error!", True, False, "")
                        Exit Sub
                    End If
                End If

                ' Times not later than this fixed threshold are rejected and logged, leaving the
                ' web offset unchanged; accepted times are clamped at 0 like the SQL offset.
                If IsDate(WebTime) AndAlso WebTime > New DateTime(631139040000000000) Then
                    ModuleMain.DeltaTimeWebServerSec = DateDiff(DateInterval.Second, CDate(WebTime), Now())

                    ModuleMain.DeltaTimeWebServerSec = IIf(ModuleMain.DeltaTimeWebServerSec < 0, 0, ModuleMain.DeltaTimeWebServerSec)
                    ModuleMain.PCH("MySQL time: " & Format(WebTime, "dd/MM/yyyy HH:mm:ss"), True, False, "")
                Else
                    ModuleMain.PCH("Error! MySQL(GetDeltaTimeServer3) time is error!", True, False, "")
                End If

            Catch exp As Exception
                _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "MySQL Error!" & vbCrLf & _
                exp.Message & vbCrLf & _
                exp.StackTrace & vbCrLf & _
                exp.Source
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Returns True only when both connections open, MaxID raises no error and the centre and
    ''' price-list checks pass; every failure path leaves _Initialize False.
    ''' </summary>
    Public Function Initialize() As Boolean
        _ErrorText = ""
        Initialize = False
        _Initialize = False
        ' Per-session values are reset before validation, so even a rejected call leaves
        ' FirstOrderID and _StartNumberDP at zero.
        ModuleMain.FirstOrderID = 0
        _StartNumberDP = 0
        If _remoteConnectionString = "" Then
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "remoteConnectionString is empty!"
            Exit Function
        End If
        If _localConnectionString = "" Then
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "localConnectionString is empty!"
            Exit Function
        End If
        _Error = False
        ' _Error is cleared before each connect because the connect routines only ever set it; a
        ' MySQL failure ends the call before SQL Server is touched.
        ConnectMySQL()
        If _Error Then Exit Function
        _Error = False
        ConnectMSSQL()
        If _Error Then Exit Function


        GetDeltaTimeServer()
        ' Clearing here means only failures raised from MaxID onward reach the check after the FTP
        ' reset.
        _Error = False
        MaxID()

        MyBaseName = CommonNET.GetParamINI("MyBaseName", "copier_cm")
        Dim TempStr As String = GetParamSQL("StartNumberDP", "0", False, "StartNumber for Orders from Digital Print")
        ' And evaluates both sides, but CLng runs only inside the branch, so a non-numeric value
        ' never reaches it.
        If IsNumeric(TempStr) And ModuleMain.DpEnabled Then
            _StartNumberDP = CLng(TempStr)
        Else
            _StartNumberDP = 0
        End If
        ' Filled once per instance from 15 characters of a fixed string, each combining a
        ' character counted from the start with one counted from the end; later calls keep the
        ' existing value.
        If strPasw = "" Then
            For i As Int32 = 1 To 15
                strPasw = strPasw & Chr(Asc(Mid(" About technical support for this programm you must to address in company Fabrikam Group. ", i)) Xor (Asc(Right(" About technical support for this programm you must to address in company Fabrikam Group. ", i)) + 5))
            Next i
        End If 'If strPasw = "" Then

        Try
            ' Teardown errors are only logged, so a failing FTP close does not stop
            ' initialization.
            objMD5 = Nothing
            If objFTP.flag_bool Then
                objFTP.CloseConnection()
            End If
            System.Windows.Forms.Application.DoEvents()
            objFTP.CheckCloseConnection()
            objFTP = Nothing

        Catch ex As Exception
            PCH("Init objMD5 & objFTP Error!" & vbCrLf & _
                    ex.Message & vbCrLf & _
                    ex.StackTrace & vbCrLf & _
                    ex.Source, True, False, "")
        End Try

        objMD5 = New MD5
        objFTP = New FTP
        objFTP.PassiveMode = True
        System.Windows.Forms.Application.DoEvents()
        If _Error Then
            Initialize = False
            _Initialize = False
            Exit Function
        Else
            ' Set before the remaining checks and cleared again if CheckIsCenter or
            ' CheckTablePriceList raises _Error; errors from CheckUpdateBase are only logged, and
            ' _Error is cleared after it.
            Initialize = True
            _Initialize = True
            CheckUpdateBase()
            If _ErrorText <> "" Then PCH(_ErrorText, True, False, "")
            _Error = False

            CheckIsCenter()
            If _Error Then
                Initialize = False
                _Initialize = False
                Exit Function
            End If

            CheckTablePriceList()
            If _Error Then
                Initialize = False
                _Initialize = False
                Exit Function
            End If

            ' FTP settings are pushed when StartCount is 2 or leaves remainder 12 modulo 300, e.g.
            ' 12, 312, 612, and each is written only when the stored value differs.
            If ModuleMain.StartCount = 2 OrElse ModuleMain.StartCount Mod 300 = 12 Then
                Dim PName As String
                PName = GetParamSQL("FTP_DIR", "", False, "")
                If PName <> ModuleMain.FTP_Dir Then
                    SetParamSQL("FTP_DIR", ModuleMain.FTP_Dir, "   ")
                End If

                PName = GetParamSQL("FTP_Server", "", False, "")
                If PName <> ModuleMain.FTP_Server Then
                    SetParamSQL("FTP_Server", ModuleMain.FTP_Server, "   ")
                End If
            End If

            TempStr = GetParamSQL("IsUploadRedTableFromCenter", "0", False, "Upload RedTable From Center To Web")
            Dim PIsUploadRedTableFromCenter As Int32
            If IsNumeric(TempStr) Then
                PIsUploadRedTableFromCenter = CLng(TempStr) ' Upload RedTable From Center To Web
            Else
                PIsUploadRedTableFromCenter = 0
            End If

            ' The flag is compared as 0 or 1 with the stored value; a non-numeric stored value
            ' counts as 0, so it is rewritten only when the flag is True.
            If IIf(ModuleMain.IsUploadRedTableFromCenter, 1, 0) <> PIsUploadRedTableFromCenter Then
                SetParamSQL("IsUploadRedTableFromCenter", CStr(IIf(ModuleMain.IsUploadRedTableFromCenter, "1", "0")), "Upload RedTable From Center To Web")
            End If

            ' Each successful Initialize ends by refreshing the heartbeat timestamp.
            SetParamSQL("LastSynchroActive", Format(Now, "yyyy-MM-dd HH:mm:ss"), "   ")

        End If 'If _error
    End Function

    Public Sub ReConnectMySQL()
        ConnectMySQL()
    End Sub

    Public Sub ReConnectMSSQL()
        ConnectMSSQL()
    End Sub
#End Region

#Region "Connect & Init"
    ''' <summary>
    ''' On the first start it enables the MySQL server connection; if that throws it is retried once
    ''' from the handler, and an error in the retry propagates to the caller.
    ''' </summary>
    Private Sub ConnectMySQL(Optional ByVal Check As Boolean = False)
        Try
            If ModuleMain.StartCount = 1 Then EnableMySqlServerConnection()
        Catch ex As MySqlException
            ModuleMain.PCH("Error ConnectMySQL(True)!" & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace & vbCrLf & _
                ex.Source, True, False, "")
            EnableMySqlServerConnection()
        Catch exp As Exception
            ModuleMain.PCH("Error ConnectMySQL(TRUE)!" & vbCrLf & _
               exp.Message & vbCrLf & _
               exp.StackTrace & vbCrLf & _
               exp.Source, True, False, "")
            EnableMySqlServerConnection()
        End Try

        Try
            ' Any open connection is closed and reopened with the current string, so calling this
            ' also serves as a reconnect.
            If (conMySQL IsNot Nothing) AndAlso conMySQL.State = ConnectionState.Open Then
                conMySQL.Close()
            End If

            conMySQL.ConnectionString = _remoteConnectionString
            conMySQL.Open()
        Catch er As MySqlException
            ' On failure _Error is raised, the server connection is enabled again and the method
            ' returns before MySQLCommand1 is bound.
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conMySQL.Open()" & vbCrLf & _
            er.Message & vbCrLf & _
            er.StackTrace & vbCrLf & _
            er.Source
            EnableMySqlServerConnection()
            Exit Sub
        Catch exp As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conMySQL.Open()" & vbCrLf & _
            exp.Message & vbCrLf & _
            exp.StackTrace & vbCrLf & _
            exp.Source
            EnableMySqlServerConnection()
            Exit Sub
        End Try

        MySQLCommand1.Connection = conMySQL
        MySQLCommand1.CommandType = CommandType.Text
        MySQLCommand1.CommandTimeout = 20

        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' With Check True and an open connection it only refreshes the LastSynchroActive heartbeat and
    ''' returns; if that update fails the error is logged and a full reconnect follows.
    ''' </summary>
    Private Sub ConnectMSSQL(Optional ByVal Check As Boolean = False)
        Try
            If Check AndAlso (conCopyM_Exec IsNot Nothing AndAlso conCopyM_Exec.State = ConnectionState.Open) Then
                SQLCommand1.Connection = conCopyM_Exec
                SQLCommand1.CommandType = CommandType.Text
                SQLCommand1.CommandText = "UPDATE Param SET ParamValue = '" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "' WHERE ParamName LIKE N'LastSynchroActive'"

                Dim ObjResult As Object = SQLCommand1.ExecuteScalar
                System.Windows.Forms.Application.DoEvents()
                Exit Sub
            End If
        Catch er As SqlException
            ModuleMain.PCH("Error ConnectMSSQL(True)!" & vbCrLf & _
                "Error N " & er.Number & vbCrLf & _
                er.Message & vbCrLf & _
                er.Procedure, True, False, "")

        Catch exp As Exception
            ModuleMain.PCH("Error ConnectMSSQL(TRUE)!" & vbCrLf & _
                exp.Message & vbCrLf & _
                exp.StackTrace & vbCrLf & _
                exp.Source, True, False, "")
        End Try

        Try
            If (conCopyM_Exec IsNot Nothing) AndAlso conCopyM_Exec.State = ConnectionState.Open Then
                conCopyM_Exec.Close()
            End If

            conCopyM_Exec.ConnectionString = _localConnectionString

            conCopyM_Exec.Open()

        Catch er As SqlException
            ' A SqlException on open raises _Error and returns, leaving SQLCommand1 unbound.
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conCopyM_Exec.Open()" & vbCrLf & _
            "Error N " & er.Number & vbCrLf & _
            er.Message & vbCrLf & _
            er.Procedure
            Exit Sub
        Catch exp As Exception
            _Error = True
            _ErrorText = _ErrorText & Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & "conCopyM_Exec.Open()" & vbCrLf & _
            exp.Message & vbCrLf & _
            exp.StackTrace & vbCrLf & _
            exp.Source
            ' Any other exception is recorded and then rethrown, so Initialize and ReConnectMSSQL
            ' callers can receive it.
            Throw exp
        End Try

        SQLCommand1.Connection = conCopyM_Exec
        SQLCommand1.CommandType = CommandType.Text
        System.Windows.Forms.Application.DoEvents()
    End Sub

#End Region

    ''' <summary>
    ''' On Error Resume Next lets each step run even if an earlier one fails. Both connection fields
    ''' end as Nothing, so ConnectMySQL and ConnectMSSQL need a new instance afterwards.
    ''' </summary>
    Public Sub Dispose()
        On Error Resume Next
        MySQLCommand1.Dispose()
        SQLCommand1.Dispose()
        If (conCopyM_Exec IsNot Nothing) AndAlso conCopyM_Exec.State = ConnectionState.Open Then
            conCopyM_Exec.Close()
        End If
        conCopyM_Exec = Nothing
        If (conMySQL IsNot Nothing) AndAlso conMySQL.State = ConnectionState.Open Then
            conMySQL.Close()
        End If
        conMySQL = Nothing

        objMD5 = Nothing
        If objFTP.flag_bool Then
            objFTP.CloseConnection()
        End If
        System.Windows.Forms.Application.DoEvents()
        objFTP.CheckCloseConnection()
        objFTP = Nothing
    End Sub
End Class
End Namespace
