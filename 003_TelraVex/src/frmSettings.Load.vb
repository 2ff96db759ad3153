' Backs the settings form, which shows and stores the program's options. On Load, each control is
' filled from global settings, INI values and parts of the SQL Server, MySQL and Dp connection
' strings, with numeric INI values forced into fixed ranges. IsLoad is True for the whole of that
' filling. Saving the sync interval writes it to the INI file and sets iChangeSettings. On
' disposal, that flag decides whether the INI file is backed up.
#Region "Imports directives"

Imports System.IO

#End Region

Partial Public Class frmSettings
    Inherits System.Windows.Forms.Form

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click

        Close()

    End Sub

    ''' <summary>
    ''' Puts the interval into SynchroTimeM, the INI file and the log, then puts back the default
    ''' background colour taken in Load. It also sets iChangeSettings, so the Disposed handler will
    ''' back up the INI file.
    ''' </summary>
    Private Sub btnSaveIntervalSynchro_Click(sender As Object, e As System.EventArgs) Handles btnSaveIntervalSynchro.Click

        NumericUpDownIntervalSynchro.Value = NumericUpDownIntervalSynchro.Value
        SynchroTimeM = NumericUpDownIntervalSynchro.Value
        SetParamINI("SynchroTimeM", SynchroTimeM)
        PCH("SynchroTimeM = " & SynchroTimeM.ToString, True)
        NumericUpDownIntervalSynchro.BackColor = ColorTxtBackDef
        iChangeSettings = True

    End Sub

    ''' <summary>
    ''' Only runs the backup when some save handler set iChangeSettings. If the form closes without
    ''' any save, the backup is left as it was.
    ''' </summary>
    Private Sub frmSettings_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        If iChangeSettings = True Then

            ' создаем резервную копию TelraVex.ini
            BackupINI()

        End If

    End Sub

    Private Sub frmSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        IsLoad = True

        Dim OSVer As String = My.Computer.Info.OSVersion

        ' проверяем, что система x64
        If Check_x64() Then

            ' OSVersion starts with the major number, so "10.x" matches Windows 10 and "6.2"/"6.3"
            ' match the 6.2 and 6.3 kernels. Only a 64-bit system with one of these versions
            ' leaves CheckBoxStartup3 enabled.
            If Strings.Left(OSVer, 2) = "10" OrElse Strings.Left(OSVer, 3) = "6.2" OrElse Strings.Left(OSVer, 3) = "6.3" Then

                ' Windows 10 или Server 2012
                CheckBoxStartup3.Enabled = True

                ' Jumps past the line that disables the box. Every other case falls through to it,
                ' including any newer version string.
                GoTo CheckBoxStartup3Enabled

            End If

        End If

        ' Windows x86 или предыдущая версия x64
        CheckBoxStartup3.Enabled = False

CheckBoxStartup3Enabled:

        ' Takes the controls' default background colours before anything is recoloured. Later code
        ' uses these colours to reset a control's background.
        ColorTxtBackDef = txtLocalDir.BackColor
        ColorChbBackDef = CheckBoxDownloadOrderOnly.BackColor

        NumericUpDownIntervalSynchro.BackColor = ColorTxtBackDef

        ' An interval outside 1..100 is set to 3 before it is shown on the form. For example, 0
        ' becomes 3 and 150 becomes 3.
        If SynchroTimeM < 1 Or SynchroTimeM > 100 Then
            SynchroTimeM = 3
        End If

        ' Ticks the first startup option only if a TelraVex shortcut is in the current user's
        ' Startup folder.
        If File.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\TelraVex.lnk") Then
            CheckBoxStartup.Checked = True
        Else
            CheckBoxStartup.Checked = False
        End If

        If CheckStartUp2() Then
            CheckBoxStartup2.Checked = True
        Else
            CheckBoxStartup2.Checked = False
        End If

        If CheckStartUp3() Then
            CheckBoxStartup3.Checked = True
        Else
            CheckBoxStartup3.Checked = False
        End If

        ' An INI value wins over the matching part of the connection string, which is only a
        ' fallback. The SQL Server and MySQL passwords come only from the connection strings, but
        ' the Dp password can also come from the INI file.
        txtMSServerName.Text = GetParamINI("MSServerName", GetParamString(SQL_ConnectionString, "Data Source"))
        txtMSLogin.Text = GetParamINI("MSLogin", GetParamString(SQL_ConnectionString, "User ID"))
        txtMSPassword.Text = GetParamString(SQL_ConnectionString, "Password")
        txtMSBaseName.Text = GetParamINI("MSBaseName", GetParamString(SQL_ConnectionString, "Initial Catalog"))

        txtMyServerName.Text = GetParamINI("MyServerName", GetParamString(MySQL_ConnectionString, "Server"))
        txtMyLogin.Text = GetParamINI("MyLogin", GetParamString(MySQL_ConnectionString, "Uid"))
        txtMyPassword.Text = GetParamString(MySQL_ConnectionString, "Pwd")
        txtMyBaseName.Text = GetParamINI("MyBaseName", GetParamString(MySQL_ConnectionString, "Initial Catalog"))

        txtDpServerName.Text = GetParamINI("DpServerName", GetParamString(DpSQL_ConnectionString, "Server"))
        txtDpLogin.Text = GetParamINI("DpLogin", GetParamString(DpSQL_ConnectionString, "Uid"))
        txtDpPassword.Text = GetParamINI("DpPassword", GetParamString(DpSQL_ConnectionString, "Pwd"))
        txtDpBaseName.Text = GetParamINI("DpBaseName", GetParamString(DpSQL_ConnectionString, "Initial Catalog"))

        NumericUpDownIntervalSynchro.Value = SynchroTimeM

        ' FirstDownloadDate is read as year, month and day digits. The first four characters are
        ' the year, characters 5–6 the month and the last two the day. Each part is turned into a
        ' number by implicit conversion.
        DateTimePickerFirstDate.Value = DateSerial(Strings.Left(FirstDownloadDate, 4), Mid(FirstDownloadDate, 5, 2), Strings.Right(FirstDownloadDate, 2))

        txtFTPServerName.Text = FTP_Server
        txtRemoteDir.Text = FTP_Dir
        txtWebServerPath.Text = Web_ServerPath

        txtLocalDir.Text = OrdersFolder

        If IsOpenZip Then
            CheckBoxZip.Checked = True
        Else
            CheckBoxZip.Checked = False
        End If

        If IsOpenRar Then
            CheckBoxRar.Checked = True
        Else
            CheckBoxRar.Checked = False
        End If

        If IsDownloadOrderOnly Then
            CheckBoxDownloadOrderOnly.Checked = True
        Else
            CheckBoxDownloadOrderOnly.Checked = False
        End If

        If IsUpdateSynchronizationStatusWEB Then
            CheckBoxUpdateWebStatus.Checked = True
        Else
            CheckBoxUpdateWebStatus.Checked = False
        End If

        NumericUpDownBranch.Value = Branch

        If IsDownloadOtherBranchFiles Then
            CheckBoxDownloadOtherBranchFiles.Checked = True
        Else
            CheckBoxDownloadOtherBranchFiles.Checked = False
        End If

        txtScanImageFolder.Text = ScanImageFolder

        ' Each INI number below is read as a string. A non-numeric value is replaced by its
        ' default, and so is a number outside its allowed range.
        Dim iVar As Object

        iVar = GetParamINI("DeleteRedTableDay", "0")
        iVar = If(IsNumeric(iVar), CInt(iVar), 0)
        ' The allowed range is 0..28. For example, a stored value of 45 fails iVar < 29 and
        ' becomes 0.
        DeleteRedTableDay = IIf(iVar >= 0 And iVar < 29, iVar, 0)
        NumericUpDownDeleteRedTableDay.Value = DeleteRedTableDay
        NumericUpDownDeleteRedTableDay.BackColor = ColorTxtBackDef

        iVar = GetParamINI("RedTableKeepMonths", "1")
        iVar = If(IsNumeric(iVar), CInt(iVar), 1)
        ' The allowed range is 1..36, and anything else becomes 1.
        RedTableKeepMonths = IIf(iVar > 0 And iVar < 37, iVar, 1)
        NumericUpDownKeepMonth.Value = RedTableKeepMonths
        NumericUpDownKeepMonth.BackColor = ColorTxtBackDef

        iVar = GetParamINI("DeleteOldOrders", "60")
        iVar = If(IsNumeric(iVar), CInt(iVar), 60)
        ' The allowed range is 40..400. For example, 30 fails iVar > 39 and becomes 60.
        DeleteOldOrders = IIf(iVar > 39 And iVar < 401, iVar, 60)
        txtDeleteOldOrders.Text = DeleteOldOrders.ToString
        txtDeleteOldOrders.BackColor = ColorTxtBackDef

        chRemoveWeekend.Checked = IsRemoveWeekend

        dtpWorkFrom.Value = WorkTimeFrom
        dtpWorkTo.Value = WorkTimeTo
        CheckBoxMoveOldFilesToArchive.Checked = IsMoveOldFilesToArchive
        chCheckInOrders.Checked = IsMoveOldFilesCheckInOrders
        CheckCountTblBlanks()

        iVar = GetParamINI("KeepMonthOldFiles", "6")
        iVar = If(IsNumeric(iVar), CInt(iVar), 6)
        ' The allowed range is 0..17, with 6 as the default.
        iVar = IIf(iVar >= 0 And iVar < 18, iVar, 6)
        KeepMonthOldFiles = iVar
        NumericUpDownKeepMonthOldFiles.Value = iVar
        NumericUpDownKeepMonthOldFiles.BackColor = ColorTxtBackDef

        ' KeepMonthOldFiles is still loaded above. Only its controls are hidden here, when
        ' IsCenter is set and CountRecordsTableOrders is above zero.
        If IsCenter = True AndAlso CountRecordsTableOrders > 0 Then
            NumericUpDownKeepMonthOldFiles.Visible = False
            Label25.Visible = False
            Label26.Visible = False
            btnSaveKeepMonthOldFiles.Visible = False
        End If

        CheckBoxDpEnabled.Checked = DpEnabled
        CheckBoxAPEnabled.Checked = ApEnabled
        CheckBoxUploadRedTableFromCenter.Checked = IsUploadRedTableFromCenter

        If IsCheckStartCM Then
            CheckBoxCheckStartCM.Checked = True
        Else
            CheckBoxCheckStartCM.Checked = False
        End If

        ' The stored string is turned into a list index by implicit conversion. ResizeAP is ticked
        ' only when the INI value is exactly "1".
        ComboBoxFormatAP.SelectedIndex = GetParamINI("FormatAP", "0")
        CheckBoxResizeAP.Checked = (GetParamINI("ResizeAP", "0") = "1")

        ' IsLoad goes back to False only here, after every control has been filled.
        IsLoad = False

    End Sub

End Class
