' Keeps three settings in step between the local INI file and the web parameter store, and on the
' center site removes old order HTML files and scan files from FTP. CheckSynchroParams runs the
' private helper once for each setting. AutoDeleteOldOrders reads its limits from the INI file,
' makes sure the SQL connection is open, and then makes two passes over FTP listings. Each file
' whose numeric name matches an order in TblBlanks that is old enough and has a positive State is
' deleted. Both passes share objFTP, SQLCommand1, DeleteFileCount and one time budget, and errors
' collect in _ErrorText and _Error.
Imports System.Data.SqlClient
Imports System.Math

Imports System.Net.Mail
#If CORESERVICE = 0 Then
Imports BRIVABEX.MailTools
#End If
Imports BRIVABEX.FtpWebProxy


Imports System.IO
#If CORESERVICE = 0 Then

Imports C1.C1Zip
#End If

Imports TelraVex.CommonNET

Namespace DataImport
Partial Public Class DatabaseImporter

#Region "Objects"


#End Region

    ''' <summary>
    ''' Check Synchro Param from center
    ''' </summary>
    Private Sub CheckSynchroParamFromCenter(ByVal ParamName As String, Optional ByVal Comment As String = "")
        Try
            ' Both values are trimmed before they are compared, so values that differ only in
            ' surrounding whitespace are treated as equal and nothing is written.
            Dim ParamWEB As String = GetParamWEB(ParamName, "", False, "").Trim
            Dim ParamLocal As String = GetParamINI(ParamName, "").Trim

            ' On the center the local INI value wins and is pushed to the web store. On any other
            ' site the web value wins and overwrites the local INI entry.
            If IsCenter Then
                If ParamWEB <> ParamLocal Then
                    SetParamWEB(ParamName, ParamLocal, Comment)
                    PCH("SetParamWEB " & ParamName & " = " & ParamLocal, True, False, "")
                End If
            Else
                If ParamWEB <> ParamLocal Then
                    SetParamINI(ParamName, ParamWEB)
                    PCH("SetParamINI " & ParamName & " = " & ParamWEB & " from server", True, False, "")
                End If
            End If

        Catch myerror1 As MySql.Data.MySqlClient.MySqlException
            ' Only this MySQL branch also writes the collected error text to the log through PCH.
            ' The other branches only append to _ErrorText.
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "MySQL  Error!" & vbCrLf & myerror1.Message & vbCrLf & myerror1.StackTrace & vbCrLf & myerror1.Source

            PCH(_ErrorText, True, False, "")
        Catch myerror As SqlException
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error! Error N " & myerror.Number & vbCrLf & myerror.Message & vbCrLf & myerror.Procedure

        Catch ErrorConnect As OleDb.OleDbException
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & ErrorConnect.Message & vbCrLf & ErrorConnect.StackTrace & vbCrLf & ErrorConnect.Source

        Catch ex As Exception
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source

        End Try
    End Sub

    ''' <summary>
    ''' Check from WEB
    ''' </summary>
    Public Sub CheckSynchroParams()
        ' DeleteOldOrders is also the retention setting that AutoDeleteOldOrders reads from the
        ' INI file, so on the center this call publishes that value to the web store.
        CheckSynchroParamFromCenter("DeleteRedTableDay", "DeleteRedTableDay")
        CheckSynchroParamFromCenter("RedTableKeepMonths", "RedTableKeepMonths")
        CheckSynchroParamFromCenter("DeleteOldOrders", "DeleteOldOrders")
    End Sub
    Public Sub AutoDeleteOldOrders()
        Dim bIsBranch As Boolean = CheckIsBranch()
        ' The cleanup runs only on the center with a positive Branch that CheckIsBranch does not
        ' report as a branch. Any other combination is logged and the method returns.
        If Branch <= 0 OrElse bIsBranch OrElse Not IsCenter Then
            PCH("AutoDeleteOldOrders. Operation is not correct! Branch = " & Branch & ", CheckIsBranch = " & bIsBranch & ", IsCenter = " & IsCenter, True, False, "")
            Return
        End If
        Dim DTBegin, DateSent As Date
        Dim ID, MaxWorkTimeS As Integer

        DTBegin = Now
        ' The working time budget is clamped to 300–3600 seconds. For example, "120" becomes 300,
        ' "7200" becomes 3600, and a non-numeric value falls back to 300.
        Dim ParamValue As Object = CommonNET.GetParamINI("MaxWorkTimeS", "300")
        ParamValue = If(IsNumeric(ParamValue), CInt(ParamValue), 300)
        ParamValue = IIf(ParamValue > 3600, 3600, ParamValue)
        ParamValue = IIf(ParamValue < 300, 300, ParamValue)
        MaxWorkTimeS = CInt(ParamValue)

        ' The retention in days defaults to 60 and has a floor of 40, so a configured "30" still
        ' keeps orders for 40 days.
        ParamValue = CommonNET.GetParamINI("DeleteOldOrders", "60")
        ParamValue = If(IsNumeric(ParamValue), CInt(ParamValue), 60)
        ParamValue = IIf(ParamValue < 40, 40, ParamValue)
        Dim ParamDelDay As Integer = CInt(ParamValue)

        PCH("Start AutoDeleteOldOrders. " & ParamDelDay & " days", True, False, "")

        ' _Error is cleared before connecting so that a True value afterwards can only come from
        ' this ConnectMSSQL call. A failed connection ends the method before any FTP work starts.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)

            If _Error Then
                Return
            End If
        End If

        Dim HTMLFiles() As String
        Dim FilesInOrders As String
        Dim ItemName As Object
        Dim DeleteFileCount As Integer = 0

        Try
            objFTP.RemoteHostFTPServer = FTP_Server
            objFTP.RemotePassword = FTP_Password
            objFTP.RemoteUser = FTP_Login
            objFTP.RemotePort = 21
            ' A "/" is inserted after FTP_Dir only when FTP_Dir does not start with "/". For
            ' example, "site/htdocs" gives "site/htdocs/orders".
            FilesInOrders = FTP_Dir & IIf(Left(FTP_Dir, 1) = "/", "", "/") & "orders"
            objFTP.RemotePath = FilesInOrders
            ' Any earlier session is closed so that Login uses the host, user and path just
            ' assigned.
            objFTP.CheckCloseConnection()
            objFTP.Login()
            HTMLFiles = objFTP.GetFtpFileList("*.*")
            ' Sort array
        Catch ex As Exception
            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
            _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Return
        End Try
        Array.Sort(HTMLFiles)

        ' An FTP error from the listing skips only this orders pass. The scans pass below still
        ' runs if time remains.
        If objFTP.ErrorFTP Then
            _Error = True
        Else
            Try
                For i As Integer = 0 To UBound(HTMLFiles)
                    ' DTBegin is set once, so this budget covers both passes, and the scans pass
                    ' only gets the time left over.
                    If CInt(DateDiff(DateInterval.Second, DTBegin, Now)) > MaxWorkTimeS Then
                        Exit For
                    End If
                    ' ".html" is removed case-insensitively. For example, "1234.html" yields
                    ' "1234", while "1234.htm" is not numeric and is skipped.
                    ItemName = Replace(HTMLFiles(i), ".html", "", 1, -1, CompareMethod.Text)
                    ' Names shorter than 10 characters have at most 9 digits and always fit in an
                    ' Integer. The parsed value becomes the order ID used in the queries.
                    If Len(ItemName) < 10 AndAlso Integer.TryParse(ItemName, ID) Then
                        SQLCommand1.CommandText = "SELECT Sent FROM TblBlanks WHERE ID = " & ID
                        Try
                            ItemName = SQLCommand1.ExecuteScalar()
                            ' A missing or non-date Sent value is treated as Now, which gives an
                            ' age of 0 days, so that file is never deleted.
                            If IsDate(ItemName) Then
                                DateSent = CDate(ItemName)
                            Else
                                DateSent = Now
                            End If
                            ' DateDiff counts calendar-day boundaries. With the retention at 60,
                            ' an order sent 61 days ago is eligible, while one sent exactly 60
                            ' days ago is kept.
                            If CInt(DateDiff(DateInterval.Day, DateSent, Now)) > ParamDelDay Then
                                SQLCommand1.CommandText = "SELECT State FROM TblBlanks WHERE ID = " & ID
                                ItemName = SQLCommand1.ExecuteScalar()

                                ' Only orders whose State is a number greater than 0 have their
                                ' file removed. Any other State keeps the file.
                                If IsNumeric(ItemName) AndAlso CInt(ItemName) > 0 Then
                                    PCH("Delete file " & HTMLFiles(i) & " on server. Sent: " & Format(DateSent, "dd/MM/yy"), True, False, "")
                                    objFTP.DeleteFtpFile(HTMLFiles(i))
                                    ' A failed delete is logged and not counted, and the loop
                                    ' continues with the next file.
                                    If objFTP.ErrorFTP Then
                                        PCH("Not complete!", True, False, "")
                                    Else
                                        DeleteFileCount += 1
                                    End If
                                End If
                            End If
                        Catch myerror As SqlException
                            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
                            _ErrorText = _ErrorText & "Error! Error N " & myerror.Number & vbCrLf & myerror.Message & vbCrLf & myerror.Procedure
                            Return
                        Catch ex As Exception
                            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
                            _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                            Return
                        End Try
                    Else
                        PCH("Skip file " & HTMLFiles(i) & " on server.", True, False, "")
                    End If
                Next
                PCH("Deleted " & DeleteFileCount & " HTML files on server with RedTable!", True, False, "")
            Catch ex As Exception
                _Error = True
                PCH(ex.Message, True, False, "")
            End Try
        End If

        ' The scans pass starts only if the orders pass left part of the time budget unused.
        If CInt(DateDiff(DateInterval.Second, DTBegin, Now)) < MaxWorkTimeS Then
            PCH("Start Auto Delete Old Scans.", True, False, "")
            Try
                objFTP.RemoteHostFTPServer = FTP_Server
                objFTP.RemotePassword = ""
                objFTP.RemoteUser = ""
                ' The scans folder name is built from the part of FTP_Dir before "/htdocs/". For
                ' example, "copiers/acme/htdocs/x" gives "../telravex/Scans/acme.hosting.example",
                ' while "acme/htdocs/x" gives "../telravex/Scans/acme". Without "/htdocs/", Left
                ' receives -1 and throws, and the Catch below records the error and returns.
                If InStr(FTP_Dir, "copiers/", CompareMethod.Text) > 0 Then
                    objFTP.RemotePath = "../telravex/Scans/" & Replace(Left(FTP_Dir, InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) - 1), "copiers/", "", 1, 1) & ".hosting.example"
                Else
                    objFTP.RemotePath = "../telravex/Scans/" & Left(FTP_Dir, InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) - 1)
                End If
                objFTP.RemotePort = 21
                objFTP.CheckCloseConnection()
                objFTP.Login()
                HTMLFiles = objFTP.GetFtpFileList("*.*")
                ' Sort array
                Array.Sort(HTMLFiles)
            Catch ex As Exception
                _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
                _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                Return
            End Try
            If objFTP.ErrorFTP Then
                _Error = True
                Return
            End If

            Try
                Dim StateQuery As String

                For i As Integer = 0 To UBound(HTMLFiles)
                    ' StateQuery is reset for each file so that an archive database found for one
                    ' file is not used for the next.
                    StateQuery = ""
                    If CInt(DateDiff(DateInterval.Second, DTBegin, Now)) > MaxWorkTimeS Then
                        Exit For
                    End If
                    ' The ID is the text before the first dot, so "1234.pdf" and "1234.a.jpg" both
                    ' yield "1234".
                    If InStr(HTMLFiles(i), ".") > 0 Then
                        ItemName = Left(HTMLFiles(i), InStr(HTMLFiles(i), ".") - 1)
                    Else
                        ItemName = HTMLFiles(i)
                    End If
                    If Len(ItemName) < 10 AndAlso Integer.TryParse(ItemName, ID) Then
                        SQLCommand1.CommandText = "SELECT Sent FROM TblBlanks WHERE ID = " & ID
                        Try
                            ItemName = SQLCommand1.ExecuteScalar()
                            ' An order that is not in the live TblBlanks is looked up in
                            ' TblBlanksArc, whose BaseID maps through ArcBases to the name of the
                            ' archive database holding it.
                            If IsDBNull(ItemName) OrElse IsNothing(ItemName) Then
                                SQLCommand1.CommandText = "SELECT ArcBases.BaseName FROM TblBlanksArc INNER JOIN ArcBases ON TblBlanksArc.BaseID = ArcBases.BaseID WHERE TblBlanksArc.ID = " & ID
                                Try
                                    ItemName = SQLCommand1.ExecuteScalar()
                                    If Not IsDBNull(ItemName) AndAlso Not IsNothing(ItemName) Then
                                        Dim sBase As String = ItemName
                                        ' The database name is wrapped in brackets with any "]"
                                        ' doubled so that it can be used as an identifier in the
                                        ' queries below.
                                        Dim sBaseQuoted As String = "[" & Replace(sBase, "]", "]]") & "]"

                                        ' If no database matches the name, the batch returns
                                        ' getdate() instead, which gives an age of 0 days, so the
                                        ' file is kept.
                                        SQLCommand1.CommandText = "If EXISTS(SELECT * from sysdatabases WHERE [name] Like N'" & Replace(sBase, "'", "''") & "') " & vbNewLine &
                                            "SELECT Sent FROM " & sBaseQuoted & ".dbo.TblBlanks WHERE ID = " & ID & vbNewLine &
                                            "ELSE " & vbNewLine &
                                            "SELECT getdate() "
                                        ItemName = SQLCommand1.ExecuteScalar()

                                        ' The ID is appended later, so State is read from the same
                                        ' archive database that supplied Sent.
                                        StateQuery = "SELECT State FROM " & sBaseQuoted & ".dbo.TblBlanks WHERE ID = "

                                    End If
                                Catch myerror As SqlException
                                    _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
                                    _ErrorText = _ErrorText & "Error! Error N " & myerror.Number & vbCrLf & myerror.Message & vbCrLf & myerror.Procedure
                                Catch ex As Exception
                                    _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
                                    _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                                End Try
                            End If
                            If IsDate(ItemName) Then
                                DateSent = ItemName
                            Else
                                DateSent = Now
                            End If
                            If CInt(DateDiff(DateInterval.Day, DateSent, Now)) > ParamDelDay Then
                                ' A State query from an archive database is used only when the
                                ' archive lookup set one for this file. Otherwise State comes from
                                ' the live table.
                                If Len(StateQuery) > 0 Then
                                    SQLCommand1.CommandText = StateQuery & CStr(ID)
                                Else
                                    SQLCommand1.CommandText = "SELECT State FROM TblBlanks WHERE ID = " & ID
                                End If
                                ItemName = SQLCommand1.ExecuteScalar()
                                If IsNumeric(ItemName) AndAlso CInt(ItemName) > 0 Then
                                    PCH("Delete file " & HTMLFiles(i) & " on server. Sent: " & Format(DateSent, "dd/MM/yy"), True, False, "")
                                    objFTP.DeleteFtpFile(HTMLFiles(i))
                                    If objFTP.ErrorFTP Then
                                        PCH("Not complete!", True, False, "")
                                    Else
                                        DeleteFileCount += 1
                                    End If
                                End If
                            End If
                        Catch myerror As SqlException
                            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
                            _ErrorText = _ErrorText & "Error! Error N " & myerror.Number & vbCrLf & myerror.Message & vbCrLf & myerror.Procedure
                            Return
                        Catch ex As Exception
                            _ErrorText = _ErrorText & Format(Now(), "dd/MM/yy HH:mm:ss ")
                            _ErrorText = _ErrorText & "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                            Return
                        End Try
                    Else
                        PCH("Skip file " & HTMLFiles(i) & " on server.", True, False, "")
                    End If
                Next
                PCH("Deleted " & DeleteFileCount & " Scans files on server with RedTable!", True, False, "")
                ' Write DateLast for Client
                If IsUpdateSynchronizationStatusWEB Then
                    If Branch <> 0 Then
                        SetParamWEB("DeleteOldOrders" & Format(Branch, "000"), Format(Now, "yyyy-MM-dd HH:mm:ss") & " (" & ParamDelDay & ")", "")
                    Else
                        SetParamWEB("DeleteOldOrders", Format(Now, "yyyy-MM-dd HH:mm:ss") & " (" & ParamDelDay & ")", "")
                    End If
                End If
            Catch ex As Exception
                _Error = True
                PCH(ex.Message, True, False, "")
            Finally
                ' The FTP session is closed after the scans loop whether it finished normally or
                ' failed.
                objFTP.CheckCloseConnection()
            End Try
        End If
    End Sub

End Class
End Namespace
