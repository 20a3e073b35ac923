Imports System.IO
Imports Westwind.Utilities
Imports Westwind.Utilities.Configuration

Imports RenleTro.Logger

''' <summary>
''' Holds the process-wide settings, loaded once by the shared constructor on first use of App.
''' </summary>
Public Class App

    Public Shared Configuration As AppConfig

    Shared Sub New()

        Configuration = New AppConfig()
        ' With a debugger attached the constructor's defaults are used and no file is read.
        If (Debugger.IsAttached) Then Exit Sub

        ' load but don't rewrite
        Try
            ' Reads the stored file through the provider returned by OnCreateDefaultProvider.
            Configuration.Initialize()
        Catch e As Exception
            ' might be corrupted config file so
            ' first rename then try again with a fresh configuration
            Dim fileName = CType(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
            Dim newFileName = Path.Combine(Path.GetDirectoryName(fileName), String.Format("{0}_{1}_old.{2}", "CabineTrack", Now.ToString("MMddyyyy"), "config"))

            ' The unreadable file is moved aside so the second Initialize does not read it again.
            File.Move(fileName, newFileName)

            ' A new object starts again from constructor defaults.
            Configuration = New AppConfig()
            Configuration.Initialize()
            AppLogger.LogMsgUncond(LogLevel.Error, "App Configuration file was incorrect. Loading Defaults", e)
        End Try

    End Sub

End Class
