' The service's log: one timestamped line a message on standard output.
Namespace Global.RenleTro.Logger

    Public Enum LogLevel
        [Error] = 1
        Warning = 2
        Warn = 2
        Info = 3
        Information = 3
        Debug = 4
        Trace = 5
    End Enum

    Public NotInheritable Class AppLogger

        ''' <summary>
        ''' Writes errors, warnings and information always, and Debug and Trace lines only when the settings turn
        ''' verbose logging on.
        ''' </summary>
        Public Shared Sub LogMsg(Level As LogLevel, Format As String, ParamArray Args() As Object)
            Dim Settings = Global.CabineTrack.Syritec.Core.App.Configuration
            If Level <= LogLevel.Info OrElse (Settings IsNot Nothing AndAlso Settings.VerboseLoggingEnabled) Then
                LogMsgUncond(Level, Format, Args)
            End If
        End Sub

        Public Shared Sub LogMsgUncond(Level As LogLevel, Format As String, ParamArray Args() As Object)
            Console.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", Date.Now, Level, String.Format(Format, Args))
        End Sub

    End Class

End Namespace
