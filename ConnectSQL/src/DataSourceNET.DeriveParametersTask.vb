Imports System.Data.SqlClient

Partial Public Class DataSourceNET
    Inherits DataSourceBase

    Friend NotInheritable Class DeriveParametersTask
        Public cmd As SqlCommand
        Public State As ExecuteState

        Friend Sub DeriveParameters()
            Try
                ' Queries the server and fills cmd.Parameters; needs an open connection and a
                ' stored procedure command.
                SqlCommandBuilder.DeriveParameters(cmd)
            Catch ex As Exception
                ' The exception is not rethrown, so callers must check ErrorFlag before executing
                ' cmd.
                State.ErrorFlag = True
                State.Owner.ParceError(State.emessage, ex, "Ошибка получения описания параметров процедуры. Имя процедуры [" & State.NameObject & "].",
                     "Error Obtain Parameters Collection From Server. Procedure Name [" & State.NameObject & "].",
                "ExecuteEXSimplyAsync", True, True)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class ExecuteState
        Public ErrorFlag As Boolean
        Public emessage As Object
        Public NameObject As String
        Public Owner As DataSourceNET
    End Class

End Class
