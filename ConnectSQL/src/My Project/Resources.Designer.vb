Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The project's icons, embedded from the Resources folder.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private Function GetIcon(ByVal Name As String) As Global.System.Drawing.Icon
            Using IconStream As Global.System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("ConnectSQL." & Name & ".ico")
                Return New Global.System.Drawing.Icon(IconStream)
            End Using
        End Function

        Friend ReadOnly Property ElementAdd() As Global.System.Drawing.Icon
            Get
                Return GetIcon("ElementAdd")
            End Get
        End Property

        Friend ReadOnly Property ElementRemove() As Global.System.Drawing.Icon
            Get
                Return GetIcon("ElementRemove")
            End Get
        End Property

        Friend ReadOnly Property ClearList() As Global.System.Drawing.Icon
            Get
                Return GetIcon("ClearList")
            End Get
        End Property

        Friend ReadOnly Property IntegratedSec() As Global.System.Drawing.Icon
            Get
                Return GetIcon("IntegratedSec")
            End Get
        End Property

        Friend ReadOnly Property Platform_connected_1() As Global.System.Drawing.Icon
            Get
                Return GetIcon("Platform_connected_1")
            End Get
        End Property
    End Module
End Namespace
