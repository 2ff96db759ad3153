' Keeps the application's settings in an XML file next to the executable, and adds helpers for
' files, versions and text encoding. Settings live in the module array arParam, which the first
' Get, Set, Del or Update call loads; slot 0 is reserved and names start at index 1. Every Set or
' Del rewrites the whole file from the array, sorted by name, inside one Settings element. When
' the file is missing, the reader first restores the fixed backup copy, then offers the
' timestamped copies made by BackupINI, and otherwise writes a new seed file. FileXML is assigned
' before either the reader or the writer calls the other, which stops that mutual call from
' repeating.
Imports System.Xml


Module CommonNET
    Public Enum TypeCheck
        Disable = 0
        Enable = 1
        NotCheck = -1
    End Enum

    REM REALIZATION INI-Wrapper
    Public Class XMLCompare
        Implements System.Collections.IComparer
        ''' <summary>
        ''' Orders settings by name without regard to case, so the written file lists its elements
        ''' alphabetically; both arguments must be ParamXML values or the casts throw.
        ''' </summary>
        Public Function Compare(ByVal p1 As Object, ByVal p2 As Object) As Integer Implements _
         System.Collections.IComparer.Compare
            Dim a As ParamXML = DirectCast(p1, ParamXML)
            Dim b As ParamXML = DirectCast(p2, ParamXML)
            Return New CaseInsensitiveComparer().Compare(a.ParamName, b.ParamName)
        End Function
    End Class 'XMLCompare
    ''' <summary>
    ''' One setting: the element name and its text. Index 0 of arParam holds the file's comment text
    ''' rather than a setting.
    ''' </summary>
    Private Structure ParamXML
        Public ParamName As String
        Public ParamValue As String
    End Structure
    ''' <summary>
    ''' Full path of the settings file, built from AppDir and the product name on the first read,
    ''' write or backup; empty until then.
    ''' </summary>
    Private FileXML As String
    Private AppName As String = "TelraVex"
    ''' <summary>
    ''' Nothing until the first load; after it, at least slot 0 exists.
    ''' </summary>
    Private arParam() As ParamXML
    REM REALIZATION INI-Wrapper

    Public Sub SleepTime(ByVal intSeconds As Integer)
        ' Blocks the calling thread; 3 seconds becomes a 3000 millisecond sleep.
        System.Threading.Thread.Sleep(1000 * intSeconds)
    End Sub

    Public Sub SetParamINI(ByVal strParamName As String, ByVal strParamValue As String)
        strParamName = Trim$(strParamName)
        strParamValue = Trim$(strParamValue)
        If IsNothing(arParam) Then
            ReadFileXML_INI()
        End If
        If (IsNothing(strParamName) Or Len(Trim$(strParamName)) = 0) Then Exit Sub
        With arParam
            For i As Integer = 1 To .GetUpperBound(0)
                ' Both names are uppercased and then compared with Like, so wildcard characters in
                ' the requested name act as a pattern and the first matching entry from index 1 is
                ' changed; for example 'SERVER*' updates the first name that begins with Server.
                If UCase$(arParam(i).ParamName) Like UCase$(strParamName) Then
                    arParam(i).ParamValue = strParamValue
                    WriteFileXML_INI()
                    Exit Sub
                End If
            Next
        End With
        ' No match: grow the array by one slot and append. With only slot 0 present, upper bound 0
        ' gives the new entry index 1.
        Dim iCount As Integer = arParam.GetUpperBound(0) + 1
        ReDim Preserve arParam(iCount)
        arParam(iCount).ParamName = strParamName
        arParam(iCount).ParamValue = strParamValue
        WriteFileXML_INI()
    End Sub

    Public Sub DelParamINI(ByVal strParamName As String)
        strParamName = Trim$(strParamName)
        If IsNothing(arParam) Then
            ReadFileXML_INI()
        End If
        If (IsNothing(strParamName) Or Len(Trim$(strParamName)) = 0) Then Exit Sub
        With arParam
            For i As Integer = 1 To .GetUpperBound(0)
                If UCase$(arParam(i).ParamName) Like UCase$(strParamName) Then
                    ' Resets the slot to an empty name and value instead of shrinking the array;
                    ' the writer skips entries whose name has no length, so the element disappears
                    ' from the file.
                    Array.Clear(arParam, i, 1)
                    WriteFileXML_INI()
                    Exit Sub
                End If
            Next
        End With
    End Sub

    Public Function GetParamINI(ByVal strParamName As String, ByVal strDefault As String) As String
        If Len(Trim$(strParamName)) = 0 Then Return strDefault
        If IsNothing(arParam) Then
            ReadFileXML_INI()
        End If
        If IsNothing(arParam(0)) Then
            Return strDefault
        End If
        ' An upper bound below 1 means only the reserved slot exists, so no setting can match.
        If arParam.GetUpperBound(0) < 1 Then Return strDefault
        With arParam
            For i As Integer = 1 To .GetUpperBound(0)
                If UCase$(arParam(i).ParamName) Like UCase$(strParamName) Then
                    ' An element read with no text keeps a Nothing value and is returned as an
                    ' empty string, not as the default.
                    If IsNothing(arParam(i).ParamValue) Then
                        Return ""
                    Else
                        Return Trim$(arParam(i).ParamValue)
                    End If
                End If
            Next
        End With
        Return strDefault
    End Function

    Public Sub WriteFileXML_INI()
        On Error GoTo ERFX
        ' First write before any read: set the path and load an existing file first, so its
        ' settings are not lost when the file is overwritten below.
        If Len(FileXML) = 0 Then
            FileXML = AppDir() & Application.ProductName & "_INI.xml"
            If Dir$(FileXML) <> "" Then ReadFileXML_INI()
        End If
        ' A file that is absent at this point is created holding only the MSServerName seed with
        ' the value (local); arParam is not written in that case.
        Dim NewFile As Boolean = False
        If Dir$(FileXML) = "" Then NewFile = True
        Dim docWriter As XmlTextWriter
        Dim i As Integer
        ' Opening the writer truncates any existing file, so the document is rebuilt entirely from
        ' arParam on every write.
        docWriter = New XmlTextWriter(FileXML, Nothing)
        docWriter.Formatting = Formatting.Indented
        docWriter.WriteStartDocument()
        docWriter.WriteComment(Application.ProductName & ", " & Application.CompanyName)
        docWriter.WriteStartElement("Settings")
        ' Sorting reorders arParam itself, so an index taken before a write no longer points at
        ' the same name.
        Array.Sort(arParam, New XMLCompare())
        If NewFile = True Then
            docWriter.WriteElementString("MSServerName", "(local)")
        Else
            With arParam
                For i = 1 To .GetUpperBound(0)
                    If Not IsNothing(arParam(i)) Then
                        ' Cleared slots have a Nothing name, whose length is 0, so deleted entries
                        ' are dropped here.
                        If Len(arParam(i).ParamName) > 0 Then
                            docWriter.WriteElementString(Trim$(arParam(i).ParamName), Trim$(arParam(i).ParamValue))
                        End If
                    End If
                Next
            End With
        End If
' Any error above jumps here, so the Settings element is still closed and the file released even
' when writing stopped partway. A writer that could not be created has nothing to close.
ERFX:
        If docWriter Is Nothing Then Exit Sub
        docWriter.WriteEndElement()
        docWriter.Flush()
        docWriter.Close()
    End Sub

    Private Sub ReadFileXML_INI()
        If Len(FileXML) = 0 Then
            FileXML = AppDir() & Application.ProductName & "_INI.xml"
        End If

        ' Makes sure slot 0 exists before a seeding write sorts the list and before elements are
        ' appended from index 1.
        If IsNothing(arParam) Then ReDim Preserve arParam(0)

        ' First recovery step: copy the fixed backup kept by CheckBackupFileXML_INI.
        If Not IO.File.Exists(FileXML) Then
            'RestoreFileXML_INI
            If IO.File.Exists(AppDir() & Application.ProductName & "_INI_Backup.xml") Then
                IO.File.Copy(AppDir() & Application.ProductName & "_INI_Backup.xml", FileXML)
                Application.DoEvents()
            End If
        End If

        Dim nNum As Integer
        If Not IO.File.Exists(FileXML) Then
            'RestoreFileXML_INI
            Dim sPattern As String = Application.ProductName & "_INI_????????????.xml"
            ' Twelve question marks match the yyyyMMddHHmm stamp that BackupINI appends; sorting
            ' by name puts the newest stamp last, so the loop below walks from newest to oldest.
            Dim arr() As String = IO.Directory.GetFiles(AppDir(), sPattern)
            Array.Sort(arr)
            For i As Integer = arr.Length - 1 To 0 Step -1
                ' The last 16 characters are the twelve-character stamp plus '.xml'; taking the
                ' left 12 isolates the stamp, and only all-digit stamps are offered.
                sPattern = Left$(Right$(GetFileName(arr(i)), 16), 12)
                If IsNumeric(sPattern) Then
                    If MsgBox("File TelraVex_INI.xml not found!" & vbCrLf & "Restore from " &
                              GetFileName(arr(i)) & "?", vbQuestion + vbYesNo, "Restore INI-file") = vbYes Then
                        IO.File.Copy(arr(i), FileXML, True)
                        Application.DoEvents()
                        Exit For
                    Else
                        ' Declining writes the seed file but does not leave the loop, so older
                        ' copies are still offered; accepting one later overwrites the seed
                        ' through the True overwrite flag.
                        WriteFileXML_INI()
                    End If
                End If
            Next
            Application.DoEvents()
        End If
        ' When no copy was restored, create the seed file so the reader below has something to
        ' open.
        If Not IO.File.Exists(FileXML) Then WriteFileXML_INI()

        Dim readerXML As XmlTextReader = New XmlTextReader(FileXML)
        ' Rebuilds the list from the file, appending elements from index 1 in document order.
        nNum = 0
        While (readerXML.Read())
            Select Case readerXML.NodeType
                Case XmlNodeType.Element
                    ' Any element other than Settings, at any depth, becomes an entry; here the
                    ' element name is the Like pattern.
                    If Not UCase$("Settings") Like UCase$(readerXML.Name) Then
                        nNum = nNum + 1
                        ReDim Preserve arParam(nNum)
                        arParam(nNum).ParamName = Trim$(readerXML.Name)
                    End If
                Case XmlNodeType.Text
                    ' Text goes to the entry of the element opened last, so a value belongs to the
                    ' element just before it.
                    arParam(nNum).ParamValue = Trim$(readerXML.Value)
                Case XmlNodeType.Comment
                    ' The comment written before Settings arrives while nNum is 0, so this ReDim
                    ' cuts the array back to slot 0 and discards earlier in-memory entries before
                    ' the elements are read.
                    ReDim Preserve arParam(nNum)
                    arParam(0).ParamValue = Trim$(readerXML.Value)
                Case XmlNodeType.Document
                    ReDim Preserve arParam(nNum)
                    arParam(0).ParamName = Trim$(readerXML.Value)
            End Select
        End While
        readerXML.Close()
    End Sub

    Function AppDir() As String
        Dim sAppName As String = Application.ExecutablePath()
        ' The result keeps the trailing separator, so file names can be appended directly.
        Return Microsoft.VisualBasic.Left$(sAppName, InStrRev(sAppName, IO.Path.DirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' Processes pending window messages once, letting the form repaint during long loops.
    ''' </summary>
    Public Sub DoWait()
        Application.DoEvents()
    End Sub

    Public Function UpdateParamINI(ByVal strParamName As String, Optional ByVal NewValue As String = "") As Boolean
        If IsNothing(arParam) Then
            ReadFileXML_INI()
        End If
        ' Only an existing name is updated; an unknown name is not added, unlike SetParamINI, and
        ' the result is True either way. Omitting NewValue stores an empty string.
        For i As Integer = 1 To arParam.GetUpperBound(0)
            If UCase$(arParam(i).ParamName) Like UCase$(strParamName) Then
                SetParamINI(strParamName, NewValue)
                Exit For
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns -1 for a missing file, so callers can tell it apart from an empty file of length 0.
    ''' </summary>
    Function GetFileSize(FileName As String) As Long
        Dim FI As System.IO.FileInfo
        If System.IO.File.Exists(FileName) Then
            FI = New System.IO.FileInfo(FileName)
            Return FI.Length
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns the name with its extension and without its directory, or an empty string when the
    ''' file does not exist.
    ''' </summary>
    Function GetFileName(FileName As String) As String
        If System.IO.File.Exists(FileName) Then
            Return New System.IO.FileInfo(FileName).Name.Trim
        Else
            Return ""
        End If
    End Function

    Function GetFileExt(FileName As String) As String
        Dim FI As System.IO.FileInfo
        If System.IO.File.Exists(FileName) Then
            FI = New System.IO.FileInfo(FileName)
            Return FI.Extension.Trim
        Else
            Return ""
        End If
    End Function

    Function GetFileLastWriteDate(FileName As String) As Date
        Dim FI As System.IO.FileInfo
        If System.IO.File.Exists(FileName) Then
            FI = New System.IO.FileInfo(FileName)
            Return FI.LastWriteTime
        Else
            ' A missing file is logged and a fixed early date is returned, which compares older
            ' than any real write time.
            PCH("Error GetFileLastWriteDate for file: " & FileName, True, False, "")
            Return #1900-01-01#
        End If
    End Function

    Function GetFileDirectoryName(FileName As String) As String
        Dim FI As System.IO.FileInfo
        If System.IO.File.Exists(FileName) Then
            FI = New System.IO.FileInfo(FileName)
            Return FI.DirectoryName.Trim
        Else
            Return ""
        End If
    End Function

    Function GetFileVersion(FileName As String) As Version
        Dim arrVer As String()
        Dim ver As New Version
        If System.IO.File.Exists(FileName) Then
            Try
                ' Each dotted part of the file version becomes one component, and missing parts
                ' are filled with 0: '2.5.1' gives 2.5.1.0. More than four parts leaves the
                ' default 0.0 version.
                arrVer = Split(FileVersionInfo.GetVersionInfo(FileName).FileVersion, ".")
                Select Case arrVer.Length
                    Case 1
                        ver = New Version(CInt(arrVer(0)), 0, 0, 0)
                    Case 2
                        ver = New Version(CInt(arrVer(0)), CInt(arrVer(1)), 0, 0)
                    Case 3
                        ver = New Version(CInt(arrVer(0)), CInt(arrVer(1)), CInt(arrVer(2)), 0)
                    Case 4
                        ver = New Version(CInt(arrVer(0)), CInt(arrVer(1)), CInt(arrVer(2)), CInt(arrVer(3)))
                End Select
            Catch ex As Exception
                ' A part that CInt cannot convert lands here, and the assembly version is tried
                ' instead; if that also fails, 0.0 is returned.
                Try
                    ver = System.Reflection.Assembly.LoadFrom(FileName).GetName.Version
                Catch e As Exception
                End Try
            End Try
        End If
        Return ver
    End Function

    Function GetFileVersionFromString(FileVesionString As String) As Version
        Dim ver As New Version
        If IsNumeric(FileVesionString) Then
            Try
                ' The digits are split into four fields of equal width, a quarter of the length
                ' each: '001002003004' has length 12 and gives 1.2.3.4. Other lengths and
                ' non-numeric input return 0.0.
                Select Case FileVesionString.Length
                    Case 12
                        ver = New Version(CInt(Left(FileVesionString, 3)), CInt(Mid(FileVesionString, 4, 3)), CInt(Mid(FileVesionString, 7, 3)), CInt(Right(FileVesionString, 3)))
                    Case 16
                        ver = New Version(CInt(Left(FileVesionString, 4)), CInt(Mid(FileVesionString, 5, 4)), CInt(Mid(FileVesionString, 9, 4)), CInt(Right(FileVesionString, 4)))
                    Case 20
                        ver = New Version(CInt(Left(FileVesionString, 5)), CInt(Mid(FileVesionString, 6, 5)), CInt(Mid(FileVesionString, 11, 5)), CInt(Right(FileVesionString, 5)))
                    Case 24
                        ver = New Version(CInt(Left(FileVesionString, 6)), CInt(Mid(FileVesionString, 7, 6)), CInt(Mid(FileVesionString, 13, 6)), CInt(Right(FileVesionString, 6)))
                    Case 28
                        ver = New Version(CInt(Left(FileVesionString, 7)), CInt(Mid(FileVesionString, 8, 7)), CInt(Mid(FileVesionString, 15, 7)), CInt(Right(FileVesionString, 7)))
                End Select
            Catch ex As Exception
                MsgBoxEx("Error convert version from: " & FileVesionString, MsgBoxStyle.Critical, "", 10, False)
            End Try
        End If
        Return ver
    End Function

    Function CompareVersion(FileVersion1 As Version, FileVersion2 As Version) As Integer
        'Return 0 - Version are equals, 1 - FileVersion1 > FileVersion2, 2 - FileVersion1 < FileVersion2
        ' Components are compared most significant first. The result is 0, 1 or 2, not a signed
        ' value.
        If FileVersion1.Major <> FileVersion2.Major Then
            Return CInt(IIf(FileVersion1.Major > FileVersion2.Major, 1, 2))
        End If
        If FileVersion1.Minor <> FileVersion2.Minor Then
            Return CInt(IIf(FileVersion1.Minor > FileVersion2.Minor, 1, 2))
        End If
        If FileVersion1.Build <> FileVersion2.Build Then
            Return CInt(IIf(FileVersion1.Build > FileVersion2.Build, 1, 2))
        End If
        If FileVersion1.Revision <> FileVersion2.Revision Then
            Return CInt(IIf(FileVersion1.Revision > FileVersion2.Revision, 1, 2))
        End If
        Return 0
    End Function

    Function GetFileVersionToLong(FileName As String) As Long
        Dim ver As Long = 0
        Dim arrVer As String()
        Dim asm As System.Reflection.Assembly = Nothing
        If System.IO.File.Exists(FileName) Then
            Try
                arrVer = Split(FileVersionInfo.GetVersionInfo(FileName).FileVersion, ".")
                Select Case arrVer.Length
                    Case 1
                        ver = CLng(arrVer(0)) * 1000000000
                    Case 2
                        ver = CLng(arrVer(0)) * 1000000000 + CLng(arrVer(1)) * 1000000
                    Case 3
                        ver = CLng(arrVer(0)) * 1000000000 + CLng(arrVer(1)) * 1000000 + CLng(arrVer(2)) * 1000
                    Case 4
                        ver = CLng(arrVer(0)) * 1000000000 + CLng(arrVer(1)) * 1000000 + CLng(arrVer(2)) * 1000 + CLng(arrVer(3))
                End Select
            Catch ex As Exception
                Try
                    asm = System.Reflection.Assembly.LoadFrom(FileName)
                    ver = asm.GetName.Version.Major * 1000000000L + asm.GetName.Version.Minor * 1000000L + asm.GetName.Version.Build * 1000L + asm.GetName.Version.Revision
                Catch e As Exception
                End Try
            End Try
        End If
        Return ver
    End Function

    Public Sub BackupINI()
        Dim i, intLen, j As Integer
        Dim arINI() As String
        Dim arrINI(-1) As String
        Try
            If Len(FileXML) = 0 Then FileXML = AppDir() & Application.ProductName & "_INI.xml"
            If System.IO.File.Exists(FileXML) Then
                ' Snapshot of the current file named with a twelve-digit yyyyMMddHHmm stamp; a
                ' second backup within the same minute overwrites the first.
                System.IO.File.Copy(FileXML, Replace(FileXML, "_INI.xml", "_INI_" & Format(Now, "yyyyMMddHHmm") & ".xml", , , CompareMethod.Text), True)
            End If
            Try
                ' 23 is '_INI_' (5) plus fourteen stamp characters plus '.xml' (4); only paths of
                ' exactly this total length are kept below.
                intLen = AppDir.Length + Application.ProductName.Length + 23 '"_INI_??????????????.xml").Length
                arINI = System.IO.Directory.GetFiles(AppDir(), Application.ProductName & "_INI_??????????????.xml")
                ' Pruning starts only when more than 20 files match the pattern, counted before
                ' the length filter.
                If arINI.Length > 20 Then
                    Array.Sort(arINI)
                    j = -1
                    ' Walking the name-sorted list backwards collects the newest names first.
                    For i = arINI.Length - 1 To 0 Step -1
                        If arINI(i).Length = intLen Then
                            j = j + 1
                            ReDim Preserve arrINI(j)
                            arrINI(j) = arINI(i)
                        End If
                    Next
                    If Not System.IO.Directory.Exists(AppDir() & "Backup") Then
                        System.IO.Directory.CreateDirectory(AppDir() & "Backup")
                        Application.DoEvents()
                    End If
                    j = 0
                    Dim sFN As String
                    ' The ten newest kept names stay in place; each older one is moved into the
                    ' Backup subfolder, and a name already present there is left where it is.
                    For i = 10 To arrINI.Length - 1
                        sFN = Replace(arrINI(i), AppDir(), AppDir() & "Backup\")
                        If Not System.IO.File.Exists(sFN) Then
                            System.IO.File.Move(arrINI(i), sFN)
                        End If
                        j = j + 1
                    Next
                End If
            Catch ex As Exception
                MsgBox("Error backup INI-File!" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            End Try
        Catch ex As Exception
            PCH("ERROR BackupINI " & ex.Message, True, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps one fixed backup that is at most about 30 days old; ReadFileXML_INI restores from it
    ''' first. FileXML must already be set by an earlier read or write, otherwise the copy fails and
    ''' the error box is shown.
    ''' </summary>
    Public Sub CheckBackupFileXML_INI()
        Try
            Dim FileXmlBackup As String = AppDir() & Application.ProductName & "_INI_Backup.xml"
            If Not IO.File.Exists(FileXmlBackup) Then
                IO.File.Copy(FileXML, FileXmlBackup)
            Else
                If GetFileLastWriteDate(FileXmlBackup) < DateAdd(DateInterval.Day, -30, Now) Then
                    IO.File.Delete(FileXmlBackup)
                    Application.DoEvents()
                    IO.File.Copy(FileXML, FileXmlBackup)
                End If
            End If
        Catch ex As Exception
            MsgBox("Error CheckBackup INI-File!" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Function GetFileNameOnly(FileName As String) As String
        Dim FI As System.IO.FileInfo
        If System.IO.File.Exists(FileName) Then
            FI = New System.IO.FileInfo(FileName)
            Dim intLen As Integer = FI.Extension.Length
            Dim sFN As String = FI.Name.Trim
            ' Cuts the extension's length off the name: 'report.v2.xml' gives 'report.v2'.
            Return Left(sFN, sFN.Length - intLen)
        Else
            Return ""
        End If
    End Function

    Function CheckFramework() As String
        Try
            ' Reads the Release value from the 32-bit registry view of the local machine hive.
            Using NetVer As Object = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine,
                                                                           Microsoft.Win32.RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
                If NetVer IsNot Nothing AndAlso NetVer.GetValue("Release") IsNot Nothing Then
                    Dim Relese As Integer = CInt(NetVer.GetValue("Release"))
                    ' Thresholds are tested from the highest down, so the first one the value
                    ' reaches gives the label. A value below the lowest threshold falls through
                    ' and returns Nothing, as any error does.
                    If Relese >= 528040 Then
                        Return "4.8 or later"
                    ElseIf Relese >= 461808 Then
                        Return "4.7.2"
                    ElseIf Relese >= 461308 Then
                        Return "4.7.1"
                    ElseIf Relese >= 460798 Then
                        Return "4.7"
                    ElseIf Relese >= 394802 Then
                        Return "4.6.2"
                    ElseIf Relese >= 394254 Then
                        Return "4.6.1"
                    ElseIf Relese >= 393295 Then
                        Return "4.6"
                    ElseIf Relese >= 379893 Then
                        Return "4.5.2"
                    ElseIf Relese >= 378675 Then
                        Return "4.5.1"
                    ElseIf Relese >= 378389 Then
                        Return "4.5"
                    End If
                Else
                    Return ".NET Framework Version 4.5 or later is not detected."
                End If
            End Using
        Catch ex As Exception
            PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reversible cipher for INI values: each character XOR the key's character, written as four hex
    ''' digits, so the result is safe in the XML file. DeCrypt of text that is not such hex gives "".
    ''' </summary>
    Public Function Crypt(ByVal strText As String, ByVal strKey As String) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To Len(strText) - 1
            ' Each character code XOR the key code fits in 16 bits, so Hex gives at most four
            ' digits and PadLeft fills the rest: 'A' (&H41) with key 'B' (&H42) becomes '0003'.
            sb.Append(Hex(AscW(strText(i)) Xor KeyCode(strKey, i)).PadLeft(4, "0"c))
        Next
        Return sb.ToString
    End Function

    Public Function DeCrypt(ByVal strText As String, ByVal strKey As String) As String
        Dim sb As New System.Text.StringBuilder
        ' Each source character took exactly four hex digits, so text of any other length cannot
        ' be decoded.
        If Len(strText) Mod 4 <> 0 Then Return ""
        For i As Integer = 0 To Len(strText) \ 4 - 1
            Dim code As Integer
            If Not Integer.TryParse(strText.Substring(i * 4, 4), Globalization.NumberStyles.HexNumber, Nothing, code) Then Return ""
            ' Block i uses the same key position i as Crypt, and an XOR with the same code
            ' restores the character.
            sb.Append(ChrW(code Xor KeyCode(strKey, i)))
        Next
        Return sb.ToString
    End Function

    Private Function KeyCode(ByVal strKey As String, ByVal i As Integer) As Integer
        ' The key repeats: with a three-character key, position 4 uses key character 1.
        Return If(Len(strKey) = 0, 0, AscW(strKey(i Mod strKey.Length)) And &HFFFF)
    End Function
End Module
