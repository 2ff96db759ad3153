Imports System.Globalization
Imports Newtonsoft.Json


Namespace DataImport
    ''' <summary>
    ''' Bridges the local SQL Server order database and the web order service reached through
    ''' GetPost: it pulls new orders and their clients into TblBlanks, fetches printable forms,
    ''' reports receipts and paid documents back, returns cancelled orders, and downloads and
    ''' unpacks photo sets. All work runs on one shared connection and command, and each public
    ''' routine needs Initialize to have succeeded first, or it throws. Progress is tracked by
    ''' watermark values kept in the Param table through GetParamSQL, SetParamSQL and
    ''' GetParamDateSQL.
    ''' </summary>
    Public Class DP
        ''' <summary>
        ''' Shared connection for every routine; it is opened by ConnectMSSQL with
        ''' _localConnectionString and closed after most SQL errors, which is why each public
        ''' routine checks its state and reconnects before starting.
        ''' </summary>
        Private conCM_Exec As New SqlClient.SqlConnection()
        ''' <summary>
        ''' Shared text command bound to conCM_Exec by ConnectMSSQL; its CommandText and Parameters
        ''' are overwritten step by step, so any code that switches it to a stored procedure or adds
        ''' parameters must restore text mode and clear the parameters afterwards.
        ''' </summary>
        Private SQLCommand1 As New SqlClient.SqlCommand
        Private _localMaxID As Integer
        Private _localConnectionString As String
        Private _remoteMaxID As Integer
        Private _remoteConnectionString As String
        Private _terminate As Boolean
        Private _CountLoadRecords As Integer
        ''' <summary>
        ''' Accumulates timestamped error reports; each public routine resets it at the start and
        ''' appends to it rather than throwing, so callers read it afterwards through ErrorText.
        ''' </summary>
        Private _ErrorText As String
        ''' <summary>
        ''' Failure flag for the reconnect protocol: callers set it to False, call ConnectMSSQL and
        ''' then test it. LoadNewOrders also sets it when the order fetch fails, which blocks saving
        ''' the watermark.
        ''' </summary>
        Private _Error As Boolean
        ''' <summary>
        ''' Set only by a successful Initialize; every public routine except the photo loader throws
        ''' when it is False.
        ''' </summary>
        Private _Initialize As Boolean
        Private _IsUnicode As Boolean
        Private strPasw As String
        Private DpBaseName As String
        ''' <summary>
        ''' Scratch DataSet reused by all routines; tables are added, filled, cleared and renamed in
        ''' place, so two routines must not run against it at the same time.
        ''' </summary>
        Private dsDP As New DataSetWeb
        ''' <summary>
        ''' Becomes True once CheckTblBlanksStructure has added or confirmed both extra columns, so
        ''' the schema check runs once per instance unless it fails.
        ''' </summary>
        Private _CheckTblBlanksStructure As Boolean = False
        ''' <summary>
        ''' Folder where printable forms are saved as &lt;ID&gt;.html; it is set by Initialize from
        ''' OrdersFolder.
        ''' </summary>
        Private PathLocalFormFolder As String
        Private DpServerName As String

        Private wr As WResponce
        ''' <summary>
        ''' Start number reported by the web settings service; it is fetched on first use and
        ''' cached, and any value below 1 triggers a new fetch.
        ''' </summary>
        Private StartNumberDP As Long

        ''' <summary>
        ''' WebClient for the current asynchronous photo download; it is replaced for each row so
        ''' the completion handlers belong to that download.
        ''' </summary>
        Private WCD As System.Net.WebClient
        ''' <summary>
        ''' Written by OnFileDownloadCompleted and polled by the download wait loop; the loop exits
        ''' once it leaves InProgress.
        ''' </summary>
        Private WcdState As ResponceState

        ''' <summary>
        ''' Shape of the JSON reply from the clientAdded call; its two fields are only logged.
        ''' </summary>
        Private Class ReturnJson
            Public Property added As Boolean
            Public Property MesError As String
        End Class


        Public Property remoteConnectionString() As String
            Get
                Return _remoteConnectionString
            End Get
            Set(ByVal Value As String)
                _remoteConnectionString = Value.Trim()
            End Set
        End Property

        ''' <summary>
        ''' Connection string used by ConnectMSSQL; the setter trims it, so assigning Nothing
        ''' throws.
        ''' </summary>
        Public Property localConnectionString() As String
            Get
                Return _localConnectionString
            End Get
            Set(ByVal Value As String)
                _localConnectionString = Value.Trim
            End Set
        End Property

        Public ReadOnly Property remoteMaxID() As Integer
            Get
                Return _remoteMaxID
            End Get
        End Property

        Public ReadOnly Property localMaxID() As Integer
            Get
                Return _localMaxID
            End Get
        End Property

        ''' <summary>
        ''' Holds the accumulated error report; the setter trims the assigned text.
        ''' </summary>
        Public Property ErrorText() As String
            Get
                Return _ErrorText
            End Get
            Set(ByVal Value As String)
                _ErrorText = Value.Trim
            End Set
        End Property

        ''' <summary>
        ''' Opens conCM_Exec with _localConnectionString and returns True on success. On failure it
        ''' appends a timestamped report to _ErrorText, sets _Error and returns False without
        ''' binding SQLCommand1, so callers must test _Error (or the result) before running
        ''' commands.
        ''' </summary>
        Private Function ConnectMSSQL() As Boolean
            Dim sqlEx As SqlClient.SqlException
            Dim ex As Exception
            ConnectMSSQL = False
            Try
                ' An open connection is closed first so that the connection string can be
                ' reassigned, since the string cannot change while the connection is open.
                If conCM_Exec IsNot Nothing AndAlso conCM_Exec.State = ConnectionState.Open Then conCM_Exec.Close()

                conCM_Exec.ConnectionString() = _localConnectionString
                conCM_Exec.Open()
                ConnectMSSQL = True
            Catch sqlEx
                ' SQL errors report the server error number and procedure; the general catch below
                ' reports the stack trace instead. Both jump past the command binding.
                _Error = True
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Error!" + vbCrLf + "conCM_Exec.Open()" + vbCrLf + "Error N " + CStr(sqlEx.Number) + vbCrLf + sqlEx.Message + vbCrLf + sqlEx.Procedure
                GoTo Exet
            Catch ex
                _Error = True
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Error!" + vbCrLf + "conCopyM_Exec.Open()" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                GoTo Exet
            End Try
            ' The shared command is bound only after a successful open, so it always points at the
            ' current connection object.
            SQLCommand1.Connection = conCM_Exec
            SQLCommand1.CommandType = CommandType.Text
