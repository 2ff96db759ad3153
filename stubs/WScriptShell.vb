' Stand-in for the COM object WScript.Shell, found by CreateObject through its ProgId: Popup and the startup shortcut.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace IWshRuntimeLibrary

    <ProgId("WScript.Shell")>
    Public Class WshShell
        ' Shows the text with an OK button; returns 1 when pressed, -1 when SecondsToWait pass first.
        Public Function Popup(Text As String, Optional SecondsToWait As Object = Nothing, Optional Title As Object = Nothing, Optional Type As Object = Nothing) As Integer
            ' Type is ignored, so only an OK button shows. In WScript.Shell, Type picks the
            ' buttons, and the result tells which one was pressed.
            Dim result As Integer = -1
            Using f As New Form With {.Text = If(TypeOf Title Is String, Title, "Windows Script Host"), .Width = 420, .Height = 180, .StartPosition = FormStartPosition.CenterScreen, .TopMost = True}
                Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}
                AddHandler ok.Click, Sub()
                                          result = 1
                                          f.Close()
                                      End Sub
                f.Controls.Add(New Label With {.Text = Text, .Dock = DockStyle.Fill})
                f.Controls.Add(ok)
                Dim wait = CInt(If(IsNumeric(SecondsToWait), SecondsToWait, 0))
                Dim t As New Timer With {.Interval = Math.Max(1, wait) * 1000}
                AddHandler t.Tick, Sub()
                                        t.Stop()
                                        f.Close()
                                    End Sub
                If wait > 0 Then t.Start()
                f.ShowDialog()
                t.Dispose()
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Names are parsed as Environment.SpecialFolder members, so WScript names such as
        ''' AllUsersStartup throw here.
        ''' </summary>
        Public Function SpecialFolders(name As String) As String
            Return Environment.GetFolderPath(CType([Enum].Parse(GetType(Environment.SpecialFolder), name, True), Environment.SpecialFolder))
        End Function

        Public Function CreateShortcut(pathLink As String) As WshShortcut
            Return New WshShortcut With {.FullName = pathLink}
        End Function
    End Class

    ' A shortcut saved as plain "Name=Value" lines.
    Public Class WshShortcut
        Public Property FullName As String
        Public Property TargetPath As String
        Public Property WindowStyle As Integer
        Public Property IconLocation As String
        Public Property Description As String
        Public Property WorkingDirectory As String

        ''' <summary>
        ''' WScript.Shell saves a binary .lnk shell link instead.
        ''' </summary>
        Public Sub Save()
            File.WriteAllLines(FullName, {"TargetPath=" & TargetPath, "WindowStyle=" & WindowStyle, "IconLocation=" & IconLocation, "Description=" & Description, "WorkingDirectory=" & WorkingDirectory})
        End Sub
    End Class

End Namespace
