' Supplies SAP .NET Connector destination settings from an in-memory dictionary. The connector
' looks up destinations through GetParameters. Because ChangeEventsSupported returns True, it also
' listens to ConfigurationChanged, which is raised when an existing destination is replaced or one
' is removed. Adding a destination under a new name raises no event.
Imports SAP.Middleware.Connector

Public Class InMemoryDestinationConfiguration
    Implements IDestinationConfiguration

    ' This event is raised to signal that a given entry in the configuration has been changed or deleted.
    Public Event ConfigurationChanged As RfcDestinationManager.ConfigurationChangeHandler Implements IDestinationConfiguration.ConfigurationChanged

    ''' <summary>
    ''' Keyed by each destination's Name parameter; a later AddOrEditDestination with the same name
    ''' replaces the entry.
    ''' </summary>
    Public availableDestinations As New Dictionary(Of String, RfcConfigParameters)

    ''' <summary>
    ''' Returns Nothing for an unknown name, because TryGetValue leaves para at its default.
    ''' </summary>
    Public Function GetParameters(destinationName As String) As RfcConfigParameters Implements IDestinationConfiguration.GetParameters

        Dim para As RfcConfigParameters = Nothing
        availableDestinations.TryGetValue(destinationName, para)
        Return para

    End Function

    Public Function ChangeEventsSupported() As Boolean Implements IDestinationConfiguration.ChangeEventsSupported
        Return True
    End Function

    Public Sub AddOrEditDestination(parameters As RfcConfigParameters)

        Dim name = parameters(RfcConfigParameters.Name)

        If availableDestinations.ContainsKey(name) Then

            ' The CHANGED event is raised before the dictionary is updated, carrying the new
            ' parameters in its args.
            Dim e As New RfcConfigurationEventArgs(RfcConfigParameters.EventType.CHANGED, parameters)
            Console.WriteLine("{0}" & vbLf, e.ToString, name)
            RaiseEvent ConfigurationChanged(name, e)

        End If

        availableDestinations(name) = parameters

        Dim desc As String = ""

        ' Falls back to fixed text when no description parameter is set, since TryGetValue would
        ' leave desc as Nothing.
        If Not parameters.TryGetValue(RfcConfigParameters.Description, desc) Then
            desc = "no description"
        End If

        Console.WriteLine("Added/changed RFC destination '{0}' ({1})" & vbLf, name, desc)

    End Sub

    Public Sub RemoveDestination(name As String)

        If availableDestinations.Remove(name) Then
            Console.WriteLine("Removed RFC destination '{0}' from config file" & vbLf, name)
            Console.WriteLine("Raising ConfigurationChanged event for RFC destination '{0}'" & vbLf, name)
            ' DELETED is raised only when an entry was actually removed; an unknown name just
            ' prints a message.
            RaiseEvent ConfigurationChanged(name, New RfcConfigurationEventArgs(RfcConfigParameters.EventType.DELETED))

        Else
            Console.WriteLine("Unknown RFC destination, nothing deleted" & vbLf)

        End If

    End Sub


End Class
