' Compares the highest record Id in the local TblBlanks table with the highest Id reported by a
' web service, and finds rows whose file download is still pending. MaxID stores the two values in
' _localMaxID and _remoteMaxID. It leaves _Error set when either lookup fails. Failures add a
' timestamped entry to _ErrorText instead of throwing.
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Namespace DataImport
Partial Public Class DatabaseImporter

    Private n As String

    Private Sub MaxID()
        ' _Error stays True on every early exit; only reaching the end clears it, so callers
        ' should check it after the call.
        _Error = True
        SQLCommand1.CommandText = "SELECT MAX([Id]) FROM TblBlanks"

        Dim _maxId As Object
        Try
            _maxId = SQLCommand1.ExecuteScalar()
        Catch ex As SqlClient.SqlException
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
            conCopyM_Exec.Close()
            Exit Sub
        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            conCopyM_Exec.Close()
            Exit Sub
        End Try

        ' An empty table makes ExecuteScalar return DBNull, which is not numeric, so the local max
        ' becomes 0.
        If IsNumeric(_maxId) Then
            _localMaxID = CInt(CLng(_maxId))
        Else
            _localMaxID = 0
        End If


        Try
            ReDim WParams(0)
            wr = GetPostCM("Blanks", "maxId", WParams, "telravex", False)
            ' Only a 200 reply with a numeric body counts; for example, body "1520" gives 1520,
            ' and anything else logs a message and falls back to 0.
            If wr.ReturnCode = 200 AndAlso IsNumeric(wr.JsonStr) Then
                _maxId = CInt(wr.JsonStr)
            Else
                PCH("Error! WebService MySQL maxId is error!", True, False, "")
                _maxId = 0
            End If

        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            conMySQL.Close()
            Exit Sub
        End Try

        If IsNumeric(_maxId) Then
            _remoteMaxID = CInt(CLng(_maxId))
        Else
            _remoteMaxID = 0
        End If

        Application.DoEvents()
        _Error = False
    End Sub
    Public Function GetNotLoadedOrderID() As Object
        Dim _result As Object = 0
        If conCopyM_Exec Is Nothing OrElse Not conCopyM_Exec.State = ConnectionState.Open Then
            ' _Error is reset first so that only ConnectMSSQL's outcome decides whether to give
            ' up.
            _Error = False
            ConnectMSSQL(False)
            If _Error Then
                Return (_result)
            End If
        End If

        ' ExecuteScalar yields just the first matching row's ID, so with several pending rows only
        ' one comes back, and with none the result is 0.
        SQLCommand1.CommandText = "SELECT ID FROM TblBlanks WHERE FileDownloadStatus = 0"

        Dim _ID As Object
        Try
            _ID = SQLCommand1.ExecuteScalar()
        Catch ex As SqlClient.SqlException
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
            Return (_result)
        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            Return (_result)
        End Try

        If IsNumeric(_ID) Then
            _result = CLng(_ID)
        Else
            _result = 0
        End If

        Return (_result)
    End Function
End Class 'End DatabaseImporter
End Namespace
