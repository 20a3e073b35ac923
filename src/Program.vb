Imports System.ServiceModel
Imports RenleTro.Logger

''' <summary>
''' The service's start: loads the settings, starts SystemManager, opens a host for each service with the endpoints
''' of the program's .config, and stops on Enter.
''' </summary>
Module Program

    Sub Main()
        AppLogger.LogMsgUncond(LogLevel.Info, "{0} {1} starting, settings loaded: {2}", My.Application.Info.ProductName, My.Application.Info.Version, App.Configuration IsNot Nothing)
        SystemManager.Start()
        Dim hosts = {New ServiceHost(GetType(CabineTrackCoreService)), New ServiceHost(GetType(CabineTrackCoreServiceEmbedded)), New ServiceHost(GetType(CabineTrackCoreUIService))}
        For Each host In hosts
            host.Open()
            AppLogger.LogMsgUncond(LogLevel.Info, "{0} listening on {1}", host.Description.Name, String.Join(", ", host.Description.Endpoints.Select(Function(e) e.Address.Uri)))
        Next
        AppLogger.LogMsgUncond(LogLevel.Info, "Service started, press Enter to stop")
        Console.ReadLine()
        SystemManager.Stop()
        For Each host In hosts
            host.Close()
        Next
        AppLogger.LogMsgUncond(LogLevel.Info, "Service stopped")
    End Sub

End Module
