' Keeps order and branch data in step between a remote MySQL database and a SQL Server database,
' and pushes a generated order HTML page to a web server over FTP. Methods report progress through
' PCH and mostly signal failure by setting _Error and appending a timestamped message to
' _ErrorText instead of throwing, so callers must inspect those fields after a call. Connections
' are opened on demand: methods check the shared connections and call ConnectMySQL or ConnectMSSQL
' before issuing commands through the shared SQLCommand1 and MySQLCommand1 objects. UpdateCodes
' copies the Codes and CommentsRt columns of one TblBlanks row in either direction, while
' CheckBranchTable mirrors the whole branch list from MySQL into SQL Server.
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.IO
Imports BRIVABEX.MailTools
Imports Newtonsoft
Imports BRIVABEX.FtpWebProxy

Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' SQL Server connection whose state decides whether ConnectMSSQL must be called before SQL
    ''' Server work; CheckBranchTable closes it when its final delete fails.
    ''' </summary>
    Private conJaldaVo_Exec As SqlConnection

    ''' <summary>
    ''' Uploads OrdersFolder\OrderForms\&lt;OrderID&gt;.html into the orders subfolder of FTP_Dir on
    ''' FTP_Server. Both checks run before any FTP setting is touched, so a missing file or a bad
    ''' directory leaves objFTP unchanged and only logs the problem and sets _Error.
    ''' </summary>
    Public Sub UploadOrderHtml(ByVal OrderID As Integer)
        Dim CurOrder As String = OrderID.ToString()

        Dim OrderFormDir As String = OrdersFolder + "\OrderForms"

        Dim FTPDir As String
        Dim fileName As String = CurOrder + ".html"

        If Not System.IO.File.Exists(OrderFormDir + "\" + fileName) Then
            PCH("Upload. File " & OrderFormDir + "\" + fileName & " is not found!", True, False, "")
            _Error = True
            Exit Sub
        End If

        ' InStr returns 0 when the text is absent, so the upload proceeds only if FTP_Dir contains
        ' /htdocs/ in any letter case; for example /HTDOCS/site passes while /www/site is
        ' rejected.
        If InStr(FTP_Dir, "/htdocs/", CompareMethod.Text) < 1 Then
            PCH("FTP_DIR :" + FTP_Dir + " is not correct!", True, False, "")
            _Error = True
            Exit Sub
        End If

        objFTP.RemoteHostFTPServer = FTP_Server
        objFTP.RemotePassword = FTP_Password
        objFTP.RemoteUser = FTP_Login
        ' The port is fixed at 21, the standard FTP control port; no setting overrides it here.
        objFTP.RemotePort = 21

        ' A separator is added only when missing, so /htdocs/site and /htdocs/site/ both give
        ' /htdocs/site/orders.
        FTPDir = FTP_Dir & IIf(Right(FTP_Dir, 1) = "/", "", "/") & "orders"

        PCH("Start upload File:" + fileName, True, False, "")
        objFTP.TransfertFile(OrderFormDir, FTPDir, fileName, True, True, False)

    End Sub


    ''' <summary>
    ''' Copies Codes and CommentsRt of TblBlanks row OrderID between SQL Server and the remote MySQL
    ''' database: IsUpload True sends SQL Server values to MySQL, False brings MySQL values into SQL
    ''' Server. Values are trimmed and DBNull is written as SQL NULL. Each failure after the MySQL
    ''' connection opens closes it and returns with _Error set.
    ''' </summary>
    Public Sub UpdateCodes(ByVal OrderID As Integer, ByVal IsUpload As Boolean)
        Dim mycmd As MySqlCommand = New MySqlCommand
        Dim myConnection As MySqlConnection = New MySqlConnection
        Dim AMCode As Object, CommentsRt As Object
        PCH("UpdateCodes & CommentsRt ID:" & OrderID, True, False, "")

        ' The MySQL connection is opened first in both directions; if it fails, nothing is read
        ' from SQL Server and no SQL Server connection is attempted.
        Try
            myConnection.ConnectionString = _remoteConnectionString
            myConnection.Open()
            mycmd.Connection = myConnection
            mycmd.CommandType = CommandType.Text
            ' The 20-second timeout applies to every statement run through mycmd during this call.
            mycmd.CommandTimeout = 20

        Catch MySQLErr As MySqlException
            _Error = True
            ' Each error entry is prefixed with the current time in dd/MM/yy HH:mm:ss form and
            ' appended, so messages from several failures accumulate in _ErrorText until someone
            ' clears it.
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error(UpdateCodes1)!" & vbNewLine & vbNewLine & MySQLErr.Message & vbNewLine & MySQLErr.StackTrace & vbNewLine & MySQLErr.Source
            Exit Sub
        Catch ex As Exception
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error(UpdateCodes2)!" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Exit Sub
        End Try


        ' The SQL Server connection is opened only when absent or not open; if it is still not
        ' usable afterwards, the MySQL connection is closed and the method returns.
        If conJaldaVo_Exec Is Nothing OrElse conJaldaVo_Exec.State <> System.Data.ConnectionState.Open Then
            ConnectMSSQL(False)
            ' The connection itself tells whether this attempt failed; _Error may still hold an
            ' earlier step's failure, which the caller reads.
            If conCopyM_Exec.State <> System.Data.ConnectionState.Open Then
                myConnection.Close()
                Exit Sub
            End If
        End If

        ' Upload direction: values are read from SQL Server through SQLCommand1 and written to
        ' MySQL through mycmd.
        If IsUpload Then
            Try
                SQLCommand1.CommandText = "SELECT Codes FROM TblBlanks WHERE ID = " & OrderID
                ' ExecuteScalar gives DBNull when the column is NULL in an existing row.
                AMCode = SQLCommand1.ExecuteScalar()
                SQLCommand1.CommandText = "SELECT CommentsRt FROM TblBlanks WHERE ID = " & OrderID
                CommentsRt = SQLCommand1.ExecuteScalar()

            Catch SQLErr1 As SqlException
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error! Error N " & SQLErr1.Number & vbNewLine & SQLErr1.Message & vbNewLine & SQLErr1.Procedure
                myConnection.Close()
                Exit Sub
            Catch ex As Exception
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                myConnection.Close()
                Exit Sub
            End Try

            Try
                mycmd.CommandText = ""

                ' In center mode only Codes is sent, and the CodesUpdateDate IS NULL filter lets a
                ' row receive codes once: the first update stamps CodesUpdateDate, so later calls
                ' match no row. A DBNull Codes value leaves CommandText empty, and the length
                ' check below then skips execution.
                If IsCenter Then
                    If Not IsDBNull(AMCode) Then
                        AMCode = Trim(AMCode)
                        mycmd.CommandText = "UPDATE TblBlanks SET Codes = @Codes, CodesUpdateDate = NOW() WHERE ID = " & OrderID & " AND CodesUpdateDate IS NULL "
                        mycmd.Parameters.AddWithValue("@Codes", AMCode)
                    End If
                Else
                    ' Outside center mode both columns are overwritten, the statement being built
                    ' in two halves that join into one UPDATE, for example SET Codes = @Codes,
                    ' CommentsRt = NULL WHERE ID = 42.
                    If IsDBNull(AMCode) Then
                        mycmd.CommandText = "UPDATE TblBlanks SET Codes = NULL, "
                    Else
                        AMCode = Trim(AMCode)
                        mycmd.CommandText = "UPDATE TblBlanks SET Codes = @Codes, "
                        mycmd.Parameters.AddWithValue("@Codes", AMCode)
                    End If


                    If IsDBNull(CommentsRt) Then
                        mycmd.CommandText += "CommentsRt = NULL WHERE ID = " & OrderID

                    Else
                        CommentsRt = Trim(CommentsRt)
                        mycmd.CommandText += "CommentsRt = @CommentsRt WHERE ID = " & OrderID
                        mycmd.Parameters.AddWithValue("@CommentsRt", CommentsRt)
                    End If
                End If

                ' An empty CommandText can only come from the center-mode branch with a DBNull
                ' Codes value.
                If mycmd.CommandText.Length > 0 Then
                    mycmd.ExecuteNonQuery()
                End If

                PCH("Upload Codes & CommentsRt for ID:" & OrderID, True, False, "")

            Catch MySQLErr As MySqlException
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "MySQL  Error(UpdateCodes3)!" & vbNewLine & MySQLErr.Message & vbNewLine & MySQLErr.StackTrace & vbNewLine & MySQLErr.Source
                PCH(_ErrorText, True, False, "")
                myConnection.Close()
                Exit Sub
            Catch ex As OleDbException
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error(UpdateCodes4)!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                myConnection.Close()
                Exit Sub
            Catch ex As Exception
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error(5)!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                myConnection.Close()
                Exit Sub
            End Try

        Else
            ' Download direction: values are read from MySQL through mycmd and written to SQL
            ' Server through SQLCommand1.
            Try
                ' If the row is missing, ExecuteScalar returns Nothing rather than DBNull, and the
                ' central row is left as it is.
                mycmd.CommandText = "SELECT Codes FROM TblBlanks WHERE ID = " & OrderID
                AMCode = mycmd.ExecuteScalar()
                mycmd.CommandText = "SELECT CommentsRt FROM TblBlanks WHERE ID = " & OrderID
                CommentsRt = mycmd.ExecuteScalar()

            Catch MySQLErr As MySqlException
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "MySQL  Error(UpdateCodes6)!" & vbNewLine & MySQLErr.Message & vbNewLine & MySQLErr.StackTrace & vbNewLine & MySQLErr.Source
                PCH(_ErrorText, True, False, "")
                myConnection.Close()
                Exit Sub
            Catch ex As OleDbException
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error(UpdateCodes7)!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                myConnection.Close()
                Exit Sub
            Catch ex As Exception
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error(UpdateCodes8)!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                myConnection.Close()
                Exit Sub
            End Try
            Try
                If AMCode Is Nothing Then Exit Try
                ' SQLCommand1 is shared with other methods, so its parameters are cleared before
                ' building and again after executing, leaving this statement with only the
                ' parameters it adds.
                SQLCommand1.Parameters.Clear()
                If IsDBNull(AMCode) Then
                    SQLCommand1.CommandText = "UPDATE TblBlanks SET Codes = NULL, "
                Else
                    AMCode = Trim(AMCode)
                    SQLCommand1.CommandText = "UPDATE TblBlanks SET Codes = @Codes, "
                    SQLCommand1.Parameters.AddWithValue("@Codes", Trim(AMCode))
                End If

                ' The UPDATE is built in two halves like the upload branch, so both columns are
                ' always overwritten in the SQL Server row.
                If IsDBNull(CommentsRt) Then
                    SQLCommand1.CommandText += "CommentsRt = NULL WHERE ID = " & OrderID
                Else
                    CommentsRt = Trim(CommentsRt)
                    SQLCommand1.CommandText += "CommentsRt = @CommentsRt WHERE ID = " & OrderID
                    SQLCommand1.Parameters.AddWithValue("@CommentsRt", Trim(CommentsRt))
                End If

                SQLCommand1.ExecuteNonQuery()
                SQLCommand1.Parameters.Clear()

                PCH("Download Codes for ID:" & OrderID, True, False, "")

            Catch SQLErr2 As SqlException
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error(UpdateCodes9)! Error N " & SQLErr2.Number & vbNewLine & SQLErr2.Message & vbNewLine & SQLErr2.Procedure
                myConnection.Close()
                Exit Sub
            Catch ex As Exception
                _Error = True
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error(UpdateCodes10)!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                myConnection.Close()
                Exit Sub
            End Try
        End If
        ' Closing is wrapped so an error while releasing the connection cannot surface after the
        ' copy has already succeeded.
        Try
            myConnection.Close()
            myConnection = Nothing
        Catch ex As Exception
        End Try

        ' DoEvents lets the Windows Forms message loop process pending UI events after the
        ' blocking database work.
        Windows.Forms.Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Проверяем таблицу Branches, во избежание рассогласования ID и Name 
    ''' </summary>
    Public Sub CheckBranchTable()
        ' Runs only for a center installation with a positive Branch number.
        If Branch <= 0 Or Not IsCenter Then Exit Sub
        Dim Name As String, IDList As String
        ' arrID(0) stays unused; collected IDs start at index 1, so UBound(arrID) equals the
        ' number of rows read.
        Dim arrID(0) As Integer
        Dim I As Integer, IndexArr As Integer = 0
        ' _ErrorText is reset at entry, so it holds only failures recorded by this run.
        _ErrorText = ""

        PCH("CheckBranchTable", True, False, "")

        If Not _Initialize Then PCH("Initialization failed!", True, False, "") : Exit Sub

        If conMySQL Is Nothing OrElse conMySQL.State <> System.Data.ConnectionState.Open Then
            ' _Error is cleared before connecting so that only a failure of this connect attempt,
            ' not an earlier one, stops the method.
            _Error = False
            ConnectMySQL(False)
            If _Error Then Exit Sub
        End If

        If conJaldaVo_Exec Is Nothing OrElse conJaldaVo_Exec.State <> System.Data.ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then Exit Sub
        End If

        Dim MyDataReader As MySqlDataReader
        Try
            ' MySQL is the source of the branch list; SQL Server's TblBranches is made to match it
            ' row by row.
            MySQLCommand1.CommandText = "SELECT ID, Name FROM TblBranches ORDER BY ID"
            MyDataReader = MySQLCommand1.ExecuteReader
        Catch MySQLErr As MySqlException
            PCH("MySQL  Error!" & vbNewLine & MySQLErr.Message & vbNewLine & MySQLErr.StackTrace & vbNewLine & MySQLErr.Source, True, False, "")
            Exit Sub

        Catch ex As OleDbException
            PCH("Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False, "")
            Exit Sub
        Catch ex As Exception
            PCH("Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False, "")
            Exit Sub
        End Try

        ' Each MySQL row is upserted into SQL Server at once. The first failure closes the reader
        ' and returns, so rows already written stay written and the delete step does not run.
        While MyDataReader.Read()
            IndexArr += 1
            Try
                ' ReDim Preserve grows the array by one slot per row while keeping the IDs already
                ' collected.
                ReDim Preserve arrID(IndexArr)
                arrID(IndexArr) = MyDataReader.GetValue(0)
                ' A NULL name becomes an empty string before trimming, so Name.Trim never sees
                ' Nothing.
                If IsDBNull(MyDataReader.GetValue(1)) Then
                    Name = ""
                Else
                    Name = MyDataReader.GetValue(1)
                End If
                Name = Name.Trim

                SQLCommand1.Parameters.Clear()
                ' Within one batch, an existing ID gets its Name updated and a new ID is inserted
                ' with the MySQL ID, keeping IDs identical on both sides.
                SQLCommand1.CommandText = "IF EXISTS(SELECT  * FROM TblBranches WHERE [ID] = " & arrID(IndexArr) & ") " _
                & "UPDATE TblBranches SET [Name] = @Name WHERE [ID] = " & arrID(IndexArr) & " " _
                & "ELSE INSERT INTO TblBranches ([ID], [Name]) VALUES(" & arrID(IndexArr) & ", @Name) "
                SQLCommand1.Parameters.AddWithValue("@Name", Name)
                SQLCommand1.ExecuteNonQuery()

                ' DoEvents on every row keeps the UI responsive while a long branch list is
                ' copied.
                Windows.Forms.Application.DoEvents()

            Catch SQLErr1 As SqlException
                PCH("Error! Error N " & SQLErr1.Number & vbNewLine & SQLErr1.Message & vbNewLine & SQLErr1.Procedure, True, False, "")
                MyDataReader.Close()
                Exit Sub
            Catch ex As Exception
                PCH("Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False, "")
                MyDataReader.Close()
                Exit Sub
            End Try
            Windows.Forms.Application.DoEvents()

        End While

        MyDataReader.Close()

        ' Deletion runs only when MySQL returned at least one branch, so an empty result leaves
        ' SQL Server untouched rather than removing every row. For IDs 1, 3 and 7, UBound is 3,
        ' IDList becomes 1, 3, 7 and the statement deletes rows WHERE [ID] NOT IN (1, 3, 7).
        If UBound(arrID) > 0 Then
            IDList = ""
            For I = 1 To UBound(arrID)
                IDList = IDList & IIf(IDList.Length > 0, ", ", "") & arrID(I)
            Next

            SQLCommand1.Parameters.Clear()
            SQLCommand1.CommandText = "DELETE  FROM TblBranches WHERE  [ID] NOT IN (" & IDList & ")"
            Try
                SQLCommand1.ExecuteNonQuery()
            Catch SQLErr1 As SqlException
                ' Failures here go to _ErrorText rather than PCH and leave _Error unchanged;
                ' closing the SQL Server connection makes the next caller reconnect through
                ' ConnectMSSQL.
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error! Error N " & SQLErr1.Number & vbNewLine & SQLErr1.Message & vbNewLine & SQLErr1.Procedure
                conJaldaVo_Exec.Close()
                Exit Sub
            Catch ex As Exception
                _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
                conJaldaVo_Exec.Close()
                Exit Sub
            End Try
        End If

    End Sub

End Class
End Namespace
