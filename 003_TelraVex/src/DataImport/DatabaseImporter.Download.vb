' Both routines fetch an order's files over FTP into a local folder OrdersFolder\Files\<order>,
' setting up the shared objFTP connection on each call. Failures are recorded in the class's
' _Error flag, with messages sent to _ErrorText or PCH. DownloadFTP pulls from a remote folder
' named by objMD5's lowercase hex digest of the order number. DownloadHTML fetches only the
' order's HTML form from the remote "orders" folder, moves it into OrdersFolder\OrderForms and
' removes the local order folder if it is left empty.
Imports System.IO
Imports System.Data.SqlClient

Namespace DataImport
Partial Public Class DatabaseImporter

    Sub DownloadFTP(ByVal OrderID As Integer, Optional ByVal BlankOnly As Boolean = False, Optional ByVal Overwrite As Boolean = True)

        Dim LocalFolder, RemoteFolder As String
        ' Str puts a leading space before non-negative numbers, so Trim is needed: 42 gives " 42"
        ' and then "42".
        Dim lStr As String = Str(OrderID).Trim

        objFTP.RemoteHostFTPServer = FTP_Server
        objFTP.RemotePassword = FTP_Password
        objFTP.RemoteUser = FTP_Login
        objFTP.RemotePort = 21

        LocalFolder = OrdersFolder & "\Files\" & lStr

        ' If the folder cannot be created, the method exits before any transfer and adds the error
        ' to _ErrorText instead of calling PCH.
        If Not System.IO.Directory.Exists(LocalFolder) Then
            Try
                System.IO.Directory.CreateDirectory(LocalFolder)
            Catch ex As Exception
                Me._Error = True
                Me._ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine
                Exit Sub
            End Try
        End If

        ' This only logs an FTP error state that is already set; the download still goes ahead.
        If objFTP.ErrorFTP Then
            PCH("Error! FTP_Error!", True, False, "")
        End If

        Dim NewFolder As String = objMD5.DigestStrToHexStr(lStr).ToLower

        ' A slash is added only when FTP_Dir lacks one, so "/pub" and "/pub/" both give
        ' "/pub/<hex>".
        RemoteFolder = FTP_Dir & IIf(Right(FTP_Dir, 1) = "/", "", "/") & NewFolder

        PCH("Start download Order:" & OrderID.ToString, True, False, "")
        Try
            ' With BlankOnly, only the order's HTML form is requested; otherwise the "*" pattern
            ' asks for every file.
            If BlankOnly = True Then
                objFTP.TransfertFile(LocalFolder, RemoteFolder, OrderID.ToString & ".html", False, Overwrite, False)
            Else
                objFTP.TransfertFile(LocalFolder, RemoteFolder, "*", False, Overwrite, False)
            End If
            ' Transfer failures are reported through ErrorFTP rather than by exceptions, so the
            ' flag is checked here as well.
            If objFTP.ErrorFTP Then
                PCH("Error! TransfertFile", True, False, "")
                Me._Error = True
            End If
        Catch ex As System.Exception
            Me._Error = True
            PCH("DownloadFTP Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source, True, False, "")
        End Try

    End Sub

    Sub DownloadHTML(ByVal OrderID As Integer)
        Dim LocalFolder, RemoteFolder As String

        Dim lStr As String = Str(OrderID).Trim

        objFTP.RemoteHostFTPServer = FTP_Server
        objFTP.RemotePassword = FTP_Password
        objFTP.RemoteUser = FTP_Login
        objFTP.RemotePort = 21

        LocalFolder = OrdersFolder & "\Files\" & lStr

        If Not System.IO.Directory.Exists(LocalFolder) Then
            Try
                System.IO.Directory.CreateDirectory(LocalFolder)
            Catch ex As Exception
                Me._Error = True
                Me._ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine
                Exit Sub
            End Try
        End If

        RemoteFolder = FTP_Dir & IIf(Right(FTP_Dir, 1) = "/", "", "/") & "orders"

        PCH("Start download OrderBlank:" & OrderID.ToString, True, False, "")
        objFTP.TransfertFile(LocalFolder, RemoteFolder, OrderID.ToString & ".html", False, True, False)
        ' On an FTP failure, the method exits before touching OrderForms.
        If objFTP.ErrorFTP Then
            Me._Error = True
            Exit Sub
        End If
        Try
            If File.Exists(OrdersFolder & "\Files\" & OrderID & "\" & OrderID & ".html") Then
                ' The two-argument File.Move throws if the target file exists, so any old form is
                ' deleted first.
                If File.Exists(OrdersFolder & "\OrderForms\" & OrderID & ".html") Then
                    File.Delete(OrdersFolder & "\OrderForms\" & OrderID & ".html")
                End If
                File.Move(OrdersFolder & "\Files\" & OrderID & "\" & OrderID & ".html", OrdersFolder & "\OrderForms\" & OrderID & ".html")
            End If
            ' The folder is deleted only when it has no files and no subfolders, because a
            ' non-recursive Directory.Delete would throw otherwise.
            If Directory.GetFiles(OrdersFolder & "\Files\" & OrderID, "*.*").Length = 0 AndAlso Directory.GetDirectories(OrdersFolder & "\Files\" & OrderID, "*.*").Length = 0 Then Directory.Delete(OrdersFolder & "\Files\" & OrderID)
        Catch ex As Exception
            Me._Error = True
            PCH(ex.Message, True, False, "")
        End Try

    End Sub

End Class
End Namespace