Exet:
        End Function

        ''' <summary>
        ''' Replaces _ErrorText with the number, message and procedure of a SQL error rather than
        ''' appending to it.
        ''' </summary>
        Private Sub MsgErSQL(ByVal er As SqlClient.SqlException, Optional ByVal intMsgBoxStyle As Integer = MsgBoxStyle.Exclamation)
            _ErrorText = "Error! Error N " + CStr(er.Number) + vbCrLf + er.Message + vbCrLf + er.Procedure
        End Sub

        ''' <summary>
        ''' Reads a named value from the Param table as text. With Create set, a missing name is
        ''' first inserted with DefaultValue and Comment and then read back. Without it, the default
        ''' text is returned and the table is left unchanged.
        ''' </summary>
        Private Function GetParamSQL(ByVal ParamName As String, ByVal DefaultValue As String, Optional ByVal Create As Boolean = False, Optional ByVal Comment As String = "") As String
            ' A local command shadows the shared field, so reading a parameter never disturbs the
            ' CommandText or Parameters of SQLCommand1 in the middle of another routine.
            Dim SQLCommand1 As New SqlClient.SqlCommand()
            Dim ParamValue As Object
            GetParamSQL = ""
            ' Reconnects only when the shared connection is missing or not open, and gives up
            ' quietly with an empty result when that fails.
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Function
            End If
            ' Single quotes are doubled because the value is embedded in an N'...' literal; for
            ' example, O'Neil becomes O''Neil.
            DefaultValue = Replace(DefaultValue.Trim, "'", "''")
            If DefaultValue Is Nothing Then DefaultValue = ""

            Comment = Replace(Comment.Trim, "'", "''")
            If Comment Is Nothing Then Comment = ""
            SQLCommand1.Connection = conCM_Exec
            ' Create mode runs IF NOT EXISTS ... INSERT and then SELECT in one batch, so the first
            ' read of a new name already returns the stored default.
            If Create Then
                SQLCommand1.CommandText = "IF NOT EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE '" + ParamName + "') INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (N'" + ParamName + "', N'" + DefaultValue + "', N'" + Comment + "') SELECT ParamValue FROM Param WHERE ParamName LIKE N'" + ParamName + "'"
            Else
                ' Read-only mode selects either the stored value or the literal default, so the
                ' scalar is never empty when the query succeeds.
                SQLCommand1.CommandText = "IF EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE N'" + ParamName + "') SELECT ParamValue FROM Param WHERE ParamName LIKE N'" + ParamName + "' ELSE SELECT N'" + DefaultValue + "' "
            End If
            Try
                ' Every read also stamps LastSynchroActive with the current time, so the Param
                ' table records the latest moment this process touched the database.
                SQLCommand1.CommandText = "UPDATE Param SET ParamValue = '" + Format(Now(), "yyyy-MM-dd HH:mm:ss") + "' WHERE ParamName LIKE N'LastSynchroActive'" + vbCrLf + SQLCommand1.CommandText
                ' ExecuteScalar takes the first column of the first result set; the leading UPDATE
                ' returns no rows, so the value comes from the SELECT that follows it.
                ParamValue = SQLCommand1.ExecuteScalar()
                GetParamSQL = IIf(IsDBNull(ParamValue), Replace(CStr(ParamValue), "''", "'"), ParamValue)
            Catch exSQL As SqlClient.SqlException
                PCH("Error SQL GetParamSQL! " + exSQL.Message, True, False, "")
            Catch ex As Exception
                PCH("Error GetParamSQL! " + ex.Message, True, False, "")
            End Try
        End Function

        ''' <summary>
        ''' Writes a named value into Param, updating it when the name exists and inserting it
        ''' otherwise. The default Comment of three spaces is a marker meaning that an update leaves
        ''' the stored comment alone and an insert stores an empty one.
        ''' </summary>
        Private Sub SetParamSQL(ByVal ParamName As String, ByVal ParamValue As String, Optional ByVal Comment As String = "   ")
            Dim SQLCommand1 As New SqlClient.SqlCommand()
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            ' Name and value are trimmed and their quotes doubled before being embedded in N'...'
            ' literals; the comment is escaped here but trimmed only when it is inserted.
            ParamName = Replace(ParamName.Trim, "'", "''")
            ParamValue = Replace(ParamValue.Trim, "'", "''")
            Comment = Replace(Comment, "'", "''")
            SQLCommand1.Connection = conCM_Exec
            ' The three-space marker is compared before any trimming, so a caller that passes its
            ' own comment always overwrites the stored comment.
            If Comment = "   " Then
                SQLCommand1.CommandText = "IF EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE N'" + ParamName + "') UPDATE Param SET ParamValue = N'" + ParamValue + "' WHERE  ParamName LIKE N'" + ParamName + "' Else INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (N'" + ParamName + "', N'" + ParamValue + "', '') "
            Else
                SQLCommand1.CommandText = "IF EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE N'" + ParamName + "') UPDATE Param SET ParamValue = N'" + ParamValue + "', Comment = N'" + Comment.Trim + "'  WHERE  ParamName LIKE N'" + ParamName + "' Else INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (N'" + ParamName + "', N'" + ParamValue + "', N'" + Comment.Trim + "') "
            End If
            Try
                ' The LastSynchroActive heartbeat runs in the same batch as the write, so every
                ' parameter write also refreshes it.
                SQLCommand1.CommandText = "UPDATE Param SET ParamValue = '" + Format(Now(), "yyyy-MM-dd HH:mm:ss") + "' WHERE ParamName LIKE N'LastSynchroActive'" + vbCrLf + SQLCommand1.CommandText
                SQLCommand1.ExecuteNonQuery()
            Catch exSQL As SqlClient.SqlException
                PCH("Error SQL SetParamSQL! " + exSQL.Message, True, False, "")
            Catch ex As Exception
                PCH("Error SetParamSQL! " + ex.Message, True, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Reads a Param value as a date and falls back to DefaultValue when the name is missing or
        ''' the stored text is not a valid date. With Create set, a missing name is inserted with
        ''' the default, stored without dashes. If the query throws, the function returns the
        ''' default Date value, because nothing is assigned.
        ''' </summary>
        Private Function GetParamDateSQL(ByVal ParamName As String, ByVal DefaultValue As String, Optional ByVal Create As Boolean = False, Optional ByVal Comment As String = "") As Date
            Dim SQLCommand1 As New SqlClient.SqlCommand()
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Function
            End If
            Try
                DefaultValue = Replace(DefaultValue.Trim, "'", "''")
                ' Dashes are removed so the default is passed as yyyyMMdd, which SQL Server reads
                ' the same way under any language or DATEFORMAT setting; for example, a value
                ' written as yyyy-MM-dd HH:mm:ss becomes yyyyMMdd HH:mm:ss.
                DefaultValue = Replace(DefaultValue.Trim, "-", "")
                SQLCommand1.Connection = conCM_Exec
                ' The stored value is cleaned the same way on the server before ISDATE tests it,
                ' so values saved by SetParamSQL in yyyy-MM-dd HH:mm:ss form convert reliably. In
                ' both branches the first result set holds one DATETIME.
                SQLCommand1.CommandText = "DECLARE @D NVARCHAR(30)" + vbCrLf + "IF EXISTS(SELECT ParamID FROM Param WHERE ParamName LIKE N'" + ParamName + "') " + vbCrLf + "   BEGIN" + vbCrLf + "      SELECT @D = ParamValue FROM Param WHERE ParamName LIKE N'" + ParamName + "'" + vbCrLf + "      SET @D = REPLACE(@D, '-', '')" + vbCrLf + "      IF ISDATE(@D) = 1" + vbCrLf + "          SELECT CONVERT(DATETIME, @D)" + vbCrLf + "      ELSE" + vbCrLf + "         SELECT CONVERT(DATETIME,'" + DefaultValue + "')" + vbCrLf + "   END" + vbCrLf + "ELSE" + vbCrLf + " BEGIN " + vbCrLf + "   SELECT CONVERT(DATETIME,'" + DefaultValue + "') " + vbCrLf & IIf(Create, "   INSERT INTO Param (ParamName, ParamValue, Comment) VALUES (N'" + ParamName + "', N'" + DefaultValue + "', N'" + Replace(Comment, "'", "''") + "') ", "") & vbCrLf & " END "
                GetParamDateSQL = SQLCommand1.ExecuteScalar()
            Catch exSQL As SqlClient.SqlException
                PCH("Error SQL GetParamDateSQL! " + exSQL.Message, True, False, "")
            Catch ex As Exception
                PCH("Error GetParamDateSQL! " + ex.Message, True, False, "")
            End Try
        End Function

        ''' <summary>
        ''' Prepares the instance for the public routines: reads the server and base names from INI,
        ''' syncs the base name into Param on some start counts, opens the connection and stamps
        ''' LastSynchroActive. It returns True and sets _Initialize only when the connection opens.
        ''' </summary>
        Public Function Initialize() As Boolean
            _ErrorText = ""
            Initialize = False
            _Initialize = False
            FirstOrderID = 0
            ' DpServerName is the host used to build the renderer download URLs in
            ' GetPrintableBlank.
            DpServerName = GetParamINI("DpServerName", "")
            ' Forms are saved under the OrderForms subfolder of OrdersFolder, which must be set
            ' before this call.
            PathLocalFormFolder = OrdersFolder & "\OrderForms"
            DpBaseName = GetParamINI("DpBaseName", "")
            Dim strParamValue As String
            ' The INI base name is copied into Param only during the first few starts or on every
            ' hundredth start; for example, StartCount 3 or 200 syncs, while 57 does not.
            ' GetParamSQL opens the connection itself when needed.
            If StartCount < 5 OrElse StartCount Mod 100 = 0 Then
                strParamValue = GetParamSQL("DpBaseName", "")
                If strParamValue <> DpBaseName Then
                    SetParamSQL("DpBaseName", DpBaseName)
                End If
            End If
            ' An empty connection string stops initialization with an error text, before any
            ' attempt to connect.
            If _localConnectionString = "" Then
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "localConnectionString is empty!"
                Exit Function
            End If
            _Error = False
            If Not _Error Then
                _Error = False
                ' On a successful connect, _Initialize becomes True and any text already in
                ' _ErrorText is passed to PCH.
                ConnectMSSQL()
                If Not _Error Then
                    _Error = False
                    If _Error Then
                        Initialize = False
                        _Initialize = False
                    Else
                        Initialize = True
                        _Initialize = True
                    End If
                    If _ErrorText <> "" Then PCH(_ErrorText, True, False, "")
                    If _Error Then
                        Initialize = False
                        _Initialize = False
                    Else
                        ' A second, wider sync window: the first ten starts or every
                        ' five-hundredth start compare the INI base name with Param again.
                        If StartCount < 10 OrElse StartCount Mod 500 = 0 Then
                            strParamValue = GetParamINI("DpBaseName", "")
                            If strParamValue <> GetParamSQL("DpBaseName", "") Then
                                SetParamSQL("DpBaseName", strParamValue)
                            End If
                        End If

                        ' Records the time of this initialization as the LastSynchroActive value,
                        ' which the other routines keep refreshing.
                        SetParamSQL("LastSynchroActive", Format(Now(), "yyyy-MM-dd HH:mm:ss"))
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Releases the shared command, connection and DataSet; after it runs, conCM_Exec is
        ''' Nothing.
        ''' </summary>
        Public Sub Dispose()
            ' Resume Next lets every release step run even if an earlier one throws.
            On Error Resume Next
            SQLCommand1.Dispose()
            If conCM_Exec IsNot Nothing AndAlso conCM_Exec.State = ConnectionState.Open Then conCM_Exec.Close()
            conCM_Exec = Nothing
            dsDP.Dispose()
        End Sub


        ''' <summary>
        ''' Imports new web orders into TblBlanks and then downloads printable forms for pending
        ''' orders. The order pass reads the LastReadyToExportDate watermark, asks the service for
        ''' newer orders, creates or links clients, inserts orders not yet present locally, and
        ''' saves the advanced watermark. The form pass saves &lt;ID&gt;.html files and marks each
        ''' order as downloaded.
        ''' </summary>
        Public Sub LoadNewOrders()
            If Not DpEnabled Then
                Exit Sub
            End If
            _ErrorText = ""
            ' Unlike a failed connect, which returns quietly, a missing initialization is raised
            ' as an exception.
            If Not _Initialize Then
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Initialization DP failed!"
                Throw New System.Exception("Initialization DP failed!")
            End If
            PCH("Start download DP Orders!", True, False, "")
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            PCH("Load records DP!", True, False, "")
            System.Windows.Forms.Application.DoEvents()
            ShowLog()

            ' Both extra TblBlanks columns must exist before the INSERT built by
            ' CreateSqlStringOrder, which writes DigitalPrint and SumDP.
            If Not _CheckTblBlanksStructure Then
                CheckTblBlanksStructure()
            End If
            Dim i, countDs As Long, LastReadyToExportDateParam As Date
            Dim StringParamValue As String, LastReadyToExportDateStr As String
            Dim ID As Integer, RealID As Long
            Try
                '---------------------------------------
                ReDim WParams(0)
                ' The start number is fetched once per instance; a reply that is not a 200 with
                ' numeric text ends the whole routine after a timed message box.
                If StartNumberDP < 1 Then
                    wr = GetPost("Settings", "getStartNumber", WParams, "telravex", False)
                    If wr.ReturnCode = 200 AndAlso IsNumeric(wr.JsonStr) Then
                        StartNumberDP = CLng(wr.JsonStr)
                    Else
                        PCH("Error! StartNumber in Digital Print(WEB) is empty!", True, False, "")
                        MsgBoxEx("Error! StartNumber in Digital Print(WEB) is empty!", MsgBoxStyle.Critical, "", 10, False)
                        Exit Sub
                    End If

                    ' The fetched start number is mirrored into Param, creating the entry on first
                    ' use and rewriting it when the stored text is not numeric or differs.
                    StringParamValue = GetParamSQL("StartNumberDP", "0", True, "StartNumber for Orders from Digital Print")
                    If Not IsNumeric(StringParamValue) OrElse CLng(StringParamValue) <> StartNumberDP Then      'if not value then init new value
                        SetParamSQL("StartNumberDP", CStr(StartNumberDP), "StartNumber for Orders from Digital Print")
                    End If
                End If
                ' RandomClientNum is fetched only while it is 0, and, like the start number, it is
                ' mirrored into Param.
                If RandomClientNum = 0 Then
                    ReDim WParams(0)
                    ' The last argument is True only when DpBaseName matches the fixed pattern
                    ' given to Like.
                    wr = GetPost("Telravex", "getRandomClientNum", WParams, "webservices", DpBaseName Like "fenranex")
                    If wr.ReturnCode = 200 AndAlso IsNumeric(wr.JsonStr) Then
                        RandomClientNum = CLng(wr.JsonStr)
                    Else
                        PCH("Error! RandomClientNum in Digital Print(WEB) is empty!", True, False, "")
                        MsgBoxEx("Error! RandomClientNum in Digital Print(WEB) is empty!", MsgBoxStyle.Critical, "", 10, False)
                        Exit Sub
                    End If

                    StringParamValue = GetParamSQL("RandomClientNum", "0", True, "RandomClientNum from Digital Print")
                    If Not IsNumeric(StringParamValue) OrElse CLng(StringParamValue) <> RandomClientNum Then      'if not value then init new value
                        SetParamSQL("RandomClientNum", CStr(RandomClientNum), "RandomClientNum from Digital Print")
                    End If
                End If
                '---------------------------------------
                LastReadyToExportDateParam = GetParamDateSQL("LastReadyToExportDate", "2017-01-01")

                ' The window starts before the watermark so orders stamped near it are fetched
                ' again: normally 15 minutes back, and a full day back when StartCount Mod 100 is
                ' 2. For example, a watermark of 10:30:00 is sent as 10:15:00. Re-fetched orders
                ' are skipped by the existence check further down.
                If StartCount Mod 100 = 2 Then
                    LastReadyToExportDateStr = Format(DateAdd(DateInterval.Day, -1, LastReadyToExportDateParam), "yyyy-MM-dd HH:mm:ss")
                Else
                    LastReadyToExportDateStr = Format(DateAdd(DateInterval.Minute, -15, LastReadyToExportDateParam), "yyyy-MM-dd HH:mm:ss")
                End If

                ' Only two parameters are filled: the start number and the window start.
                ReDim WParams(2)
                WParams(0).ParamName = "StartNumberDP"
                WParams(0).ParamValue = CStr(StartNumberDP)
                WParams(1).ParamName = "str1"
                ' The window start is wrapped in double quotes so that it reaches the service as a
                ' quoted string.
                WParams(1).ParamValue = """" & LastReadyToExportDateStr & """"
                wr = GetPost("Orders", "getOrders", WParams, "telravex", False)
                If wr.ReturnCode = 200 Then
                    ' The JSON reply is turned into a DataTable by Newtonsoft.Json and becomes the
                    ' only table of dsDP, renamed Orders so the loop and CreateSqlStringOrder can
                    ' find it.
                    Dim dt1 = JsonConvert.DeserializeObject(Of System.Data.DataTable)(wr.JsonStr)
                    dsDP.Tables.Clear()
                    dsDP.Tables.Add(dt1)
                    dsDP.Tables(dsDP.Tables.Count - 1).TableName = "Orders"
                    countDs = dsDP.Tables("Orders").Rows.Count
                Else
                    ' A failed fetch sets _Error, which skips the loop and also blocks the
                    ' watermark save after it.
                    _Error = True
                    dsDP.Tables.Clear()
                    countDs = 0
                End If

                _CountLoadRecords = 0
                ' Each row is handled on its own, but any exception inside a row closes the
                ' connection and returns from the routine, so the watermark save and the form pass
                ' are both skipped for that run.
                For i = 0 To countDs - 1
                    Try
                        ID = CInt(dsDP.Tables("Orders").Rows(i)("ID"))
                        RealID = CLng(dsDP.Tables("Orders").Rows(i)("RealID"))
                        Dim AddClientToCM As Boolean = CBool(dsDP.Tables("Orders").Rows(i)("AddClientToCM"))
                        Dim ClientID As Integer = CInt(dsDP.Tables("Orders").Rows(i)("ClientID"))
                        Dim ClientNumAP As Integer = 0
                        Dim ClientAP As Integer = 0
                        Dim ClientEMail As String = ""
                        Dim ClientCity As String = ""
                        Dim ClientPhone As String = ""
                        Dim ClientStreet As String = ""
                        Dim ClientAddress As Integer = 0
                        Dim ClientName As String
                        Dim RetCodeAP As Integer
                        ' Add Client and ClientAddress   *************************** START
                        If AddClientToCM Then
                            PCH("---------", True, False, "AddClientDP")
                            PCH("Add Client from DP. ID: " + CStr(ID), True, False, "AddClientDP")
                            PCH("Add Client from DP. ID: " + CStr(ID), True, False, "")

                            ClientName = CStr(dsDP.Tables("Orders").Rows(i)("ClientName"))
                            ClientName = ClientName.Trim()
                            ClientPhone = CStr(dsDP.Tables("Orders").Rows(i)("ClientPhone"))
                            ClientPhone = ClientPhone.Trim()
                            PCH("ClientDP: " + CStr(ClientID) + " / ClientName: " + ClientName + " / ClientPhone: " + ClientPhone, True, False, "AddClientDP")
                            PCH("ClientDP: " + CStr(ClientID) + " / ClientName: " + ClientName + " / ClientPhone: " + ClientPhone, True, False, "")
                            ' A client is handled only when both name and phone are non-empty
                            ' after trimming; otherwise the order is imported without a client
                            ' link.
                            If ClientName.Length > 0 AndAlso ClientPhone.Length > 0 Then
                                ClientName = Left(ClientName, 50)
                                ' Returns the local ClientID linked to this web client ID, or 0
                                ' when none is linked, which marks the client as new.
                                SQLCommand1.CommandText = "If EXISTS(SELECT ClientID FROM Clients WHERE ClientDP = " + CStr(ClientID) + ") " + vbCrLf + "SELECT ClientID FROM Clients WHERE ClientDP = " + CStr(ClientID) + " " + vbCrLf + "ELSE " + vbCrLf + "SELECT 0"
                                ClientAP = SQLCommand1.ExecuteScalar()
                                PCH("ClientID: " + CStr(ClientAP) + " " & IIf(ClientAP = 0, "new client!", "old client"), True, False, "AddClientDP")
                                PCH("ClientID: " + CStr(ClientAP) + " " & IIf(ClientAP = 0, "new client!", "old client"), True, False, "")
                                ' Only new clients go through AddClientDP; existing ones keep
                                ' their record and only their ClientAP is used for the order link.
                                If ClientAP = 0 Then
                                    ClientCity = CStr(dsDP.Tables("Orders").Rows(i)("ClientCity"))
                                    ClientCity = ClientCity.Trim
                                    ' A long city text overflows into the street field. For
                                    ' example, a 60-character text gives city = characters 1–50
                                    ' and street = 51–60. A text of 50 characters or fewer goes
                                    ' entirely into street and leaves city empty.
                                    If ClientCity.Length > 50 Then
                                        ClientStreet = Mid(ClientCity, 51, 50)
                                        ClientCity = Left(ClientCity, 50)
                                    Else
                                        ClientStreet = ClientCity
                                        ClientCity = ""
                                    End If

                                    ' A non-numeric ClientAddress leaves IdentityNumber at 0.
                                    If IsNumeric(dsDP.Tables("Orders").Rows(i)("ClientAddress")) Then
                                        ClientAddress = CInt(dsDP.Tables("Orders").Rows(i)("ClientAddress"))
                                    End If

                                    ClientEMail = CStr(dsDP.Tables("Orders").Rows(i)("ClientEMail"))
                                    ClientEMail = ClientEMail.Trim


                                    Try
                                        ' The shared command is switched to a stored procedure
                                        ' here; the Finally block below switches it back to text
                                        ' and clears its parameters for the rest of the loop.
                                        SQLCommand1.CommandType = CommandType.StoredProcedure
                                        SQLCommand1.CommandText = "AddClientDP"
                                        SQLCommand1.CommandType = CommandType.StoredProcedure
                                        '--------------------
                                        SQLCommand1.Parameters.Clear()
                                        SQLCommand1.Parameters.Add("@ClientDP", SqlDbType.Int)
                                        SQLCommand1.Parameters("@ClientDP").Value = ClientID
                                        SQLCommand1.Parameters.Add("@ClientName", SqlDbType.NVarChar, 50)
                                        SQLCommand1.Parameters("@ClientName").Value = ClientName
                                        SQLCommand1.Parameters.Add("@ContactName", SqlDbType.NVarChar, 50)
                                        SQLCommand1.Parameters("@ContactName").Value = dsDP.Tables("Orders").Rows(i)("ClientCompany")
                                        SQLCommand1.Parameters.Add("@ClientPhone", SqlDbType.NVarChar, 50)
                                        SQLCommand1.Parameters.Add("@ClientFax", SqlDbType.NVarChar, 50)
                                        ' The phone overflows into the fax field the same way: for
                                        ' a 70-character phone, characters 1–50 become the phone
                                        ' and 51–70 the fax.
                                        If ClientPhone.Length > 50 Then
                                            SQLCommand1.Parameters("@ClientPhone").Value = Left(ClientPhone, 50)
                                            SQLCommand1.Parameters("@ClientFax").Value = Mid(ClientPhone, 51, 50)
                                        Else
                                            SQLCommand1.Parameters("@ClientPhone").Value = ClientPhone
                                            SQLCommand1.Parameters("@ClientFax").Value = ""
                                        End If
                                        SQLCommand1.Parameters.Add("@ClientCity", SqlDbType.NVarChar, 50)
                                        SQLCommand1.Parameters.Add("@ClientStreet", SqlDbType.NVarChar, 50)
                                        SQLCommand1.Parameters("@ClientCity").Value = ClientCity
                                        SQLCommand1.Parameters("@ClientStreet").Value = ClientStreet
                                        SQLCommand1.Parameters.Add("@ClientEMail", SqlDbType.NVarChar, 50)
                                        SQLCommand1.Parameters("@ClientEMail").Value = ClientEMail
                                        ' ClientNum, ClientID and RetCode are output parameters
                                        ' that AddClientDP fills; they start at 0.
                                        SQLCommand1.Parameters.Add("@ClientNum", SqlDbType.Int)
                                        SQLCommand1.Parameters("@ClientNum").Value = 0
                                        SQLCommand1.Parameters("@ClientNum").Direction = ParameterDirection.Output
                                        SQLCommand1.Parameters.Add("@ClientID", SqlDbType.Int)
                                        SQLCommand1.Parameters("@ClientID").Value = 0
                                        SQLCommand1.Parameters("@ClientID").Direction = ParameterDirection.Output
                                        SQLCommand1.Parameters.Add("@RetCode", SqlDbType.Int)
                                        SQLCommand1.Parameters("@RetCode").Value = 0
                                        SQLCommand1.Parameters("@RetCode").Direction = ParameterDirection.Output

                                        SQLCommand1.Parameters.Add("@IdentityNumber", SqlDbType.Int)
                                        SQLCommand1.Parameters("@IdentityNumber").Value = ClientAddress
                                        SQLCommand1.Parameters("@IdentityNumber").Direction = ParameterDirection.Input

                                        ' After the call, the output values replace ClientAP and
                                        ' ClientNumAP, so a successful add also gives the order
                                        ' its client link.
                                        SQLCommand1.ExecuteNonQuery()
                                        ClientAP = CInt(SQLCommand1.Parameters("@ClientID").Value)
                                        ClientNumAP = CInt(SQLCommand1.Parameters("@ClientNum").Value)
                                        RetCodeAP = CInt(SQLCommand1.Parameters("@RetCode").Value)
                                        '--------------------
                                        If ClientAP > 0 And ClientNumAP > 0 Then
                                            ReDim WParams(3)
                                            WParams(0).ParamName = "id"
                                            WParams(0).ParamValue = ClientID
                                            WParams(1).ParamName = "originalID"
                                            WParams(1).ParamValue = ClientAP
                                            WParams(2).ParamName = "clientNum"
                                            WParams(2).ParamValue = ClientNumAP
                                            wr = GetPost("Telravex", "clientAdded", WParams, "webservices", False)
                                            Dim js As ReturnJson
                                            js = JsonConvert.DeserializeObject(Of ReturnJson)(wr.JsonStr)
                                            PCH("Send ClientDP: " + CStr(ClientID) + "  added: " + CStr(js.added) + "  MesError: " + js.MesError, True, False, "AddClientDP")
                                            PCH("Send ClientDP: " + CStr(ClientID) + "  added: " + CStr(js.added) + "  MesError: " + js.MesError, True, False, "")
                                        End If
                                    Catch msSql As SqlClient.SqlException
                                        PCH("Error Add Client from DP: " + CStr(ID) + vbCrLf + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure + vbCrLf + SQLCommand1.CommandText, True, False, "AddClientDP")
                                        PCH("Error Add Client from DP: " + CStr(ID) + vbCrLf + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure + vbCrLf + SQLCommand1.CommandText, True, False, "")
                                        conCM_Exec.Close()
                                        ConnectMSSQL()
                                    Catch ex As Exception
                                        PCH("Error Add Client from DP: " + CStr(ID) + vbCrLf + ex.Message, True, False, "AddClientDP")
                                        PCH("Error Add Client from DP: " + CStr(ID) + vbCrLf + ex.Message, True, False, "")
                                    Finally
                                        SQLCommand1.CommandType = CommandType.Text
                                        SQLCommand1.Connection = conCM_Exec
                                        SQLCommand1.Parameters.Clear()
                                    End Try
                                End If
                            End If

                        Else                                'For Client - ID must be received
                            ' Without AddClientToCM, a positive RandomClientNum on the row is
                            ' matched against Clients.ClientNum, and the first match becomes the
                            ' client link.
                            If IsNumeric(dsDP.Tables("Orders").Rows(i)("RandomClientNum")) AndAlso dsDP.Tables("Orders").Rows(i)("RandomClientNum") > 0 Then
                                SQLCommand1.CommandText = "DECLARE @ClientID int = 0 " & vbCrLf &
                                        "IF EXISTS(SELECT ClientID FROM  Clients WHERE ClientNum =  @ClientNum) " & vbCrLf &
                                        "SELECT TOP 1 @ClientID = ClientID FROM  Clients WHERE ClientNum = @ClientNum " & vbCrLf &
                                        "SELECT @ClientID "
                                Dim NumID As Object
                                Try
                                    SQLCommand1.Parameters.Clear()
                                    SQLCommand1.Parameters.AddWithValue("@ClientNum", dsDP.Tables("Orders").Rows(i)("RandomClientNum"))
                                    NumID = SQLCommand1.ExecuteScalar()
                                Finally
                                    SQLCommand1.Parameters.Clear()
                                End Try
                                ' A zero or non-numeric result leaves ClientAP at 0, so no direct
                                ' link is added below.
                                If IsNumeric(NumID) AndAlso CInt(NumID) > 0 Then
                                    ClientAP = CInt(NumID)
                                    ClientNumAP = dsDP.Tables("Orders").Rows(i)("RandomClientNum")
                                End If
                            End If
                        End If
                        ' Add Client and ClientAddress   *************************** END

                        SQLCommand1.CommandText = "SELECT ID FROM  TblBlanks WHERE [ID] =  " & ID & " " & vbCrLf &
                                                  "UNION " & vbCrLf &
                                                  "SELECT TblBlanksArc.ID FROM  TblBlanksArc WHERE [ID] =  " & ID
                        ' The ID is looked for in both the live and the archive table; when
                        ' neither holds it, the scalar is Nothing, IsNumeric fails, and the order
                        ' is imported. Orders already present are skipped, which makes the
                        ' overlapping window harmless.
                        Dim NumID2 As Object = SQLCommand1.ExecuteScalar()
                        If Not IsNumeric(NumID2) Then
                            ' CreateSqlStringOrder returns an empty string when building the
                            ' statement fails, so the length test separates a real INSERT from a
                            ' failure.
                            StringParamValue = CreateSqlStringOrder(i)
                            If StringParamValue.Length > 10 Then
                                SQLCommand1.CommandText = StringParamValue
                                ' A known local client is written directly. Otherwise, when only
                                ' the web ClientID is positive, the batch looks up the client by
                                ' ClientDP at run time and links it only if it exists.
                                If ClientID > 0 Or ClientAP > 0 Then
                                    If ClientAP > 0 Then
                                        SQLCommand1.CommandText = SQLCommand1.CommandText & "; " & vbCrLf &
                                                        "UPDATE TblBlanks SET ClientID = " & ClientAP & " WHERE ID = " & ID
                                    Else
                                        SQLCommand1.CommandText = SQLCommand1.CommandText & "; " & vbCrLf &
                                                        "DECLARE @ClientID int " &
                                                        "IF EXISTS(SELECT ClientID FROM Clients WHERE ClientDP = " & ClientID & ") " &
                                                        "BEGIN " &
                                                        "SELECT @ClientID = ClientID " &
                                                        "FROM Clients " &
                                                        "WHERE ClientDP = " & ClientID & " " &
                                                        "UPDATE TblBlanks SET ClientID = @ClientID WHERE ID = " & ID & " " &
                                                        "END" & "; "
                                    End If
                                End If
                                SQLCommand1.ExecuteNonQuery()
                                ' The watermark moves to the ReadyToExportDate of each imported
                                ' order, read in yyyyMMdd HH:mm:ss form; after the loop it holds
                                ' the value from the last imported row, so orders must arrive in
                                ' ascending export order for the mark to advance correctly.
                                LastReadyToExportDateParam = DateTime.ParseExact(CStr(dsDP.Tables("Orders").Rows(i)("ReadyToExportDate")), "yyyyMMdd HH:mm:ss", DateTimeFormatInfo.InvariantInfo)
                                _CountLoadRecords += 1
                            Else
                                PCH("Error load Order: " + CStr(ID), True, False, "")
                            End If

                        End If

                    Catch msSql As SqlClient.SqlException
                        ' Any SQL error in a row aborts the whole run, leaving the watermark
                        ' unsaved so the same window is fetched again next time.
                        PCH("Error load Order: " + CStr(ID), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Return
                    Catch ex As Exception
                        PCH("Error load Order: " + CStr(ID), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Return
                    End Try
                Next i

                PCH("Load DP records: " + CStr(_CountLoadRecords), True, False, "")
                ' The watermark is saved only when the fetch succeeded, in yyyy-MM-dd HH:mm:ss
                ' form, which GetParamDateSQL reads back after stripping the dashes.
                If Not _Error Then SetParamSQL("LastReadyToExportDate", Format(LastReadyToExportDateParam, "yyyy-MM-dd HH:mm:ss"), "StartNumber for Orders from Digital Print")
                dsDP.Clear()
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Error Load new orders MS SQL! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
                Return
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Error Load new orders! Error N " + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
                Return
            End Try
            'Blanks ****************************************************************************
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            _Error = False
            Try
                Dim SqlAdapter1 As New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                ' Selects open orders (State 0) flagged for this channel whose form has not been
                ' downloaded (status below 2) or has status 4; the long timeout allows for large
                ' tables.
                SqlAdapter1.SelectCommand.CommandText = "SELECT  ID, FileDownloadStatus, State, DigitalPrint FROM TblBlanks WHERE  (DigitalPrint = 1) AND (FileDownloadStatus < 2 OR FileDownloadStatus = 4) AND (State = 0) ORDER BY ID "
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                countDs = SqlAdapter1.Fill(dsDP, "TblBlanks")
                _CountLoadRecords = 0
                Dim IDblanck As Long
                For i = 0 To countDs - 1
                    IDblanck = CLng(dsDP.Tables("TblBlanks").Rows(i)("ID"))
                    ' The form is saved as <ID>.html in the form folder; a failed download leaves
                    ' the status unchanged, so the order is selected again on the next run.
                    If GetPrintableBlank(IDblanck, PathLocalFormFolder & "\" & IDblanck & ".html") Then
                        ' Marks the form as downloaded (status 2) and refreshes the
                        ' LastSynchroActive heartbeat in the same batch.
                        SQLCommand1.CommandText = "UPDATE TblBlanks SET FileDownloadStatus = 2 WHERE [ID] = " & IDblanck & vbCrLf & "UPDATE Param SET ParamValue = '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "' WHERE ParamName LIKE N'LastSynchroActive'"
                        SQLCommand1.ExecuteNonQuery()
                        _CountLoadRecords += 1
                    End If
                Next i
                PCH("Load DP Blanks: " + CStr(_CountLoadRecords), True, False, "")
                dsDP.Clear()
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error SET FileDownloadStatus 2! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
                Return
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Error SET FileDownloadStatus 2! " + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
                Return
            End Try
            '***********************************************************
            PCH("Finish download DP Orders!", True, False, "")
        End Sub

        ''' <summary>
        ''' Imports orders from the last week that the regular import may have missed, marks
        ''' duplicated open orders, and downloads missing forms. Unlike LoadNewOrders, it uses no
        ''' watermark and links no clients.
        ''' </summary>
        Public Sub CheckLostOrders()
            If Not DpEnabled Then
                Exit Sub
            End If
            _ErrorText = ""
            If Not _Initialize Then
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Initialization DP failed!"
                Throw New System.Exception("Initialization DP failed!")
            End If
            PCH("Start Check Lost DP Orders!", True, False, "")
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            System.Windows.Forms.Application.DoEvents()
            ShowLog()

            If Not _CheckTblBlanksStructure Then
                CheckTblBlanksStructure()
            End If
            Dim i, countDs As Long, StringParamDataValue As String
            Dim StringParamValue As String
            Dim IDCM As Integer, RealID As Long, LastReadyToExportDateParam As Date
            Try
                ReDim WParams(0)
                ' The start number follows the same fetch-once-and-mirror rule as in
                ' LoadNewOrders.
                If StartNumberDP < 1 Then
                    wr = GetPost("Settings", "getStartNumber", WParams, "telravex", False)
                    If wr.ReturnCode = 200 And IsNumeric(wr.JsonStr) Then
                        StartNumberDP = CLng(wr.JsonStr)
                    Else
                        PCH("Error! StartNumber in Digital Print(WEB) is empty!", True, False, "")
                        MsgBoxEx("Error! StartNumber in Digital Print(WEB) is empty!", MsgBoxStyle.Critical, "", 10, False)
                        Exit Sub
                    End If

                    StringParamValue = GetParamSQL("StartNumberDP", "0", True, "StartNumber for Orders from Digital Print")
                    If Not IsNumeric(StringParamValue) OrElse CLng(StringParamValue) <> StartNumberDP Then      'if not value then init new value
                        SetParamSQL("StartNumberDP", CStr(StartNumberDP), "StartNumber for Orders from Digital Print")
                    End If
                End If

                ReDim WParams(1)
                WParams(0).ParamName = "StartNumberDP"
                WParams(0).ParamValue = CStr(StartNumberDP)
                ' Only the start number is sent; the service decides the week-long window itself.
                wr = GetPost("Orders", "getLastWeekOrders", WParams, "telravex", False)
                Dim dt1 = JsonConvert.DeserializeObject(Of System.Data.DataTable)(wr.JsonStr)
                dsDP.Tables.Clear()
                dsDP.Tables.Add(dt1)

                dsDP.Tables(dsDP.Tables.Count - 1).TableName = "Orders"

                countDs = dsDP.Tables("Orders").Rows.Count
                PCH("Load records DP for check! From " & Format(DateAdd(DateInterval.Day, -7, Now()), "yyyy-MM-dd") & ". Start number " + CStr(StartNumberDP) + ". Count: " + CStr(countDs) + " (Limit: 2000)", True, False, "")
                _CountLoadRecords = 0
                For i = 0 To countDs - 1
                    Try
                        IDCM = CInt(dsDP.Tables("Orders").Rows(i)("ID"))
                        RealID = CLng(dsDP.Tables("Orders").Rows(i)("RealID"))

                        SQLCommand1.CommandText = "SELECT ID FROM  TblBlanks WHERE [ID] =  " & IDCM & " " & vbCrLf & "UNION " & vbCrLf & "SELECT TblBlanksArc.ID FROM  TblBlanksArc WHERE [ID] =  " & IDCM
                        Dim NumID As Object = SQLCommand1.ExecuteScalar()
                        ' As in LoadNewOrders, only IDs missing from both TblBlanks and
                        ' TblBlanksArc are inserted.
                        If Not IsNumeric(NumID) Then
                            StringParamDataValue = CreateSqlStringOrder(i)
                            If StringParamDataValue.Length > 10 Then
                                SQLCommand1.CommandText = StringParamDataValue
                                SQLCommand1.ExecuteNonQuery()
                                LastReadyToExportDateParam = DateTime.ParseExact(CStr(dsDP.Tables("Orders").Rows(i)("ReadyToExportDate")), "yyyyMMdd HH:mm:ss", DateTimeFormatInfo.InvariantInfo)
                                _CountLoadRecords += 1
                            Else
                                PCH("Error load Order: " + CStr(IDCM), True, False, "")
                            End If

                        End If

                    Catch msSql As SqlClient.SqlException
                        PCH("Error SQL load Order: " + CStr(IDCM), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Return
                    Catch ex As Exception
                        PCH("Error load Order: " + CStr(IDCM), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Return
                    End Try
                Next i

                PCH("Load DP records: " + CStr(_CountLoadRecords), True, False, "")
                dsDP.Clear()
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Check lost orders MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
                Return
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Check lost orders Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
                Return
            End Try

            Try        'Check Duplicate Order
                ' Open orders of this channel whose ID also appears in the archive are set to
                ' State 1, and @@ROWCOUNT returns how many were changed. On error the connection
                ' is closed and the next block reconnects.
                SQLCommand1.CommandText = "UPDATE TblBlanks SET [State] = 1 WHERE [ID] IN (SELECT TblBlanks.ID FROM TblBlanks INNER JOIN TblBlanksArc ON TblBlanks.ID = TblBlanksArc.ID WHERE TblBlanks.State = 0 And TblBlanks.DigitalPrint = 1) " + vbCrLf + "SELECT @@rowcount "
                Dim ContRowsObj = SQLCommand1.ExecuteScalar()
                PCH("Update Duplicate OrderDP: " & ContRowsObj, True, False, "")
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Check Duplicate DP Orders MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Check Duplicate DP Orders Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
            End Try

            '------------------------------------------------------------------------
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            Try
                Dim SqlAdapter1 As New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                ' Unlike the form pass in LoadNewOrders, status 4 is not included, and no
                ' heartbeat is written.
                SqlAdapter1.SelectCommand.CommandText = "SELECT  ID, FileDownloadStatus, State, DigitalPrint FROM TblBlanks WHERE  (DigitalPrint = 1) AND (FileDownloadStatus < 2) AND (State = 0) ORDER BY ID "
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                countDs = SqlAdapter1.Fill(dsDP, "TblBlanks")
                _CountLoadRecords = 0
                Dim IDblanck As Long
                For i = 0 To countDs - 1
                    IDblanck = CLng(dsDP.Tables("TblBlanks").Rows(i)("ID"))
                    If GetPrintableBlank(IDblanck, PathLocalFormFolder & "\" & IDblanck & ".html") Then
                        SQLCommand1.CommandText = "UPDATE TblBlanks SET FileDownloadStatus = 2 WHERE [ID] = " & IDblanck
                        SQLCommand1.ExecuteNonQuery()
                        _CountLoadRecords += 1
                    End If
                Next i
                PCH("Load DP Blanks: " + CStr(_CountLoadRecords), True, False, "")
                dsDP.Clear()
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Load Blanks MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
                Return
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Load Blanks Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
                Return
            End Try
            '***********************************************************

            PCH("Finish Check Lost DP Orders!", True, False, "")
        End Sub

        ''' <summary>
        ''' Reports online receipts for orders of this channel back to the web service. It reads
        ''' receipts above the LastNumDPReceiptID watermark in ascending order and moves the
        ''' watermark to each receipt the service accepts.
        ''' </summary>
        Public Sub CheckInternetOrdersReceipt()
            If Not DpEnabled Then
                Exit Sub
            End If
            _ErrorText = ""
            If Not _Initialize Then
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Initialization DP failed!"
                Throw New System.Exception("Initialization DP failed!")
            End If
            PCH("Check ReceiptID for InternetPay Digital Print!", True, False, "")
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            System.Windows.Forms.Application.DoEvents()
            ShowLog()
            Try
                Dim i As Long
                ' The watermark is created at 0 on first use; a non-numeric stored value is reset
                ' to 0.
                Dim StringParamValue As String = GetParamSQL("LastNumDPReceiptID", "0", True, "LastNumber ReceiptID for InternetPay Digital Print")
                Dim NumDPReceiptID As Long
                If Not IsNumeric(StringParamValue) Then
                    NumDPReceiptID = 0
                    SetParamSQL("LastNumDPReceiptID", 0, "LastNumber ReceiptID for InternetPay Digital Print")
                Else
                    NumDPReceiptID = CLng(StringParamValue)
                End If
                Dim SqlAdapter1 As New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                ' DocType 4 and IsRenesi = 1 restrict the rows to this channel's documents;
                ' ordering by ReceiptID keeps the per-row watermark increasing.
                SqlAdapter1.SelectCommand.CommandText = "SELECT OnlineReceiptsDetails.ReceiptID, OnlineReceiptsDetails.OrderID, OnlineReceiptsDetails.DocID FROM CalculationSummary INNER JOIN OnlineReceiptsDetails ON CalculationSummary.OrderID = OnlineReceiptsDetails.DocID WHERE (OnlineReceiptsDetails.DocType = 4) AND (CalculationSummary.IsRenesi = 1) AND OnlineReceiptsDetails.ReceiptID > " & NumDPReceiptID & " ORDER BY OnlineReceiptsDetails.ReceiptID"
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                Dim countDs = SqlAdapter1.Fill(dsDP, "OnlineReceiptsDetails")
                Dim IDDp As Long, ReceiptID As Long
                _CountLoadRecords = 0
                For i = 0 To countDs - 1
                    IDDp = CLng(dsDP.Tables("OnlineReceiptsDetails").Rows(i)("DocID"))
                    ReceiptID = CLng(dsDP.Tables("OnlineReceiptsDetails").Rows(i)("ReceiptID"))
                    Try
                        ReDim WParams(2)
                        WParams(0).ParamName = "ID"
                        WParams(0).ParamValue = CStr(IDDp)
                        WParams(1).ParamName = "ReceiptID"
                        WParams(1).ParamValue = CStr(ReceiptID)
                        wr = GetPost("Orders", "updateInBookkeepingAndDocNum", WParams, "telravex", False)
                        If wr.ReturnCode = 200 Then
                            _CountLoadRecords += 1
                            ' The watermark is saved after every accepted row, so an interrupted
                            ' run resumes after the last receipt that was reported.
                            SetParamSQL("LastNumDPReceiptID", CStr(ReceiptID), "LastNumber ReceiptID for InternetPay Digital Print")
                        End If
                    Catch msSql As SqlClient.SqlException
                        PCH("Error CheckInternetOrdersReceipt: " + CStr(IDDp), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "Error CheckInternetOrdersReceipt MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                    Catch ex As Exception
                        PCH("Error CheckInternetOrdersReceipt Order: " + CStr(IDDp), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "Error CheckInternetOrdersReceipt Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                    End Try
                Next i
                PCH("Update NumDPReceiptID: " + CStr(_CountLoadRecords), True, False, "")
                dsDP.Clear()
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "CheckInternetOrdersReceipt MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
                Return
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "CheckInternetOrdersReceipt Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
                Return
            End Try

            PCH("Finish Check ReceiptID for InternetPay Digital Print!", True, False, "")
        End Sub

        ''' <summary>
        ''' Requests the renderer page for the hash that GetHashMD5 gives for the ID text, over
        ''' plain http, and discards the downloaded bytes.
        ''' </summary>
        Private Function GetPrintableBlank(ID As Integer) As String
            Dim WCD As New System.Net.WebClient
            Dim strTmp As String = ""
            Try
                WCD.DownloadData("http://" + DpServerName + "/webservices/renderer.php?hash=" + GetHashMD5(CStr(ID)))
                WCD.Dispose()
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MySQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
            End Try
            Return strTmp
        End Function

        ''' <summary>
        ''' Downloads the rendered form for an order over https and writes it to FilePath. It
        ''' returns True only after the file has been written; any failure is appended to _ErrorText
        ''' and the result stays False.
        ''' </summary>
        Private Function GetPrintableBlank(ID As Integer, FilePath As String) As Boolean
            Dim WCD As New System.Net.WebClient
            GetPrintableBlank = False
            Try
                ' ServicePointManager settings are process-wide, so forcing TLS 1.2 here also
                ' affects every later web request in the process.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                System.Net.ServicePointManager.Expect100Continue = True
                WCD.Credentials = System.Net.CredentialCache.DefaultCredentials
                Dim DowContent As Byte() = WCD.DownloadData("https://" + DpServerName + "/webservices/renderer.php?hash=" + GetHashMD5(CStr(ID)))
                ' WriteAllBytes creates or overwrites the file, so a repeated download replaces
                ' the earlier copy.
                System.IO.File.WriteAllBytes(FilePath, DowContent)
                GetPrintableBlank = True
                WCD.Dispose()
                PCH("Save file: " + FilePath, True, False, "")
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Error GetPrintableBlank!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                PCH("Error! Save file: " + FilePath, True, False, "")
            End Try
        End Function

        ''' <summary>
        ''' Builds an INSERT for row dsDpRecNum of the Orders table. The statement is guarded by IF
        ''' NOT EXISTS and wrapped in IDENTITY_INSERT so that the web ID becomes the local identity
        ''' value. It returns an empty string when any field conversion fails.
        ''' </summary>
        Private Function CreateSqlStringOrder(ByVal dsDpRecNum As Integer) As String
            CreateSqlStringOrder = ""
            Try
                ' The stored sum excludes VAT: FinalOrderPrice / ((100 + OrderVat) / 100). For
                ' example, a price of 117 with VAT 17 gives 117 / 1.17 = 100.
                Dim TotalPrice As Double = dsDP.Tables("Orders").Rows(dsDpRecNum)("FinalOrderPrice") / ((100.0 + dsDP.Tables("Orders").Rows(dsDpRecNum)("OrderVat")) / 100)
                ' IDENTITY_INSERT must be ON for the explicit Id to be accepted and is switched
                ' OFF inside the same BEGIN…END. Text fields pass through ConvertHebToUni and have
                ' their quotes doubled. The combined city and address text is cut to 255
                ' characters. DigitalPrint is written as 1 and FileDownloadStatus as 0, which is
                ' what makes the form pass pick the order up.
                CreateSqlStringOrder = "IF NOT EXISTS (SELECT [ID] FROM TblBlanks WHERE ID=" & CLng(dsDP.Tables("Orders").Rows(dsDpRecNum)("ID")) & ") " &
                                "BEGIN  " & "SET IDENTITY_INSERT TblBlanks ON  " &
                                "INSERT INTO TblBlanks (Id, BranchId, Address, Owner, Telephone, " &
                                "Client, Project, Email, Payment, PaymentAddr, PaymentPhone, FileInfo, DocInfo, " &
                                "RequestType, PaperType, PaperComment, Thickness, ColourNumber, PenInfo, SendTo, " &
                                "Status, Sent, IsCancelled, CancelReason, ConfirmDate, DstDelCompany, DstDelName, " &
                                "DstDelPhone, DstDelAddress, DstDelCity, DstDelComments, SrcDelCompany, SrcDelName, " &
                                "SrcDelPhone, SrcDelWtg, SrcDelAddress, SrcDelCity, SrcDelComments, FileDownloadStatus, " &
                                "AlternateID, IsAlternate, DigitalPrint, SumDP) " &
                                "VALUES(" &
                                         CLng(dsDP.Tables("Orders").Rows(dsDpRecNum)("ID")) & ", " &
                                         CLng(dsDP.Tables("Orders").Rows(dsDpRecNum)("Branch")) & ", N'" &
                                         Replace(ConvertHebToUni(CStr(dsDP.Tables("Orders").Rows(dsDpRecNum)("PaymentAddress"))), "'", "''") & "', N'" &
                                         Replace(ConvertHebToUni(CStr(dsDP.Tables("Orders").Rows(dsDpRecNum)("ClientCompany"))), "'", "''") & "', N'" &
                                         Replace(ConvertHebToUni(CStr(dsDP.Tables("Orders").Rows(dsDpRecNum)("PaymentPhone"))), "'", "''") & "', N'" &
                                         Replace(ConvertHebToUni(CStr(dsDP.Tables("Orders").Rows(dsDpRecNum)("PaymentName"))), "'", "''") & "', N'" &
                                         Replace(ConvertHebToUni(CStr(dsDP.Tables("Orders").Rows(dsDpRecNum)("PaymentProject"))), "'", "''") & "', N'" &
                                         Replace(ConvertHebToUni(CStr(dsDP.Tables("Orders").Rows(dsDpRecNum)("ClientEmail"))), "'", "''") & "', N'" &
                                         Replace(ConvertHebToUni(CStr(dsDP.Tables("Orders").Rows(dsDpRecNum)("ClientName"))), "'", "''") & "', N'" &
                                         Left(Replace(ConvertHebToUni(dsDP.Tables("Orders").Rows(dsDpRecNum)("ClientCity") & " " & dsDP.Tables("Orders").Rows(dsDpRecNum)("ClientAddress")), "'", "''").Trim, 255).Trim & "', N'" &
                                         Replace(ConvertHebToUni(CStr(dsDP.Tables("Orders").Rows(dsDpRecNum)("ClientPhone"))), "'", "''") & "', N'', N''," &
                                         "0, 0, '', '', '', '', '', " &
                                         "1, '" & Replace(Convert.ToString(dsDP.Tables("Orders").Rows(dsDpRecNum)("Date")), "'", "''") & "', 0, '', '" & Replace(Convert.ToString(dsDP.Tables("Orders").Rows(dsDpRecNum)("ReadyToExportDate")), "'", "''") & "', '', '', " &
                                         "'', '', '', '', '', '', " &
                                         "'', '', '', '', '', " &
                                         " 0, " &
                                         "'', 0, 1, " & TotalPrice &
                                         ") " & "SET IDENTITY_INSERT TblBlanks OFF END "
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
            End Try
        End Function

        ''' <summary>
        ''' Adds the DigitalPrint bit and SumDP float columns to TblBlanks when INFORMATION_SCHEMA
        ''' shows them missing, both NOT NULL with default 0, so existing rows are filled with 0.
        ''' </summary>
        Private Sub CheckTblBlanksStructure()
            Try
                SQLCommand1.CommandText = "IF NOT EXISTS (SELECT ORDINAL_POSITION FROM INFORMATION_SCHEMA.Columns WHERE TABLE_NAME LIKE 'TblBlanks' AND COLUMN_NAME LIKE 'DigitalPrint') " & vbCrLf &
                                          "ALTER TABLE dbo.TblBlanks ADD DigitalPrint bit NOT NULL DEFAULT 0"
                SQLCommand1.ExecuteNonQuery()
                SQLCommand1.CommandText = "If NOT EXISTS (SELECT ORDINAL_POSITION FROM INFORMATION_SCHEMA.Columns WHERE TABLE_NAME LIKE 'TblBlanks' AND COLUMN_NAME LIKE 'SumDP') " & vbCrLf &
                                          "ALTER TABLE dbo.TblBlanks ADD SumDP float NOT NULL DEFAULT 0"
                SQLCommand1.ExecuteNonQuery()
                ' The flag is set only when both statements succeed, so a failure repeats the
                ' check on the next call.
                _CheckTblBlanksStructure = True
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Returns a copy of the text where every character with a code from 129 to 255 is shifted
        ''' up by 1264; all other characters, including codes 128 and 256, are kept as they are.
        ''' </summary>
        Private Function ConvertHebToUni(ByVal Heb As String) As String
            Dim HebChar As Integer, CharCode As Integer
            ConvertHebToUni = ""
            For HebChar = 1 To Len(Heb)
                CharCode = AscW(Mid(Heb, HebChar, 1))
                ' For example, code 200 becomes 1464, while code 65 stays 65.
                ConvertHebToUni = ConvertHebToUni + ChrW(IIf(CharCode > 128 And CharCode < 256, CharCode + 1264, CharCode))
            Next HebChar
        End Function

        ''' <summary>
        ''' Reports paid documents for this channel's orders to the web service in four passes:
        ''' invoice-receipts, receipts, closing documents and outside invoices. Each pass reads its
        ''' own Param watermark, selects newer rows in ascending order, sends the order number and
        ''' document text, and saves the watermark after every row.
        ''' </summary>
        Public Sub CheckPaidOrders()
            If Not DpEnabled Then
                Exit Sub
            End If
            _ErrorText = ""
            If Not _Initialize Then
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Initialization DP failed!"
                Throw New System.Exception("Initialization DP failed!")
            End If
            PCH("Start check paid DP Orders!", True, False, "")
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            Try
                Dim i As Long, StringParamValue As Object
                ' Watermarks are read without Create, so a missing name yields "0" and scanning
                ' starts from the beginning.
                StringParamValue = GetParamSQL("LastPaidInvReceiptsDP", "0", False)
                Dim LastPaidID As Integer = CInt(StringParamValue)
                Dim DocNum As Integer, DocText As String, OrderNum As Integer
                Dim SqlAdapter1 As New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                ' Invoice-receipts are reached either directly from the order or through its bill;
                ' UNION merges both paths and drops duplicate rows, and ORDER BY DocNum keeps the
                ' per-row watermark increasing.
                SqlAdapter1.SelectCommand.CommandText = "Select Orders.OrderNum, Orders.InvoiceID As DocNum, N'חשבונית מס קבלה' as TypeDoc, 4 as TypeID, CONVERT(NVARCHAR(20), Orders.InvoiceID) + N'.חק' AS DocText From Orders INNER Join InvoicesReceipts On Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID Where Orders.IsDigital = 1 AND Orders.InvoiceID > " & LastPaidID &
                                                        " UNION SELECT Orders.OrderNum, Bills.InvoiceID As DocNum, N'חשבונית מס קבלה' AS TypeDoc, 4 AS TypeID, CONVERT(NVARCHAR(20), Bills.InvoiceID) + N'.חק' AS DocText FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID" &
                                                        " INNER JOIN InvoicesReceipts ON Bills.InvoiceID = InvoicesReceipts.InvoiceReceiptID WHERE (Orders.IsDigital = 1) AND Bills.InvoiceID > " & LastPaidID &
                                                        " ORDER BY DocNum "
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                Dim countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                For i = 0 To countDs - 1
                    Try
                        OrderNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("OrderNum"))
                        DocNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("DocNum"))
                        DocText = CStr(dsDP.Tables("OrdersCM").Rows(i)("DocText"))
                        '--------
                        ReDim WParams(2)
                        WParams(0).ParamName = "OrderID "
                        WParams(0).ParamValue = OrderNum
                        WParams(1).ParamName = "DocText "
                        ' The document text goes through ConvertTextToPHP before being posted.
                        WParams(1).ParamValue = ConvertTextToPHP(DocText)
                        wr = GetPost("Orders", "updatePaidAndDocNum", WParams, "telravex", False)
                        ' The watermark is saved right after each post, so a run stopped by an
                        ' error continues from the next document.
                        SetParamSQL("LastPaidInvReceiptsDP", CStr(DocNum))
                        '--------
                    Catch msSql As SqlClient.SqlException
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        ' An error ends the whole routine; the Finally block of the outer Try
                        ' still clears and disposes dsDP.
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Exit Sub
                    End Try
                Next i
                dsDP.Tables("OrdersCM").Clear()
                PCH("Check paid orders InvoicesReceipts: " + CStr(countDs), True, False, "")

                '-----------------------------------------------------------------------------
                StringParamValue = GetParamSQL("LastPaidReceiptDP", "0", False)
                LastPaidID = CInt(StringParamValue)
                SqlAdapter1 = New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                SqlAdapter1.SelectCommand.CommandText = "Select Orders.OrderNum, Invoices.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Invoices.ReceiptID) + '.ק' AS DocText " &
                                         " From Orders INNER Join Invoices On Orders.InvoiceID = Invoices.InvoiceID INNER Join Receipts On Invoices.ReceiptID = Receipts.ReceiptID " &
                                          " Where Orders.IsDigital = 1 AND Invoices.ReceiptID > " & LastPaidID &
                                          " UNION SELECT     Orders.OrderNum, Bills.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Bills.ReceiptID) + '.ק' AS DocText " &
                                         " FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID INNER JOIN Receipts ON Bills.ReceiptID = Receipts.ReceiptID " &
                                         " WHERE (Orders.IsDigital = 1) AND Receipts.ReceiptID > " & LastPaidID &
                                         " UNION SELECT Orders.OrderNum, Invoices.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Invoices.ReceiptID) + '.ק' AS DocText  " &
                                         " FROM Bills INNER JOIN Invoices ON Bills.InvoiceID = Invoices.InvoiceID INNER JOIN Receipts ON Invoices.ReceiptID = Receipts.ReceiptID INNER JOIN Orders ON Bills.BillID = Orders.BillID " &
                                         " WHERE (Orders.IsDigital = 1) AND Receipts.ReceiptID > " & LastPaidID &
                                         " ORDER BY DocNum "
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                For i = 0 To countDs - 1
                    Try
                        OrderNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("OrderNum"))
                        DocNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("DocNum"))
                        DocText = CStr(dsDP.Tables("OrdersCM").Rows(i)("DocText"))
                        '--------
                        ReDim WParams(2)
                        WParams(0).ParamName = "OrderID "
                        WParams(0).ParamValue = OrderNum
                        WParams(1).ParamName = "DocText "
                        WParams(1).ParamValue = ConvertTextToPHP(DocText)
                        wr = GetPost("Orders", "updatePaidAndDocNumAlternate", WParams, "telravex", False)
                        SetParamSQL("LastPaidReceiptDP", CStr(DocNum))
                        '--------
                    Catch msSql As SqlClient.SqlException
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Exit Sub
                    End Try
                Next i
                dsDP.Tables("OrdersCM").Clear()
                PCH("Check paid orders Receipts: " + CStr(countDs), True, False, "")

                '--------------------------
                StringParamValue = GetParamSQL("LastPaidClosedDP", "0", False)
                ' Closing documents are tracked by their own NN sequence rather than by document
                ' number, so the watermark is NN.
                Dim LastCLDocID As Integer = CInt(StringParamValue)
                Dim LastNumCLDocID As Integer = LastCLDocID
                Dim countFinded As Long = 0
                SqlAdapter1 = New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                ' Each TOP 1000 applies inside its UNION branch, and ordering by NN lets the
                ' watermark follow the rows in sequence.
                SqlAdapter1.SelectCommand.CommandText = "SELECT TOP 1000 Orders.OrderNum, Invoices.ReceiptID As DocNum, N'קבלה' as TypeDoc, 3 AS TypeID, Convert(NVARCHAR(20), Invoices.ReceiptID) + N'.ק' AS DocText, ClosingDocuments.NN" &
                                            " FROM Bills INNER JOIN Invoices On Bills.InvoiceID = Invoices.InvoiceID" &
                                            " INNER JOIN Receipts On Invoices.ReceiptID = Receipts.ReceiptID " &
                                            " INNER JOIN Orders On Bills.BillID = Orders.BillID" &
                                            " INNER JOIN ClosingDocuments On ClosingDocuments.ReceiptID = Receipts.ReceiptID " &
                                            " WHERE(Orders.IsDigital = 1) AND ClosingDocuments.ReceiptID > 0 AND ClosingDocuments.NN > " & LastCLDocID &
                                            " UNION SELECT TOP 1000 Orders.OrderNum, Invoices.ReceiptID As DocNum, N'קבלה' as TypeDoc, 3 AS TypeID, Convert(NVARCHAR(20), Invoices.ReceiptID) + N'.ק' AS DocText, ClosingDocuments.NN" &
                                            " FROM Orders INNER JOIN Invoices On Orders.InvoiceID = Invoices.InvoiceID" &
                                            " INNER JOIN Receipts On Invoices.ReceiptID = Receipts.ReceiptID" &
                                            " INNER JOIN ClosingDocuments On ClosingDocuments.ReceiptID = Receipts.ReceiptID " &
                                            " WHERE (Orders.IsDigital = 1) AND ClosingDocuments.ReceiptID > 0 AND ClosingDocuments.NN > " & LastCLDocID &
                                            " UNION SELECT Orders.OrderNum, ClosingDocuments.ReceiptID As DocNum, N'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), ClosingDocuments.ReceiptID) + N'.ק' AS DocText, ClosingDocuments.NN" &
                                            " FROM Bills INNER Join Invoices On Bills.InvoiceID = Invoices.InvoiceID INNER JOIN Orders On Bills.BillID = Orders.BillID INNER JOIN ClosingDocuments On ClosingDocuments.InvoiceID = Invoices.InvoiceID" &
                                            " WHERE(Orders.IsDigital = 1) And ClosingDocuments.ReceiptID > 0 And ClosingDocuments.NN > " & LastCLDocID & vbCrLf &
                                            " ORDER BY ClosingDocuments.NN "

                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                For i = 0 To countDs - 1
                    Try
                        OrderNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("OrderNum"))
                        DocNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("DocNum"))
                        DocText = CStr(dsDP.Tables("OrdersCM").Rows(i)("DocText"))
                        ' NN of the current row becomes the new watermark once the post has been
                        ' made.
                        LastNumCLDocID = CInt(dsDP.Tables("OrdersCM").Rows(i)("NN"))
                        '--------
                        ReDim WParams(2)
                        WParams(0).ParamName = "OrderID "
                        WParams(0).ParamValue = OrderNum
                        WParams(1).ParamName = "DocText "
                        WParams(1).ParamValue = ConvertTextToPHP(DocText)
                        wr = GetPost("Orders", "updatePaidAndDocNumAlternate", WParams, "telravex", False)
                        If StringParamValue = 1 Then
                            countFinded += 1
                        End If
                        SetParamSQL("LastPaidClosedDP", CStr(LastNumCLDocID))
                        '--------
                    Catch msSql As SqlClient.SqlException
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Exit Sub
                    End Try
                Next i
                dsDP.Tables("OrdersCM").Clear()
                PCH("Check paid orders Closed: " + CStr(countFinded) + "/" + CStr(countDs), True, False, "")

                '-----------------------------------------------------------------------------
                StringParamValue = GetParamSQL("LastPaidBillsDP", "0", False)
                ' Converting through CInt first means a non-numeric stored value fails here
                ' instead of being embedded in the query.
                Dim LastBId As String = CStr(CInt(StringParamValue))
                SqlAdapter1 = New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                ' Bills with an outside invoice text are sent with that text plus a fixed suffix;
                ' the bill ID serves as NN and as the watermark.
                SqlAdapter1.SelectCommand.CommandText = "SELECT  TOP 1000  Orders.OrderNum, 0 As DocNum, 'מסמך חיצונית' as TypeDoc, 3 AS TypeID, Bills.OutsiderInvoice + ' .מ.ח' AS DocText, Bills.BillID AS NN" &
                                                        " FROM Bills INNER JOIN Orders On Bills.BillID = Orders.BillID" &
                                                        " WHERE LEN(Bills.OutsiderInvoice) > 0 And (Orders.IsDigital = 1) And Bills.BillID > " & LastBId &
                                                        " ORDER BY Bills.BillID "

                countFinded = 0
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                For i = 0 To countDs - 1
                    Try
                        OrderNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("OrderNum"))
                        DocText = CStr(dsDP.Tables("OrdersCM").Rows(i)("DocText"))
                        LastNumCLDocID = CInt(dsDP.Tables("OrdersCM").Rows(i)("NN"))
                        ReDim WParams(2)
                        WParams(0).ParamName = "OrderID "
                        WParams(0).ParamValue = OrderNum
                        WParams(1).ParamName = "DocText "
                        WParams(1).ParamValue = ConvertTextToPHP(DocText)
                        wr = GetPost("Orders", "updatePaidAndDocNumAlternate", WParams, "telravex", False)
                        If StringParamValue = 1 Then
                            countFinded += 1
                        End If
                        SetParamSQL("LastPaidBillsDP", CStr(LastNumCLDocID))
                    Catch msSql As SqlClient.SqlException
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Exit Sub
                    End Try
                Next i
                PCH("Check paid orders OutsiderInvoice: " + CStr(countFinded) + "/" + CStr(countDs), True, False, "")
                '-----------------------------------------------------------------------------
                PCH("Finish check paid DP Orders!", True, False, "")
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
                Return
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
                Return
            Finally
                ' Runs on every exit path, including the Exit Sub inside the row handlers.
                dsDP.Clear()
                dsDP.Dispose()
            End Try
            PCH("Finish download DP Orders!", True, False, "")
        End Sub

        ''' <summary>
        ''' Re-checks a window of already reported paid documents against the web service. For each
        ''' kind, it steps back from a separate _Full watermark, sends the local order numbers to
        ''' checkPaidOrdersFull, and resends documents for the order IDs the service returns.
        ''' </summary>
        Public Sub CheckPaidOrdersFull()
            If Not DpEnabled Then
                Exit Sub
            End If
            _ErrorText = ""
            If Not _Initialize Then
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Initialization DP failed!"
                Throw New System.Exception("Initialization DP failed!")
            End If
            PCH("Start check paid DP Orders (1000)!", True, False, "")
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            Dim i, countDs As Long, StringData As String
            Dim LastPaidID As Integer
            Dim NewPaidID As Integer
            Dim OrderNum As Integer
            Dim SqlAdapter1 As New SqlClient.SqlDataAdapter()
            Try
                '-------------------
                Dim DocNum As Integer, DocText As String
                LastPaidID = GetParamSQL("LastPaidInvReceiptsDP_Full", "0", False)
                ' The scan restarts 1000 document numbers before the stored mark; for example, a
                ' mark of 5000 scans from 4001 upward, up to 1100 rows per UNION branch.
                LastPaidID -= 1000
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                SqlAdapter1.SelectCommand.CommandText = "Select TOP 1100 Orders.OrderNum, Orders.InvoiceID As DocNum, N'חשבונית מס קבלה' as TypeDoc, 4 as TypeID, CONVERT(NVARCHAR(20), Orders.InvoiceID) + N'.חק' AS DocText From Orders INNER Join InvoicesReceipts On Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID Where Orders.IsDigital = 1 AND Orders.InvoiceID > " & LastPaidID &
                                                        " UNION SELECT  TOP 1100 Orders.OrderNum, Bills.InvoiceID As DocNum, N'חשבונית מס קבלה' AS TypeDoc, 4 AS TypeID, CONVERT(NVARCHAR(20), Bills.InvoiceID) + N'.חק' AS DocText FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID" &
                                                        " INNER JOIN InvoicesReceipts ON Bills.InvoiceID = InvoicesReceipts.InvoiceReceiptID WHERE (Orders.IsDigital = 1) AND Bills.InvoiceID > " & LastPaidID &
                                                        " ORDER BY DocNum "

                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                If Not IsNothing(dsDP.Tables("OrdersCM")) Then dsDP.Tables("OrdersCM").Clear()
                countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                PCH("Сheck DP InvoicesReceipts from: " + CStr(LastPaidID) + " count: " + CStr(countDs), True, False, "")
                StringData = ""
                For i = 0 To countDs - 1
                    ' Builds a comma-separated list of order numbers, such as 11,12,15, for the
                    ' service call.
                    StringData = StringData & IIf(StringData.Length > 0, ",", "") & dsDP.Tables("OrdersCM").Rows(i)("OrderNum")
                Next i
                '------------------
                If countDs > 0 Then
                    ' With rows, the candidate new mark is the last DocNum, which is the highest
                    ' because of the ordering; with none, it stays at the lowered start.
                    NewPaidID = CInt(dsDP.Tables("OrdersCM").Rows(countDs - 1)("DocNum"))
                Else
                    NewPaidID = LastPaidID
                End If
                '------------------
                Try
                    If Not IsNothing(dsDP.Tables("OrdersMySQL")) Then dsDP.Tables.Remove("OrdersMySQL")
                    ReDim WParams(1)
                    WParams(0).ParamName = "str1 "
                    WParams(0).ParamValue = """" + StringData + """"
                    ' The list is sent as one quoted string; the reply table replaces every table
                    ' in dsDP and is renamed OrdersMySQL.
                    wr = GetPost("Orders", "checkPaidOrdersFull", WParams, "telravex", False)
                    Dim dt1 = JsonConvert.DeserializeObject(Of System.Data.DataTable)(wr.JsonStr)
                    dsDP.Tables.Clear()
                    dsDP.Tables.Add(dt1)
                    dsDP.Tables(dsDP.Tables.Count - 1).TableName = "OrdersMySQL"
                    countDs = dsDP.Tables("OrdersMySQL").Rows.Count
                    ' Only when the service returns no IDs does the mark move to NewPaidID, so the
                    ' window advances only once nothing in it needs resending.
                    If countDs = 0 Then
                        SetParamSQL("LastPaidInvReceiptsDP_Full", CStr(NewPaidID))
                    End If
                    StringData = ""
                    For i = 0 To countDs - 1
                        StringData = StringData & IIf(StringData.Length > 0, ",", "") & CLng(dsDP.Tables("OrdersMySQL").Rows(i)("ID"))
                    Next i
                    If StringData.Length > 0 Then
                        ' The returned IDs are looked up again locally, so the resend loop below
                        ' works on OrdersCM rows for those orders only.
                        SqlAdapter1.SelectCommand.CommandText = "Select TOP 1200 Orders.OrderNum, Orders.InvoiceID As DocNum, 'חשבונית מס קבלה' as TypeDoc, 4 as TypeID, CONVERT(NVARCHAR(20), Orders.InvoiceID) + '.חק' AS DocText From Orders INNER Join InvoicesReceipts On Orders.InvoiceID = InvoicesReceipts.InvoiceReceiptID Where Orders.IsDigital = 1 AND Orders.OrderNum IN (" & StringData & ") " &
                                                        " Order By DocNum "
                        If Not IsNothing(dsDP.Tables("OrdersCM")) Then dsDP.Tables("OrdersCM").Clear()
                        countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                    End If

                Catch msSql As SqlClient.SqlException
                    PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                    conCM_Exec.Close()
                    Exit Sub
                Catch ex As Exception
                    PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                    conCM_Exec.Close()
                    Exit Sub
                End Try
                '------------------------------
                For i = 0 To countDs - 1
                    Try
                        OrderNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("OrderNum"))
                        DocNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("DocNum"))
                        DocText = CStr(dsDP.Tables("OrdersCM").Rows(i)("DocText"))
                        '--------
                        ReDim WParams(2)
                        WParams(0).ParamName = "OrderID "
                        WParams(0).ParamValue = OrderNum
                        WParams(1).ParamName = "DocText "
                        WParams(1).ParamValue = ConvertTextToPHP(DocText)
                        wr = GetPost("Orders", "updatePaidAndDocNum", WParams, "telravex", False)
                        ' Each resend also moves the _Full mark to that row's DocNum.
                        SetParamSQL("LastPaidInvReceiptsDP_Full", CStr(DocNum))
                        '--------
                    Catch msSql As SqlClient.SqlException
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Exit Sub
                    End Try
                Next i
                If Not IsNothing(dsDP.Tables("OrdersMySQL")) Then dsDP.Tables("OrdersMySQL").Clear()
                If Not IsNothing(dsDP.Tables("OrdersCM")) Then dsDP.Tables("OrdersCM").Clear()
                PCH("Check paid orders InvoicesReceipts: " + CStr(countDs), True, False, "")

                '-----------------------------------------------------------------------------
                LastPaidID = GetParamSQL("LastPaidReceiptDP_Full", "0", False)
                ' The receipt window goes back 1000 as well; the outer TOP 1100 caps the merged
                ' result of the three branches.
                LastPaidID -= 1000
                SqlAdapter1 = New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                SqlAdapter1.SelectCommand.CommandText = "SELECT TOP 1100 * FROM (Select TOP 1100 Orders.OrderNum, Invoices.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Invoices.ReceiptID) + '.ק' AS DocText " &
                                                        " From Orders INNER Join Invoices On Orders.InvoiceID = Invoices.InvoiceID INNER Join Receipts On Invoices.ReceiptID = Receipts.ReceiptID " &
                                                        " Where Orders.IsDigital = 1 AND Invoices.ReceiptID > " & LastPaidID &
                                                         " UNION SELECT TOP 1100 Orders.OrderNum, Bills.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Bills.ReceiptID) + '.ק' AS DocText " &
                                                        " FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID INNER JOIN Receipts ON Bills.ReceiptID = Receipts.ReceiptID " &
                                                        " WHERE (Orders.IsDigital = 1) AND Receipts.ReceiptID > " & LastPaidID &
                                                        " UNION SELECT TOP 1100 Orders.OrderNum, Invoices.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Invoices.ReceiptID) + '.ק' AS DocText  " &
                                                        " FROM Bills INNER JOIN Invoices ON Bills.InvoiceID = Invoices.InvoiceID INNER JOIN Receipts ON Invoices.ReceiptID = Receipts.ReceiptID INNER JOIN Orders ON Bills.BillID = Orders.BillID " &
                                                        " WHERE (Orders.IsDigital = 1) AND Receipts.ReceiptID > " & LastPaidID &
                                                        " ORDER BY DocNum) AS B ORDER BY DocNum  "
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                If Not IsNothing(dsDP.Tables("OrdersCM")) Then dsDP.Tables("OrdersCM").Clear()
                countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                If countDs > 0 Then
                    NewPaidID = CInt(dsDP.Tables("OrdersCM").Rows(countDs - 1)("DocNum"))
                Else    'Lost Orders
                    NewPaidID = LastPaidID
                End If
                PCH("Сheck DP Receipts from: " + CStr(LastPaidID) + " count: " + CStr(countDs), True, False, "")
                '-------------------------
                StringData = ""
                For i = 0 To countDs - 1
                    StringData = StringData & IIf(StringData.Length > 0, ",", "") & dsDP.Tables("OrdersCM").Rows(i)("OrderNum")
                Next i
                '------------------
                Try
                    If Not IsNothing(dsDP.Tables("OrdersMySQL")) Then dsDP.Tables.Remove("OrdersMySQL")
                    ReDim WParams(1)
                    WParams(0).ParamName = "str1 "
                    WParams(0).ParamValue = """" + StringData + """"
                    wr = GetPost("Orders", "checkPaidOrdersFull", WParams, "telravex", False)
                    Dim dt1 = JsonConvert.DeserializeObject(Of System.Data.DataTable)(wr.JsonStr)
                    dsDP.Tables.Clear()
                    dsDP.Tables.Add(dt1)
                    dsDP.Tables(dsDP.Tables.Count - 1).TableName = "OrdersMySQL"
                    countDs = dsDP.Tables("OrdersMySQL").Rows.Count
                    If countDs = 0 Then
                        SetParamSQL("LastPaidReceiptDP_Full", CStr(NewPaidID))
                    End If
                    StringData = ""
                    For i = 0 To countDs - 1
                        StringData = StringData & IIf(StringData.Length > 0, ",", "") & CLng(dsDP.Tables("OrdersMySQL").Rows(i)("ID"))
                    Next i
                    If StringData.Length > 0 Then
                        SqlAdapter1.SelectCommand.CommandText = "Select Orders.OrderNum, Invoices.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Invoices.ReceiptID) + '.ק' AS DocText " &
                                                         " FROM Orders INNER JOIN Invoices ON Orders.InvoiceID = Invoices.InvoiceID INNER Join Receipts ON Invoices.ReceiptID = Receipts.ReceiptID " &
                                                         " WHERE Orders.IsDigital = 1 AND Orders.OrderNum IN (" & StringData & ") " &
                                                         " UNION SELECT Orders.OrderNum, Bills.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Bills.ReceiptID) + '.ק' AS DocText " &
                                                         " FROM Orders INNER JOIN Bills ON Orders.BillID = Bills.BillID INNER JOIN Receipts ON Bills.ReceiptID = Receipts.ReceiptID " &
                                                         " WHERE (Orders.IsDigital = 1) " & " AND Orders.OrderNum IN (" & StringData & ") " &
                                                         " UNION SELECT Orders.OrderNum, Invoices.ReceiptID As DocNum, 'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Invoices.ReceiptID) + '.ק' AS DocText  " &
                                                         " FROM Bills INNER JOIN Invoices ON Bills.InvoiceID = Invoices.InvoiceID INNER JOIN Receipts ON Invoices.ReceiptID = Receipts.ReceiptID INNER JOIN Orders ON Bills.BillID = Orders.BillID " &
                                                         " WHERE (Orders.IsDigital = 1) " & " AND Orders.OrderNum IN (" & StringData & ") " &
                                                         " ORDER BY DocNum  "
                        If Not IsNothing(dsDP.Tables("OrdersCM")) Then dsDP.Tables("OrdersCM").Clear()
                        countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                    End If
                Catch msSql As SqlClient.SqlException
                    PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                    conCM_Exec.Close()
                    Exit Sub
                Catch ex As Exception
                    PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                    conCM_Exec.Close()
                    Exit Sub
                End Try
                '------------------------------
                For i = 0 To countDs - 1
                    Try
                        OrderNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("OrderNum"))
                        DocNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("DocNum"))
                        DocText = CStr(dsDP.Tables("OrdersCM").Rows(i)("DocText"))
                        '--------
                        ReDim WParams(2)
                        WParams(0).ParamName = "OrderID "
                        WParams(0).ParamValue = OrderNum
                        WParams(1).ParamName = "DocText "
                        WParams(1).ParamValue = ConvertTextToPHP(DocText)
                        wr = GetPost("Orders", "updatePaidAndDocNumAlternate", WParams, "telravex", False)
                        SetParamSQL("LastPaidReceiptDP_Full", CStr(DocNum))
                        '--------
                    Catch msSql As SqlClient.SqlException
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Exit Sub
                    End Try
                Next i
                PCH("Check paid orders Receipts: " + CStr(countDs), True, False, "")

                '--------------------------
                LastPaidID = GetParamSQL("LastPaidClosedDP_Full", "0", False)
                ' Closing documents step back 1500 by NN and are resent directly, without asking
                ' the service which ones to send.
                LastPaidID -= 1500
                Dim LastNumCLDocID As Integer = LastPaidID
                SqlAdapter1 = New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                '-----------------
                SqlAdapter1.SelectCommand.CommandText = "SELECT TOP 2000 Orders.OrderNum, Invoices.ReceiptID As DocNum, N'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Invoices.ReceiptID) + N'.ק' AS DocText, ClosingDocuments.NN" &
                                                        " FROM Bills INNER JOIN Invoices On Bills.InvoiceID = Invoices.InvoiceID" &
                                                        " INNER JOIN Receipts On Invoices.ReceiptID = Receipts.ReceiptID " &
                                                        " INNER JOIN Orders On Bills.BillID = Orders.BillID" &
                                                        " INNER JOIN ClosingDocuments On ClosingDocuments.ReceiptID = Receipts.ReceiptID " &
                                                        " WHERE(Orders.IsDigital = 1) AND ClosingDocuments.ReceiptID > 0 AND ClosingDocuments.NN > " & LastPaidID &
                                                        " UNION SELECT TOP 2000 Orders.OrderNum, Invoices.ReceiptID As DocNum, N'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), Invoices.ReceiptID) + N'.ק' AS DocText, ClosingDocuments.NN" &
                                                        " FROM Orders INNER JOIN Invoices On Orders.InvoiceID = Invoices.InvoiceID" &
                                                        " INNER JOIN Receipts On Invoices.ReceiptID = Receipts.ReceiptID" &
                                                        " INNER JOIN ClosingDocuments On ClosingDocuments.ReceiptID = Receipts.ReceiptID " &
                                                        " WHERE (Orders.IsDigital = 1) AND ClosingDocuments.ReceiptID > 0 AND ClosingDocuments.NN > " & LastPaidID &
                                                        " UNION SELECT Orders.OrderNum, ClosingDocuments.ReceiptID As DocNum, N'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), ClosingDocuments.ReceiptID) + N'.ק' AS DocText, ClosingDocuments.NN" &
                                                        " FROM Bills INNER JOIN Invoices On Bills.InvoiceID = Invoices.InvoiceID INNER JOIN Orders ON Bills.BillID = Orders.BillID INNER JOIN ClosingDocuments On ClosingDocuments.InvoiceID = Invoices.InvoiceID" &
                                                        " WHERE(Orders.IsDigital = 1) And ClosingDocuments.ReceiptID > 0 And ClosingDocuments.NN > " & LastPaidID & vbCrLf &
                                                        " UNION SELECT TOP 2000 Orders.OrderNum, ClosingDocuments.ReceiptID As DocNum, N'קבלה' as TypeDoc, 3 AS TypeID, CONVERT(NVARCHAR(20), ClosingDocuments.ReceiptID) + N'.ק' AS DocText, ClosingDocuments.NN" &
                                                        " FROM Orders INNER JOIN Invoices ON Orders.InvoiceID = Invoices.InvoiceID " &
                                                        " INNER JOIN ClosingDocuments On ClosingDocuments.InvoiceID = Invoices.InvoiceID " &
                                                        " WHERE (Orders.IsDigital = 1) AND ClosingDocuments.ReceiptID > 0 AND ClosingDocuments.NN > " & LastPaidID &
                                                        " ORDER BY ClosingDocuments.NN "
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                If Not IsNothing(dsDP.Tables("OrdersCM")) Then dsDP.Tables("OrdersCM").Clear()
                countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                For i = 0 To countDs - 1
                    Try
                        OrderNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("OrderNum"))
                        DocNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("DocNum"))
                        DocText = CStr(dsDP.Tables("OrdersCM").Rows(i)("DocText"))
                        LastNumCLDocID = CInt(dsDP.Tables("OrdersCM").Rows(i)("NN"))
                        '--------
                        ReDim WParams(2)
                        WParams(0).ParamName = "OrderID "
                        WParams(0).ParamValue = OrderNum
                        WParams(1).ParamName = "DocText "
                        WParams(1).ParamValue = ConvertTextToPHP(DocText)
                        wr = GetPost("Orders", "updatePaidAndDocNumAlternate", WParams, "telravex", False)
                        SetParamSQL("LastPaidClosedDP_Full", CStr(LastNumCLDocID))
                        '--------
                    Catch msSql As SqlClient.SqlException
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Exit Sub
                    End Try
                Next i
                PCH("Check paid orders Closed: " + CStr(countDs), True, False, "")

                '-----------------------------------------------------------------------------
                LastPaidID = GetParamSQL("LastPaidBillsDP_Full", "0", False)
                ' Outside invoices step back 2000 bill IDs, up to 3000 rows, and are also resent
                ' directly.
                LastPaidID -= 2000
                SqlAdapter1 = New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                SqlAdapter1.SelectCommand.CommandText = "SELECT  TOP 3000  Orders.OrderNum, 0 As DocNum, 'מסמך חיצונית' as TypeDoc, 3 AS TypeID, Bills.OutsiderInvoice + ' .מ.ח' AS DocText, Bills.BillID AS NN " &
                                                        " FROM Bills INNER JOIN Orders ON Bills.BillID = Orders.BillID " &
                                                        " WHERE LEN(Bills.OutsiderInvoice) > 0 And (Orders.IsDigital = 1) And Bills.BillID > " & LastPaidID &
                                                        " ORDER BY Bills.BillID "

                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                If Not IsNothing(dsDP.Tables("OrdersCM")) Then dsDP.Tables("OrdersCM").Clear()
                countDs = SqlAdapter1.Fill(dsDP, "OrdersCM")
                For i = 0 To countDs - 1
                    Try
                        OrderNum = CInt(dsDP.Tables("OrdersCM").Rows(i)("OrderNum"))
                        DocText = CStr(dsDP.Tables("OrdersCM").Rows(i)("DocText"))
                        LastNumCLDocID = CInt(dsDP.Tables("OrdersCM").Rows(i)("NN"))
                        ReDim WParams(2)
                        WParams(0).ParamName = "OrderID "
                        WParams(0).ParamValue = OrderNum
                        WParams(1).ParamName = "DocText "
                        WParams(1).ParamValue = ConvertTextToPHP(DocText)
                        wr = GetPost("Orders", "updatePaidAndDocNumAlternate", WParams, "telravex", False)
                        SetParamSQL("LastPaidBillsDP_Full", CStr(LastNumCLDocID))
                    Catch msSql As SqlClient.SqlException
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error Update Paid Order: " + CStr(OrderNum), True, False, "")
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                        Exit Sub
                    End Try
                Next i

                PCH("Check paid orders Closed: " + CStr(countDs), True, False, "")
                PCH("Finish check paid DP Orders!", True, False, "")
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
                Return
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
                Return
            Finally
                dsDP.Clear()
                dsDP.Dispose()
            End Try
            PCH("Finish download DP Orders!", True, False, "")
        End Sub

        ''' <summary>
        ''' Sends each order of this channel that is in State 3 back to the web service through
        ''' returnOrdersDP, and deletes the local TblBlanks row once the service answers 200. Errors
        ''' are recorded per row and the loop continues.
        ''' </summary>
        Public Sub ReturnOrdersDP()
            If Not DpEnabled Then
                Exit Sub
            End If
            _ErrorText = ""
            If Not _Initialize Then
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Initialization DP failed!"
                Throw New System.Exception("Initialization DP failed!")
            End If
            PCH("Start Return DP Orders!", True, False, "")
            If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                _Error = False
                ConnectMSSQL()
                If _Error Then Exit Sub
            End If
            PCH("Load records DP for Return: ", False, False, "")
            System.Windows.Forms.Application.DoEvents()
            ShowLog()

            Try     '-----------------------------
                Dim SqlAdapter1 As New SqlClient.SqlDataAdapter()
                SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                ' State 3 with DigitalPrint = 1 selects the orders to return; each ID is sent on
                ' its own.
                SqlAdapter1.SelectCommand.CommandText = "SELECT ID, IsCancelled, FileDownloadStatus, State, DigitalPrint FROM TblBlanks WHERE (DigitalPrint = 1) AND (State = 3) ORDER BY ID "
                SqlAdapter1.SelectCommand.CommandTimeout = 900
                SqlAdapter1.SelectCommand.Connection = conCM_Exec
                _CountLoadRecords = 0
                Dim countRecords = SqlAdapter1.Fill(dsDP, "TBlanks")
                PCH(CStr(countRecords), True, False, "")
                Dim IDcm As Long
                For i As Long = 0 To countRecords - 1
                    Try
                        IDcm = CLng(dsDP.Tables("TBlanks").Rows(i)("ID"))
                        PCH("Return OrdersDP: " + CStr(IDcm), False, False, "")
                        ReDim WParams(1)
                        WParams(0).ParamName = "ID"
                        WParams(0).ParamValue = CStr(IDcm)
                        wr = GetPost("Orders", "returnOrdersDP", WParams, "telravex", False)
                        ' The local row is deleted only after a 200 reply, so a failed call leaves
                        ' the order in place for the next run.
                        If wr.ReturnCode = 200 Then
                            SQLCommand1.CommandText = "DELETE FROM TblBlanks WHERE ID = " & IDcm
                            SQLCommand1.ExecuteNonQuery()
                            _CountLoadRecords += 1
                            PCH("Ok!", True, False, "")
                        End If
                    Catch msSql As SqlClient.SqlException
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                        conCM_Exec.Close()
                    Catch ex As Exception
                        _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                        _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                        conCM_Exec.Close()
                    End Try
                Next i
                PCH("Return DP Orders: " + CStr(_CountLoadRecords), True, False, "")
                dsDP.Clear()
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                conCM_Exec.Close()
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                conCM_Exec.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Collects new photo orders from the web service into the AmazonPhoto table and then
        ''' downloads and unpacks up to 100 pending sets. Rows start at State 0, become 1 once a set
        ''' is downloaded and unpacked, and become 2 when still pending after ten days.
        ''' </summary>
        Public Sub LoadAmazonPhoto()
            Try
                If Not DpEnabled Then
                    PCH("Digital Print Disabled!", True, False, "")
                    Exit Sub
                End If
                ' Both the general flag and ApEnabled must be on; otherwise the routine only
                ' passes a message to PCH and returns.
                If Not ApEnabled Then
                    PCH("Amazon Photo Disabled!", True, False, "")
                    Exit Sub
                End If
                PCH("LoadAmazonPhoto Start!", True, False, "")
                If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                    _Error = False
                    ConnectMSSQL()
                    If _Error Then Exit Sub
                End If
                Dim DateRegistration As String = "2000-01-01"

                _Error = False
                _ErrorText = ""
                Try
                    System.Windows.Forms.Application.DoEvents()
                    ' The newest updated time already stored is the start point for the fetch; an
                    ' empty table gives the coded early start date.
                    SQLCommand1.CommandText = "IF EXISTS(SELECT  TOP 1 * FROM AmazonPhoto ) " & vbCrLf &
                                              "SELECT  MAX(updated) FROM AmazonPhoto " & vbCrLf &
                                              "ELSE " & vbCrLf &
                                              "SELECT CAST('20000101' AS datetime) "
                    Dim dtup As Date = SQLCommand1.ExecuteScalar()
                    DateRegistration = Format(dtup, "yyyy-MM-dd HH:mm:ss")
                    System.Windows.Forms.Application.DoEvents()

                Catch msSql As SqlClient.SqlException
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                Catch ex As Exception
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                End Try

                ' FormatAP from INI switches on the file renaming after unzip; 0 leaves the
                ' unpacked files as they are.
                Dim FormatAP As Integer = CInt(GetParamINI("FormatAP", "0"))
                PCH("Check new files from: " + DateRegistration + " (FormatAP: " + CStr(FormatAP) + ")", True, False, "")
                ' Requests up to 2000 records changed since the start point; the reply is expected
                ' as a JSON array of flat objects.
                Dim wr As WResponce = GetPostAmazonPhoto(DateRegistration, 2000)
                Dim i, ii As Integer, j As Integer
                If wr.ReturnCode = 200 Then
                    If wr.JsonStr.Length > 10 Then      'update record
                        ' The outer brackets are removed and "}," and ",{" are added around the
                        ' text, so a Split on "},{" yields an empty first and last element with
                        ' one object body in between. For example, [{a},{b}] becomes "},{a},{b},{"
                        ' and splits into "", "a", "b", "".
                        Dim s As String = "}," & Mid(wr.JsonStr, 2, Len(wr.JsonStr) - 2) & ",{"
                        Dim arrOrders As String() = Split(s, "},{")
                        j = 0
                        For ii = 1 To arrOrders.Length - 2
                            Try
                                If IsNumeric(GetParamValueFromJson(arrOrders(ii), "orderID")) Then
                                    Dim orderID As Integer = Integer.Parse(GetParamValueFromJson(arrOrders(ii), "orderID"))
                                    Dim productNum As Integer = Integer.Parse(GetParamValueFromJson(arrOrders(ii), "productNum"))
                                    Dim updated As DateTime = DateTime.Parse(GetParamValueFromJson(arrOrders(ii), "updated"))
                                    Dim url As String = GetParamValueFromJson(arrOrders(ii), "url")
                                    ' Records without a positive order ID, a positive product
                                    ' number and a URL longer than 10 characters are skipped.
                                    If orderID > 0 AndAlso productNum > 0 AndAlso url.Length > 10 Then
                                        ' An order and product pair is inserted only once at State
                                        ' 0; escaped \/ in the JSON URL is turned back into /.
                                        SQLCommand1.CommandText = "IF NOT EXISTS (SELECT * FROM AmazonPhoto WHERE orderID = " + CStr(orderID) + " AND productNum = " + CStr(productNum) + ")" & vbCrLf & "INSERT INTO AmazonPhoto(orderID, productNum, updated, url, State) " & vbCrLf & "VALUES(" & orderID & ", " & productNum & ", '" & Format(updated, "yyyyMMdd HH:mm:ss") & "', '" & Replace(Replace(url, "'", "''"), "\/", "/") & "', 0) "
                                        SQLCommand1.ExecuteNonQuery()
                                        j += 1
                                    End If
                                    DateRegistration = Format(updated, "yyyy-MM-dd HH:mm:ss")
                                End If
                            Catch msSql As SqlClient.SqlException
                                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                                _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                            Catch ex As Exception
                                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                                _ErrorText = _ErrorText + "MS SQL Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                            End Try
                        Next
                    Else
                        PCH("No new Amazon photos found!", True, False, "")
                    End If
                    PCH("Load for AmazonPhoto: " + CStr(j) + " rows!", True, False, "")
                End If

                If conCM_Exec Is Nothing OrElse conCM_Exec.State <> ConnectionState.Open Then
                    _Error = False
                    ConnectMSSQL()
                    If _Error Then Exit Sub
                End If

                ' Errors collected so far are passed to PCH and cleared before the download pass
                ' starts.
                If _ErrorText.Length > 0 Then
                    PCH(_ErrorText, True, False, "")
                    _ErrorText = ""
                End If

                '**********************    load files 
                Try
                    ' OrdersFolder falls back to its INI value and must exist, or the download
                    ' pass is skipped.
                    If OrdersFolder.Length = 0 Then OrdersFolder = GetParamINI("OrdersFolder", "c:\CMOrders")
                    If Not IO.Directory.Exists(OrdersFolder) Then
                        PCH("Error! Directory OrdersFolder: " + OrdersFolder + " is not exists!", True, False, "")
                        Exit Sub
                    End If
                    Dim ds As New DataSet()
                    Dim SqlAdapter1 As New SqlClient.SqlDataAdapter()
                    SqlAdapter1.SelectCommand = New SqlClient.SqlCommand()
                    ' At most 100 pending rows per run, oldest first.
                    SqlAdapter1.SelectCommand.CommandText = "SELECT TOP 100 * FROM AmazonPhoto WHERE State = 0 ORDER BY updated"
                    SqlAdapter1.SelectCommand.CommandTimeout = 900
                    SqlAdapter1.SelectCommand.Connection = conCM_Exec
                    i = SqlAdapter1.Fill(ds, "AP")
                    ds.Tables("AP").DefaultView.Sort = "updated"
                    Dim PathFolder As String, orderID As Integer, productNum As Integer, StrUpd As String
                    Dim StrURL As String, x As Integer, sEndFiles As String, sZipFilePath As String, TempFolder As String
                    ' The upper bound i - 1 is evaluated once from the fill count before i is
                    ' reset to 0, so the loop covers every filled row.
                    For i = 0 To i - 1
                        Try
                            TextMessageState = ""
                            ' Each set goes into OrdersFolder\Files\<orderID>\<productNum>; if
                            ' that folder cannot be created, the row is skipped and stays pending.
                            PathFolder = OrdersFolder + "\Files\" & ds.Tables("AP").Rows(i)("orderID") & "\" & ds.Tables("AP").Rows(i)("productNum")
                            If Not IO.Directory.Exists(PathFolder) Then
                                Try
                                    IO.Directory.CreateDirectory(PathFolder)
                                Catch ex As Exception
                                    _Error = True
                                    _ErrorText = _ErrorText + "Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source + vbCrLf
                                    Continue For
                                End Try
                            End If
                            orderID = CInt(ds.Tables("AP").Rows(i)("orderID"))
                            productNum = CInt(ds.Tables("AP").Rows(i)("productNum"))
                            StrURL = CStr(ds.Tables("AP").Rows(i)("url"))
                            ' The file name is the part of the URL after the last slash, or
                            ' download.zip when the URL contains no slash.
                            j = InStrRev(StrURL, "/")
                            If j > 0 Then
                                sEndFiles = Mid(StrURL, j + 1)
                            Else
                                sEndFiles = "download.zip"
                            End If
                            sZipFilePath = PathFolder + "\" + sEndFiles
                            PCH("----", True, False, "")
                            PCH("Start Download order: " & orderID, True, False, "")
                            ' Each row gets a new WebClient whose handlers report progress and
                            ' completion into this instance's fields.
                            WCD = New System.Net.WebClient()

                            WcdState = ResponceState.InProgress
                            AddHandler WCD.DownloadProgressChanged, AddressOf OnDownloadProgressChanged
                            AddHandler WCD.DownloadFileCompleted, AddressOf OnFileDownloadCompleted
                            WCD.DownloadFileAsync(New Uri(StrURL), sZipFilePath)
                            ' The download runs asynchronously while this loop keeps the UI
                            ' responsive until OnFileDownloadCompleted moves WcdState off
                            ' InProgress.
                            While WcdState = ResponceState.InProgress
                                System.Windows.Forms.Application.DoEvents()
                                SleepTime(1)
                                System.Windows.Forms.Application.DoEvents()
                            End While
                            PCH("Download file: " + sZipFilePath & IIf(WcdState = ResponceState.IsComplete, " - Ok!", " - Error!"), True, False, "")
                            System.Windows.Forms.Application.DoEvents()
                            If (WcdState = ResponceState.IsComplete) Then
                                PCH("UnZip file " + sZipFilePath, True, False, "")
                                sZipFilePath = sZipFilePath.Trim
                                ' The archive is unpacked into the folder that
                                ' GetFileDirectoryName gives for the zip path; a result of 0 from
                                ' ExtractAllFromZip counts as success.
                                sEndFiles = GetFileDirectoryName(sZipFilePath)
                                If Not IO.Directory.Exists(sEndFiles) Then IO.Directory.CreateDirectory(sEndFiles)
                                If ExtractAllFromZip(sZipFilePath, sEndFiles) = 0 Then
                                    PCH("File " + sZipFilePath + " unziped. Ok!", True, False, "")
                                    Dim DirsArr() As String = IO.Directory.GetDirectories(sEndFiles)
                                    Dim arrFiles As String() = Nothing
                                    ReDim arrFiles(-1)
                                    ' With FormatAP on, the files in each unpacked subfolder are
                                    ' prefixed with the subfolder name without its "x" characters
                                    ' plus "_x_". For example, files in 2x become 2_x_<name>; a
                                    ' folder whose name reduces to 1 is left as it is.
                                    If FormatAP > 0 Then
                                        For x = 0 To DirsArr.Length - 1
                                            arrFiles = IO.Directory.GetFiles(DirsArr(x))
                                            TempFolder = ""
                                            If arrFiles.Length > 0 Then
                                                TempFolder = Replace(IO.Directory.GetParent(arrFiles(0)).Name, "x", "")
                                                If TempFolder <> "1" Then
                                                    TempFolder += "_x_"
                                                    For j = 0 To arrFiles.Length - 1
                                                        StrUpd = GetFileName(arrFiles(j))
                                                        StrURL = Replace(arrFiles(j), StrUpd, TempFolder + StrUpd)
                                                        System.Windows.Forms.Application.DoEvents()
                                                        IO.File.Move(arrFiles(j), StrURL)
                                                        System.Windows.Forms.Application.DoEvents()
                                                    Next
                                                End If
                                            End If
                                        Next
                                    End If
                                    ' Only a photo set that came down and unpacked is done; any other stays for the next run.
                                    SQLCommand1.CommandText = "UPDATE AmazonPhoto SET State = 1 WHERE orderID = " + CStr(orderID) + " AND productNum = " + CStr(productNum) + vbCrLf +
                                                              "UPDATE Param SET ParamValue = '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "' WHERE ParamName LIKE N'LastSynchroActive'"
                                    SQLCommand1.ExecuteNonQuery()
                                    System.Windows.Forms.Application.DoEvents()
                                End If
                            End If
                            System.Windows.Forms.Application.DoEvents()

                        Catch msSql As SqlClient.SqlException
                            _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                            _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                            PCH("Error(1)! " + msSql.Message, True, False, "")
                        Catch ex As Exception
                            _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                            _ErrorText = _ErrorText + "Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                            PCH("Error(1)! " + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source, True, False, "")
                        End Try
                    Next i
                Catch msSql As SqlClient.SqlException
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                    PCH("Error(2)! " + msSql.Message + vbCrLf + msSql.Procedure, True, False, "")
                Catch ex As Exception
                    _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                    _ErrorText = _ErrorText + "Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                    PCH("Error(2)! " + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source, True, False, "")
                End Try

                ' Rows still pending ten days after their updated time are set to State 2, which
                ' removes them from the State 0 download queue.
                SQLCommand1.CommandText = "UPDATE AmazonPhoto SET State = 2 WHERE State = 0 AND updated < DATEADD(D, -10, getdate()) " + vbCrLf + "UPDATE Param SET ParamValue = '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "' WHERE ParamName LIKE N'LastSynchroActive'"
                SQLCommand1.ExecuteNonQuery()
                PCH("LoadAmazonPhoto Finish!", True, False, "")
            Catch msSql As SqlClient.SqlException
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "MS SQL Error! Error N " + CStr(msSql.Number) + vbCrLf + msSql.Message + vbCrLf + msSql.Procedure
                PCH("Error(3)! " + msSql.Message + vbCrLf + msSql.Procedure, True, False, "")
            Catch ex As Exception
                _ErrorText = _ErrorText + Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText + "Error!" + vbCrLf + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source
                PCH("Error(3)! " + ex.Message + vbCrLf + ex.StackTrace + vbCrLf + ex.Source, True, False, "")
            End Try
        End Sub

        ''' <summary>
        ''' Extracts one value by key from a flat JSON object text without a full parser. It returns
        ''' a Date for \/Date(ms±hhmm)\/ values or for text in yyyy-MM-dd HH:mm:ss form, Decimal or
        ''' Integer for bare numbers, a string for other values, and Nothing when the key is absent.
        ''' </summary>
        Public Function GetParamValueFromJson(ByVal strJson As String, ByVal ParamName As String, Optional StartKey As String = "") As Object
            Dim ParsedDate As Object = Nothing
            ' A closing brace is appended when missing, since the split in the photo loader strips
            ' braces and the value scan looks for , or } as a terminator.
            If Right(strJson, 1) <> "}" Then
                strJson = strJson + "}"
            End If

            ' With StartKey present in the text, the search starts at its first occurrence, so an
            ' earlier key with the same name is ignored.
            If StartKey.Length > 0 AndAlso InStr(strJson, StartKey) > 0 Then
                strJson = Mid(strJson, InStr(strJson, StartKey))
            End If
            ' The key is matched as "name": including the quotes and colon, so a key that only
            ' contains the name as part of a longer name does not match.
            ParamName = """" + ParamName + """:"
            Dim i As Integer, jj As Integer, EndStr As Integer, h As Integer
            Dim StrDate As String, iDate As String
            Dim DateValue As Date

            GetParamValueFromJson = Nothing
            ' vbTextCompare makes the key match case-insensitive.
            i = InStr(strJson, ParamName, vbTextCompare)
            If i >= 1 Then
                jj = i + Len(ParamName)
                ' Eight characters are exactly the length of "\/Date(, which marks a date value.
                iDate = Mid(strJson, jj, 8)
                If iDate = """\/Date(" Then
                    EndStr = InStr(jj, strJson, ")\/", vbTextCompare)
                    If EndStr > 0 Then
                        iDate = Mid(strJson, jj + 8, EndStr - jj - 8)
                        ' A + or - inside the date marks an offset after the millisecond count;
                        ' the part before the sign is the time in milliseconds.
                        If CBool(InStr(iDate, "+") Or InStr(iDate, "-")) Then
                            h = InStr(iDate, "+", vbTextCompare)
                            If h = 0 Then h = InStr(iDate, "-", vbTextCompare)
                            StrDate = Mid(iDate, 1, h - 1)
                            If IsNumeric(StrDate) Then
                                ' Milliseconds are added to DateSerial(1970, 1, 1); for example,
                                ' 86400000 adds one day.
                                DateValue = DateSerial(1970, 1, 1)
                                DateValue = DateValue.AddMilliseconds(CDbl(StrDate))
                                GetParamValueFromJson = DateValue
                            Else
                                GetParamValueFromJson = iDate
                                GoTo Exet
                            End If
                            ' The offset text after the sign is divided by 100 and rounded to
                            ' whole hours; for example, +0300 gives 300 / 100 = 3 hours added.
                            StrDate = Mid(iDate, h, EndStr - h)
                            If IsNumeric(StrDate) Then
                                h = CInt(CInt(StrDate) / 100)
                                GetParamValueFromJson = DateAdd(DateInterval.Hour, h, GetParamValueFromJson)
                                GoTo Exet
                            Else
                                GetParamValueFromJson = iDate
                            End If
                        Else
                            ' A date without an offset is read as plain milliseconds from the same
                            ' base.
                            If IsNumeric(iDate) Then
                                DateValue = DateSerial(1970, 1, 1)
                                DateValue = DateValue.AddMilliseconds(CDbl(iDate))
                                GetParamValueFromJson = DateValue
                                GoTo Exet
                            Else
                                GetParamValueFromJson = iDate
                            End If
                        End If
                        GetParamValueFromJson = iDate
                    End If

                Else
                    ' A quoted value runs up to the next ", or, for the last key, the next "}.
                    If Left(iDate, 1) = """" Then
                        EndStr = InStr(jj, strJson, """,", vbTextCompare)
                        If EndStr = 0 Then
                            EndStr = InStr(jj, strJson, """}", vbTextCompare)
                        End If
                        If EndStr > 0 Then
                            iDate = Mid(strJson, jj + 1, EndStr - jj - 1)
                            GetParamValueFromJson = iDate
                        End If
                    Else
                        ' An unquoted value runs up to the next comma or closing brace; numeric
                        ' text with a point becomes Decimal, other numeric text becomes Integer,
                        ' and anything else stays a string.
                        EndStr = InStr(jj, strJson, ",", vbTextCompare)
                        If EndStr = 0 Then
                            EndStr = InStr(jj, strJson, "}", vbTextCompare)
                        End If
                        If EndStr > 0 Then
                            iDate = Mid(strJson, jj, EndStr - jj)
                            If IsNumeric(iDate) Then
                                If InStr(iDate, ".") > 0 Then
                                    GetParamValueFromJson = CDec(iDate)
                                Else
                                    GetParamValueFromJson = CInt(iDate)
                                End If
                            Else
                                GetParamValueFromJson = iDate
                            End If
                        End If
                    End If
                End If

                ' The last extracted text is tried as yyyy-MM-dd HH:mm:ss; a match replaces the
                ' result with that Date.
                If DateTime.TryParseExact(iDate, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, ParsedDate) Then
                    GetParamValueFromJson = ParsedDate
                End If
            End If
Exet:
        End Function

        ''' <summary>
        ''' Turns progress events into the TextMessageState text; byte counts are divided by 1048576
        ''' to get MB, so 5242880 bytes shows as 5.0 MB.
        ''' </summary>
        Private Sub OnDownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
            TextMessageState = "Download progress: " + CStr(e.ProgressPercentage) + "% (" + Format(e.BytesReceived / 1048576, "#,##0.0") + " MB / " + Format(e.TotalBytesToReceive / 1048576, "#,##0.0") + " MB)"

        End Sub

        ''' <summary>
        ''' Sets WcdState to IsCancel, IsError or IsComplete when the download ends, which releases
        ''' the wait loop in the photo loader; only IsComplete leads to unzipping.
        ''' </summary>
        Private Sub OnFileDownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
            If e.Cancelled Then
                WcdState = ResponceState.IsCancel
            Else
                If e.Error IsNot Nothing Then
                    WcdState = ResponceState.IsError
                Else
                    WcdState = ResponceState.IsComplete
                End If
            End If
        End Sub

    End Class
End Namespace
