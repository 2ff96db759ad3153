Imports MySql.Data.MySqlClient
Imports BRIVABEX.MailTools
Imports System.Math
Imports System.Xml.XPath
Imports Newtonsoft.Json
Imports C1.C1Zip
Namespace DataImport
Partial Public Class DatabaseImporter

    ''' <summary>
    ''' Copies five lookup tables (Products, Dimension, DrawingSizes, JobTypes, JobTypesForSize)
    ''' between the local SQL Server database, reached through SQLCommand1, and the MySQL database,
    ''' reached through MySQLCommand1. When IsCenter is True the local rows are pushed to MySQL;
    ''' otherwise the MySQL rows are pulled into the local database. Each table is copied only when
    ''' its own date test says the target may be stale. Every copy leaves the target holding exactly
    ''' the source's set of keys. Any failure leaves through Exit Sub before the closing
    ''' WebSynchroProducts stamp is written, so that stamp does not advance and the next run
    ''' compares against the older value.
    ''' </summary>
    Public Sub SynchroProducts()

        ' A Branch value of zero or below makes the method return at once, before any logging,
        ' connection work or stamp writing.
        If Branch <= 0 Then Exit Sub

        ' Logs the start of the run; a matching finish message is logged only when the run gets
        ' through every table without an early exit.
        PCH("Synchro Products", True, False, "")

        ' The MySQL connection is reopened only when it is missing or not Open. _Error is cleared
        ' first so that a flag left True by an earlier failure cannot abort a reconnect that
        ' succeeds. The outcome of ConnectMySQL is then read only through that flag, and a True
        ' value ends the run.
        If conMySQL Is Nothing OrElse conMySQL.State <> ConnectionState.Open Then
            _Error = False
            ConnectMySQL(False)
            If _Error Then Exit Sub
        End If

        ' Same guard for the SQL Server connection held in conCopyM_Exec. The result is again
        ' judged by _Error after ConnectMSSQL returns, and a True value ends the run.
        If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
            _Error = False
            ConnectMSSQL(False)
            If _Error Then Exit Sub
        End If

        Dim dWebTableUpdate, dLocalSynchro, dWebSynchro As Date
        ' This Now value is only a placeholder. The query below replaces it with the database
        ' server's time, and if that query fails the method exits, so every stamp written later
        ' comes from the SQL Server clock rather than from this machine.
        Dim dNow As Date = Now

        Try
            ' GETDATE() returns the SQL Server's local date and time. The Object returned by
            ' ExecuteScalar is converted to Date on assignment.
            SQLCommand1.CommandText = "SELECT GETDATE() "
            dNow = SQLCommand1.ExecuteScalar
        Catch ex As SqlClient.SqlException
            ' Failures on the SQL Server side are only appended to _ErrorText with a timestamp and
            ' are not passed to PCH, so a caller has to read _ErrorText to see them.
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                 & ex.Message & vbCrLf _
                                 & ex.Procedure
            Exit Sub
        Catch ex As Exception
            _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
            _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
            Exit Sub
        End Try

        ' WebSynchroProducts is the local record of the last finished synchronisation. It is
        ' written at the end of either direction in the yyyy-MM-dd HH:mm:ss layout, and the string
        ' default is used when the parameter has no value.
        Dim msDateWebSynchro As String = GetParamSQL("WebSynchroProducts", "2000-01-02", True, "Date Web Update table Products, Dimension, ...")
        ' IsDate only proves that the string is a date in some layout. DateSerial then takes
        ' characters 1-4, 6-7 and 9-10 as year, month and day, which holds only for the yyyy-MM-dd
        ' layout this method writes. Any time of day in the value is dropped, so the result is
        ' midnight of that day.
        If IsDate(msDateWebSynchro) Then
            dWebSynchro = DateSerial(Val(Strings.Left(msDateWebSynchro, 4)), _
                                     Val(Strings.Mid(msDateWebSynchro, 6, 2)), _
                                     Val(Strings.Mid(msDateWebSynchro, 9, 2)))
        Else
            ' An unreadable value falls back to a fixed early date, which makes the later date
            ' tests favour copying every table.
            dWebSynchro = DateSerial(2000, 1, 2)
        End If


        ' Moving the last synchronisation back one day gives every comparison a day of overlap.
        ' Example: a stored value of day D at 08:00 becomes midnight of day D-1. A web table stamp
        ' of day D at 07:00, already copied by that run, still compares as later, so the table is
        ' copied again. A table therefore keeps being copied on each run while its stamp is later
        ' than midnight of the day before the last finished run.
        dWebSynchro = DateAdd(DateInterval.Day, -1, dWebSynchro)
        Dim msDateWebTableUpdate As String
        Dim msDateLocalSynchro As String
        Dim msDateWebUpdate As String
        Dim itTime As Date
        Dim itCount As Integer
        ' trPrdRiga reads the local SQL Server tables in the push direction, and mrPrdRiga reads
        ' the MySQL tables in the pull direction. Each reader is closed and set to Nothing after
        ' its table so the next table block can reuse the variable.
        Dim trPrdRiga As SqlClient.SqlDataReader = Nothing
        Dim mrPrdRiga As MySql.Data.MySqlClient.MySqlDataReader = Nothing

        ' Push direction: the local SQL Server tables are the source and MySQL is the target. For
        ' each table three dates decide whether to copy: dWebSynchro (the last finished run,
        ' shifted back a day), dWebTableUpdate (the stamp kept on the MySQL side for that table)
        ' and dLocalSynchro (a local per-table update date).
        If IsCenter = True Then

            ' UpdateProducts is read from the web parameters. This direction writes it with dNow
            ' after each Products copy, and the pull direction reads it to decide whether to fetch
            ' Products.
            msDateWebTableUpdate = GetParamWEB("UpdateProducts", "2000-01-02", False, "Date Web Update table Products")
            If IsDate(msDateWebTableUpdate) Then
                ' The date part is taken by position as year, month and day. The time, when
                ' present, is added just below, so the result can fall anywhere within that day.
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))

                ' A date-only value has ten characters, so only a longer value can carry a time.
                ' Mid from position 11 returns the separating space and the time, and Trim removes
                ' the space. Example: a value ending in " 14:30:05" adds 14 hours, 30 minutes and
                ' 5 seconds to midnight of its day.
                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim
                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If
                End If

            Else
                ' An unreadable web stamp falls back to a fixed early date. Any ordinary
                ' dLocalSynchro then compares later than it, so the table is copied.
                dWebTableUpdate = DateSerial(2000, 12, 12)
            End If

            ' LUpdateProducts is a local per-table date. Its default is the day after dNow,
            ' formatted as a date only; if that default is returned, dLocalSynchro is later than
            ' dWebSynchro and the Products copy runs.
            msDateLocalSynchro = GetParamSQL("LUpdateProducts", Format(dNow.AddDays(1), "yyyy-MM-dd"), True, "Date Local Update table Products")

            If IsDate(msDateLocalSynchro) Then
                ' Only the date part is kept, as midnight, so any time in the local stamp is
                ' ignored by both tests below.
                dLocalSynchro = DateSerial(Val(Strings.Left(msDateLocalSynchro, 4)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 6, 2)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 9, 2)))
            Else
                dLocalSynchro = DateSerial(2000, 12, 12)
            End If

            ' Row totals on both sides give Products a third trigger: a count mismatch forces a
            ' copy even when every date says the web copy is current.
            Dim itRowWeb As Integer
            Dim itRowLocal As Integer
            Try
                ' Both counts must succeed. A failure on either side ends the run before any table
                ' has been touched and before any stamp is written.
                MySQLCommand1.CommandText = "SELECT COUNT(*) FROM Products"
                itRowWeb = MySQLCommand1.ExecuteScalar

                SQLCommand1.CommandText = "SELECT COUNT(*) FROM Products"
                itRowLocal = SQLCommand1.ExecuteScalar

            Catch ex As MySqlException
                ' A MySQL failure is appended to _ErrorText and the whole accumulated _ErrorText
                ' is also passed to PCH, unlike the SQL Server case below, which only appends.
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                PCH(_ErrorText, True, False, "")
                Exit Sub
            Catch ex As OleDb.OleDbException
                PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                Exit Sub
            Catch ex As SqlClient.SqlException
                _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                     & ex.Message & vbCrLf _
                                     & ex.Procedure
                Exit Sub
            Catch ex As Exception
                PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                Exit Sub
            End Try


            itCount = 0

            ' k carries the key of the last row written to the target. The value 0 doubles as the
            ' mark that no row has been written yet, which selects the first-row form of the gap
            ' delete.
            Dim k As Integer
            Dim strStart As String

            ' Products is copied when the local date is after the last run minus a day, or after
            ' the web stamp, or when the row counts differ. Example: a last run on day 5 gives
            ' dWebSynchro of day 4, and a local date of day 5 makes the first test true. With a
            ' local date of day 3, a web stamp of day 5 at 14:00 and equal counts, all three tests
            ' fail and only the skip message is logged.
            If dWebSynchro < dLocalSynchro OrElse dLocalSynchro > dWebTableUpdate OrElse itRowWeb <> itRowLocal Then

                itCount = 0

                Try
                    ' Ascending key order is required, because the range deletes in the loop
                    ' assume that each key read is larger than the previous one.
                    SQLCommand1.CommandText = "SELECT ProductID, ProductName, ProductPrice, DimensionID, DrawingSizeID, JobTypeID, DiscountNo, ModifDate FROM Products ORDER BY ProductID"
                    trPrdRiga = SQLCommand1.ExecuteReader
                Catch Ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf _
                                         & Ex.Message & vbCrLf _
                                         & Ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try


                k = 0

                ' Merge step: for each source row, target rows whose keys fall in the gap since
                ' the previous source key are deleted, and then the row itself is written. With
                ' the trailing delete after the loop, this leaves the target with exactly the
                ' source's keys without clearing the whole table first.
                Do While trPrdRiga.Read

                    itCount += 1

                    If k = 0 Then
                        ' The first row has no previous key, so every target row below it goes.
                        ' Trace with source keys 3, 7, 9 and target keys 1, 3, 5, 7, 8, 12: key 3
                        ' deletes 1, key 7 deletes the keys between 3 and 7 (5), key 9 deletes 8,
                        ' and the delete after the loop removes 12.
                        strStart = "DELETE FROM Products WHERE ProductID < " & trPrdRiga.GetValue(0) & vbCrLf
                    Else
                        strStart = "DELETE FROM Products WHERE ProductID < " & trPrdRiga.GetValue(0) & " AND ProductID > " & k & vbCrLf
                    End If

                    Try
                        ' The gap delete and the row write are two separate MySQL commands. If the
                        ' write fails, the gap has already been deleted and the run ends there.
                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()

                        ' REPLACE INTO is MySQL's upsert: an existing row with the same primary or
                        ' unique key is removed and the new one inserted, so existing and new keys
                        ' need no separate handling. Backslashes in the name are doubled before
                        ' quotes become \' because MySQL treats backslash as an escape. In the
                        ' reverse order, the backslash just added would be doubled too. Example:
                        ' it's a\b becomes it\'s a\\b. DiscountNo goes through IIf to a literal 1
                        ' or 0.
                        strStart = "REPLACE INTO Products (ProductID, ProductName, ProductPrice, DimensionID, DrawingSizeID, JobTypeID, DiscountNo, ModifDate) " & _
                             "VALUES (" & trPrdRiga.GetValue(0) & ", N'" & Replace(Replace(CType(trPrdRiga.GetValue(1), String), "\", "\\"), "'", "\'") & "', " _
                                        & trPrdRiga.GetValue(2) & ", " _
                                        & trPrdRiga.GetValue(3) & ", " _
                                        & trPrdRiga.GetValue(4) & ", " _
                                        & trPrdRiga.GetValue(5) & ", " _
                                        & IIf(trPrdRiga.GetValue(6), 1, 0) & ", N'" _
                                        & Format(trPrdRiga.GetValue(7), "yyyy-MM-dd HH:mm:ss") & "') "

                        ' k moves to this row's key before the write runs. If the write fails, the
                        ' method exits, so the updated k is never used for a gap delete.
                        k = trPrdRiga.GetValue(0)


                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()

                    Catch ex As MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        ' The reader is closed before leaving so it does not stay open on the SQL
                        ' Server connection that later commands use.
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    End Try

                Loop

                ' Closing here releases the SQL Server connection for the next table's commands.
                ' Setting the variable to Nothing marks it free for reuse.
                trPrdRiga.Close()

                trPrdRiga = Nothing

                Try

                    ' Removes target rows above the last source key. With an empty source, k is
                    ' still 0, so this deletes every row with a positive key; no statement in this
                    ' block touches keys of 0 or below.
                    MySQLCommand1.CommandText = "DELETE FROM Products WHERE ProductID > " & k
                    MySQLCommand1.ExecuteNonQuery()

                    ' Logs the boundary used by the trailing delete, which is 0 when the source
                    ' was empty.
                    PCH("Delete WebProductsID > " & k, True, False, "")

                Catch ex As MySqlException
                    PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As Exception
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                End Try

                ' Stamps the MySQL side with this run's server time. The pull direction compares
                ' its own last run against this stamp to decide whether to fetch Products.
                SetParamWEB("UpdateProducts", Format(dNow, "yyyy-MM-dd HH:mm:ss"), "Date Web Update table Products")

                ' itCount counts source rows read; each counted row had both its gap delete and
                ' its write succeed, or the method would have exited.
                PCH("Synchro Products:" & itCount, True, False, "")
            Else
                ' The skip path logs the local date that was compared, which helps explain why no
                ' copy happened.
                PCH("Synchro Products - dLocalSynchro:" & Format(dLocalSynchro, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If

            ' Dimension follows the Products pattern with its own stamps: UpdateDimension on the
            ' web side and LUpdateDimension locally. dWebTableUpdate and dLocalSynchro are
            ' overwritten here, so no value from the Products test carries over.
            msDateWebTableUpdate = GetParamWEB("UpdateDimension", "2000-01-02", False, "Date Web Update table Dimension")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))

                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim
                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If
                End If

            Else
                dWebTableUpdate = DateSerial(2000, 12, 12)
            End If

            ' The default for LUpdateDimension is again the day after dNow, which forces a copy
            ' whenever that default is what comes back.
            msDateLocalSynchro = GetParamSQL("LUpdateDimension", Format(dNow.AddDays(1), "yyyy-MM-dd"), True, "Date Local Update table Dimension")

            If IsDate(msDateLocalSynchro) Then
                dLocalSynchro = DateSerial(Val(Strings.Left(msDateLocalSynchro, 4)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 6, 2)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 9, 2)))
            Else
                dLocalSynchro = DateSerial(2000, 12, 12)
            End If

            itCount = 0

            ' Unlike Products, Dimension has no row-count test. Or evaluates both comparisons,
            ' which changes nothing here because both are plain date comparisons.
            If dWebSynchro < dLocalSynchro Or dLocalSynchro > dWebTableUpdate Then

                itCount = 0

                Try
                    ' DimensionID order is what the gap deletes below rely on.
                    SQLCommand1.CommandText = "SELECT DimensionID, DimensionName, ModifDate FROM Dimension ORDER BY DimensionID"
                    trPrdRiga = SQLCommand1.ExecuteReader
                Catch Ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf _
                                         & Ex.Message & vbCrLf _
                                         & Ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' k is reset so that the first Dimension row takes the delete-everything-below
                ' form.
                k = 0
                Do While trPrdRiga.Read

                    itCount += 1

                    If k = 0 Then
                        strStart = "DELETE FROM Dimension WHERE DimensionID < " & trPrdRiga.GetValue(0) & vbCrLf
                    Else
                        ' Example: after DimensionID 4 is written, reading key 10 deletes target
                        ' keys 5 through 9, which the source no longer has.
                        strStart = "DELETE FROM Dimension WHERE DimensionID < " & trPrdRiga.GetValue(0) & " AND DimensionID > " & k & vbCrLf
                    End If

                    Try
                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()

                        ' Dimension carries only a name and ModifDate. The name gets the same
                        ' backslash-then-quote escaping as product names, and the date uses the
                        ' yyyy-MM-dd HH:mm:ss layout.
                        strStart = "REPLACE INTO Dimension (DimensionID, DimensionName, ModifDate) " & _
                             "VALUES (" & trPrdRiga.GetValue(0) & ", N'" & Replace(Replace(CType(trPrdRiga.GetValue(1), String), "\", "\\"), "'", "\'") & "', '" _
                             & Format(trPrdRiga.GetValue(2), "yyyy-MM-dd HH:mm:ss") & "') "

                        ' k advances before the write, so the next row's gap starts just above
                        ' this key.
                        k = trPrdRiga.GetValue(0)

                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()


                    Catch ex As MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        ' Closing the reader before leaving keeps the SQL Server connection usable
                        ' by the caller.
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    End Try

                Loop

                ' The reader is released before the trailing delete and before the next table
                ' opens a new one.
                trPrdRiga.Close()

                trPrdRiga = Nothing

                Try

                    ' Trailing delete for Dimension. When no row was read, k is 0 and every
                    ' positive key is cleared from the MySQL table.
                    MySQLCommand1.CommandText = "DELETE FROM Dimension WHERE DimensionID > " & k
                    MySQLCommand1.ExecuteNonQuery()


                Catch ex As MySqlException
                    PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As Exception
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                End Try

                ' Records the Dimension push on the web side, where the pull direction reads it.
                SetParamWEB("UpdateDimension", Format(dNow, "yyyy-MM-dd HH:mm:ss"), "Date Web Update table Dimension")

                PCH("Synchro Dimension:" & itCount, True, False, "")
            Else
                ' Skip path for Dimension, logging the local date used in the test.
                PCH("Synchro Dimension - dLocalSynchro:" & Format(dLocalSynchro, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If

            ' DrawingSizes: the web stamp UpdateDrawingSizes is parsed with its time of day, as
            ' for the first two tables.
            msDateWebTableUpdate = GetParamWEB("UpdateDrawingSizes", "2000-01-02", False, "Date Web Update table DrawingSizes")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))

                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim

                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If

                End If

            Else
                dWebTableUpdate = DateSerial(2000, 12, 12)
            End If

            ' LUpdateDrawingSizes defaults to the day after dNow, like the other local per-table
            ' dates.
            msDateLocalSynchro = GetParamSQL("LUpdateDrawingSizes", Format(dNow.AddDays(1), "yyyy-MM-dd"), True, "Date Local Update table DrawingSizes")

            If IsDate(msDateLocalSynchro) Then
                dLocalSynchro = DateSerial(Val(Strings.Left(msDateLocalSynchro, 4)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 6, 2)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 9, 2)))
            Else
                dLocalSynchro = DateSerial(2000, 12, 12)
            End If

            itCount = 0

            ' Same two date tests as Dimension, written with OrElse; with these side-effect-free
            ' comparisons the outcome equals the Or form.
            If dWebSynchro < dLocalSynchro OrElse dLocalSynchro > dWebTableUpdate Then

                itCount = 0

                Try
                    ' Keys are read in DrawingSizeID order for the merge.
                    SQLCommand1.CommandText = "SELECT DrawingSizeID, DrawingSizeName, ModifDate FROM DrawingSizes ORDER BY DrawingSizeID"
                    trPrdRiga = SQLCommand1.ExecuteReader
                Catch Ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf _
                                         & Ex.Message & vbCrLf _
                                         & Ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' k is reset so that the first DrawingSizes row clears every lower key.
                k = 0
                Do While trPrdRiga.Read

                    itCount += 1

                    If k = 0 Then
                        strStart = "DELETE FROM DrawingSizes WHERE DrawingSizeID < " & trPrdRiga.GetValue(0) & vbCrLf
                    Else
                        ' Deletes MySQL rows strictly between the previous and current
                        ' DrawingSizeID.
                        strStart = "DELETE FROM DrawingSizes WHERE DrawingSizeID < " & trPrdRiga.GetValue(0) & " AND DrawingSizeID > " & k & vbCrLf
                    End If

                    Try
                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()

                        ' REPLACE writes the DrawingSizeID given by the source, so keys on both
                        ' sides stay equal; the pull direction needs IDENTITY_INSERT to do the
                        ' same on SQL Server.
                        strStart = "REPLACE INTO DrawingSizes (DrawingSizeID, DrawingSizeName, ModifDate) " & _
                             "VALUES (" & trPrdRiga.GetValue(0) & ", N'" & Replace(Replace(CType(trPrdRiga.GetValue(1), String), "\", "\\"), "'", "\'") & "', '" _
                             & Format(trPrdRiga.GetValue(2), "yyyy-MM-dd HH:mm:ss") & "') "

                        ' k advances to this row's key before the write, as in the other tables.
                        k = trPrdRiga.GetValue(0)

                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()


                    Catch ex As MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    End Try

                Loop

                ' Reader released once every DrawingSizes row has been written.
                trPrdRiga.Close()

                trPrdRiga = Nothing

                Try

                    ' Removes DrawingSizes rows above the last source key, or every positive key
                    ' when the source was empty.
                    MySQLCommand1.CommandText = "DELETE FROM DrawingSizes WHERE DrawingSizeID > " & k
                    MySQLCommand1.ExecuteNonQuery()


                Catch ex As MySqlException
                    PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As Exception
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                End Try

                ' Web stamp for DrawingSizes, read by the pull direction to decide whether to
                ' fetch.
                SetParamWEB("UpdateDrawingSizes", Format(dNow, "yyyy-MM-dd HH:mm:ss"), "Date Web Update table DrawingSizes")

                PCH("Synchro DrawingSizes:" & itCount, True, False, "")
            Else
                ' Skip path for DrawingSizes.
                PCH("Synchro DrawingSizes - dLocalSynchro:" & Format(dLocalSynchro, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If

            ' For JobTypes only the date part of the web stamp is read. Because dLocalSynchro is
            ' itself a midnight value, dropping the time does not change dLocalSynchro >
            ' dWebTableUpdate: either way it is true only when the local date is a later day.
            msDateWebTableUpdate = GetParamWEB("UpdateJobTypes", "2000-01-02", False, "Date Web Update table JobTypes")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))
            Else
                dWebTableUpdate = DateSerial(2000, 12, 12)
            End If

            ' LUpdateJobTypes defaults to the day after dNow.
            msDateLocalSynchro = GetParamSQL("LUpdateJobTypes", Format(dNow.AddDays(1), "yyyy-MM-dd"), True, "Date Local Update table JobTypes")

            If IsDate(msDateLocalSynchro) Then
                dLocalSynchro = DateSerial(Val(Strings.Left(msDateLocalSynchro, 4)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 6, 2)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 9, 2)))
            Else
                dLocalSynchro = DateSerial(2000, 12, 12)
            End If

            itCount = 0

            ' JobTypes uses the two date tests with Or and no row-count test.
            If dWebSynchro < dLocalSynchro Or dLocalSynchro > dWebTableUpdate Then

                itCount = 0

                Try
                    ' JobTypeID order is what the range deletes below need.
                    SQLCommand1.CommandText = "SELECT  JobTypeID, JobTypeName, ModifDate FROM JobTypes ORDER BY JobTypeID"
                    trPrdRiga = SQLCommand1.ExecuteReader
                Catch Ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf _
                                         & Ex.Message & vbCrLf _
                                         & Ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' k is reset so that the first JobTypes row clears every lower key.
                k = 0
                Do While trPrdRiga.Read

                    itCount += 1

                    If k = 0 Then
                        strStart = "DELETE FROM JobTypes WHERE JobTypeID < " & trPrdRiga.GetValue(0) & vbCrLf
                    Else
                        ' Deletes MySQL rows strictly between the previous and current JobTypeID.
                        strStart = "DELETE FROM JobTypes WHERE JobTypeID < " & trPrdRiga.GetValue(0) & " AND JobTypeID > " & k & vbCrLf
                    End If

                    Try
                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()

                        ' The name is escaped for MySQL in the same order as elsewhere,
                        ' backslashes first, then quotes.
                        strStart = "REPLACE INTO JobTypes (JobTypeID, JobTypeName, ModifDate) " & _
                             "VALUES (" & trPrdRiga.GetValue(0) & ", N'" & Replace(Replace(CType(trPrdRiga.GetValue(1), String), "\", "\\"), "'", "\'") & "', '" _
                             & Format(trPrdRiga.GetValue(2), "yyyy-MM-dd HH:mm:ss") & "') "

                        ' k moves to this JobTypeID before the write is sent.
                        k = trPrdRiga.GetValue(0)

                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()

                    Catch ex As MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    End Try

                Loop

                ' Reader released before the trailing delete.
                trPrdRiga.Close()

                trPrdRiga = Nothing

                Try

                    ' Removes JobTypes rows above the last source key, or every positive key when
                    ' none were read.
                    MySQLCommand1.CommandText = "DELETE FROM JobTypes WHERE JobTypeID > " & k
                    MySQLCommand1.ExecuteNonQuery()


                Catch ex As MySqlException
                    PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As Exception
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                End Try

                ' Web stamp for JobTypes, read by the pull direction.
                SetParamWEB("UpdateJobTypes", Format(dNow, "yyyy-MM-dd HH:mm:ss"), "Date Web Update table JobTypes")

                PCH("Synchro JobTypes:" & itCount, True, False, "")
            Else
                PCH("Synchro JobTypes - dLocalSynchro:" & Format(dLocalSynchro, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If

            ' JobTypesForSize is the last table, and within this method it is keyed by JobTypeID.
            ' Its web stamp is parsed with its time of day.
            msDateWebTableUpdate = GetParamWEB("UpdateJobTypesForSize", "2000-01-02", False, "Date Web Update table JobTypesForSize")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                            Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))

                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim

                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If
                End If

            Else
                dWebTableUpdate = DateSerial(2000, 12, 12)
            End If

            ' LUpdateJobTypesForSize defaults to the day after dNow, like the other local dates.
            msDateLocalSynchro = GetParamSQL("LUpdateJobTypesForSize", Format(dNow.AddDays(1), "yyyy-MM-dd"), True, "Date Local Update table JobTypesForSize")

            If IsDate(msDateLocalSynchro) Then
                dLocalSynchro = DateSerial(Val(Strings.Left(msDateLocalSynchro, 4)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 6, 2)), _
                                           Val(Strings.Mid(msDateLocalSynchro, 9, 2)))
            Else
                dLocalSynchro = DateSerial(2000, 12, 12)
            End If

            itCount = 0

            ' Same two date tests with Or; JobTypesForSize has no row-count test.
            If dWebSynchro < dLocalSynchro Or dLocalSynchro > dWebTableUpdate Then

                itCount = 0

                Try
                    ' Ordered only by JobTypeID. The merge treats JobTypeID as the key, and
                    ' DrawingSizeID travels as an ordinary column.
                    SQLCommand1.CommandText = "SELECT JobTypeID, DrawingSizeID, JobTypeName, ModifDate FROM JobTypesForSize ORDER BY JobTypeID"
                    trPrdRiga = SQLCommand1.ExecuteReader
                Catch Ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & Ex.Number & vbCrLf _
                                         & Ex.Message & vbCrLf _
                                         & Ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' k is reset so that the first row clears every lower JobTypeID.
                k = 0
                Do While trPrdRiga.Read

                    itCount += 1

                    If k = 0 Then
                        strStart = "DELETE FROM JobTypesForSize WHERE JobTypeID < " & trPrdRiga.GetValue(0) & vbCrLf
                    Else
                        ' Deletes MySQL rows whose JobTypeID lies strictly between the previous
                        ' and current key.
                        strStart = "DELETE FROM JobTypesForSize WHERE JobTypeID < " & trPrdRiga.GetValue(0) & " AND JobTypeID > " & k & vbCrLf
                    End If

                    Try
                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()

                        ' The name is the third column here (index 2), after JobTypeID and
                        ' DrawingSizeID, so the escaping is applied to that index, and the date is
                        ' at index 3.
                        strStart = "REPLACE INTO JobTypesForSize (JobTypeID, DrawingSizeID, JobTypeName, ModifDate) " & _
                             "VALUES (" & trPrdRiga.GetValue(0) & ", " & trPrdRiga.GetValue(1) & ", N'" & Replace(Replace(CType(trPrdRiga.GetValue(2), String), "\", "\\"), "'", "\'") & "', '" _
                             & Format(trPrdRiga.GetValue(3), "yyyy-MM-dd HH:mm:ss") & "') "

                        ' k follows the JobTypeID just written.
                        k = trPrdRiga.GetValue(0)

                        MySQLCommand1.CommandText = strStart
                        MySQLCommand1.ExecuteNonQuery()

                    Catch ex As MySqlException
                        PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As OleDb.OleDbException
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                        trPrdRiga.Close()
                        Exit Sub
                    End Try

                Loop

                ' Reader released after the last JobTypesForSize row.
                trPrdRiga.Close()

                trPrdRiga = Nothing


                Try

                    ' Trailing delete on JobTypeID, with the same empty-source behaviour as the
                    ' other tables.
                    MySQLCommand1.CommandText = "DELETE FROM JobTypesForSize WHERE JobTypeID > " & k
                    MySQLCommand1.ExecuteNonQuery()


                Catch ex As MySqlException
                    PCH("MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                Catch ex As Exception
                    PCH("Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source, True, False, "")
                    Exit Sub
                End Try

                ' Web stamp for JobTypesForSize.
                SetParamWEB("UpdateJobTypesForSize", Format(dNow, "yyyy-MM-dd HH:mm:ss"), "Date Web Update table JobTypesForSize")

                PCH("Synchro JobTypesForSize:" & itCount, True, False, "")
            Else
                PCH("Synchro JobTypesForSize - dLocalSynchro:" & Format(dLocalSynchro, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If

            ' Stamps the local WebSynchroProducts with dNow once all five push blocks are done. A
            ' block that its date test skipped does not prevent this, but any failure exits before
            ' it, so the next run's dWebSynchro stays at the older value.
            SetParamSQL("WebSynchroProducts", Format(dNow, "yyyy-MM-dd HH:mm:ss"), "Date Web Update table Products, Dimension, ...")
        Else   '-- Branch

            ' Pull direction: the MySQL tables are the source and the local SQL Server tables the
            ' target. Each table is fetched only when its web stamp is later than dWebSynchro;
            ' local update dates and row counts play no part.
            msDateWebTableUpdate = GetParamWEB("UpdateProducts", "2000-01-02", False, "Date Web Update table Products")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))
                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim
                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If
                End If
            Else
                ' An unreadable web stamp falls back to a far-future date, so the test below is
                ' true and the table is fetched. Both directions therefore copy when a stamp
                ' cannot be read.
                dWebTableUpdate = DateSerial(2099, 12, 12)
            End If

            itCount = 0
            ' Example: the last run stored day 5, so dWebSynchro is midnight of day 4. A web stamp
            ' of day 4 at 10:00 is later, so Products is fetched; a web stamp of day 3 leaves the
            ' local table unchanged and only the skip message is logged.
            If dWebSynchro < dWebTableUpdate Then
                itCount = 0
                Try
                    ' Same column list as the push direction. ORDER BY ProductID keeps the
                    ' gap-delete merge valid on the local side.
                    MySQLCommand1.CommandText = "SELECT ProductID, ProductName, ProductPrice, DimensionID, DrawingSizeID, JobTypeID, DiscountNo, ModifDate FROM Products ORDER BY ProductID"
                    mrPrdRiga = MySQLCommand1.ExecuteReader
                Catch ex As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    PCH(_ErrorText, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' itLast plays the part of k: the last key written, with 0 meaning none yet. Both
                ' variables are scoped to this If block, which is why each table block can declare
                ' its own.
                Dim itLast As Integer = 0, strStart As String

                Do While mrPrdRiga.Read
                    itCount += 1
                    If itLast = 0 Then
                        strStart = "DELETE FROM Products WHERE ProductID < " & mrPrdRiga.GetValue(0) & vbCrLf

                    Else
                        ' The gap text is built from the previous key before itLast moves on, and
                        ' it is sent in the same batch as the upsert.
                        strStart = "DELETE FROM Products WHERE ProductID < " & mrPrdRiga.GetValue(0) & " AND ProductID > " & itLast & vbCrLf

                    End If

                    Try
                        ' itLast takes the current key here, so the IF EXISTS test and the
                        ' UPDATE's WHERE below both use this row's key.
                        itLast = mrPrdRiga.GetValue(0)
                        ' T-SQL has no REPLACE INTO, so the batch tests for the key and either
                        ' updates the row in place or inserts it with the source key. Quotes in
                        ' the name are doubled, which is the T-SQL escape; backslashes are left
                        ' alone because T-SQL does not treat them as escapes. Dates use yyyyMMdd
                        ' HH:mm:ss, a form SQL Server reads the same way whatever its language and
                        ' date-format settings.
                        strStart = strStart & "IF EXISTS (SELECT ProductID FROM Products WHERE ProductID = " & itLast & ") " & vbCrLf _
                                      & "UPDATE Products SET ProductName = N'" & Replace(mrPrdRiga.GetValue(1), "'", "''") & "', ProductPrice = " _
                                      & mrPrdRiga.GetValue(2) & ", " _
                                      & "DimensionID = " & mrPrdRiga.GetValue(3) & ", " _
                                      & "DrawingSizeID = " & mrPrdRiga.GetValue(4) & ", " _
                                      & "JobTypeID = " & mrPrdRiga.GetValue(5) & ", " _
                                      & "DiscountNo = " & IIf(mrPrdRiga.GetValue(6), 1, 0) & ", " _
                                      & "ModifDate = '" & Format(mrPrdRiga.GetValue(7), "yyyyMMdd HH:mm:ss") & "' " _
                                      & "WHERE ProductID = " & itLast & vbCrLf _
                                      & "ELSE" & vbCrLf _
                                      & "INSERT INTO Products (ProductID, ProductName, ProductPrice, " _
                                      & "DimensionID, DrawingSizeID, JobTypeID, DiscountNo, ModifDate) " _
                                      & "VALUES (" & mrPrdRiga.GetValue(0) & ", N'" & Replace(mrPrdRiga.GetValue(1), "'", "''") & "', " _
                                                 & mrPrdRiga.GetValue(2) & ", " _
                                                 & mrPrdRiga.GetValue(3) & ", " _
                                                 & mrPrdRiga.GetValue(4) & ", " _
                                                 & mrPrdRiga.GetValue(5) & ", " _
                                                 & IIf(mrPrdRiga.GetValue(6), 1, 0) & ", N'" _
                                                 & Format(mrPrdRiga.GetValue(7), "yyyyMMdd HH:mm:ss") & "') "

                        ' The gap delete and the upsert travel as one batch in a single call, so
                        ' each source row costs one round trip to SQL Server.
                        SQLCommand1.CommandText = strStart
                        SQLCommand1.ExecuteNonQuery()

                    Catch ex As SqlClient.SqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                             & ex.Message & vbCrLf _
                                             & ex.Procedure
                        ' The MySQL reader is closed before leaving, because a MySqlDataReader
                        ' keeps its connection busy until it is closed.
                        mrPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                        mrPrdRiga.Close()
                        Exit Sub
                    End Try
                Loop

                mrPrdRiga.Close()
                mrPrdRiga = Nothing

                Try
                    ' Removes local Products rows above the last MySQL key. When no row was read,
                    ' itLast is 0 and every positive key goes.
                    strStart = "DELETE FROM Products WHERE ProductID > " & itLast
                    SQLCommand1.CommandText = strStart
                    SQLCommand1.ExecuteNonQuery()

                Catch ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                         & ex.Message & vbCrLf _
                                         & ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' itCount is the number of MySQL rows merged into the local table.
                PCH("Synchro Products:" & itCount, True, False, "")
            Else
                ' The skip message shows the web stamp that was not later than dWebSynchro.
                PCH("Synchro Products - dWebTableUpdate:" & Format(dWebTableUpdate, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If

            ' Dimension pull, driven by the UpdateDimension web stamp with its time of day
            ' applied.
            msDateWebTableUpdate = GetParamWEB("UpdateDimension", "2000-01-02", False, "Date Web Update table Dimension")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))
                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim
                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If
                End If
            Else
                dWebTableUpdate = DateSerial(2099, 12, 12)
            End If

            itCount = 0
            ' Fetch Dimension only when its web stamp is later than the last run minus a day.
            If dWebSynchro < dWebTableUpdate Then
                itCount = 0
                Try
                    MySQLCommand1.CommandText = "SELECT DimensionID, DimensionName, ModifDate FROM Dimension ORDER BY DimensionID"
                    ' Rows come in DimensionID order for the local merge.
                    mrPrdRiga = MySQLCommand1.ExecuteReader
                Catch ex As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    PCH(_ErrorText, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' Fresh itLast and strStart for this block, with itLast starting at the none-yet
                ' value 0.
                Dim itLast As Integer = 0, strStart As String

                Do While mrPrdRiga.Read
                    itCount += 1
                    If itLast = 0 Then
                        strStart = "DELETE FROM Dimension WHERE DimensionID < " & mrPrdRiga.GetValue(0) & vbCrLf
                    Else
                        ' Deletes local rows strictly between the previous and current
                        ' DimensionID.
                        strStart = "DELETE FROM Dimension WHERE DimensionID < " & mrPrdRiga.GetValue(0) & " AND DimensionID > " & itLast & vbCrLf
                    End If

                    Try
                        itLast = mrPrdRiga.GetValue(0)
                        ' Same IF EXISTS, UPDATE, ELSE INSERT batch for Dimension. The inserted
                        ' ModifDate is an N'' literal that SQL Server converts on insert, and the
                        ' name is quote-doubled in both branches.
                        strStart = strStart & "IF EXISTS (SELECT DimensionID FROM Dimension WHERE DimensionID = " & itLast _
                                            & ") " & vbCrLf _
                                            & "UPDATE Dimension SET DimensionName = N'" & Replace(mrPrdRiga.GetValue(1), "'", "''") & "', ModifDate = '" _
                                            & Format(mrPrdRiga.GetValue(2), "yyyyMMdd HH:mm:ss") & "' WHERE DimensionID = " & itLast & vbCrLf _
                                            & "ELSE" & vbCrLf _
                                            & "INSERT INTO Dimension (DimensionID, DimensionName, ModifDate) " _
                                            & "VALUES (" & mrPrdRiga.GetValue(0) & ", N'" & Replace(mrPrdRiga.GetValue(1), "'", "''") & "', N'" _
                                                       & Format(mrPrdRiga.GetValue(2), "yyyyMMdd HH:mm:ss") & "') "

                        ' The batch runs as one command on SQLCommand1.
                        SQLCommand1.CommandText = strStart
                        SQLCommand1.ExecuteNonQuery()

                    Catch ex As SqlClient.SqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                             & ex.Message & vbCrLf _
                                             & ex.Procedure
                        ' Closing the MySQL reader before exit keeps that connection usable
                        ' afterwards.
                        mrPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                        mrPrdRiga.Close()
                        Exit Sub
                    End Try
                Loop

                mrPrdRiga.Close()
                mrPrdRiga = Nothing

                Try
                    ' Trailing delete on the local Dimension table, clearing every positive key
                    ' when the source was empty.
                    strStart = "DELETE FROM Dimension WHERE DimensionID > " & itLast

                    SQLCommand1.CommandText = strStart
                    SQLCommand1.ExecuteNonQuery()

                Catch ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                         & ex.Message & vbCrLf _
                                         & ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' Logs how many Dimension rows were pulled.
                PCH("Synchro Dimension:" & itCount, True, False, "")
            Else
                PCH("Synchro Dimension - dWebTableUpdate:" & Format(dWebTableUpdate, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If

            ' DrawingSizes pull, with the time of day from UpdateDrawingSizes applied.
            msDateWebTableUpdate = GetParamWEB("UpdateDrawingSizes", "2000-01-02", False, "Date Web Update table DrawingSizes")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))
                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim
                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If
                End If
            Else
                dWebTableUpdate = DateSerial(2099, 12, 12)
            End If

            itCount = 0
            ' Fetch DrawingSizes only when its web stamp is later than dWebSynchro.
            If dWebSynchro < dWebTableUpdate Then
                itCount = 0
                Try
                    MySQLCommand1.CommandText = "SELECT DrawingSizeID, DrawingSizeName, ModifDate FROM DrawingSizes ORDER BY DrawingSizeID"
                    mrPrdRiga = MySQLCommand1.ExecuteReader
                Catch ex As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    PCH(_ErrorText, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' itLast starts at 0 so that the first DrawingSizes row clears every lower local
                ' key.
                Dim itLast As Integer = 0, strStart As String

                Do While mrPrdRiga.Read
                    itCount += 1
                    If itLast = 0 Then
                        strStart = "DELETE FROM DrawingSizes WHERE DrawingSizeID < " & mrPrdRiga.GetValue(0) & vbCrLf
                    Else
                        ' Deletes local rows strictly between the previous and current
                        ' DrawingSizeID.
                        strStart = "DELETE FROM DrawingSizes WHERE DrawingSizeID < " & mrPrdRiga.GetValue(0) & " AND DrawingSizeID > " & itLast & vbCrLf
                    End If

                    Try
                        itLast = mrPrdRiga.GetValue(0)
                        ' The insert is wrapped in SET IDENTITY_INSERT ON and OFF because SQL
                        ' Server accepts an explicit value for an identity column only while that
                        ' setting is on, and raising it on a table without one is an error; the
                        ' local DrawingSizeID is therefore an identity column being given the
                        ' source key. BEGIN and END keep all three statements under ELSE; without
                        ' them only the first would be conditional.
                        strStart = strStart & "IF EXISTS (SELECT DrawingSizeID FROM DrawingSizes WHERE DrawingSizeID = " & itLast _
                                            & ") " & vbCrLf _
                                            & "UPDATE DrawingSizes SET DrawingSizeName = N'" & Replace(mrPrdRiga.GetValue(1), "'", "''") & "', ModifDate = '" _
                                            & Format(mrPrdRiga.GetValue(2), "yyyyMMdd HH:mm:ss") & "' WHERE DrawingSizeID = " & itLast & vbCrLf _
                                            & "ELSE" & vbCrLf _
                                            & "BEGIN" & vbCrLf _
                                            & "SET IDENTITY_INSERT  DrawingSizes ON " & vbCrLf _
                                            & "INSERT INTO DrawingSizes (DrawingSizeID, DrawingSizeName, ModifDate) " _
                                            & "VALUES (" & mrPrdRiga.GetValue(0) & ", N'" & Replace(mrPrdRiga.GetValue(1), "'", "''") & "', N'" _
                                                       & Format(mrPrdRiga.GetValue(2), "yyyyMMdd HH:mm:ss") & "') " & vbCrLf _
                                            & "SET IDENTITY_INSERT  DrawingSizes OFF " & vbCrLf _
                                            & "END"

                        ' One batch per row, as for the other tables.
                        SQLCommand1.CommandText = strStart
                        SQLCommand1.ExecuteNonQuery()

                    Catch ex As SqlClient.SqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                             & ex.Message & vbCrLf _
                                             & ex.Procedure
                        ' Reader closed before exit, as in the other pull blocks.
                        mrPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                        mrPrdRiga.Close()
                        Exit Sub
                    End Try
                Loop

                mrPrdRiga.Close()
                mrPrdRiga = Nothing

                Try
                    ' Trailing delete for local DrawingSizes.
                    strStart = "DELETE FROM DrawingSizes WHERE DrawingSizeID > " & itLast

                    SQLCommand1.CommandText = strStart
                    SQLCommand1.ExecuteNonQuery()

                Catch ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                         & ex.Message & vbCrLf _
                                         & ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' Logs how many DrawingSizes rows were pulled.
                PCH("Synchro DrawingSizes:" & itCount, True, False, "")
            Else
                PCH("Synchro DrawingSizes - dWebTableUpdate:" & Format(dWebTableUpdate, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If


            ' JobTypes pull. Here the time of day is applied, unlike in the push block for this
            ' table, and here it does matter: a stamp on the same day as midnight dWebSynchro but
            ' with a positive time compares later, whereas a date-only stamp would compare equal.
            msDateWebTableUpdate = GetParamWEB("UpdateJobTypes", "2000-01-02", False, "Date Web Update table JobTypes")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))
                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim
                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If
                End If
            Else
                dWebTableUpdate = DateSerial(2099, 12, 12)
            End If

            itCount = 0
            ' Fetch JobTypes only when its web stamp is later than dWebSynchro.
            If dWebSynchro < dWebTableUpdate Then
                itCount = 0
                Try
                    MySQLCommand1.CommandText = "SELECT  JobTypeID, JobTypeName, ModifDate FROM JobTypes ORDER BY JobTypeID"
                    mrPrdRiga = MySQLCommand1.ExecuteReader
                Catch ex As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    PCH(_ErrorText, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' itLast starts at 0 so that the first JobTypes row clears every lower local key.
                Dim itLast As Integer = 0, strStart As String

                Do While mrPrdRiga.Read
                    itCount += 1
                    If itLast = 0 Then
                        strStart = "DELETE FROM JobTypes WHERE JobTypeID < " & mrPrdRiga.GetValue(0) & vbCrLf
                    Else
                        ' Deletes local rows strictly between the previous and current JobTypeID.
                        strStart = "DELETE FROM JobTypes WHERE JobTypeID < " & mrPrdRiga.GetValue(0) & " AND JobTypeID > " & itLast & vbCrLf
                    End If

                    Try
                        itLast = mrPrdRiga.GetValue(0)
                        ' JobTypes is inserted with its source key directly, with no
                        ' IDENTITY_INSERT wrapping, unlike DrawingSizes.
                        strStart = strStart & "IF EXISTS (SELECT JobTypeID FROM JobTypes WHERE JobTypeID = " & itLast _
                                      & ") " & vbCrLf _
                                      & "UPDATE JobTypes SET JobTypeName = N'" & Replace(mrPrdRiga.GetValue(1), "'", "''") & "', ModifDate = '" _
                                      & Format(mrPrdRiga.GetValue(2), "yyyyMMdd HH:mm:ss") & "' WHERE JobTypeID = " & itLast & vbCrLf _
                                      & "ELSE" & vbCrLf _
                                      & "INSERT INTO JobTypes (JobTypeID, JobTypeName, ModifDate) " _
                                      & "VALUES (" & mrPrdRiga.GetValue(0) & ", N'" & Replace(mrPrdRiga.GetValue(1), "'", "''") & "', N'" _
                                                 & Format(mrPrdRiga.GetValue(2), "yyyyMMdd HH:mm:ss") & "') "

                        ' Delete and upsert run as one command.
                        SQLCommand1.CommandText = strStart
                        SQLCommand1.ExecuteNonQuery()

                    Catch ex As SqlClient.SqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                             & ex.Message & vbCrLf _
                                             & ex.Procedure
                        ' Reader closed before leaving after a failed batch.
                        mrPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                        mrPrdRiga.Close()
                        Exit Sub
                    End Try
                Loop

                mrPrdRiga.Close()
                mrPrdRiga = Nothing

                Try
                    ' Removes local JobTypes rows above the last MySQL key.
                    strStart = "DELETE FROM JobTypes WHERE JobTypeID > " & itLast
                    SQLCommand1.CommandText = strStart
                    SQLCommand1.ExecuteNonQuery()

                Catch ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                         & ex.Message & vbCrLf _
                                         & ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' Logs how many JobTypes rows were pulled.
                PCH("Synchro JobTypes:" & itCount, True, False, "")
            Else
                PCH("Synchro JobTypes - dWebTableUpdate:" & Format(dWebTableUpdate, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If

            ' JobTypesForSize pull, with the time of day from its web stamp applied.
            msDateWebTableUpdate = GetParamWEB("UpdateJobTypesForSize", "2000-01-02", False, "Date Web Update table JobTypesForSize")
            If IsDate(msDateWebTableUpdate) Then
                dWebTableUpdate = DateSerial(Val(Strings.Left(msDateWebTableUpdate, 4)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 6, 2)), _
                                             Val(Strings.Mid(msDateWebTableUpdate, 9, 2)))
                If Len(msDateWebTableUpdate) > 12 Then
                    msDateWebUpdate = Mid(msDateWebTableUpdate, 11).Trim
                    If IsDate(msDateWebUpdate) Then
                        itTime = TimeValue(msDateWebUpdate)
                        dWebTableUpdate = dWebTableUpdate.AddHours(itTime.Hour)
                        dWebTableUpdate = dWebTableUpdate.AddMinutes(itTime.Minute)
                        dWebTableUpdate = dWebTableUpdate.AddSeconds(itTime.Second)
                    End If
                End If
            Else
                dWebTableUpdate = DateSerial(2099, 12, 12)
            End If

            itCount = 0
            ' Fetch JobTypesForSize only when its web stamp is later than dWebSynchro.
            If dWebSynchro < dWebTableUpdate Then
                itCount = 0
                Try
                    ' Ordered by JobTypeID only, which is the key the merge works on.
                    MySQLCommand1.CommandText = "SELECT JobTypeID, DrawingSizeID, JobTypeName, ModifDate FROM JobTypesForSize ORDER BY JobTypeID"
                    mrPrdRiga = MySQLCommand1.ExecuteReader
                Catch ex As MySqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    PCH(_ErrorText, True, False, "")
                    Exit Sub
                Catch ex As OleDb.OleDbException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' itLast starts at 0 so that the first row clears every lower JobTypeID.
                Dim itLast As Integer = 0, strStart As String

                Do While mrPrdRiga.Read
                    itCount += 1
                    If itLast = 0 Then
                        strStart = "DELETE FROM JobTypesForSize WHERE JobTypeID < " & mrPrdRiga.GetValue(0) & vbCrLf
                    Else
                        ' Deletes local rows whose JobTypeID lies strictly between the previous
                        ' and current key.
                        strStart = "DELETE FROM JobTypesForSize WHERE JobTypeID < " & mrPrdRiga.GetValue(0) & " AND JobTypeID > " & itLast & vbCrLf
                    End If

                    Try
                        itLast = mrPrdRiga.GetValue(0)
                        ' IF EXISTS and the UPDATE's WHERE match on JobTypeID alone; DrawingSizeID
                        ' is overwritten as an ordinary column along with the name and date.
                        strStart = strStart & "IF EXISTS (SELECT JobTypeID FROM JobTypesForSize WHERE JobTypeID = " & itLast _
                                      & ") " & vbCrLf _
                                      & "UPDATE JobTypesForSize SET DrawingSizeID = " & mrPrdRiga.GetValue(1) & ", " _
                                      & "JobTypeName = N'" & Replace(mrPrdRiga.GetValue(2), "'", "''") & "', " _
                                      & "ModifDate = '" & Format(mrPrdRiga.GetValue(3), "yyyyMMdd HH:mm:ss") & "' " _
                                      & "WHERE JobTypeID = " & itLast & vbCrLf _
                                      & "ELSE" & vbCrLf _
                                      & "INSERT INTO JobTypesForSize (JobTypeID, DrawingSizeID, JobTypeName, ModifDate) " _
                                      & "VALUES (" & mrPrdRiga.GetValue(0) & ", " & mrPrdRiga.GetValue(1) & ", N'" & Replace(mrPrdRiga.GetValue(2), "'", "''") & "', N'" _
                                                 & Format(mrPrdRiga.GetValue(3), "yyyyMMdd HH:mm:ss") & "') "

                        ' One batch per row sent to SQL Server.
                        SQLCommand1.CommandText = strStart
                        SQLCommand1.ExecuteNonQuery()

                    Catch ex As SqlClient.SqlException
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                             & ex.Message & vbCrLf _
                                             & ex.Procedure
                        ' Reader closed before exit after a failed batch.
                        mrPrdRiga.Close()
                        Exit Sub
                    Catch ex As Exception
                        _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                        _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                        mrPrdRiga.Close()
                        Exit Sub
                    End Try
                Loop

                mrPrdRiga.Close()
                mrPrdRiga = Nothing

                Try
                    ' Trailing delete on JobTypeID for the local table.
                    strStart = "DELETE FROM JobTypesForSize WHERE JobTypeID > " & itLast
                    SQLCommand1.CommandText = strStart
                    SQLCommand1.ExecuteNonQuery()

                Catch ex As SqlClient.SqlException
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error! Error N " & ex.Number & vbCrLf _
                                         & ex.Message & vbCrLf _
                                         & ex.Procedure
                    Exit Sub
                Catch ex As Exception
                    _ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
                    _ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
                    Exit Sub
                End Try

                ' Logs how many JobTypesForSize rows were pulled.
                PCH("Synchro JobTypesForSize:" & itCount, True, False, "")
            Else
                PCH("Synchro JobTypesForSize - dWebTableUpdate:" & Format(dWebTableUpdate, "yyyy-MM-dd HH:mm:ss"), True, False, "")
            End If


            ' Writes the same WebSynchroProducts key as the push direction, so the next run's
            ' dWebSynchro starts from this server time. It is reached only when no pull block has
            ' exited on an error.
            SetParamSQL("WebSynchroProducts", Format(dNow, "yyyy-MM-dd HH:mm:ss"), "Date Web Synchro table Products, Dimension, ...")

        End If
        ' Logged in both directions, whether the tables were copied or skipped, but never after an
        ' early exit.
        PCH("Synchro Products finish!", True, False, "")
        ' DoEvents lets pending window messages be processed before control returns to the caller.
        Application.DoEvents()

    End Sub

End Class
End Namespace
