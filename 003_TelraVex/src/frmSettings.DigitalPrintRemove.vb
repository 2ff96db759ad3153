Imports System.Data.SqlClient

Partial Public Class frmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Assigning the trimmed text raises TextChanged, which turns the box yellow again, so the
    ''' colour reset has to come after it. An empty name warns, refocuses the box and leaves both
    ''' the connection string and the INI as they were.
    ''' </summary>
    Private Sub btnSaveDpServerName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDpServerName.Click
        txtDpServerName.Text = txtDpServerName.Text.Trim()
        If txtDpServerName.Text <> "" Then
            ' Only the "Server" part of the digital print connection string changes. The plain
            ' value is stored under DpServerName, which frmSettings_Load reads before it falls
            ' back to the connection string.
            DpSQL_ConnectionString = ChangeParamString(DpSQL_ConnectionString, "Server", txtDpServerName.Text)
            SetParamINI("DpServerName", txtDpServerName.Text)
            PCH("DpServerName = " & txtDpServerName.Text, True)
            txtDpServerName.BackColor = ColorTxtBackDef
            iChangeSettings = True
        Else
            MsgBox("Server Name is empty!")
            txtDpServerName.Focus()
        End If
    End Sub

    ''' <summary>
    ''' An empty login is ignored without a message, so the box stays yellow.
    ''' </summary>
    Private Sub btnSaveDpLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDpLogin.Click
        txtDpLogin.Text = txtDpLogin.Text.Trim()
        If txtDpLogin.Text <> "" Then
            DpSQL_ConnectionString = ChangeParamString(DpSQL_ConnectionString, "Uid", txtDpLogin.Text)
            SetParamINI("DpLogin", txtDpLogin.Text)
            PCH("DpLogin = " & txtDpLogin.Text, True)
            txtDpLogin.BackColor = ColorTxtBackDef
            iChangeSettings = True
        End If
    End Sub

    Private Sub btnSaveDpPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDpPassword.Click
        txtDpPassword.Text = txtDpPassword.Text.Trim()
        ' An empty password is ignored here as well, so a blank one can never be stored for
        ' digital print.
        If txtDpPassword.Text <> "" Then
            DpSQL_ConnectionString = ChangeParamString(DpSQL_ConnectionString, "Pwd", txtDpPassword.Text)
            ' The INI keeps only the Crypt form under DpPasswordC. Once the plain DpPassword key
            ' is deleted, frmSettings_Load shows the Pwd part of DpSQL_ConnectionString instead.
            SetParamINI("DpPasswordC", Crypt(txtDpPassword.Text, strPasw))
            DelParamINI("DpPassword")
            PCH("DpPassword = ******", True)
            txtDpPassword.BackColor = ColorTxtBackDef
            iChangeSettings = True
        End If
    End Sub

    Private Sub btnSaveDpBaseName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDpBaseName.Click
        txtDpBaseName.Text = txtDpBaseName.Text.Trim()
        If txtDpBaseName.Text <> "" Then
            DpSQL_ConnectionString = ChangeParamString(DpSQL_ConnectionString, "Initial Catalog", txtDpBaseName.Text)
            SetParamINI("DpBaseName", txtDpBaseName.Text)
            PCH("DpBaseName = " & txtDpBaseName.Text, True)
            txtDpBaseName.BackColor = ColorTxtBackDef
            iChangeSettings = True
        End If
    End Sub

    Private Sub btnSaveAP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAP.Click
        ' Photo upload works only with digital print, as procSetup reads ApEnabled and ResizeAP.
        ApEnabled = CheckBoxAPEnabled.Checked And DpEnabled
        ' ResizeAP depends on the ApEnabled value just computed, so it is false whenever digital
        ' print is off. For example, with DpEnabled false and both boxes checked, both values are
        ' false.
        ResizeAP = CheckBoxResizeAP.Checked And ApEnabled
        ' The INI stores the raw box states rather than the combined values, so a checked box is
        ' kept as "1" even while digital print is off.
        SetParamINI("ApEnabled", IIf(CheckBoxAPEnabled.Checked, "1", "0"))
        SetParamINI("ResizeAP", IIf(CheckBoxResizeAP.Checked, "1", "0"))
        ' The index is stored as text, and frmSettings_Load assigns it straight back to
        ' SelectedIndex. With no item selected, the value is -1.
        SetParamINI("FormatAP", ComboBoxFormatAP.SelectedIndex.ToString)
        PCH("ApEnabled = " & ApEnabled.ToString & ", ResizeAP = " & ResizeAP.ToString & ", FormatAP = " & ComboBoxFormatAP.SelectedIndex, True)
        CheckBoxAPEnabled.BackColor = ColorChbBackDef
        iChangeSettings = True
    End Sub

    Private Sub CheckBoxDpEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxDpEnabled.CheckedChanged
        If IsLoad = False Then
            ' This setting is saved on every check change, without a save button. The IsLoad guard
            ' stops the load from writing DpEnabled back. ApEnabled is not recomputed here and
            ' changes only on the photo save.
            DpEnabled = CheckBoxDpEnabled.Checked
            SetParamINI("DpEnabled", IIf(DpEnabled, "1", "0"))
            PCH("DpEnabled = " & DpEnabled.ToString, True)
            iChangeSettings = True
        End If
    End Sub

    Private Sub btnSaveUploadRedTableFromCenter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveUploadRedTableFromCenter.Click
        IsUploadRedTableFromCenter = CheckBoxUploadRedTableFromCenter.Checked
        SetParamINI("IsUploadRedTableFromCenter", IIf(IsUploadRedTableFromCenter, "1", "0"))
        PCH("IsUploadRedTableFromCenter = " & IsUploadRedTableFromCenter.ToString, True)
        CheckBoxUploadRedTableFromCenter.BackColor = ColorChbBackDef
        iChangeSettings = True
    End Sub

    Private Sub btnCheckStartCM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckStartCM.Click
        ' RunCycle calls CheckStartCM only while this flag is set.
        IsCheckStartCM = CheckBoxCheckStartCM.Checked
        SetParamINI("IsCheckStartCM", IIf(IsCheckStartCM, "1", "0"))
        PCH("IsCheckStartCM = " & IsCheckStartCM.ToString, True)
        iChangeSettings = True
    End Sub

    Private Sub btnSaveDeleteOldOrders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDeleteOldOrders.Click
        ' The range is the one the window loads: 40 to 400 days.
        If Not IsNumeric(txtDeleteOldOrders.Text) OrElse CInt(txtDeleteOldOrders.Text) < 40 Then
            MsgBox("Remove orders: 40 - 400 days!")
            txtDeleteOldOrders.Focus()
            Exit Sub
        End If
        ' IsNumeric guards CInt against text such as "abc", and CInt rounds, so "39.6" becomes 40
        ' and passes. Text above 400 cannot arrive here because the box's TextChanged handler
        ' clamps it to 400.
        DeleteOldOrders = CInt(txtDeleteOldOrders.Text)
        SetParamINI("DeleteOldOrders", DeleteOldOrders.ToString)
        PCH("DeleteOldOrders = " & DeleteOldOrders.ToString, True)
        txtDeleteOldOrders.BackColor = ColorTxtBackDef
        iChangeSettings = True
    End Sub

    Private Sub btnSaveRemoveTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveRemoveTime.Click
        IsRemoveWeekend = chRemoveWeekend.Checked
        ' TimeSerial gives a date in year 1, and adding 2000 years moves it to 2001-01-01, which a
        ' DateTimePicker accepts when frmSettings_Load assigns it. For example, 08:30 becomes
        ' 2001-01-01 08:30:00, and seconds are always 0.
        WorkTimeFrom = DateAdd(DateInterval.Year, 2000, TimeSerial(dtpWorkFrom.Value.Hour, dtpWorkFrom.Value.Minute, 0))
        WorkTimeTo = DateAdd(DateInterval.Year, 2000, TimeSerial(dtpWorkTo.Value.Hour, dtpWorkTo.Value.Minute, 0))
        SetParamINI("IsRemoveWeekend", IIf(IsRemoveWeekend, "1", "0"))
        ' Only "HH:mm" is written to the INI. IsWorkTime compares the time of day inclusively, so
        ' From must be earlier than To: with 08:00 to 20:00, 20:00 itself still counts as work
        ' time.
        SetParamINI("WorkTimeFrom", Format(WorkTimeFrom, "HH:mm"))
        SetParamINI("WorkTimeTo", Format(WorkTimeTo, "HH:mm"))
        PCH("IsRemoveWeekend = " & IsRemoveWeekend.ToString & ", WorkTime = " & Format(WorkTimeFrom, "HH:mm") & " - " & Format(WorkTimeTo, "HH:mm"), True)
        iChangeSettings = True
    End Sub

    Private Sub btnSaveMoveOldFilesToArchive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMoveOldFilesToArchive.Click
        ' RunCycle runs both archive moves only while IsMoveOldFilesToArchive is set. The
        ' check-in-orders option is saved along with it by the same button.
        IsMoveOldFilesToArchive = CheckBoxMoveOldFilesToArchive.Checked
        IsMoveOldFilesCheckInOrders = chCheckInOrders.Checked
        SetParamINI("IsMoveOldFilesToArchive", IIf(IsMoveOldFilesToArchive, "1", "0"))
        SetParamINI("IsMoveOldFilesCheckInOrders", IIf(IsMoveOldFilesCheckInOrders, "1", "0"))
        PCH("IsMoveOldFilesToArchive = " & IsMoveOldFilesToArchive.ToString & ", IsMoveOldFilesCheckInOrders = " & IsMoveOldFilesCheckInOrders.ToString, True)
        iChangeSettings = True
    End Sub

    Private Sub btnSaveKeepMonthOldFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveKeepMonthOldFiles.Click
        ' The Decimal value of the box is converted to the type of KeepMonthOldFiles.
        ' frmSettings_Load accepts values from 0 to 17 and falls back to 6 otherwise.
        KeepMonthOldFiles = NumericUpDownKeepMonthOldFiles.Value
        SetParamINI("KeepMonthOldFiles", KeepMonthOldFiles.ToString)
        PCH("KeepMonthOldFiles = " & KeepMonthOldFiles.ToString, True)
        NumericUpDownKeepMonthOldFiles.BackColor = ColorTxtBackDef
        iChangeSettings = True
    End Sub

    Private Sub NumericUpDownKeepMonthOldFiles_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDownKeepMonthOldFiles.ValueChanged
        If IsLoad = False Then
            NumericUpDownKeepMonthOldFiles.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtDp_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDpServerName.TextChanged, txtDpLogin.TextChanged, txtDpPassword.TextChanged, txtDpBaseName.TextChanged
        If IsLoad = False Then
            ' One handler serves all four digital print boxes, so sender is the box whose text
            ' changed.
            CType(sender, TextBox).BackColor = Color.Yellow
        End If
    End Sub

    Private Sub CheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxAPEnabled.CheckedChanged, CheckBoxUploadRedTableFromCenter.CheckedChanged
        If IsLoad = False Then
            ' One handler serves both check boxes, and each save handler resets only its own box's
            ' colour.
            CType(sender, CheckBox).BackColor = Color.Yellow
        End If
    End Sub

    ' A click on the label of the interval unlocks the options the window keeps disabled.
    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click
        CheckBoxStartup2.Enabled = True
        DateTimePickerFirstDate.Enabled = True
    End Sub

    ' A click on the label of the web server path takes back an unsaved edit.
    Private Sub Label15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label15.Click
        ' Web_ServerPath changes only on save, so this restores the saved value. Assigning it
        ' raises TextChanged, which turns the box yellow, so the colour is reset afterwards.
        txtWebServerPath.Text = Web_ServerPath
        txtWebServerPath.BackColor = ColorTxtBackDef
    End Sub

    Private Sub btnTestMS_Connection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestMS_Connection.Click
        ' A new connection is built from the current in-memory string, so edits that were saved
        ' but not yet synced are tested too.
        TestConnection(New SqlConnection(SQL_ConnectionString), "SQL Server")
    End Sub

    Private Sub btnTestMy_Connection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestMy_Connection.Click
        TestConnection(New MySql.Data.MySqlClient.MySqlConnection(MySQL_ConnectionString), "MySQL")
    End Sub

    Private Sub btnTestMy_ConnectionUB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestMy_ConnectionUB.Click
        ' Only the "Server" part is replaced, and the other parts of the web connection string are
        ' kept.
        TestConnection(New MySql.Data.MySqlClient.MySqlConnection(ChangeParamString(MySQL_ConnectionString, "Server", "printshop.example")), "MySQL UB")
    End Sub

    Private Sub btnTestDp_Connection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestDp_Connection.Click
        TestConnection(New MySql.Data.MySqlClient.MySqlConnection(DpSQL_ConnectionString), "Digital Print")
    End Sub

    ''' <summary>
    ''' Any connection type that derives from DbConnection can be tested, so SqlClient and MySQL
    ''' share this code.
    ''' </summary>
    Private Sub TestConnection(ByVal Con As Common.DbConnection, ByVal Name As String)
        Try
            Con.Open()
            MsgBoxEx(Name & ": connection OK!", MsgBoxStyle.Information, "", 3)
        Catch ex As Exception
            MsgBoxEx(Name & ": connection error!" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "", 3)
        Finally
            ' Disposing in Finally closes the connection on both the success and the error path,
            ' so a test never leaves a connection open.
            Con.Dispose()
        End Try
    End Sub

End Class
