Imports SAP.Middleware.Connector

''' <summary>
''' Holds the one in-memory RFC destination configuration and fills it from the RFC_* settings.
''' </summary>
Public Class DestinationConfiguration

    Public Shared inMemoryDestinationConfiguration As New InMemoryDestinationConfiguration()

    Public Shared Sub AddDestination()
        Dim parameters As New RfcConfigParameters()
        parameters(RfcConfigParameters.Name) = App.Configuration.RFC_Destination
        parameters(RfcConfigParameters.AppServerHost) = App.Configuration.RFC_AppServerHost
        parameters(RfcConfigParameters.User) = App.Configuration.RFC_UserId
        parameters(RfcConfigParameters.Password) = App.Configuration.RFC_Password
        inMemoryDestinationConfiguration.AddOrEditDestination(parameters)
    End Sub

End Class
