Public Class SettingsWindowTests
    Implements IDisposable
    Private Form As frmSettings
    ' The INI keys these tests save, put back afterwards for the other tests.
    Private ReadOnly Saved As Dictionary(Of String, String)

    Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        PutBack(Saved)
    End Sub

    Sub New()
        procSetup()
        Saved = {"DpServerName", "DpPasswordC", "DpEnabled"}.ToDictionary(Function(k) k, Function(k) GetParamINI(k, Nothing))
        Form = New frmSettings
        Form.Show()
        Form.TabControlSQL.SelectedTab = Form.TabPageDigitalPrint
    End Sub

    ' A save button writes its INI key and patches the connection string; the INI is backed up on close.
    <Fact>
    Sub SaveButtonWritesIniAndConnectionString()
        Dim Start = Now.AddSeconds(-1)
        Dim Name = "dp" & Now.Ticks & ".example"
        Form.txtDpServerName.Text = Name
        Assert.Equal(Color.Yellow, Form.txtDpServerName.BackColor)
        Form.btnSaveDpServerName.PerformClick()
        Assert.Equal(Name, GetParamINI("DpServerName", ""))
        Assert.Equal(Name, GetParamString(DpSQL_ConnectionString, "Server"))
        Assert.NotEqual(Color.Yellow, Form.txtDpServerName.BackColor)
        ' closing the window after a save backs the INI up
        Form.Close()
        Assert.Contains(Directory.GetFiles(AppDir(), "TelraVex_INI_????????????.xml"), Function(f) File.GetLastWriteTime(f) >= Start AndAlso File.ReadAllText(f).Contains(Name))
    End Sub

    ' A password goes into the INI only through Crypt.
    <Fact>
    Sub PasswordIsSavedCrypted()
        Form.txtDpPassword.Text = "dp-secret"
        Form.btnSaveDpPassword.PerformClick()
        Assert.Equal("dp-secret", DeCrypt(GetParamINI("DpPasswordC", ""), strPasw))
        Assert.Equal("", GetParamINI("DpPassword", ""))
        Assert.Equal("dp-secret", GetParamString(DpSQL_ConnectionString, "Pwd"))
    End Sub

    ' A checkbox without a save button sets its flag at once.
    <Fact>
    Sub CheckBoxSetsFlag()
        Form.CheckBoxDpEnabled.Checked = Not DpEnabled
        Dim Flag = Form.CheckBoxDpEnabled.Checked
        Assert.Equal(Flag, DpEnabled)
        Assert.Equal(IIf(Flag, "1", "0"), GetParamINI("DpEnabled", ""))
    End Sub

    ' A Test button says whether its connection opens.
    <Fact>
    Sub TestButtonsSayTheResult()
        Form.btnTestDp_Connection.PerformClick()
        Assert.Contains("Digital Print: connection OK!", TextMessage)
        SQL_ConnectionString = "Data Source=127.0.0.1,9;User ID=sa;Password=x;Initial Catalog=CopyMaster;Connection Timeout=3"
        Form.TabControlSQL.SelectedTab = Form.TabPageMSSQL
        Form.btnTestMS_Connection.PerformClick()
        Assert.Contains("SQL Server: connection error!", TextMessage)
    End Sub

    ' StartUp Windows writes the shortcut where the window looks for it, and unticking removes it.
    <Fact>
    Sub StartupBoxKeepsItsShortcut()
        Dim Link = Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\TelraVex.lnk"
        Form.CheckBoxStartup.Checked = False
        Form.CheckBoxStartup.Checked = True
        Assert.True(File.Exists(Link))
        Using Again As New frmSettings
            Again.Show()
            Assert.True(Again.CheckBoxStartup.Checked)
            Again.CheckBoxStartup.Checked = False
        End Using
        Assert.False(File.Exists(Link))
    End Sub
End Class
