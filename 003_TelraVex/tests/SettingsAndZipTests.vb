Imports System.IO.Compression

Public Class SettingsAndZipTests
    ' A copy of the zip with every entry's stored CRC-32 altered, in its local header (at 14) and its central directory record (at 16).
    Shared Sub DamageCrcs(Zip As String, Copy As String)
        Dim Bytes = File.ReadAllBytes(Zip)
        For i = 0 To Bytes.Length - 20
            Select Case BitConverter.ToInt32(Bytes, i)
                Case &H4034B50 : Bytes(i + 14) = Bytes(i + 14) Xor 1
                Case &H2014B50 : Bytes(i + 16) = Bytes(i + 16) Xor 1
            End Select
        Next
        File.WriteAllBytes(Copy, Bytes)
    End Sub

    ' A plain password in the INI is stored Crypt'ed under DpPasswordC, and read back through DeCrypt; without login
    ' entries the connection strings keep their own users.
    <Fact>
    Sub ProcSetupStoresPasswordCryptedAndReadsItBack()
        ' the keys it changes, put back afterwards for the other tests
        Dim Saved = {"DpLogin", "DpPassword", "DpPasswordC", "MyLogin"}.ToDictionary(Function(k) k, Function(k) GetParamINI(k, Nothing))
        Try
            DelParamINI("DpPasswordC")
            SetParamINI("DpLogin", "dp_user")
            SetParamINI("DpPassword", "Secr3t!pw")
            procSetup()
            Dim xml = File.ReadAllText(AppDir() & "TelraVex_INI.xml")
            Assert.DoesNotContain("Secr3t", xml)
            Assert.Contains("<DpPasswordC>", xml)
            Assert.Equal("Secr3t!pw", DeCrypt(GetParamINI("DpPasswordC", ""), strPasw))
            Assert.Equal("", GetParamINI("DpPassword", ""))
            Assert.Equal("Secr3t!pw", GetParamString(DpSQL_ConnectionString, "Pwd"))
            Assert.Equal("dp_user", GetParamString(DpSQL_ConnectionString, "Uid"))
            DelParamINI("DpLogin") : DelParamINI("MyLogin")
            procSetup()
            Assert.Equal("dp", GetParamString(DpSQL_ConnectionString, "Uid"))
            Assert.Equal("cm_sync2", GetParamString(MySQL_ConnectionString, "Uid"))
        Finally
            PutBack(Saved)
        End Try
    End Sub

    ' ExtractAllFromZip unpacks every entry, sub-folders included, through the C1Zip stand-in.
    <Fact>
    Sub ExtractAllFromZipUnpacksEntries()
        Dim dir = Path.Combine(Path.GetTempPath(), "tvzip" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Dim zipName = Path.Combine(dir, "order.zip")
        Using z = ZipFile.Open(zipName, ZipArchiveMode.Create)
            Using w As New StreamWriter(z.CreateEntry("plan.txt").Open())
                w.Write("plan")
            End Using
            Using w As New StreamWriter(z.CreateEntry("sub/part.txt").Open())
                w.Write("part")
            End Using
        End Using
        Dim outDir = Path.Combine(dir, "out")
        Directory.CreateDirectory(outDir)
        Assert.Equal(0, ModuleZip.ExtractAllFromZip(zipName, outDir))
        Assert.Equal("plan", File.ReadAllText(Path.Combine(outDir, "plan.txt")))
        Assert.Equal("part", File.ReadAllText(Path.Combine(outDir, "sub", "part.txt")))
        Assert.Equal(11, ModuleZip.ExtractAllFromZip(Path.Combine(outDir, "plan.txt"), outDir))
        ' six entries whose stored CRC-32 does not fit fail it
        Dim Six = Path.Combine(dir, "six.zip")
        Using z = ZipFile.Open(Six, ZipArchiveMode.Create)
            For i = 1 To 6
                Using w As New StreamWriter(z.CreateEntry(i & ".txt").Open()) : w.Write("entry " & i) : End Using
            Next
        End Using
        DamageCrcs(Six, Six)
        Assert.Equal(6, ModuleZip.ExtractAllFromZip(Six, outDir))
    End Sub

    ' A zip made by CreateToZip lists, tests and extracts its file, and a stored CRC that does not fit fails TestZip;
    ' strings survive CompressString/ExpandString.
    <Fact>
    Sub CreateListTestAndExtractOneFile()
        Dim dir = Path.Combine(Path.GetTempPath(), "tvzip" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "form.html"), "<html>form</html>")
        Dim zipName = Path.Combine(dir, "form.zip")
        Assert.Equal(0, ModuleZip.CreateToZip(zipName, Path.Combine(dir, "form.html")))
        Assert.Equal({"form.html"}, ModuleZip.GetFileNameFromZip(zipName))
        Assert.Equal(0, ModuleZip.TestZip(zipName))
        DamageCrcs(zipName, Path.Combine(dir, "bad.zip"))
        Assert.Equal(1, ModuleZip.TestZip(Path.Combine(dir, "bad.zip")))
        Assert.Equal(0, ModuleZip.ExtractFromZip(zipName, "form.html", dir, "copy.html"))
        Assert.Equal("<html>form</html>", File.ReadAllText(Path.Combine(dir, "copy.html")))
        Assert.Equal(3, ModuleZip.CreateToZip(zipName, Path.Combine(dir, "missing.html")))
        Dim text = "שלום " & New String("x"c, 500)
        Assert.Equal(text, ModuleZip.ExpandString(ModuleZip.CompressString(text)))
    End Sub
End Class
