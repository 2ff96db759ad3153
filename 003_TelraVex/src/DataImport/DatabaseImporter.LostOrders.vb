' Reconciles orders between a remote MySQL TblBlanks table and a SQL Server TblBlanks table, so
' that remote orders missing on the SQL Server side get placeholder rows there. CheckLostOrders
' opens the remote connection and makes sure the SQL Server connection is open through
' ConnectMSSQL. The first pass reads unsynchronized remote orders and creates any missing row;
' orders already marked Loaded are reported back through SetSynchronizationStatusWEB. The second
' pass loads remote IDs from a configurable window of days and SQL Server IDs into one DataSetWeb,
' then inserts a placeholder for each remote ID with no match. Every failure appends a timestamped
' message to _ErrorText and returns early.
Imports System.Data 'Provides access to data
Imports System.Data.SqlClient ' Provides linkage between our code and SQL Server
Imports System.Data.OleDb ' Provides linkage between our code and other data sources
Imports System.IO
Imports Newtonsoft.Json

Namespace DataImport
Partial Public Class DatabaseImporter

    Public Sub CheckLostOrders()
        Dim com1 As New MySql.Data.MySqlClient.MySqlCommand
        Dim conn As New MySql.Data.MySqlClient.MySqlConnection
        Dim dr1 As MySql.Data.MySqlClient.MySqlDataReader

        PCH("CheckLostOrders", True, False, "")
        Dim LastOrderID As Integer = 0

        Dim d2 As String
        Dim DocID As Integer
        ' d2 is the date 32 days back with no time part, so the first query covers orders sent
        ' after midnight of that day.
        d2 = Format(DateAdd(DateInterval.Day, -32, Now()), "yyyy-MM-dd")
        Dim CurStatus As Integer

        Try
            ' A failure to open the remote connection sets _Error and ends the call before any SQL
            ' Server work is done.
            conn.ConnectionString = _remoteConnectionString

            conn.Open()
        Catch myerror As MySql.Data.MySqlClient.MySqlException
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
            Return
        Catch ex As Exception
            _Error = True
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Return
        End Try


        ' When the SQL Server connection is missing or not open, _Error is cleared so that only an
        ' error raised by ConnectMSSQL is seen. If reconnecting fails, the code jumps to ReExit,
        ' which skips the finish message.
        If conJaldaVo_Exec Is Nothing OrElse Not conJaldaVo_Exec.State = ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then
                conn.Close()
                GoTo ReExit
            End If
        End If

        Dim RecCount As Integer
        RecCount = 0

        com1.Connection = conn
        com1.CommandType = CommandType.Text
        com1.CommandTimeout = 20

        Try
            ' When IsCenter is set or Branch is zero or less, every branch is included. Otherwise
            ' Branch 3, for example, adds "BranchId = 3 AND". The upper bound of one hour ago
            ' leaves out orders sent within the last hour.
            com1.CommandText = "SELECT ID FROM TblBlanks WHERE " & IIf(IsCenter Or (Branch <= 0), "", "BranchId = " & Branch & " AND ") & "Status = 1 AND SynchronizationStatus = 0 AND " &
                               "Sent > '" & d2 & "' AND Sent < '" & Format(DateAdd(DateInterval.Hour, -1, Now()), "yyyy-MM-dd HH:mm:ss") & "' ORDER BY ID"

            dr1 = com1.ExecuteReader
        Catch myerror As MySql.Data.MySqlClient.MySqlException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MySQL  Error!" & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
            PCH(_ErrorText, True, False, "")
            conn.Close()
            Return
        Catch myerror As OleDb.OleDbException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
            conn.Close()
            Return
        Catch ex As Exception
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            conn.Close()
            Return
        End Try
        RecCount = 0
        While dr1.Read
            ' _terminate is checked once per row and reset, so the next call runs normally. The
            ' reader, command and connection are all released before leaving.
            If _terminate Then
                _terminate = False
                dr1.Close()
                dr1 = Nothing
                com1.Cancel()
                conn.Close()
                conn = Nothing
                _ErrorText &= "Terminate!"
                Exit Sub
            End If
            _Error = False
            Try
                LastOrderID = CInt(dr1.GetValue(0))
                ' IDENTITY_INSERT lets the placeholder keep the remote ID. The placeholder gets
                ' empty text fields and Status 0. The closing SELECT runs whether the row already
                ' existed or was just created, so ExecuteScalar always returns that row's
                ' FileDownloadStatus.
                SQLCommand1.CommandText = "IF NOT EXISTS (SELECT [ID] FROM TblBlanks WHERE ID=" & LastOrderID & ") " &
                                          "BEGIN " &
                                          "SET IDENTITY_INSERT TblBlanks ON " &
                                          "INSERT INTO TblBlanks ([ID], FileInfo, DocInfo, PaperComment, PenInfo, SendTo, Sent, Status, IsCancelled, CancelReason) " &
                                          "VALUES (" & LastOrderID & ", '', '', '', '', '', GETDATE(), 0, 0, '') " &
                                          "SET IDENTITY_INSERT TblBlanks OFF " &
                                          "END " &
                                          "SELECT FileDownloadStatus FROM TblBlanks WHERE ID = " & LastOrderID
                ' A NULL status makes CInt throw, and the general handler then ends the whole run.
                CurStatus = CInt(SQLCommand1.ExecuteScalar)
                ' NotLoaded rows are only logged. Loaded rows have their web synchronization
                ' status set to 2. Any other status is left unchanged.
                If CurStatus = FileDownloadStatus.NotLoaded Then
                    PCH("Restore LostOrderID: " & LastOrderID, True, False, "")
                ElseIf CurStatus = FileDownloadStatus.Loaded Then
                     Call SetSynchronizationStatusWEB(LastOrderID, 2,True)
                End If
            Catch myerror As SqlException
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error! Error N " & myerror.Number & vbNewLine & myerror.Message & vbNewLine & myerror.Procedure
                conn.Close()
                Return
            Catch ex As Exception
                _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conn.Close()
                Return
            End Try
            RecCount += 1
        End While
        dr1.Close()

        Try
            Dim DS11 As New DataSetWeb
            Dim da11 As New MySql.Data.MySqlClient.MySqlDataAdapter
            Dim da12 As New SqlDataAdapter
            Dim CheckLostOrdersDay As Single
            Dim s As String
            Try
                ' The window starts at 4 days. A non-numeric setting keeps 4, and any error while
                ' reading the setting is ignored.
                CheckLostOrdersDay = 4
                s = GetParamSQL("CheckLostOrdersDay", "4", True, "Count day for check lost orders from Web")
                If IsNumeric(s) Then
                    CheckLostOrdersDay = CSng(s)
                End If
            Catch ex As Exception
            End Try
            ' The window is clamped to 1 through 31 days, so 45 becomes 31 and 0 becomes 1.
            CheckLostOrdersDay = IIf(CheckLostOrdersDay > 31, 31, CheckLostOrdersDay)
            CheckLostOrdersDay = IIf(CheckLostOrdersDay < 1, 1, CheckLostOrdersDay)

            da11.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand
            da11.SelectCommand.Connection = conn
            da11.SelectCommand.CommandType = CommandType.Text
            da11.SelectCommand.CommandTimeout = 20
            da11.SelectCommand.CommandType = CommandType.Text
            ' Unlike the first query, this one does not filter on SynchronizationStatus, so orders
            ' already synchronized are checked as well. The lower bound includes the time of day.
            da11.SelectCommand.CommandText = "SELECT ID AS DocID FROM TblBlanks WHERE " & IIf(IsCenter Or (Branch <= 0), "", "BranchId = " & Branch & " AND ") & "Status = 1 AND " &
                               "Sent > '" & Format(DateAdd(DateInterval.Day, -CheckLostOrdersDay, Now()), "yyyy-MM-dd HH:mm:ss") & "' AND Sent < '" & Format(DateAdd(DateInterval.Hour, -1, Now()), "yyyy-MM-dd HH:mm:ss") & "' ORDER BY ID"
            DS11.Confirm.Clear()
            DS11.Docs.Clear()
            RecCount = da11.Fill(DS11.Docs)
            ' The connection is checked again because the first pass may have run for a long time.
            ' A failed reconnect returns without the finish message.
            If conJaldaVo_Exec Is Nothing OrElse Not conJaldaVo_Exec.State = ConnectionState.Open Then
                _Error = False
                ConnectMSSQL(False)
                If _Error Then
                    Return
                End If
            End If
            da12.SelectCommand = New SqlCommand
            ' The SQL Server side is read with no branch or status filter and a compact yyyyMMdd
            ' date form. The 600-second timeout allows for a large result set. These IDs fill
            ' Confirm, which FindByID then searches by ID.
            da12.SelectCommand.CommandText = " SELECT ID  FROM TblBlanks WHERE Sent > '" & Format(DateAdd(DateInterval.Day, -CheckLostOrdersDay - 0.1, Now()), "yyyyMMdd HH:mm:ss") & "' ORDER BY ID"
            da12.SelectCommand.Connection = conCopyM_Exec
            da12.SelectCommand.CommandTimeout = 600
            RecCount = da12.Fill(DS11.Confirm)

            RecCount = 0
            ' Each remote DocID without a match in Confirm gets a placeholder with Status 0 and
            ' FileDownloadStatus 0. RecCount counts only these inserts, and that count is what the
            ' finish message reports.
            For DocID = 0 To DS11.Docs.Count - 1
                if ( DS11.Confirm.FindByID( CInt(DS11.Tables("Docs").Rows(DocID)("DocID")))) Is Nothing Then
                    SQLCommand1.CommandText = "SET IDENTITY_INSERT  TblBlanks ON " & vbCrLf & _
                                  "INSERT INTO [TblBlanks] " & vbCrLf & _
                                  "([ID], [Status], [Sent], [IsCancelled], [FileDownloadStatus], [FileInfo], [DocInfo], [PaperComment], [PenInfo], [SendTo], [CancelReason]) " & vbCrLf & _
                                  "VALUES (" & DS11.Tables("Docs").Rows(DocID)("DocID") & ", 0, getdate(), 0, 0, '', '', '', '', '', '') " & vbCrLf & _
                                  "SET IDENTITY_INSERT  TblBlanks OFF "
                    ' If the ID appeared on the SQL Server side after Confirm was filled, this
                    ' insert can fail, and the handlers below then end the call.
                    SQLCommand1.ExecuteNonQuery()
                    RecCount += 1
                End If
            Next
            ' The adapters and the dataset are disposed only when the second pass finishes without
            ' an error.
            da12.Dispose()
            da11.Dispose()
            DS11.Dispose()
        Catch myerror As MySql.Data.MySqlClient.MySqlException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "MySQL  Error!" & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
            PCH(_ErrorText, True, False, "")
            Return
        Catch myerror As OleDb.OleDbException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine & myerror.Message & vbNewLine & myerror.StackTrace & vbNewLine & myerror.Source
            Return
        Catch myerror As SqlException
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & myerror.Number & vbNewLine & myerror.Message & vbNewLine & myerror.Procedure
            Return
        Catch ex As Exception
            _ErrorText &= Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Return
        End Try
        ' The remote connection is closed here only on the success path, after both passes are
        ' complete.
        conn.Close()
        conn = Nothing

        PCH("Check Lost Orders finish(" & RecCount & ")!", True, False, "")
        ' DoEvents lets pending window messages be processed before control returns to the caller.
        Application.DoEvents()
' ReExit is reached directly only when the first SQL Server reconnect fails.
ReExit:
    End Sub

End Class
End Namespace
