' Stand-in for LoaderCM.exe, the loader ReloadTelraVex starts (version 1.1.0.0, above the 1.0.6.0 it asks for): it waits DelayStartS
' seconds (TelraVex_INI.xml) for TelraVex to end, puts each <Name>_new.<ext> of its folder in place of <Name>.<ext> (its own excepted)
' and starts TelraVex.exe again, writing what it did to LoaderCM_log.txt.
Module Loader
    Sub Main()
        Dim Dir = Path.GetDirectoryName(Replace(Reflection.Assembly.GetEntryAssembly().Location, "\", "/")) ' started as <folder>\LoaderCM.exe
        Dim Log = Sub(Text As String) File.AppendAllText(Path.Combine(Dir, "LoaderCM_log.txt"), Format(Now, "dd/MM/yy HH:mm:ss ") & Text & vbLf)
        Dim Ini = Path.Combine(Dir, "TelraVex_INI.xml")
        Dim Delay = If(File.Exists(Ini), Val(XDocument.Load(Ini).Root.Elements("DelayStartS").Select(Function(e) e.Value).FirstOrDefault()), 0)
        Threading.Thread.Sleep(CInt(Delay) * 1000)
        For Each NewFile In Directory.GetFiles(Dir, "*_new.*").Where(Function(f) Not Path.GetFileName(f).StartsWith("LoaderCM_", StringComparison.OrdinalIgnoreCase))
            Dim Target = Path.Combine(Dir, Replace(Path.GetFileName(NewFile), "_new.", ".", 1, 1, CompareMethod.Text))
            File.Copy(NewFile, Target, True)
            File.Delete(NewFile)
            Log("Put " & Path.GetFileName(NewFile) & " in place of " & Path.GetFileName(Target))
        Next
        Dim TelraVex = Process.Start(New ProcessStartInfo(Path.Combine(Dir, "TelraVex.exe")) With {.WorkingDirectory = Dir})
        Log("Started TelraVex.exe, process " & TelraVex.Id)
    End Sub
End Module
