' Handles three login-related jobs against SQL Server: it records a failed authentication in an
' info-log database, reads the minimum password length from the main database, and changes an
' expired password. The two database methods each open their own connection. They attach
' OnMessageConnect only after Open succeeds and detach it on every later exit. Failures go to
' mdStoreErrorToLog or mdStoreMessageToLog, in Russian when the current thread's culture name
' starts with "RU" and in English otherwise. Nothing is rethrown, so callers see an early return,
' the default length 6, or False.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports Npgsql


Partial Module Main
#Region "ОбъявитьСвойства"
#End Region

#Region "РегистрацияНСД"
	''' <summary>
	''' Регистрирует в Инфо-журнале НСД (сообщение 1)
	''' </summary>

	Public Sub StoreNSDtoDB(Optional vFinaly As Boolean = True)
		' Строки подключения к Инфо-журналу
		Dim vInfoLogConStr As String = GetNETConString("InfoLog", "InfoLog", False)
		' Идентификатор сообщения в Инфо-журнале
		Dim vInfoLogMsgID As Integer = IIf(vFinaly, 51, 1)
		' The password itself never reaches the log, only a fixed mask. When vFinaly is True, the
		' message ID is 51 and the mask repeats three times; otherwise the ID is 1 with a single
		' mask. The machine name is appended so the entry shows which computer failed.
		Dim vComment As String = "Authentication failed! Password: " & IIf(vFinaly, "XXXXXX,XXXXXX,XXXXXX", "XXXXXX") & ". Computer Name: " & Environment.MachineName & "."

		' ***** 1) Подключаемся к Инфо-журналу строкой подключения vInfoLogConStr
		Using vLCon As New SqlConnection, ' это наш коннеkшн 
			  cmd As New SqlCommand       ' это наша команда
			' Every open failure is logged and then ends the method, so no stored procedure runs
			' without a live connection.
			Try
				vLCon.ConnectionString = vInfoLogConStr
				vLCon.Open()
				' The handler is attached only after Open succeeds, so the catch branches below
				' have nothing to detach.
				AddHandler vLCon.InfoMessage, AddressOf OnMessageConnect

			Catch ex As SqlException
				' Each SqlError in the exception is logged separately under its own server error
				' number. Non-SQL failures are logged under -2 instead.
				For Each er As SqlError In ex.Errors
					If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
						mdStoreErrorToLog(er.Number, "[StoreNSDtoDB] Регистрация события несанкционированного доступа. Ошибка установления соединения. " & er.Message, -1)
					Else
						mdStoreErrorToLog(er.Number, "[StoreNSDtoDB] Store NSD to DB Failed. SQL Error Open Connection. " & er.Message, -1)
					End If
				Next

				' Exit Sub inside the Using block still disposes both the connection and the
				' command.
				Exit Sub

			Catch ex As Exception
				If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
					mdStoreErrorToLog(-2, "[StoreNSDtoDB] Регистрация события несанкционированного доступа. Ошибка установления соединения. " & ex.Message, -1)
				Else
					mdStoreErrorToLog(-2, "[StoreNSDtoDB] Store NSD to DB Failed. Error Open Connection. " & ex.Message, -1)
				End If

				Exit Sub
			End Try


			' ***** 2) Запускаем процедуру sp_InsertMSGFA_1 которая регистрирует сообщение в Инфо-журнал
			With cmd
				.Connection = vLCon
				' The timeout is in seconds, so the procedure may run for up to five minutes
				' before ExecuteNonQuery fails.
				.CommandTimeout = 300
				.CommandType = CommandType.StoredProcedure
				.CommandText = "sp_InsertMSGFA_1"

				' Входные параметры
				.Parameters.Add("@MSGID_2", SqlDbType.Int)
				.Parameters("@MSGID_2").Value = vInfoLogMsgID
				.Parameters.Add("@UserName_1", SqlDbType.VarChar, 125)
				' The user name comes from the current connection parameters, and StaffID is
				' always sent as 0.
				.Parameters("@UserName_1").Value = mdConnectionParameters("UserName").Value
				.Parameters.Add("@Comment_5", SqlDbType.VarChar, 500)
				.Parameters("@Comment_5").Value = vComment
				.Parameters.Add("@StaffID_4", SqlDbType.Int)
				.Parameters("@StaffID_4").Value = 0

				' Выходные параметры
				.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)
				.Parameters("@RETURN_VALUE").Direction = ParameterDirection.ReturnValue

				Try
					.ExecuteNonQuery()
				Catch ex As System.Data.SqlClient.SqlException
					For Each er In ex.Errors
						If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
							mdStoreErrorToLog(er.Number, "[StoreNSDtoDB] Регистрация события несанкционированного доступа. Ошибка № " & er.Number & "; процедура " & er.Procedure & "; номер строки " & er.LineNumber & "; " & er.Message, -1)
						Else
							mdStoreErrorToLog(er.Number, "[StoreNSDtoDB] Store NSD to DB Failed. SQL Error Number " & er.Number & "; Procedure " & er.Procedure & "; Line Number " & er.LineNumber & "; " & er.Message, -1)
						End If
					Next

					' The handler is detached before each early exit, so every AddHandler above is
					' matched by one RemoveHandler whichever path is taken.
					RemoveHandler vLCon.InfoMessage, AddressOf OnMessageConnect
					Exit Sub

				Catch ex As Exception
					If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
						mdStoreErrorToLog(-2, "[StoreNSDtoDB] Ошибка регистрации события несанкционированного доступа. " & ex.Message, -1)
					Else
						mdStoreErrorToLog(-2, "[StoreNSDtoDB] Store NSD to DB Failed. " & ex.Message, -1)
					End If

					RemoveHandler vLCon.InfoMessage, AddressOf OnMessageConnect
					Exit Sub

				End Try
			End With

			RemoveHandler vLCon.InfoMessage, AddressOf OnMessageConnect

		End Using

		' The success message is reached only when ExecuteNonQuery returned without an exception.
		' It is written after the Using block has already disposed the connection.
		If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
			mdStoreMessageToLog("[StoreNSDtoDB] Регистрация события несанкционированного доступа прошла успешно. Идентификатор сообщения " & vInfoLogMsgID, -1)

		Else
			mdStoreMessageToLog("[StoreNSDtoDB] Store NSD to DB Succesfuly. MsgID = " & vInfoLogMsgID, -1)

		End If
	End Sub
#End Region

#Region "GetLengthPSW"
	''' <summary>
	''' The function variable is set to 6 before any database work, and every Exit Function below
	''' returns it. A failed open or a failed procedure call therefore still yields 6.
	''' </summary>
	Public Function GetLenghtPSW() As Integer
		' Минимальная длина пароля
		GetLenghtPSW = 6

		Using vSQLCon As New SqlConnection, ' это наш коннеkшн 
			  cmd As New SqlCommand       ' это наша команда
			Try
				' Unlike StoreNSDtoDB, this reads from the main connection string, not the
				' info-log one.
				vSQLCon.ConnectionString = mdDefaultValues("ConnectionStringNET").Value
				vSQLCon.Open()
				AddHandler vSQLCon.InfoMessage, AddressOf OnMessageConnect

			Catch ex As SqlException
				For Each er As SqlError In ex.Errors
					If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
						mdStoreErrorToLog(er.Number, "[GetLenghtPSW] Получение минимальной длины пароля. Ошибка установления соединения. " & er.Message, -1)
					Else
						mdStoreErrorToLog(er.Number, "[GetLenghtPSW] Get Minimum Lenght Of Password. SQL Error Open Connection. " & er.Message, -1)
					End If
				Next

				Exit Function

			Catch ex As Exception
				If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
					mdStoreErrorToLog(-2, "[GetLenghtPSW] Получение минимальной длины пароля. Ошибка установления соединения. " & ex.Message, -1)
				Else
					mdStoreErrorToLog(-2, "[GetLenghtPSW] Get Minimum Lenght Of Password. Error Open Connection. " & ex.Message, -1)
				End If

				Exit Function
			End Try

			With cmd

				.Connection = vSQLCon
				.CommandTimeout = 300
				.CommandType = CommandType.StoredProcedure
				.CommandText = "GetLenghtPSW"

				' Входные/выходные параметры 
				.Parameters.Add("@LPSW", SqlDbType.Int)
				.Parameters("@LPSW").Direction = ParameterDirection.InputOutput
				' The parameter goes in carrying the default 6, and the procedure may overwrite it
				' on the way out.
				.Parameters("@LPSW").Value = GetLenghtPSW

				' Выходные параметры
				.Parameters.Add("@RETURN_VALUE", SqlDbType.Int)
				.Parameters("@RETURN_VALUE").Direction = ParameterDirection.ReturnValue

				Try
					.ExecuteNonQuery()

				Catch ex As System.Data.SqlClient.SqlException
					For Each er In ex.Errors
						If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
							mdStoreErrorToLog(er.Number, "[GetLenghtPSW] Получение минимальной длины пароля. Ошибка № " & er.Number & "; процедура " & er.Procedure & "; номер строки " & er.LineNumber & "; " & er.Message, -1)
						Else
							mdStoreErrorToLog(er.Number, "[GetLenghtPSW] Get Minimum Lenght Of Password. SQL Err Number " & er.Number & "; Procedure " & er.Procedure & "; Line Number " & er.LineNumber & "; " & er.Message, -1)
						End If
					Next

					RemoveHandler vSQLCon.InfoMessage, AddressOf OnMessageConnect

					Exit Function

				Catch ex As Exception
					If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
						mdStoreErrorToLog(-2, "[GetLenghtPSW] Ошибка получения минимальной длины пароля. " & ex.Message, -1)
					Else
						mdStoreErrorToLog(-2, "[GetLenghtPSW] Error Get Minimum Lenght Of Password. " & ex.Message, -1)
					End If

					RemoveHandler vSQLCon.InfoMessage, AddressOf OnMessageConnect
					Exit Function
				End Try

				' ****** 2.1) Инициализация GetLenghtPSW, Если параметр <DBNull>, То есть в базу ничего не возвращают, то сохраняем 6, иначе LPSW

				If Not IsDBNull(.Parameters("@LPSW").Value) AndAlso Not (.Parameters("@LPSW").Value <= 0) Then
					' A value is accepted only when it is non-null and positive. For example, a
					' returned 8 gives 8, while NULL, 0 or -3 leave the result at 6.
					GetLenghtPSW = .Parameters("@LPSW").Value
				End If
			End With

			' On the normal path the handler is removed here, after the output parameter has been
			' read.
			RemoveHandler vSQLCon.InfoMessage, AddressOf OnMessageConnect
		End Using

	End Function
#End Region

#Region "СменитьПарольНаБД"
	''' <summary>
	''' Меняет пароль просроченный при входе
	''' </summary>
	''' <returns>Boolean</returns>

	Public Function ChangeExpPassword(NewPassword As String, Optional WithMessages As Boolean = True, Optional PDescr As String = "") As Boolean
		' Only this call is guarded. The exception paths return False before the new password is
		' recorded locally.
		Try
			' ChangePassword connects with the credentials in the given connection string and sets
			' that SQL Server login's password to NewPassword.
			SqlConnection.ChangePassword(mdDefaultValues("ConnectionStringNET").Value, NewPassword)

		Catch ex As SqlException
			' WithMessages chooses between showing the error to the user through mdMsgActivate and
			' writing it silently to the log. Both branches include the SQL error number.
			If WithMessages Then
				If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
					mdMsgActivate("Смена пароля пользователем. Ошибка смены пароля. Номер ошибки " & ex.Number & "; описание '" & ex.Message & "'", Nothing)
				Else
					mdMsgActivate("Change Users Password. Error change password. Error number " & ex.Number & "; desscription '" & ex.Message & "'", Nothing)
				End If
			Else
				If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
					mdStoreMessageToLog("[ChangeExpPassword] Смена пароля пользователем. Ошибка смены пароля. Номер ошибки " & ex.Number & "; описание '" & ex.Message & "'", -1)
				Else
					mdStoreMessageToLog("[ChangeExpPassword] Change Users Password. Error change password. Error number " & ex.Number & "; desscription '" & ex.Message & "'", -1)
				End If
			End If
			' Returning here skips mdStoreChangeUserPassword, so the locally held password changes
			' only after the server has accepted the new one.
			Return False

		Catch ex As Exception
			If WithMessages Then
				If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
					mdMsgActivate("Смена пароля пользователем. Ошибка смены пароля. " & ex.Message, Nothing)
				Else
					mdMsgActivate("Change Users Password. Error change password. " & ex.Message, Nothing)
				End If

			Else
				If Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper.StartsWith("RU") Then
					mdStoreMessageToLog("[ChangeExpPassword] Смена пароля пользователем. Ошибка смены пароля. Oписание '" & ex.Message & "'", -1)
				Else
					mdStoreMessageToLog("[ChangeExpPassword] Change Users Password. Error change password. Desscription '" & ex.Message & "'", -1)
				End If
			End If
			' Non-SQL failures follow the same pattern without an error number, and the result is
			' still False.
			Return False
		End Try

		' This is reached only on success. PDescr is passed through unchanged and defaults to an
		' empty string.
		mdStoreChangeUserPassword(NewPassword, PDescr)
		Return True

	End Function

#End Region

End Module
