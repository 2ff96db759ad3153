' Declares the importer's shared types and three helpers. The types are download status codes, row
' and field structures for serialized file info, and a JSON reply shape. UnSerilization rebuilds
' those structures from stored JSON text by going through a DataTable. ExecSQL runs a scalar query
' on the shared exec connection and falls back to a caller-supplied default when the query throws.
' CheckStartCM compares the last online-pay check time with an INI interval and shows an alert
' when that time is too old.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient


Namespace DataImport
Partial Public Class DatabaseImporter

#Region "Variables"
#End Region

#Region "Typedefs"

    Public Delegate Sub PercentImportEventHandler(Percent As Single)

    Public Enum FileDownloadStatus
        NotLoaded = 0
        PartiallyLoaded = 1
        Loaded = 2
        Skip = 3
        ReloadBlank = 4
        ReloadFiles = 5
    End Enum

    Public Structure Row
        Dim RowNumber As Integer
        ''' <summary>
        ''' Byte holds 0–255, so UnSerilization throws OverflowException on a table with more than
        ''' 255 columns.
        ''' </summary>
        Dim FieldCount As Byte
        Dim Fields() As Field
    End Structure

    Public Structure Field
        Dim FieldName As String
        Dim FieldValue As String
    End Structure

    Public Structure FieldSer
        ''' <summary>
        ''' Same 0–255 range as FieldCount, here applied to the row count.
        ''' </summary>
        Dim RowCount As Byte
        Dim Rows() As Row
    End Structure

    Public Structure MailDoc
        Dim ID As Integer
        Dim ApproveDate As DateTime
    End Structure

    Private Class ReturnJson
        Public Property added As Boolean
        Public Property MesError As String
    End Class

    ''' <summary>
    ''' Fills FS from the serialized TblBlanks.FileInfo text, a JSON array of rows whose fields come in
    ''' order (the first is the file name). Empty or NULL text gives no rows.
    ''' </summary>
    Private Sub UnSerilization(ByRef FS As FieldSer, ByVal Source As Object)
        FS = New FieldSer
        Dim Text As String = If(IsDBNull(Source) OrElse Source Is Nothing, "", CStr(Source)).Trim
        Dim TblRows As DataTable = If(Text = "", New DataTable, Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(Text))
        FS.RowCount = TblRows.Rows.Count
        ' Math.Max keeps at least one slot, so with zero rows Rows has one empty element while
        ' RowCount is 0; loop on RowCount, not Rows.Length.
        ReDim FS.Rows(Math.Max(TblRows.Rows.Count - 1, 0))
        For r As Integer = 0 To TblRows.Rows.Count - 1
            FS.Rows(r).RowNumber = r
            FS.Rows(r).FieldCount = TblRows.Columns.Count
            ReDim FS.Rows(r).Fields(TblRows.Columns.Count - 1)
            For c As Integer = 0 To TblRows.Columns.Count - 1
                FS.Rows(r).Fields(c).FieldName = TblRows.Columns(c).ColumnName
                FS.Rows(r).Fields(c).FieldValue = TblRows.Rows(r)(c).ToString
            Next
        Next
    End Sub

#End Region

#Region "SQL Functions"

    Public Function ExecSQL(Query As String, DefaultResult As Object) As Object

        Dim ObjSQL As SqlCommand = New SqlCommand
        Dim Result As Object

        Result = DefaultResult

        Try
            ObjSQL.Connection = conCopyM_Exec
            ObjSQL.CommandText = Query
            Dim QueryResult As Object = ObjSQL.ExecuteScalar()

            ObjSQL.Dispose()
            ObjSQL = Nothing

            ' ExecuteScalar gives Nothing when no row comes back and DBNull for a NULL value, and
            ' either replaces DefaultResult; the default survives only when an exception is
            ' caught.
            Result = QueryResult

        Catch ex As SqlException
            MsgBox(ex.Message & vbNewLine & Query, MsgBoxStyle.Critical, "ExecSQL")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "ExecSQL")
        End Try

        Return Result

    End Function

    Public Sub CheckStartCM()

        Dim str As String
        Dim dtmDat1 As DateTime
        Dim iMinutes As Integer

        ' check start copymaster
        str = GetParamSQL("LastCheckOnlinePay", "20100101 00:00:00", False, "")
        ' If the stored text does not parse, the date falls back to ten days ago, which exceeds
        ' any allowed interval and so triggers the alert.
        dtmDat1 = GetDateTimeFromString(str, DateAdd(DateInterval.Day, -10, Now()))
        str = CommonNET.GetParamINI("CheckStartCM", "20")

        iMinutes = 0
        If IsNumeric(str) Then iMinutes = CInt(str)
        ' A non-numeric value or one outside 5–120 falls back to 20; for example "3" becomes 20
        ' minutes.
        If iMinutes < 5 OrElse iMinutes > 120 Then iMinutes = 20

        If DateDiff(DateInterval.Minute, dtmDat1, Now()) > iMinutes Then

            ' send message
            str = GetParamSQL("SendMailExCompName", "", False, "")
            MsgBoxEx("Check Start CopyMaster in computer " & str, MsgBoxStyle.Exclamation, "", 10, False)

        End If

    End Sub

#End Region

End Class
End Namespace
