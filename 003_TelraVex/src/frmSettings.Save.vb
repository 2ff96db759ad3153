' Saves the settings edited on this form. A Save button reads its control, checks and trims text
' values, and copies the value into a shared variable or one keyword of a connection string. It
' then stores the value through SetParamINI, sends a line to PCH and raises iChangeSettings. The
' TextChanged, CheckedChanged and ValueChanged handlers turn their control yellow when it is
' edited while IsLoad is False, and the matching Save handler restores the default back color, so
' yellow marks an unsaved edit. SQL_ConnectionString and MySQL_ConnectionString are rewritten one
' keyword at a time through ChangeParamString. Startup is handled by a shortcut in the Startup
' folder or by a value in a Run registry key, and two routines open SQL_ConnectionString to update
' or count TblBlanks.
Imports System.Data.SqlClient
Imports System.IO


Partial Public Class frmSettings
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' An empty name after trimming is rejected with a message and focus goes back to the box, so
    ''' nothing is stored and the box stays yellow. Otherwise the "Data Source" keyword of
    ''' SQL_ConnectionString is replaced and the value is stored under MSServerName. If trimming
    ''' changes the text, writing it back fires the TextChanged handler, which colors the box
    ''' yellow; the reset on the success path comes after that, so it wins.
    ''' </summary>
    Private Sub btnSaveMSServerName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMSServerName.Click
        txtMSServerName.Text = txtMSServerName.Text.Trim()

        If txtMSServerName.Text <> "" Then
            SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Data Source", txtMSServerName.Text)
            SetParamINI("MSServerName", txtMSServerName.Text)
            PCH("MSServerName = " & txtMSServerName.Text, True)
            txtMSServerName.BackColor = ColorTxtBackDef
            iChangeSettings = True
        Else
            MsgBox("Server Name is empty!")
            txtMSServerName.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Follows the server-name pattern, but for the "User ID" keyword and the MSLogin key; an empty
    ''' login is rejected with a message.
    ''' </summary>
    Private Sub btnSaveMSLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMSLogin.Click
        txtMSLogin.Text = txtMSLogin.Text.Trim()

        If txtMSLogin.Text <> "" Then
            SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "User ID", txtMSLogin.Text)
            SetParamINI("MSLogin", txtMSLogin.Text)
            PCH("MSLogin = " & txtMSLogin.Text, True)
            txtMSLogin.BackColor = ColorTxtBackDef
            iChangeSettings = True
        Else
            MsgBox("Login is empty!")
            txtMSLogin.Focus()
        End If
    End Sub


    ''' <summary>
    ''' There is no empty check, so an empty password is written into the "Password" keyword. The
    ''' stored entry MSPasswordC holds the text passed through Crypt with strPasw. When the trimmed
    ''' text is exactly "123", DelParamINI removes that entry instead, while the connection string
    ''' still receives the text. PCH is given only asterisks, never the password itself.
    ''' </summary>
    Private Sub btnSaveMSPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMSPassword.Click
        txtMSPassword.Text = txtMSPassword.Text.Trim()

        SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Password", txtMSPassword.Text)
        If txtMSPassword.Text <> "123" Then
            SetParamINI("MSPasswordC", Crypt(txtMSPassword.Text, strPasw))
        Else
            DelParamINI("MSPasswordC")
        End If
        PCH("MSPassword = ******", True)
        txtMSPassword.BackColor = ColorTxtBackDef
        iChangeSettings = True
    End Sub


    ''' <summary>
    ''' An empty database name is accepted: "Initial Catalog" is set to empty text and stored under
    ''' MSBaseName.
    ''' </summary>
    Private Sub btnSaveMSBaseName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMSBaseName.Click
        txtMSBaseName.Text = txtMSBaseName.Text.Trim()

        SQL_ConnectionString = ChangeParamString(SQL_ConnectionString, "Initial Catalog", txtMSBaseName.Text)
        SetParamINI("MSBaseName", txtMSBaseName.Text)
        PCH("MSBaseName = " & txtMSBaseName.Text, True)
        txtMSBaseName.BackColor = ColorTxtBackDef
        iChangeSettings = True
    End Sub




    ''' <summary>
    ''' Besides the "Server" keyword, this sets SynchPriceList to TypeCheck.NotCheck, as
    ''' btnSaveMyBaseName_Click also does; the login and password saves leave SynchPriceList
    ''' unchanged.
    ''' </summary>
    Private Sub btnSaveMyServerName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMyServerName.Click
        txtMyServerName.Text = txtMyServerName.Text.Trim()

        If txtMyServerName.Text <> "" Then
            MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Server", txtMyServerName.Text)
            SetParamINI("MyServerName", txtMyServerName.Text)
            PCH("MyServerName = " & txtMyServerName.Text, True)
            txtMyServerName.BackColor = ColorTxtBackDef
            iChangeSettings = True
            SynchPriceList = TypeCheck.NotCheck
        Else
            MsgBox("Server Name is empty!")
            txtMyServerName.Focus()
        End If
    End Sub
    ''' <summary>
    ''' An empty login is ignored silently, unlike in the SQL_ConnectionString handlers: no message
    ''' appears, focus does not move and the box stays yellow.
    ''' </summary>
    Private Sub btnSaveMyLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMyLogin.Click
        txtMyLogin.Text = txtMyLogin.Text.Trim()

        If txtMyLogin.Text <> "" Then
            MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Uid", txtMyLogin.Text)
            SetParamINI("MyLogin", txtMyLogin.Text)
            PCH("MyLogin = " & txtMyLogin.Text, True)
            txtMyLogin.BackColor = ColorTxtBackDef
            iChangeSettings = True
        End If
    End Sub


    ''' <summary>
    ''' An empty password is ignored silently. A non-empty one is set as the "Pwd" keyword and
    ''' stored through Crypt with strPasw under MyPasswordC, and DelParamINI is called for
    ''' MyPassword. PCH receives asterisks instead of the text.
    ''' </summary>
    Private Sub btnSaveMyPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMyPassword.Click
        txtMyPassword.Text = txtMyPassword.Text.Trim()

        If txtMyPassword.Text <> "" Then
            MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Pwd", txtMyPassword.Text)
            SetParamINI("MyPasswordC", Crypt(txtMyPassword.Text, strPasw))
            DelParamINI("MyPassword")
            PCH("MyPassword = ******", True)
            txtMyPassword.BackColor = ColorTxtBackDef
            iChangeSettings = True
        End If
    End Sub


    ''' <summary>
    ''' The same "Initial Catalog" keyword is used for MySQL_ConnectionString, and empty input is
    ''' ignored without a message.
    ''' </summary>
    Private Sub btnSaveMyBaseName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveMyBaseName.Click
        txtMyBaseName.Text = txtMyBaseName.Text.Trim()

        If txtMyBaseName.Text <> "" Then
            MySQL_ConnectionString = ChangeParamString(MySQL_ConnectionString, "Initial Catalog", txtMyBaseName.Text)
            SetParamINI("MyBaseName", txtMyBaseName.Text)
            PCH("MyBaseName = " & txtMyBaseName.Text, True)
            txtMyBaseName.BackColor = ColorTxtBackDef
            iChangeSettings = True
            SynchPriceList = TypeCheck.NotCheck
        End If
    End Sub


    Private Sub CheckBoxStartup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxStartup.CheckedChanged
        Try
            ' Checking the box creates a shortcut to Application.ExecutablePath through the
            ' WScript.Shell COM object, and unchecking deletes the shortcut file. The handler has
            ' no IsLoad guard, so setting Checked from code also creates or deletes the shortcut.
            If CheckBoxStartup.Checked Then
                ' A shortcut is created only when none exists. An existing TelraVex.lnk is never
                ' rewritten, even if it points to another executable.
                If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\" & "TelraVex.lnk") = False Then
                    'Создаем объект Скрипт
                    Dim strSh As Object = CreateObject("WScript.Shell")
                    'Получаем доступ к папке Автозагрузка
                    Dim strStartal As String = strSh.SpecialFolders("StartUp")
                    'Создаем ярлык
                    Dim strLink As Object = strSh.CreateShortcut(strStartal & "\" & "TelraVex.lnk")
                    'Прописываем путь к файлу 
                    strLink.TargetPath = Application.ExecutablePath
                    ' WindowStyle 1 starts the program in a normal window, and ", 0" takes the
                    ' first icon in the executable.
                    strLink.WindowStyle = 1
                    strLink.IconLocation = Application.ExecutablePath & ", 0"
                    'Даем описание нового элемента
                    strLink.Description = Application.ExecutablePath
                    ' The working directory is set to the Startup folder, not to the executable's
                    ' folder.
                    strLink.WorkingDirectory = strStartal
                    'Создаем ярлык в папке Автозагрузка
                    strLink.Save()
                    ' Clearing both references lets the late-bound COM objects be released.
                    strLink = Nothing
                    strSh = Nothing
                End If
            Else
                If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\" & "TelraVex.lnk") Then
                    System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\" & "TelraVex.lnk")
                End If
            End If
        Catch ex As Exception
            ' The failure is only passed to PCH; the check box keeps its new state even if no
            ' shortcut was written or removed.
            PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True)
        End Try
    End Sub


    ' Startup 2 is the current user's Run key; startup 3 the machine's Run key in the 64-bit view.
    Private Function StartUpKey(ByVal Way As Integer) As Microsoft.Win32.RegistryKey
        ' Every value of Way other than 2 is treated like 3, so for example 5 also opens
        ' LocalMachine in the 64-bit view. CreateSubKey returns the Run key opened for writing and
        ' creates it if it is missing, so the check functions and the handler share one routine.
        ' Writing under LocalMachine normally needs administrator rights, and a refusal surfaces
        ' as an exception to the caller.
        Dim Hive = If(Way = 2, Microsoft.Win32.RegistryHive.CurrentUser, Microsoft.Win32.RegistryHive.LocalMachine)
        Dim View = If(Way = 2, Microsoft.Win32.RegistryView.Default, Microsoft.Win32.RegistryView.Registry64)
        Return Microsoft.Win32.RegistryKey.OpenBaseKey(Hive, View).CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
    End Function

    Private Function CheckStartUp2() As Boolean
        ' True when the current user's Run key holds the value the handler below writes, whatever
        ' its data.
        Return StartUpKey(2).GetValue("TelraVex") IsNot Nothing
    End Function

    Private Function CheckStartUp3() As Boolean
        ' Performs the same test against the machine's Run key in the 64-bit view.
        Return StartUpKey(3).GetValue("TelraVex") IsNot Nothing
    End Function

    ''' <summary>
    ''' One handler serves both check boxes: sender CheckBoxStartup2 selects the user key, and any
    ''' other sender selects the machine key. The executable path is wrapped in double quotes so
    ''' that a path containing spaces reads as one command. DeleteValue with False does not throw
    ''' when the value is absent. Without an IsLoad guard, setting Checked from code also writes or
    ''' deletes the value.
    ''' </summary>
    Private Sub CheckBoxStartup2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxStartup2.CheckedChanged, CheckBoxStartup3.CheckedChanged
        Try
            Dim Key = StartUpKey(If(sender Is CheckBoxStartup2, 2, 3))
            If CType(sender, CheckBox).Checked Then
                Key.SetValue("TelraVex", """" & Application.ExecutablePath & """")
            Else
                Key.DeleteValue("TelraVex", False)
            End If
        Catch ex As Exception
            PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True)
        End Try
    End Sub

    Private Sub btnFirstDownloadDate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFirstDownloadDate.Click
        ' Formats the date as eight digits, year then month then day, zero-padded.
        ' CheckCountTblBlanks disables this picker as soon as TblBlanks has rows.
        FirstDownloadDate = Format(DateTimePickerFirstDate.Value, "yyyyMMdd")
        SetParamINI("FirstDownloadDate", FirstDownloadDate)
        Application.DoEvents()
        iChangeSettings = True
    End Sub

    ''' <summary>
    ''' An empty name is rejected. The stored key, FTP_Server and the change flag are updated only
    ''' when the text differs from FTP_Server, but the PCH line and the color reset run either way,
    ''' so saving an unchanged value still clears the yellow.
    ''' </summary>
    Private Sub btnSaveFTPServerName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveFTPServerName.Click
        txtFTPServerName.Text = txtFTPServerName.Text.Trim()
        If txtFTPServerName.Text = "" Then
            MsgBox("FTPServerName is empty!")
            txtFTPServerName.Focus()
            Exit Sub
        End If

        If txtFTPServerName.Text <> FTP_Server Then
            SetParamINI("FTP_Server", txtFTPServerName.Text)
            FTP_Server = txtFTPServerName.Text
            iChangeSettings = True
        End If
        PCH("FTP_Server = " & txtFTPServerName.Text, True)
        txtFTPServerName.BackColor = ColorTxtBackDef
    End Sub


    ''' <summary>
    ''' Follows the FTP server pattern, except that the PCH line is sent only when FTP_Dir actually
    ''' changes.
    ''' </summary>
    Private Sub btnSaveRemoteDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveRemoteDir.Click
        txtRemoteDir.Text = txtRemoteDir.Text.Trim()
        If txtRemoteDir.Text = "" Then
            MsgBox("RemoteDir is empty!")
            txtRemoteDir.Focus()
            Exit Sub
        End If

        If txtRemoteDir.Text <> FTP_Dir Then
            SetParamINI("FTP_Dir", txtRemoteDir.Text)
            PCH("FTP_Dir = " & txtRemoteDir.Text, True)
            FTP_Dir = txtRemoteDir.Text
            iChangeSettings = True
        End If
        txtRemoteDir.BackColor = ColorTxtBackDef
    End Sub


    ''' <summary>
    ''' Trailing backslashes are stripped before the empty check. For example, "D:\Orders\\" becomes
    ''' "D:\Orders", while "\\" becomes "" and is rejected. A drive root such as "C:\" is saved as
    ''' "C:".
    ''' </summary>
    Private Sub btnSaveLocalDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveLocalDir.Click
        txtLocalDir.Text = txtLocalDir.Text.Trim()
        ' Strings.Right returns "" for empty text, so the loop ends once the text is used up.
        While Strings.Right(txtLocalDir.Text, 1) = "\"
            txtLocalDir.Text = Strings.Left(txtLocalDir.Text, txtLocalDir.Text.Length - 1)
        End While

        If txtLocalDir.Text = "" Then
            MsgBox("LocalDir is empty!")
            txtLocalDir.Focus()
            Exit Sub
        End If

        If txtLocalDir.Text <> OrdersFolder Then
            SetParamINI("OrdersFolder", txtLocalDir.Text)
            OrdersFolder = txtLocalDir.Text
            iChangeSettings = True
        End If
        PCH("OrdersFolder = " & txtLocalDir.Text, True)
        txtLocalDir.BackColor = ColorTxtBackDef
    End Sub


    Private Sub btnSaveBranch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveBranch.Click
        ' Branch 0 only raises a warning and is still saved. The same button also stores the
        ' other-branch check box as "1" or "0" and resets its color, so both controls are saved
        ' together.
        Branch = NumericUpDownBranch.Value
        If Branch = 0 Then
            MsgBox("0 - without WEB !!!", MsgBoxStyle.Exclamation)
        End If
        SetParamINI("Branch", Branch.ToString)
        PCH("Branch = " & Branch.ToString, True)

        If CheckBoxDownloadOtherBranchFiles.Checked = True Then
            IsDownloadOtherBranchFiles = True
            SetParamINI("IsDownloadOtherBranchFiles", "1")
        Else
            IsDownloadOtherBranchFiles = False
            SetParamINI("IsDownloadOtherBranchFiles", "0")
        End If
        PCH("IsDownloadOtherBranchFiles = " & IsDownloadOtherBranchFiles.ToString, True)
        CheckBoxDownloadOtherBranchFiles.BackColor = ColorChbBackDef

        NumericUpDownBranch.BackColor = ColorTxtBackDef
        iChangeSettings = True
    End Sub


    Private Sub btnSaveZip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveZip.Click
        ' The check box state is stored as "1" or "0" and mirrored in IsOpenZip; the change flag
        ' is raised even when the state did not change.
        If CheckBoxZip.Checked Then
            IsOpenZip = True
            Call SetParamINI("IsOpenZip", "1")
        Else
            IsOpenZip = False
            Call SetParamINI("IsOpenZip", "0")
        End If
        CheckBoxZip.BackColor = ColorChbBackDef

        PCH("IsOpenZip = " & CheckBoxZip.Checked.ToString, True)
        iChangeSettings = True
    End Sub


    Private Sub btnSaveRar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveRar.Click
        ' Follows the btnSaveZip_Click pattern, but for IsOpenRar.
        If CheckBoxRar.Checked Then
            IsOpenRar = True
            Call SetParamINI("IsOpenRar", "1")
        Else
            IsOpenRar = False
            Call SetParamINI("IsOpenRar", "0")
        End If
        CheckBoxRar.BackColor = ColorChbBackDef

        PCH("IsOpenRar = " & CheckBoxRar.Checked.ToString, True)
        iChangeSettings = True
    End Sub


    Private Sub btnSaveDownloadOrderOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDownloadOrderOnly.Click
        ' Follows the same pattern for IsDownloadOrderOnly; PCH is given the variable rather than
        ' the check box.
        If CheckBoxDownloadOrderOnly.Checked Then
            IsDownloadOrderOnly = True
            Call SetParamINI("IsDownloadOrderOnly", "1")
        Else
            IsDownloadOrderOnly = False
            Call SetParamINI("IsDownloadOrderOnly", "0")
        End If
        CheckBoxDownloadOrderOnly.BackColor = ColorChbBackDef

        PCH("IsDownloadOrderOnly = " & IsDownloadOrderOnly.ToString, True)
        iChangeSettings = True
    End Sub


    Private Sub btnSaveUpdateWebStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveUpdateWebStatus.Click
        ' Follows the same pattern for IsUpdateSynchronizationStatusWEB.
        If CheckBoxUpdateWebStatus.Checked Then
            IsUpdateSynchronizationStatusWEB = True
            Call SetParamINI("IsUpdateSynchronizationStatusWEB", "1")
        Else
            IsUpdateSynchronizationStatusWEB = False
            Call SetParamINI("IsUpdateSynchronizationStatusWEB", "0")
        End If
        CheckBoxUpdateWebStatus.BackColor = ColorChbBackDef

        PCH("IsUpdateSynchronizationStatusWEB = " & CheckBoxUpdateWebStatus.Checked.ToString, True)
        iChangeSettings = True
    End Sub


    ''' <summary>
    ''' Sets FileDownloadStatus to 3 on every TblBlanks row whose status is below 2. For example,
    ''' rows with 0, 1 and 2 end as 3, 3 and 2, and rows already at 3 or above are not touched.
    ''' "Ok!" appears only after the update has run.
    ''' </summary>
    Private Sub btnDownloadStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownloadStatus.Click
        Dim comMS_SQL As New SqlConnection
        Dim commMS_SQL As New SqlCommand

        Try
            comMS_SQL.ConnectionString = SQL_ConnectionString
            comMS_SQL.Open()
        Catch objException As SqlException
            PCH("Error!" & vbCrLf & "comMS_SQL.Open()" & vbCrLf & "Error N " & CStr(objException.Number) & vbCrLf & objException.Message & vbCrLf & objException.Procedure, True)
            Exit Sub
        Catch objException As Exception
            PCH("Error!" & vbCrLf & "comMS_SQL.Open()" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source, True)
            Throw objException
        End Try

        Try
            commMS_SQL.Connection = comMS_SQL
            commMS_SQL.CommandType = CommandType.Text
            commMS_SQL.CommandText = "UPDATE TblBlanks SET FileDownloadStatus = 3 WHERE FileDownloadStatus < 2"
            commMS_SQL.ExecuteNonQuery()
        Catch objException As SqlException
            PCH("Error! Error N " & CStr(objException.Number) & vbCrLf & objException.Message & vbCrLf & objException.Procedure, True)
            ' Each failure path after a successful open closes the connection before leaving.
            comMS_SQL.Close()
            Exit Sub
        Catch objException As Exception
            PCH("Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source, True)
            comMS_SQL.Close()
            Exit Sub
        End Try

        MsgBox("Ok!")
        comMS_SQL.Close()
        comMS_SQL = Nothing
        commMS_SQL = Nothing
    End Sub

    ''' <summary>
    ''' Follows the same empty-check and compare-before-store pattern as the FTP server. On every
    ''' path that reaches PCH, Web_ServerPath equals the trimmed text.
    ''' </summary>
    Private Sub btnSaveWebServerPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveWebServerPath.Click
        txtWebServerPath.Text = txtWebServerPath.Text.Trim()
        If txtWebServerPath.Text = "" Then
            MsgBox("Web Server Path is empty!")
            txtWebServerPath.Focus()
            Exit Sub
        End If

        If txtWebServerPath.Text <> Web_ServerPath Then
            SetParamINI("Web_ServerPath", txtWebServerPath.Text)
            Web_ServerPath = txtWebServerPath.Text
            iChangeSettings = True
        End If
        txtWebServerPath.BackColor = ColorTxtBackDef
        PCH("Web_ServerPath = " & Web_ServerPath, True)
    End Sub

    ''' <summary>
    ''' Only fills the text box. Storing the folder is left to btnSaveScanImageFolder_Click, and the
    ''' resulting TextChanged turns the box yellow.
    ''' </summary>
    Private Sub btnScanImageFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnScanImageFolder.Click
        Dim fol As New FolderBrowserDialog
        If fol.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtScanImageFolder.Text = fol.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Trailing backslashes are stripped as in btnSaveLocalDir_Click, but there is no empty check.
    ''' An empty box therefore replaces a non-empty ScanImageFolder with "" and stores that.
    ''' </summary>
    Private Sub btnSaveScanImageFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveScanImageFolder.Click
        txtScanImageFolder.Text = txtScanImageFolder.Text.Trim()
        While Strings.Right(txtScanImageFolder.Text, 1) = "\"
            txtScanImageFolder.Text = Strings.Left(txtScanImageFolder.Text, txtScanImageFolder.Text.Length - 1)
        End While

        If txtScanImageFolder.Text <> ScanImageFolder Then
            SetParamINI("ScanImageFolder", txtScanImageFolder.Text)
            ScanImageFolder = txtScanImageFolder.Text
            iChangeSettings = True
        End If
        txtScanImageFolder.BackColor = ColorTxtBackDef
        PCH("ScanImageFolder = " & txtScanImageFolder.Text, True)

    End Sub


    ''' <summary>
    ''' The IsLoad test keeps values filled in during loading from being marked as edits; the other
    ''' highlight handlers below follow the same pattern for their own controls.
    ''' </summary>
    Private Sub txtMSBaseName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMSBaseName.TextChanged
        If IsLoad = False Then
            txtMSBaseName.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtMSServerName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMSServerName.TextChanged
        If IsLoad = False Then
            txtMSServerName.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtMSLogin_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMSLogin.TextChanged
        If IsLoad = False Then
            txtMSLogin.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtMSPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMSPassword.TextChanged
        If IsLoad = False Then
            txtMSPassword.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtMyServerName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMyServerName.TextChanged
        If IsLoad = False Then
            txtMyServerName.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtMyLogin_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMyLogin.TextChanged
        If IsLoad = False Then
            txtMyLogin.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtMyPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMyPassword.TextChanged
        If IsLoad = False Then
            txtMyPassword.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtMyBaseName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMyBaseName.TextChanged
        If IsLoad = False Then
            txtMyBaseName.BackColor = Color.Yellow
        End If
    End Sub


    Private Sub txtFTPServerName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFTPServerName.TextChanged
        If IsLoad = False Then
            txtFTPServerName.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtRemoteDir_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRemoteDir.TextChanged
        If IsLoad = False Then
            txtRemoteDir.BackColor = Color.Yellow
        End If
    End Sub


    Private Sub txtWebServerPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtWebServerPath.TextChanged
        If IsLoad = False Then
            txtWebServerPath.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub CheckBoxZip_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxZip.CheckedChanged
        If IsLoad = False Then
            CheckBoxZip.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub CheckBoxRar_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRar.CheckedChanged
        If IsLoad = False Then
            CheckBoxRar.BackColor = Color.Yellow
        End If
    End Sub

    
    Private Sub CheckBoxUpdateWebStatus_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxUpdateWebStatus.CheckedChanged
        If IsLoad = False Then
            CheckBoxUpdateWebStatus.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub CheckBoxDownloadOrderOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxDownloadOrderOnly.CheckedChanged
        If IsLoad = False Then
            CheckBoxDownloadOrderOnly.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtScanImageFolder_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtScanImageFolder.TextChanged
        If IsLoad = False Then
            txtScanImageFolder.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub NumericUpDownBranch_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDownBranch.ValueChanged
        If IsLoad = False Then
            NumericUpDownBranch.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub CheckBoxDownloadOtherBranchFiles_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxDownloadOtherBranchFiles.CheckedChanged
        If IsLoad = False Then
            CheckBoxDownloadOtherBranchFiles.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub txtLocalDir_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLocalDir.TextChanged
        If IsLoad = False Then
            txtLocalDir.BackColor = Color.Yellow
        End If
    End Sub

    Private Sub NumericUpDownIntervalSynchro_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDownIntervalSynchro.ValueChanged
        If IsLoad = False Then
            NumericUpDownIntervalSynchro.BackColor = Color.Yellow
        End If
    End Sub


    ''' <summary>
    ''' Runs COUNT(ID) on TblBlanks, which counts non-null IDs, and disables the first-download-date
    ''' picker when the count is above 0. The routine never re-enables the picker. Any error,
    ''' including one during open, is passed to PCH without being rethrown, which leaves the picker
    ''' as it was.
    ''' </summary>
    Private Sub CheckCountTblBlanks()
        Dim comMS_SQL As New SqlConnection
        Dim commMS_SQL As New SqlCommand

        Try
            comMS_SQL.ConnectionString = SQL_ConnectionString
            comMS_SQL.Open()
        Catch objException As SqlException
            PCH("Error! CheckCountTblBlanks." & vbCrLf & "comMS_SQL.Open()" & vbCrLf & "Error N " & CStr(objException.Number) & vbCrLf & objException.Message & vbCrLf & objException.Procedure, True)
            Exit Sub
        Catch objException As Exception
            PCH("Error! CheckCountTblBlanks." & vbCrLf & "comMS_SQL.Open()" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source, True)
            Exit Sub
        End Try

        Try
            commMS_SQL.Connection = comMS_SQL
            commMS_SQL.CommandType = CommandType.Text
            commMS_SQL.CommandText = "SELECT COUNT(ID) FROM    TblBlanks"
            ' ExecuteScalar returns the count as an Object, so CType converts it before the
            ' comparison.
            If CType(commMS_SQL.ExecuteScalar(), Integer) > 0 Then
                DateTimePickerFirstDate.Enabled = False
            End If
        Catch objException As SqlException
            PCH("Error! Error N " & CStr(objException.Number) & vbCrLf & objException.Message & vbCrLf & objException.Procedure, True)
            comMS_SQL.Close()
            Exit Sub
        Catch objException As Exception
            PCH("Error!" & vbCrLf & objException.Message & vbCrLf & objException.StackTrace & vbCrLf & objException.Source, True)
            comMS_SQL.Close()
            Exit Sub
        End Try

        comMS_SQL.Close()
        comMS_SQL = Nothing
        commMS_SQL = Nothing
    End Sub

    Private Sub NumericUpDownDeleteRedTableDaye_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDownDeleteRedTableDay.ValueChanged
        If IsLoad = False Then
            NumericUpDownDeleteRedTableDay.BackColor = Color.Yellow
        End If
    End Sub

    ''' <summary>
    ''' One button saves two spinners, DeleteRedTableDay and RedTableKeepMonths; each is stored,
    ''' passed to PCH and reset to the default color.
    ''' </summary>
    Private Sub btnSaveDeleteRedTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDeleteRedTable.Click
        DeleteRedTableDay = NumericUpDownDeleteRedTableDay.Value
        SetParamINI("DeleteRedTableDay", DeleteRedTableDay.ToString)
        PCH("DeleteRedTableDay = " & DeleteRedTableDay.ToString, True)
        NumericUpDownDeleteRedTableDay.BackColor = ColorTxtBackDef

        RedTableKeepMonths = NumericUpDownKeepMonth.Value
        SetParamINI("RedTableKeepMonths", RedTableKeepMonths.ToString)
        PCH("RedTableKeepMonths = " & RedTableKeepMonths.ToString, True)
        NumericUpDownKeepMonth.BackColor = ColorTxtBackDef
        iChangeSettings = True
    End Sub

    Private Sub NumericUpDownKeepMonth_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDownKeepMonth.ValueChanged
        If IsLoad = False Then
            NumericUpDownKeepMonth.BackColor = Color.Yellow
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other highlight handlers, this one has no IsLoad test, so the box turns yellow
    ''' even during loading. Numeric text is clamped to the range 0 to 400: "-5" becomes "0" and
    ''' "650" becomes "400". That assignment raises the handler once more, and since the value is
    ''' now in range nothing changes. Text that is not numeric, and in-range decimals such as
    ''' "12.5", are left as they are.
    ''' </summary>
    Private Sub txtDeleteOldOrders_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDeleteOldOrders.TextChanged
        txtDeleteOldOrders.BackColor = Color.Yellow
        If IsNumeric(txtDeleteOldOrders.Text) Then
            If CDbl(txtDeleteOldOrders.Text) < 0 Then txtDeleteOldOrders.Text = 0
            If CDbl(txtDeleteOldOrders.Text) > 400 Then txtDeleteOldOrders.Text = 400
        End If
    End Sub

End Class
