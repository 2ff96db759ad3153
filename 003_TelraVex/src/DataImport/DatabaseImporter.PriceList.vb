' Pushes one price list, the one whose id is kept in ModuleMain.RandomPriceListID, from the local
' SQL Server database to a MySQL web database. SynchroPriceList first checks a cached
' table-availability flag, which CheckTablePriceList fills on first use. It then resolves the
' price list id and decides whether the local modification date has changed since the last
' recorded web sync. When a sync is needed, it loads header and item rows from both sides into one
' DataSetWeb keyed by NN, writes new or changed items to the web, deletes web items missing
' locally, and rewrites the header. Only a run with no per-row errors records the new sync date
' and id as web parameters.
Imports C1.C1Zip
Imports System.Data.SqlClient
Imports BRIVABEX.MailTools
Imports BRIVABEX.FtpWebProxy

Namespace DataImport
Partial Public Class DatabaseImporter


#Region "PriceList"
    ''' <summary>
    ''' The optional flag forces a full push even when the stored web date matches the local
    ''' ModifDate. Errors are reported through PCH and appended to _ErrorText rather than thrown,
    ''' and every early Exit Sub leaves without touching the web tables.
    ''' </summary>
    Public Sub SynchroPriceList(Optional bSynchroPriceListRandom As Boolean = False)

        '*****************************************************************************************************
        '** обновление данных в фирме таблицы PriceList 
        '*****************************************************************************************************

        Dim sqlcomm As New MySql.Data.MySqlClient.MySqlCommand
        Dim conWEB As New MySql.Data.MySqlClient.MySqlConnection
        Dim SQLDa As MySql.Data.MySqlClient.MySqlDataAdapter
        Dim SQLDaL As SqlClient.SqlDataAdapter

        Dim UpdateCount As Integer
        Dim sel As Object
        Dim command As New System.Data.SqlClient.SqlCommand

        Dim ds As DataSetWeb
        Dim r As DataRow
        Dim idSelect As Integer
        Dim brecUpdate As Boolean
        Dim sSQL As String = ""


        Dim command2 As New SqlClient.SqlCommand
        Dim icountWEB As Integer
        Dim icountMCM As Integer
        Dim i, iCheckCount, iResult As Integer
        ' Set by any failed item write or delete. It stops the sync date from being recorded and
        ' makes the web header get a fallback date instead of the local one.
        Dim bLastDateError As Boolean
        ' One-element array reused as the PrimaryKey for both item tables, so Rows.Find can look
        ' items up by NN, which is column 0 of both item queries.
        Dim column(0) As DataColumn

        bLastDateError = False

        ' The table check runs only while the flag is NotCheck. Its Enable or Disable result stays
        ' in ModuleMain.SynchPriceList, so later calls skip the web service round trip and go
        ' straight to this gate.
        If ModuleMain.SynchPriceList = TypeCheck.NotCheck Then CheckTablePriceList()
        If ModuleMain.SynchPriceList <> TypeCheck.Enable Then
            ModuleMain.PCH("PriceList Table in WEB - not found!", True, False, "")
            Exit Sub
        End If


        ' Only an instance with IsCenter set pushes the price list to the web.
        If ModuleMain.IsCenter = False Then
            ModuleMain.PCH("Center is false. PriceList -skip!", True, False, "")
            Exit Sub
        End If


        Try
            ModuleMain.PCH("Check PriceList Random FULL", True, False, "")
            ' A failure here is only appended to _ErrorText, and the sync goes on.
            GetSQLServerTime(Now)
        Catch ex As Exception
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error! LastCheckPriceListRandom" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
        End Try

        ' iResult stays 0 while no reason to sync has been found. Any nonzero value, here always
        ' -1, forces the full push below.
        iResult = 0
        If ModuleMain.RandomPriceListID = 0 Then
            ' The id is cached in ModuleMain across calls. When it is 0 it is read from the stored
            ' SQL parameter, and a non-numeric value counts as 0.
            sel = GetParamSQL("RandomPriceListID", 0, False, "")
            If Not IsNumeric(sel) Then ModuleMain.RandomPriceListID = 0 Else ModuleMain.RandomPriceListID = CLng(sel)
            If ModuleMain.RandomPriceListID = 0 Then
                ' Having to look the id up by name forces a sync, which also bypasses the date
                ' comparison below.
                iResult = -1

                ' Falls back to the local price list whose PriceName equals the fixed literal. If
                ' none exists, the flag is set to Disable, so every later call also exits at the
                ' table gate.
                SQLCommand1.CommandText = "SELECT TOP 1 PriceListID FROM PriceList Where PriceList.PriceName = N'מזדמן'"
                sel = SQLCommand1.ExecuteScalar
                If Not IsNumeric(sel) Then
                    ModuleMain.SynchPriceList = TypeCheck.Disable
                    ModuleMain.PCH("Random PriceList not found!", True, False, "")
                    Exit Sub
                End If
                ModuleMain.RandomPriceListID = CLng(sel)
                ' Storing the found id lets later runs read it from the parameter instead of
                ' searching by name again.
                SetParamSQL("RandomPriceListID", ModuleMain.RandomPriceListID, "   ")
            End If

            ModuleMain.PCH("RandomPriceListID: " & ModuleMain.RandomPriceListID, True, False, "")
        End If

        If iResult = 0 Then
            SQLCommand1.CommandText = "SELECT ModifDate FROM PriceList Where PriceListID = " & ModuleMain.RandomPriceListID
            Dim lastdate As DateTime = SQLCommand1.ExecuteScalar
            Dim sDate1 As String = GetParamWEB("LastRandomPriceList", "2000-01-01 00:00:00", False, "Date Web Last table RandomPriceList")
            ' IIf returns Object, and True converted to Integer is -1. So iResult becomes -1 when
            ' the formatted local ModifDate differs from the stored web string. Both sides use
            ' whole seconds, so a change of less than one second is not seen.
            iResult = IIf(Format(lastdate, "yyyy-MM-dd HH:mm:ss") <> sDate1, True, iResult)
        End If
        If iResult = 0 Then
            ' The caller's force flag matters only when the date check found nothing to do.
            If bSynchroPriceListRandom Then iResult = -1
        End If
        If iResult = 0 Then
            ModuleMain.PCH("Check PriceList Random - skip!", True, False, "")
            Exit Sub
        End If


        Try
            ModuleMain.PCH("Load Web PriceList!", True, False, "")
            ' conWEB stays open until the end of the method, and each exit path after this point
            ' closes it.
            conWEB.ConnectionString = _remoteConnectionString
            conWEB.Open()

            SQLDa = New MySql.Data.MySqlClient.MySqlDataAdapter()
            SQLDa.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand
            SQLDa.SelectCommand.Connection = conWEB
            SQLDa.SelectCommand.CommandTimeout = 900

            ds = New DataSetWeb
            ds.Clear()

            icountWEB = 0
            SQLDa.SelectCommand.CommandText = "SELECT PriceListID, PriceName, ModifDate, ConID FROM PriceList WHERE PriceListID = " & ModuleMain.RandomPriceListID
            ' W-prefixed tables hold the web copy and L-prefixed tables the local copy, all in the
            ' same dataset, so the two sides can be compared in memory.
            icountWEB = SQLDa.Fill(ds, "WPriceList")
            ModuleMain.PCH("Web PriceList: " & icountWEB, True, False, "")

            SQLDa.SelectCommand.CommandText = "SELECT NN, PriceListID, ProductID, ProductName, ProductPrice, DiscountNo FROM PriceListItem WHERE PriceListID = " & ModuleMain.RandomPriceListID & " ORDER BY NN "
            icountWEB = SQLDa.Fill(ds, "WPriceListItem")
            ModuleMain.PCH("Web PriceListItem: " & icountWEB, True, False, "")

            ' Setting NN as primary key is what lets Rows.Find work in the comparison loops. Find
            ' throws on a table without a primary key.
            column(0) = ds.Tables("WPriceListItem").Columns(0)
            ds.Tables("WPriceListItem").PrimaryKey = column

        Catch ex As MySql.Data.MySqlClient.MySqlException
            conWEB.Close() : conWEB.Dispose()
            _Error = True

            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            ModuleMain.PCH(_ErrorText, True, False, "")
            Exit Sub
        Catch ex As Exception
            conWEB.Close() : conWEB.Dispose()
            _Error = True

            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            ModuleMain.PCH(_ErrorText, True, False, "")
            Exit Sub
        Finally
            If SQLDa IsNot Nothing Then SQLDa.Dispose()
            SQLDa = Nothing
        End Try


        '******************************************************************************************
        '******************************************************************************************
        'Таблицы PriceList из sqlserver
        '******************************************************************************************
        '******************************************************************************************
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            ' _Error is cleared so the check below reflects only this ConnectMSSQL call. On
            ' failure the web connection is closed before leaving.
            _Error = False
            ConnectMSSQL(False)
            If _Error Then conWEB.Close() : conWEB.Dispose() : Exit Sub
        End If


        Try
            ModuleMain.PCH("Load Local PriceList!", True, False, "")
            SQLDaL = New SqlClient.SqlDataAdapter()
            SQLDaL.SelectCommand = New SqlClient.SqlCommand
            ' conCopyM_Exec is a shared connection and this method never closes it.
            SQLDaL.SelectCommand.Connection = conCopyM_Exec
            SQLDaL.SelectCommand.CommandTimeout = 900

            SQLDaL.SelectCommand.CommandText = "SELECT PriceListID, PriceName, ModifDate, ConID FROM PriceList WHERE PriceListID = " & ModuleMain.RandomPriceListID
            icountWEB = SQLDaL.Fill(ds, "LPriceList")
            ModuleMain.PCH("Local PriceList: " & icountWEB, True, False, "")

            SQLDaL.SelectCommand.CommandText = "SELECT NN, PriceListID, ProductID, ProductName, ProductPrice, DiscountNo FROM PriceListItem WHERE PriceListID = " & ModuleMain.RandomPriceListID & " ORDER BY NN "
            icountWEB = SQLDaL.Fill(ds, "LPriceListItem")
            ModuleMain.PCH("Local PriceListItem: " & icountWEB, True, False, "")

            column(0) = ds.Tables("LPriceListItem").Columns(0)
            ds.Tables("LPriceListItem").PrimaryKey = column

        Catch ex As SqlClient.SqlException
            conWEB.Close() : conWEB.Dispose()
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure
            ModuleMain.PCH(_ErrorText, True, False, "")
            Exit Sub
        Catch ex As Exception
            conWEB.Close() : conWEB.Dispose()
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            ModuleMain.PCH(_ErrorText, True, False, "")
            Exit Sub
        Finally
            SQLDaL.Dispose()
            SQLDaL = Nothing
        End Try

        '******************************************************************************************
        '******************************************************************************************
        'готовим  таблицы на обновление
        '******************************************************************************************
        '******************************************************************************************
        Try
            ModuleMain.PCH("Start Synchro PriceList", True, False, "")


            UpdateCount = 0

            ' Upper bound of the loop. An empty local item table gives -1, and the loop body never
            ' runs.
            icountMCM = ds.Tables("LPriceListItem").Rows.Count - 1
            sqlcomm.CommandTimeout = 900
            ' One MySQL command is reused for every item write, every delete and the header write.
            ' That is why its Parameters are cleared before each parameterised statement.
            sqlcomm.Connection = conWEB
            '******************************************************************************************
            '* перезаливаем WEB из sqlserver
            '******************************************************************************************
            iCheckCount = 0
            ' Example: the local side has NN 10, 11 and 12, and the web side has 11 with a
            ' different price plus 13. This pass writes 10 and 12 as missing and 11 as changed, so
            ' UpdateCount ends at 3. The delete pass then removes only 13.
            For i = 0 To icountMCM
                brecUpdate = False
                idSelect = ds.Tables("LPriceListItem").Rows(i)("NN")
                r = ds.Tables("WPriceListItem").Rows.Find(idSelect)
                If r Is Nothing Then
                    brecUpdate = True
                Else
                    ' A difference in any of these four columns triggers a write. PriceListID is
                    ' not compared because both sides were loaded for the same id.
                    If ds.Tables("LPriceListItem").Rows(i)("ProductID") <> r("ProductID") OrElse
                       ds.Tables("LPriceListItem").Rows(i)("ProductName") <> r("ProductName") OrElse
                       ds.Tables("LPriceListItem").Rows(i)("ProductPrice") <> r("ProductPrice") OrElse
                       ds.Tables("LPriceListItem").Rows(i)("DiscountNo") <> r("DiscountNo") Then
                        brecUpdate = True
                    End If
                End If

                iCheckCount += 1
                If brecUpdate = True Then
                    Try
                        ' MySQL REPLACE INTO deletes a row that collides on a primary or unique
                        ' key before inserting, so one statement covers both missing and changed
                        ' items. Only ProductName goes through a parameter. The other values are
                        ' concatenated into the text, and DiscountNo is written as 1 or 0.
                        sSQL = "REPLACE INTO PriceListItem (NN, PriceListID, ProductID, ProductName, ProductPrice, DiscountNo) " &
                                "VALUES (" & idSelect & ", " & ds.Tables("LPriceListItem").Rows(i)("PriceListID") & ", " & ds.Tables("LPriceListItem").Rows(i)("ProductID") &
                               ", @ProductName, " & ds.Tables("LPriceListItem").Rows(i)("ProductPrice") &
                                  ", " & IIf(ds.Tables("LPriceListItem").Rows(i)("DiscountNo"), 1, 0) & ") "
                        sqlcomm.CommandText = sSQL
                        sqlcomm.Parameters.Clear()
                        sqlcomm.Parameters.AddWithValue("@ProductName", CStr(ds.Tables("LPriceListItem").Rows(i)("ProductName")))
                        sel = sqlcomm.ExecuteScalar()
                        UpdateCount += 1

                    Catch ex As MySql.Data.MySqlClient.MySqlException
                        ' A failed row is logged and the loop goes on. bLastDateError then holds
                        ' back the date update at the end.
                        bLastDateError = True
                        ModuleMain.PCH("Error update PriceListItem. NN: " & idSelect & vbNewLine & ex.Message, True, False, "")
                        _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & sSQL

                    Catch ex As SqlClient.SqlException
                        bLastDateError = True
                        ModuleMain.PCH("Error update PriceListItem. NN: " & idSelect & vbNewLine & ex.Message, True, False, "")
                        _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure & vbNewLine & sSQL
                    Catch ex As Exception
                        bLastDateError = True
                        ModuleMain.PCH("Error update PriceListItem. NN: " & idSelect & vbNewLine & ex.Message, True, False, "")
                        _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & sSQL

                    End Try
                End If
            Next
            ModuleMain.PCH("Check records:" & iCheckCount, True, False, "")
            ModuleMain.PCH("Send PriceListItem:" & UpdateCount, True, False, "")

            '******************************************************************************************
            '******** проверяем записи для полного удаления из Web
            '******************************************************************************************

            iCheckCount = 0
            UpdateCount = 0
            ' WPriceListItem still holds the snapshot loaded before the writes, so rows just
            ' written by REPLACE are not re-read here.
            icountWEB = ds.Tables("WPriceListItem").Rows.Count - 1
            For i = 0 To icountWEB
                brecUpdate = False
                idSelect = ds.Tables("WPriceListItem").Rows(i)("NN")
                ' A web item whose NN has no local counterpart is removed. The DELETE matches on
                ' NN alone.
                r = ds.Tables("LPriceListItem").Rows.Find(idSelect)
                If r Is Nothing Then brecUpdate = True
                iCheckCount += 1
                If brecUpdate = True Then
                    Try
                        sSQL = "DELETE FROM PriceListItem WHERE NN = " & idSelect
                        sqlcomm.CommandText = sSQL
                        sel = sqlcomm.ExecuteScalar()
                        UpdateCount += 1
                    Catch ex As MySql.Data.MySqlClient.MySqlException
                        bLastDateError = True
                        ModuleMain.PCH("Error delete PriceListItem. NN: " & idSelect & vbNewLine & ex.Message, True, False, "")
                        _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & sSQL
                    Catch ex As SqlClient.SqlException
                        bLastDateError = True
                        ModuleMain.PCH("Error delete PriceListItem. NN: " & idSelect & vbNewLine & ex.Message, True, False, "")
                        _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure & vbNewLine & sSQL
                    Catch ex As Exception
                        bLastDateError = True
                        ModuleMain.PCH("Error delete PriceListItem. NN: " & idSelect & vbNewLine & ex.Message, True, False, "")
                        _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText += "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & sSQL
                    End Try
                End If
            Next
            ModuleMain.PCH("Check records: " & iCheckCount, True, False, "")
            ModuleMain.PCH("Delete PriceListItem: " & UpdateCount, True, False, "")

            '******************************************************************************************
            '  PriceList
            '******************************************************************************************
            sSQL = "REPLACE INTO PriceList (PriceListID, PriceName, ModifDate, ConID) " &
                    "VALUES (" & ModuleMain.RandomPriceListID & ", @PriceName" &
                    ", N'" & IIf(bLastDateError, "2000-01-01 00:00:00", Format(ds.Tables("LPriceList").Rows(0)("ModifDate"), "yyyy-MM-dd HH:mm:ss")) & "', " & ds.Tables("LPriceList").Rows(0)("ConID") & ") "
            ' The header statement just built stamps ModifDate with the local value, or with a
            ' fixed fallback date after any row error, so the web header carries the local date
            ' only after a clean run. Rows(0) needs one LPriceList row; with none, the exception
            ' lands in the outer Catch.
            sqlcomm.CommandText = sSQL
            sqlcomm.Parameters.Clear()
            sqlcomm.Parameters.AddWithValue("@PriceName", CStr(ds.Tables("LPriceList").Rows(0)("PriceName")))
            sel = sqlcomm.ExecuteScalar()


            '******************************************************************************************
            If bLastDateError = False Then
                ' The sync date is stored only after a clean run. After an error the previous
                ' value stays, so if the local date has changed since that value, the next call's
                ' comparison still differs and the push is repeated.
                SetParamWEB("LastRandomPriceList", Format(ds.Tables("LPriceList").Rows(0)("ModifDate"), "yyyy-MM-dd HH:mm:ss"), "")
                SetParamWEB("RandomPriceListID", ModuleMain.RandomPriceListID, 0)
                ModuleMain.PCH("Check PriceList FULL - Ok!", True, False, "")
            End If

            '******************************************************************************************
            '** MySQL error
        Catch ex As MySql.Data.MySqlClient.MySqlException
            ' Errors outside the per-row handlers, such as a failed header write, are logged
            ' without Exit Sub, so the cleanup below still runs.
            ModuleMain.PCH("Error PriceList. " & vbNewLine & ex.Message, True, False, "")
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & sSQL
        Catch ex As SqlClient.SqlException
            ModuleMain.PCH("Error PriceList " & vbNewLine & ex.Message, True, False, "")
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error! Error N " & ex.Number & vbNewLine & ex.Message & vbNewLine & ex.Procedure & vbNewLine & sSQL
        Catch ex As Exception
            ModuleMain.PCH("Error PriceList " & vbNewLine & ex.Message, True, False, "")
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "MySQL Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source & vbNewLine & sSQL
        End Try


        ' Reached both after a full sync and after an error caught in the sync block.
        ds.Clear()
        ds.Dispose()

        conWEB.Close()
        conWEB.Dispose()

        ModuleMain.PCH("Check PriceList FULL finish!", True, False, "")
        ' Lets the application's message loop process pending events after the long sync.
        Application.DoEvents()
    End Sub
#End Region

#Region "Table check"
    'Проверка наличия таблицы PriceList в WEB 
    Private Sub CheckTablePriceList()
        ' conMySQL is opened through ConnectMySQL only when needed. _Error is cleared first so the
        ' check reflects only this attempt.
        Try
            If (conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open) Then
                _Error = False : ConnectMySQL(False)
                If _Error Then Exit Sub
            End If

            ' Posts showTables to the web service through GetPostCM with a quoted TableName
            ' parameter. Return code 200 sets the cached flag to Enable, and any other code sets
            ' it to Disable.
            If ModuleMain.SynchPriceList <> TypeCheck.Enable Then
                ReDim ModuleMain.WParams(1)
                ModuleMain.WParams(0).ParamName = "TableName" : ModuleMain.WParams(0).ParamValue = Chr(34) & "TblBlanks" & Chr(34)
                wr = ModuleMain.GetPostCM("System", "showTables", ModuleMain.WParams, "telravex", False)
                wr.JsonStr = ModuleMain.ReplQuotes(wr.JsonStr)
                If wr.ReturnCode = 200 Then
                    ModuleMain.SynchPriceList = TypeCheck.Enable
                Else
                    _Error = True
                    ModuleMain.PCH("Error! WebService MySQL showTables is error!", True, False, "")
                    ModuleMain.SynchPriceList = TypeCheck.Disable
                End If

                ModuleMain.PCH("Table PriceList " & IIf(ModuleMain.SynchPriceList = TypeCheck.Enable, "is found!", "not found!"), True, False, "")
            End If

        Catch ex As Exception
            ' On exception the flag is left unchanged. If it is still NotCheck, the calling
            ' SynchroPriceList exits at its gate and the next call repeats this check.
            _Error = True
            _ErrorText += Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText += "Error!" & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & ex.Source
            conMySQL.Close()
            Exit Sub
        End Try
    End Sub

#End Region

End Class
End Namespace
