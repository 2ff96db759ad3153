' Copies the State of orders in TblBlanks between the remote MySQL database and the local SQL
' Server database, in whichever direction suits this installation. CheckState works out a start
' time from the stored LastSynchroState parameter, opens both connections, and then either pushes
' local states to the web (when IsCenter) or pulls this branch's states from the web. Each failure
' appends a timestamped message to _ErrorText and leaves the sub early. LastSynchroState is moved
' forward only when a run reaches the end, so a failed run repeats the same window next time.
Imports Newtonsoft.Json
Imports C1.C1Zip
Imports System.Security.Permissions
Imports System.Net.Sockets
Imports System.Drawing.Text
Imports BRIVABEX.FtpWebProxy

Namespace DataImport
	Partial Public Class DatabaseImporter

		Private g As Integer


		'------------------------------------SYNCHRO STATE----------------------------------------------
		Public Sub CheckState()
			' A non-positive Branch skips the whole sync, including the update of
			' LastSynchroState.
			If Branch <= 0 Then GoTo ExitSub
			PCH("Check State Orders", True, False, "")
			Dim myConnection As New MySql.Data.MySqlClient.MySqlConnection		'соединение к remote базе данных
			Dim command As New MySql.Data.MySqlClient.MySqlCommand
			Dim cnt As Integer

			Dim dStart As Date = Now
			' Fallback start of 32 days ago, kept if reading or parsing the stored parameter
			' throws, because the Catch below swallows the error.
			Dim dtPar As Date = DateAdd(DateInterval.Day, -32, Now)
			Try

				dtPar = GetDateTimeFromString(GetParamSQL("LastSynchroState", Format(DateAdd(DateInterval.Day, -32, Now), "yyyy-MM-dd HH:mm:ss"), True, "Date Web Synchro State Orders"), DateAdd(DateInterval.Day, -32, Now))

				' Widens the window to overlap the previous run. Example: StartCount 401 gives 401
				' Mod 400 = 1, so it goes back 10 days; StartCount 201 at 14:00 gives 201 Mod 400
				' = 201 with the hour not above 18, so it goes back 1 day; any count whose Mod 200
				' is not 1 goes back only 15 minutes.
				If StartCount Mod 200 = 1 Then
					'Если проходили полный цикл то проверить заказы на 1-2 дня
					If Hour(Now) > 18 Or StartCount Mod 400 = 1 Then
						dtPar = DateAdd(DateInterval.Day, -10, dtPar)
					Else
						dtPar = DateAdd(DateInterval.Day, -1, dtPar)
					End If
				Else
					dtPar = DateAdd(DateInterval.Minute, -15, dtPar)
				End If
				PCH("Start from LastSynchroState: " & Format(dtPar, "dd/MM/yyyy HH:mm:ss"), True, False, "")

			Catch ex As Exception
			End Try

			g += 1

			'----------------------------Подсоединить к серверной базе---------------------------
			Try
				myConnection.ConnectionString = _remoteConnectionString									'извлекаем строку настроек для подключения к remote базе
				myConnection.Open()																	'подсоединяем к базе
			Catch ex As MySql.Data.MySqlClient.MySqlException
				_Error = True
				_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
				_ErrorText &= "Error!" & vbCrLf & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
				Exit Sub
			Catch ex As Exception
				_Error = True
				_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
				_ErrorText &= "Error!" & vbCrLf & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
				Exit Sub
			End Try

			If conCopyM_Exec Is Nothing OrElse conCopyM_Exec.State <> ConnectionState.Open Then
				' _Error is cleared first so that the check after ConnectMSSQL reflects only this
				' connection attempt.
				_Error = False
				ConnectMSSQL(False)
				If _Error Then Exit Sub
			End If

			cnt = 0

			command.Connection = myConnection					'присоединяем к запросу соединение != ведет к какой базе и каков тип базы
			command.CommandType = CommandType.Text
			' Each MySQL statement may run for at most 20 seconds.
			command.CommandTimeout = 20

			If IsCenter Then
				Try
					dtPar = DateAdd(DateInterval.Minute, -Math.Abs(DeltaTimeLocServerSec), dtPar)
					' Center direction: takes local orders whose ModifDate, or the OrderDate of
					' their entry in Orders, is after the window start, and pushes their State to
					' the web.
					SQLCommand1.CommandText = "SELECT ID, State FROM TblBlanks WHERE ModifDate > '" & Format(dtPar, "yyyy-MM-dd HH:mm:ss") & "' OR ID IN (SELECT OrderNum FROM Orders WHERE (OrderDate > '" & Format(dtPar, "yyyy-MM-dd HH:mm:ss") & "'))  ORDER BY ID"
					PCH("Set State to Web.", True, False, "")
					Dim readerMSSQL As Data.SqlClient.SqlDataReader = SQLCommand1.ExecuteReader

					While readerMSSQL.Read
						Try
							' The State <> @State condition leaves rows that already match
							' untouched. cnt still counts every row read, not just rows that
							' changed.
							command.CommandText = "UPDATE TblBlanks SET State = @State WHERE ID = @ID AND State <> @State"
							command.Parameters.Clear()
							command.Parameters.AddWithValue("@State", readerMSSQL.Item(1))
							command.Parameters.AddWithValue("@ID", readerMSSQL.Item(0))
							command.ExecuteScalar()
							cnt += 1
							' Keeps the UI message loop running during long loops.
							Application.DoEvents()
						Catch ex As MySql.Data.MySqlClient.MySqlException
							_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
							_ErrorText &= "MySQL  Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source

							PCH(_ErrorText, True, False, "")
							' A failed web update closes the reader and the MySQL connection and
							' leaves before LastSynchroState is saved.
							readerMSSQL.Close()
							myConnection.Close()
							Exit Sub
						Catch ex As OleDb.OleDbException
							_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
							_ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
							readerMSSQL.Close()
							myConnection.Close()
							Exit Sub
						Catch ex As Exception
							_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
							_ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source

							readerMSSQL.Close()
							myConnection.Close()
							Exit Sub
						End Try

					End While
					readerMSSQL.Close()
					readerMSSQL = Nothing
				Catch ex As SqlClient.SqlException
					_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
					_ErrorText &= "Error ! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure & vbCrLf
					Exit Sub
				Catch ex As Exception
					_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
					_ErrorText &= "Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source & vbCrLf
					Exit Sub
				End Try
			Else
				Dim r As MySql.Data.MySqlClient.MySqlDataReader
				Dim myCommandW As String
				'------------------------------------------------------------------------------------------------------------------
				Try
					dtPar = DateAdd(DateInterval.Minute, -Math.Abs(DeltaTimeWebServerSec), dtPar)
					' Branch direction: takes web rows updated after the window start whose
					' BranchID is Branch itself or a branch whose ID or AlternateID equals Branch.
					myCommandW = "SELECT ID, State FROM TblBlanks WHERE (BranchID IN (SELECT ID FROM TblBranches WHERE ID = " & Branch & " OR AlternateID = " & Branch & " ) OR BranchID = " & Branch & ")   AND Updated > '" & Format(dtPar, "yyyy-MM-dd HH:mm:ss") & "' ORDER BY ID"
					command.CommandText = myCommandW
					PCH("Get State from Web.", True, False, "")
					r = command.ExecuteReader
				Catch ex As MySql.Data.MySqlClient.MySqlException
					_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
					_ErrorText &= "MySQL Error!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source

					PCH(_ErrorText, True, False, "")
					Exit Sub
				Catch ex As OleDb.OleDbException
					_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
					_ErrorText &= "Error 1!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
					Exit Sub
				Catch ex As Exception
					_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
					_ErrorText &= "Error 2!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
					Exit Sub
				End Try
				cnt = 0
				While r.Read
					' A termination request is consumed here by resetting the flag, so the next
					' call starts normally. The run then releases the reader and connection and
					' leaves without saving the timestamp.
					If _terminate = True Then
						_terminate = False
						r.Close()
						r = Nothing
						command.Cancel()
						myConnection.Close() 																'отсоединяемся
						myConnection = Nothing
						_ErrorText &= "Terminate!"
						Exit Sub
					End If
					_Error = False

					Try

						SQLCommand1.CommandText = "UPDATE TblBlanks SET State = @State WHERE ID = @ID AND State <> @State"
						SQLCommand1.Parameters.Clear()
						' Both values are converted with CDec before they are bound to the local
						' UPDATE.
						SQLCommand1.Parameters.AddWithValue("@State", CDec(r(1)))
						SQLCommand1.Parameters.AddWithValue("@ID", CDec(r(0)))
						SQLCommand1.ExecuteNonQuery()
						SQLCommand1.Parameters.Clear()
						Application.DoEvents()
					Catch ex As SqlClient.SqlException
						_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
						_ErrorText &= "Error 3! Error N " & ex.Number & vbCrLf & ex.Message & vbCrLf & ex.Procedure
						' Logs the ID and State of the row that failed to help with diagnosis.
						PCH("1 drContact(0): " & r.Item(0) & vbCrLf & "drContact(1): " & r.Item(1), True, False, "")
						Exit Sub
					Catch ex As Exception
						_ErrorText &= Format(Now, "dd/MM/yy HH:mm:ss ")
						_ErrorText &= "Error 4!" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & ex.Source
						PCH("2 drContact(0): " & r.Item(0) & vbCrLf & "drContact(1): " & r.Item(1), True, False, "")
						Exit Sub
					End Try

					cnt += 1
				End While
				r.Close()
			End If
			myConnection.Close() 																'отсоединяемся
			myConnection = Nothing

			' Saves the time captured before any query ran rather than the finish time, so rows
			' changed during this run fall inside the next window.
			SetParamSQL("LastSynchroState", Format(dStart, "yyyy-MM-dd HH:mm:ss"), "Date Web Synchro State Orders")

			PCH("Check (" & cnt & ") State Orders finish!", True, False, "")
			Application.DoEvents()
ExitSub:
		End Sub

	End Class
End Namespace
