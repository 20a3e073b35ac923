Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The strings of Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("CabineTrack.Syritec.Core.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ERMSG_BADPARAMS() As String
            Get
                Return ResourceManager.GetString("ERMSG_BADPARAMS")
            End Get
        End Property

        Friend ReadOnly Property ERMSG_NODB() As String
            Get
                Return ResourceManager.GetString("ERMSG_NODB")
            End Get
        End Property

        Friend ReadOnly Property OK_TRAN_STARTED() As String
            Get
                Return ResourceManager.GetString("OK_TRAN_STARTED")
            End Get
        End Property
    End Module
End Namespace
