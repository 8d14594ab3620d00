' Runs a stored procedure or prepared TSQL command asynchronously. The TARGET_TYPE setting (MSSQL
' or PGSQL) decides which of the two ExecuteEXAsync variants is compiled. Each variant does
' nothing when an earlier error or a cancel is flagged. Otherwise it builds the command with
' NewCommand and refreshes the parameter list from the server, then fills the parameters with
' AddParamCollectionAsync and starts execution with ExecuteBeginAsync. A refresh failure is
' reported through ParceError and stops the chain before any parameter is added. The PGSQL variant
' also marks every parameter valid and fills in missing parameter descriptions.
Imports NpgsqlTypes

Partial Public Class DataSourceADO
    Inherits DataSourceBase

#Region "Asynchronous Execute TSQL or Procedures"

#If TARGET_TYPE = "MSSQL" Then

    ''' <summary>
    ''' Выполняает асинхронно процедуру или TSQL, с заранее подготовленным запросом
    ''' </summary>
    Private Function ExecuteEXAsync(ByVal bError As Boolean, ByVal AsyncState As Object, ByVal NameProc As String) As Boolean

        ' Если еще не было ошибки или не было прервано выполнение
        If Not bError AndAlso Not bCanceled Then

            ' If NewCommand returns False, control falls through to Return False.
            If Me.NewCommand(AsyncState, NameProc, csTypeProcedure, True) Then

                ' Ошибка получения описания параметров процедуры
                Dim RefreshParams As Action = Sub()
                                                  Try
                                                      asCommand.Parameters.Refresh()
                                                  Catch ex As Exception
                                                      ' The lambda captures bError, so this assignment is
                                                      ' seen by the Not bError check after RefreshParams()
                                                      ' returns.
                                                      bError = True
                                                      Me.ParceError(AsyncState, ex, "Ошибка получения описания параметров процедуры или команды TSQL. Имя процедуры (команда TSQL) [" + NameProc + "].", _
                                                                                    "Error obtaining collection of parameters from server. Procedure Name (TSQL command) [" + NameProc + "].", _
                                                                                    "ExecuteEXAsync", True, True)
                                                  End Try
                                              End Sub
                RefreshParams()

                ' Нет ошибки
                If Not bError Then
                    ' Execution starts only when AddParamCollectionAsync succeeds, and its result
                    ' becomes the result of this call.
                    If Me.AddParamCollectionAsync(AsyncState, NameProc) Then
                        Return _
                        Me.ExecuteBeginAsync(AsyncState, NameProc)
                    End If
                End If

            End If

        End If

        ' Reached after a prior error, a cancel, a failed command creation, a failed refresh or
        ' failed parameter filling, with no execution started.
        Return False

    End Function

#ElseIf TARGET_TYPE = "PGSQL" Then

    ''' <summary>
    ''' Выполняает асинхронно процедуру или TSQL, с заранее подготовленным запросом
    ''' </summary>
    Private Function ExecuteEXAsync(ByVal bError As Boolean, ByVal AsyncState As Object, ByVal NameProc As String) As Boolean

        ' Если еще не было ошибки или не было прервано выполнение
        If Not bError AndAlso Not bCanceled Then

            If Me.NewCommand(AsyncState, NameProc, csTypeProcedure, True) Then

                ' Ошибка получения описания параметров процедуры
                Try

                    asCommand.Parameters.Refresh()

                    Dim asParam As AsParameter

                    ' Выполнение описания команд.....
                    For Each asParam In asCommand.Parameters

                        ' Each parameter returned by the refresh is marked valid before its
                        ' description is checked.
                        asParam.bIsValid = True

                        ' Parameters still lacking Info get it from a per-parameter Refresh, and
                        ' resetFullNamePar is called only after Info is set.
                        If asParam.Info Is Nothing Then
                            asParam.Info = asCommand.Parameters.Refresh(asParam)
                            asParam.resetFullNamePar()
                        End If

                    Next

                Catch ex As Exception
                    ' bError is passed by value, so this only blocks parameter filling and
                    ' execution within this call, and the caller's variable is unchanged.
                    bError = True
                    Me.ParceError(AsyncState, ex, "Ошибка получения описания параметров процедуры или команды TSQL. Имя процедуры (команда TSQL) [" + NameProc + "].", _
                                                  "Error obtaining collection of parameters from server. Procedure Name (TSQL command) [" + NameProc + "].", _
                                                  "ExecuteEXAsync", True, True)
                End Try

                ' Нет ошибки
                If Not bError Then
                    ' Execution starts only when AddParamCollectionAsync succeeds, and its result
                    ' becomes the result of this call.
                    If Me.AddParamCollectionAsync(AsyncState, NameProc) Then
                        Return _
                        Me.ExecuteBeginAsync(AsyncState, NameProc)
                    End If
                End If

            End If

        End If

        ' Reached on the same failure paths as the MSSQL variant, with no execution started.
        Return False

    End Function

#End If

#End Region

End Class
