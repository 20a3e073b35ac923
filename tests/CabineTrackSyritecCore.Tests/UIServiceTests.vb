Imports RenleTro.CabineTrack.Syritec.Core

''' <summary>
''' The monitoring UI's calls, each through a WCF client against the running service.
''' </summary>
<Collection("Service")>
Public Class UIServiceTests

    Private ReadOnly Db As SqlServerStandIn
    Private ReadOnly Service As ServiceProcess

    Public Sub New(Running As RunningService)
        Db = Running.Db
        Service = Running.Service
        TestSettings.UseThisMachine(Db.Port)
    End Sub

    <Fact>
    Public Sub StationAddedLaterIsListedOnceTheListIsUpdated()
        Dim name = Db.AddStation()
        Dim ui = Service.UI()
        ' A station added to the database appears only after UpdateStationList. It is then listed
        ' as logged off, with activation key name plus "-KEY".
        Assert.DoesNotContain(ui.GetAllStations(), Function(s) s.Station.Name = name)
        Assert.True(ui.UpdateStationList())
        Assert.Contains(ui.GetAllStations(), Function(s) s.Station.Name = name AndAlso Not s.IsLoggedOn)
        Assert.Contains(ui.GetStationList(), Function(s) s.Name = name AndAlso s.ActivationKey = name & "-KEY")
    End Sub

    <Fact>
    Public Sub BothDatabasesAreReportedOpen()
        Dim statuses = Service.UI().GetServiceStatuses()
        ' One status comes back for each database the settings name, CabineTrack and Customer, and
        ' both must be open.
        Assert.Equal(2, statuses.Count)
        Assert.All(statuses, Sub(status) Assert.True(status.IsOpen))
    End Sub

    <Fact>
    Public Sub StationUpdateChangesAKnownStationOnly()
        Dim name = Db.AddStation()
        Dim ui = Service.UI()
        Dim station = ui.GetStationList().Single(Function(s) s.Name = name)
        station.Description = "Dock door 4"
        Assert.True(ui.UpdateStation(station))
        Assert.Equal("Dock door 4", ui.GetStationList().Single(Function(s) s.Name = name).Description)
        ' With a name that no station has, UpdateStation answers False.
        station.Name = "nobody"
        Assert.False(ui.UpdateStation(station))
    End Sub

    <Fact>
    Public Sub InsertAndDeleteKeepTheirEmptySqlAndAnswerFalse()
        Dim ui = Service.UI()
        ' Both calls answer False even for a plain new station and a simple id.
        Assert.False(ui.InsertStation(New StationMaster With {.Name = "new"}))
        Assert.False(ui.DeleteStation("1"))
    End Sub

    <Fact>
    Public Sub SubscriberIsToldWhenAStationSetsItsStatus()
        Dim changes As New StationChanges()
        Dim ui = Service.UI(changes)
        ' The subscription comes first so the status change reaches this client, and the list is
        ' reloaded so the service knows the new station.
        ui.Subscribe()
        Dim token = Guid.NewGuid().ToString()
        Dim name = Db.AddStation(AuthToken:=token)
        Assert.True(ui.UpdateStationList())
        Assert.False(Service.Station().SetStationStatus(token, New StationStatus()).IsError)
        Dim change As KeyValuePair(Of StationEventType, StationInfo)
        ' Other tests may change statuses at the same time, so changes are taken until one names
        ' this station, with a wait of up to ten seconds for each.
        Do
            Assert.True(changes.Received.TryTake(change, 10000))
        Loop Until change.Value.Station.Name = name
        Assert.Equal(StationEventType.StatusUpdated, change.Key)
        Assert.NotNull(change.Value.Status)
    End Sub

End Class
