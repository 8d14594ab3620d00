' Runs one or more T-SQL commands or stored procedures over SqlClient, driven by a property tree
' in SetParams, and writes output parameters, recordsets, messages and errors back into that tree.
' Options come from plain keys such as "CommandText", or from step-indexed keys such as
' "CommandText\2" that override them for one step. The order is fixed: read the options, check the
' command text, open or reuse the connection, build the shared asSQLCommand, upload any input
' tables, then run one step per parameter set. The connection, command, transaction, message
' collection and vLastError are class state, shared with ActivateConnect, StoreTables,
' ApplyParameters and the Execute helpers.
#Region "Imports"

Imports System.Data.SqlClient

#End Region

Partial Public Class DataSourceNET
	Inherits DataSourceBase


#Region "Выполнение запроса"

	''' <summary>
	''' Lets this method's Catch blocks receive corrupted-state exceptions, such as access
	''' violations, which the .NET Framework otherwise does not pass to managed handlers.
	''' </summary>
	<System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()> _
	Public Function ExecuteEX(ByVal SetParams As Object) As Boolean

		Dim vResult As Boolean = False
		Dim vPermanent As Boolean = False
		' Passed as-is to ExecuteReader; it stays 0 unless "CommandBehavior" or a step-indexed
		' override supplies a value.
		Dim vCommandBehavior As Integer = 0
		Dim vStepFlag As Boolean = False
		Dim vTSQL As String = ""
		Dim vNoRecordsets As Boolean = False
		' Used when "CommandType" is absent or unreadable, so a bare procedure name runs as a
		' stored procedure.
		Dim vCommandType As Integer = CommandType.StoredProcedure
		Dim vAsnyncFlag As Boolean = False
		' The step counter is 1-based and forms the "\N", "Mes_N" and StepComplete keys, so step 1
		' pairs with parameter set 1.
		Dim vStep As Integer = 1
		Dim vStepProperty As Object
		Dim vSearchCommandTextFlag As Boolean = False
		' True by default, so stored procedure parameters are fetched from the server unless
		' "Parameters.Refresh" turns this off.
		Dim vParametersRefresh As Boolean = True
		Dim vStepNoRecordsets As Boolean = False


		'Асинхронное выполнение TSQL команды на таблицах
		If IsNothing(SetParams.FindEx("AsyncExecute\1")) Then
			' With no indexed entries, "AsyncExecute" is read as a single flag; if it is missing
			' or does not convert, the empty Catch keeps False.
			Try
				vAsnyncFlag = SetParams.Find("AsyncExecute").Value
			Catch ex As Exception

			End Try
		Else
			' With indexed entries, one true sub-value is enough to turn on async; a value that
			' CBool cannot convert is skipped.
			For Each vPropI In SetParams.Find("AsyncExecute").Value.PropCollection
				Try
					If CBool(vPropI.Value) Then
						vAsnyncFlag = True
						Exit For
					End If
				Catch ex As Exception

				End Try
			Next

		End If

		If vAsnyncFlag Then
			' The async path hands the whole request to ExecuteEXAsync and reports success at
			' once, without waiting for any result.
			Call ExecuteEXAsync(SetParams)
			Return True
		End If

		' Each option below uses the same pattern: an absent key or a bad value falls into the
		' empty Catch and keeps the default above.
		Try
			vCommandBehavior = SetParams.Find("CommandBehavior").Value
		Catch ex As Exception

		End Try

		Try
			If Not SetParams.Find("PermanentConnect") Is Nothing Then
				vPermanent = SetParams.Find("PermanentConnect").Value
			End If
		Catch ex As Exception

		End Try

		Try
			If Not SetParams.Find("StepNotify") Is Nothing Then
				vStepFlag = SetParams.Find("StepNotify").Value
			End If
		Catch ex As Exception

		End Try

		Try
			If Not SetParams.Find("NoRecordsets") Is Nothing Then
				vNoRecordsets = SetParams.Find("NoRecordsets").Value
			End If
		Catch ex As Exception

		End Try

		Try
			If Not SetParams.Find("Parameters.Refresh") Is Nothing Then
				vParametersRefresh = SetParams.Find("Parameters.Refresh").Value
			End If
		Catch ex As Exception

		End Try


		Try

			'Проверка, что указано или имя процедуры или текст TSQL команды
			'является стартовым условием
			'при выполнении команды TSQL
			If IsNothing(SetParams.Find("CommandText")) Then
				Call ParceError(SetParams, Nothing, "Ошибка выполнения команды TSQL." & vbCrLf & "Отсутствует текст команды.", "Error Execute TSQL command text." & vbCrLf & "Command text is absent.", "ExecuteEX", False, True)
				Return False
			ElseIf Not IsNothing(SetParams.FindEx("CommandText\1")) Then
				' Indexed command texts mean that each step brings its own text, so vTSQL stays
				' empty here and is filled inside the loop.
				vSearchCommandTextFlag = True
			ElseIf Len(SetParams.Find("CommandText").Value) = 0 AndAlso SetParams.Find("InputTables").Value.Count = 0 Then
				Call ParceError(SetParams, Nothing, "Ошибка выполнения команды TSQL." & vbCrLf & "Не введен текст команды.", "Error Execute TSQL command text." & vbCrLf & "Command text is empty.", "ExecuteEX", False, True)
				Return False
			End If

		Catch ex As Exception
			Call ParceError(SetParams, ex, "Ошибка контроля наличия имени процедуры или текста команды TSQL.", "Error Check Procedure Name Or Executing Command Text.", "ExecuteEX", False, True)
			Return False

		End Try

		'Подготовка коллекции свойств серверного события
		vStepProperty = CommonObject.GetDMProperties()

		'Чтение информации об имени процедуры,
		'ее типе, числе параметров
		Try
			If Not vSearchCommandTextFlag Then vTSQL = SetParams.Find("CommandText").Value
			If IsNothing(SetParams.FindEx("CommandType\1")) Then
				vCommandType = SetParams.Find("CommandType").Value
			Else
				vCommandType = SetParams.FindEx("CommandType\1").Value
			End If

		Catch ex As Exception

		End Try

		'Открытие соединения
		'При задании PermanentConnect=1 для транзакций
		Try
			' Inside a transaction or a permanent connection, an open connection is reused and is
			' reopened only if it is missing or Closed; otherwise a fresh connection is opened
			' every time.
			If vTransactFlag Or vPermanent Then
				'Проверка открыто ли соединение
				If IsNothing(asConnect) Then
					If Not ActivateConnect() = True Then
						' The error key is the current count plus one: with two errors already
						' stored, this adds "Err_3" holding a clone of vLastError.
						SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
						SetParams.Add("FatalError", True)
						Call DeactivateConnect()
						Return False
					End If
				ElseIf asConnect.State = System.Data.ConnectionState.Closed Then
					If Not ActivateConnect() = True Then
						SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
						SetParams.Add("FatalError", True)
						Call DeactivateConnect()
						Return False
					End If
				End If
			Else
				If Not ActivateConnect() = True Then
					SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
					SetParams.Add("FatalError", True)
					Call DeactivateConnect()
					Return False
				End If
			End If

		Catch ex As Exception
			Call ParceError(SetParams, ex, "Ошибка активизации объекта коннекта.", "Error Create Connections Object.", "ExecuteEX", False, True)
			Return False
		End Try

		'Создание объекта выполнения TSQL команды
		Try
			' The timeout comes from the instance's "TimeOut" property, not from SetParams.
			asSQLCommand = New SqlClient.SqlCommand With {
				.Connection = asConnect,
				.CommandTimeout = vProperties("TimeOut").Value
			}

			' Attaching the open transaction makes every step run inside it; SqlClient requires
			' this when the connection has a pending local transaction.
			If Not IsNothing(vTransaction) Then
				asSQLCommand.Transaction = vTransaction
			End If

		Catch ex As Exception
			Call ParceError(SetParams, ex, "Ошибка создания объекта выполнения TSQL команды. Текст команды [" & vTSQL & "].", "Error Create Command Object. TSQL Command text [" & vTSQL & "].", "ExecuteEX", False, True)

			' Every failure path below closes the connection only when neither a transaction nor a
			' permanent connection needs it to stay open.
			If vPermanent = False And vTransactFlag = False Then
				Call DeactivateConnect()
			End If

			Return False

		End Try

		'Загрузка таблиц данных в БД
		If Not IsNothing(SetParams.Find("InputTables")) Then
			If Not IsNothing(SetParams.Find("InputTables").Value) Then
				If Not SetParams.Find("InputTables").Value.Count <= 0 Then
					' Tables are uploaded before any step runs, so that the commands can use the
					' uploaded data.
					If Not StoreTables(SetParams, asSQLCommand) Then
						SetParams.Add("FatalError", True)
						If vPermanent = False And vTransactFlag = False Then Call DeactivateConnect()
						Return False
					End If
				End If
			End If
		End If

		'Подготовка набора параметров по умолчанию, если это необходимо
		If SetParams.Find("Parameters").Value.Count = 0 Then
			' An empty default set makes the loop run once, so a command without parameters still
			' executes.
			SetParams.Find("Parameters").Value.Add("Set_1", CommonObject.GetDMProperties())
		End If

		'Включаем передачу и получение параметров
		For Each vValueI In SetParams.Find("Parameters").Value.PropCollection

			' Clearing the collection here keeps only the server messages raised during this step.
			vMessagesCollection.Clear()

			Try
				' Step overrides are not reset between steps, so a set 2 without "CommandText\2"
				' reruns the text used by step 1.
				vCommandBehavior = SetParams.FindEx("CommandBehavior\" & vStep).Value
			Catch ex As Exception

			End Try

			Try
				vTSQL = SetParams.FindEx("CommandText\" & vStep).Value
			Catch ex As Exception

			End Try

			Try
				vCommandType = SetParams.FindEx("CommandType\" & vStep).Value 'если указать 0 (CmdType.Auto), то ошибка
			Catch ex As Exception

			End Try

			' Unlike the other options, NoRecordsets falls back to the global value at each step
			' before the step override is read.
			vStepNoRecordsets = vNoRecordsets

			Try
				vStepNoRecordsets = SetParams.FindEx("NoRecordsets\" & vStep).Value

			Catch ex As Exception

			End Try

			asSQLCommand.CommandText = vTSQL

			asSQLCommand.CommandType = vCommandType
			' Clearing the parameters removes those of the previous step, because the same command
			' object is reused.
			asSQLCommand.Parameters.Clear()

			'Перестраиваем коллекцию параметров только для контроля!
			If vParametersRefresh And vCommandType = CommandType.StoredProcedure Then

				Try
					' DeriveParameters asks the server for the procedure's parameter list, and
					' ApplyParameters then sets the caller's values on those derived parameters.
					System.Data.SqlClient.SqlCommandBuilder.DeriveParameters(asSQLCommand)

				Catch ex As Exception
					Call ParceError(SetParams, ex, "Ошибка получения описания параметров процедуры. Имя процедуры [" & vTSQL & "].", "Error Obtain Parameters Collection From Server. Procedure Name [" & vTSQL & "].", "ExecuteEX", False, True)

					If vPermanent = False And vTransactFlag = False Then
						Call DeactivateConnect()
					End If

					Return False

				End Try

				' With an empty set, the derived parameters are left with their default values.
				If vValueI.Value.Count <> 0 Then

					'Передача параметров процедуре от пользователя
					If Not ApplyParameters(asSQLCommand, vValueI.Value) Then

						SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
						SetParams.Add("FatalError", True)

						If vPermanent = False And vTransactFlag = False Then
							Call DeactivateConnect()
						End If

						Return False

					End If

				End If

			ElseIf vValueI.Value.Count <> 0 Then

				'Передача параметров процедуре от пользователя
				If Not ApplyParametersWithAdd(asSQLCommand, vValueI.Value) Then

					SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
					SetParams.Add("FatalError", True)

					If vPermanent = False And vTransactFlag = False Then
						Call DeactivateConnect()
					End If

					Return False

				End If
			End If

			'Выполнение команды. ExecuteNonQuery
			If vStepNoRecordsets Then
				' Both executors receive vStep, so their output is stored under step-indexed keys
				' such as "OutputParams\N" and "Recordsets\N", which the event below reads.
				If Not ExecuteNonQuery(asSQLCommand, SetParams, vStep) Then
					SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
					SetParams.Add("FatalError", True)

					If vPermanent = False And vTransactFlag = False Then
						Call DeactivateConnect()
					End If

					Return False

				End If
				'Выполнение команды. ExecuteReader
			Else

				If Not ExecuteReader(asSQLCommand, SetParams, vStep, vCommandBehavior) Then
					SetParams.Find("Errors").Value.Add("Err_" & SetParams.Find("Errors").Value.Count + 1, vLastError.Clone())
					SetParams.Add("FatalError", True)

					If vPermanent = False And vTransactFlag = False Then
						Call DeactivateConnect()
					End If

					Return False

				End If
			End If

			'Встраиваем СЕРВЕРНОЕ событие для шага выполнения TSQL
			If vStepFlag Then

				'Подготовка Ack - сообщения о шаге выполнения
				vStepProperty.Clear()
				' vStepProperty is reused across steps; it is cleared first so that each
				' StepComplete event carries only this step's data.
				vStepProperty.Add("StepComplete", vStep)
				vStepProperty.Add("StepParams", SetParams.FindEx("OutputParams\" & vStep).Value)
				vStepProperty.Add("StepRecordsets", SetParams.FindEx("Recordsets\" & vStep).Value)
				vStepProperty.Add("StepMessages", vMessagesCollection.Clone())

				'Вызов функции приема сообщения
				Call SetEventFromParent("StepComplete", vStepProperty)

			End If

			' The messages for each step are kept as "Mes_N" in the "Messages" collection, whether
			' or not StepNotify is set.
			SetParams.Find("Messages").Value.Add("Mes_" & vStep, vMessagesCollection.Clone())

			'Ожидаем выполнения текущей SQL команды только в случае,
			'когда не стоит флаг Async
			If vAsnyncFlag Then
				Exit For
			Else
				' Advancing the step counter also moves the indexed lookups to the next parameter
				' set.
				vStep += 1
			End If

		Next

		'Закрытие соединения
		If vPermanent = False And vTransactFlag = False And vAsnyncFlag = False Then
			' Connections opened for a single call are closed here; transactional or permanent
			' connections remain open for the next call.
			Call DeactivateConnect()
		End If

		' True is returned only after every step has succeeded, because each failure path returns
		' False earlier.
		Return True

	End Function


#End Region

End Class
