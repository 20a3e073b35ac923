Imports System.Data.SqlClient
Imports RenleTro.CabineTrack.Syritec.Core

''' <summary>
''' The "Database" collection gives every test here the one SqlServerStandIn fixture, so all tests
''' share one database and run one after another.
''' </summary>
<Collection("Database")>
Public Class DatabaseTests

    Private ReadOnly Db As SqlServerStandIn

    Public Sub New(Db As SqlServerStandIn)
        Me.Db = Db
        TestSettings.UseThisMachine(Db.Port)
    End Sub

    <Fact>
    Public Sub ConnectionOpensOnTheConfiguredDatabase()
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim errMsg = ""
            Assert.True(CabineTrackCoreService.OpenConnection(conn, errMsg))
            Assert.Equal("CabineTrack_Syritec", conn.Database)
            Assert.Equal("", errMsg)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedConnectionGivesFalseAndTheReason()
        ' FreePort hands back a port whose listener it has already stopped, so nothing is
        ' listening there and the connection is refused.
        App.Configuration.SQLCabineTrackDataSource = "127.0.0.1," & SqlServerStandIn.FreePort()
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim errMsg = ""
            Assert.False(CabineTrackCoreService.OpenConnection(conn, errMsg))
            Assert.NotEqual("", errMsg)
        End Using
    End Sub

    <Fact>
    Public Sub StationIsFoundByActivationKey()
        ' AddStation inserts type SCANNER, creation date 12/1/2026, TagMgrTimeOut 30 and a NULL
        ' licence key, which the assertions below read back; the NULL licence gives Nothing and
        ' the AuthTimestamp it never sets gives Date.MinValue.
        Dim name = Db.AddStation()
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            CabineTrackCoreService.OpenConnection(conn)
            Dim station = CabineTrackCoreService.GetStationMaster(conn, name & "-KEY")
            Assert.False(station.IsError)
            Assert.Equal(name, station.Name)
            Assert.Equal("SCANNER", station.StationType)
            Assert.Equal(#12/1/2026#, station.CreationDate)
            Assert.Equal(30, station.TagMgrTimeOut)
            Assert.Null(station.LicenseKey)
            Assert.Equal(Date.MinValue, station.AuthTimestamp)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownActivationKeyIsDenied()
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            CabineTrackCoreService.OpenConnection(conn)
            ' An unknown activation key gives a station flagged as an error with AccessDenied,
            ' whereas an unknown auth token further down gives Nothing.
            Dim station = CabineTrackCoreService.GetStationMaster(conn, "no such key")
            Assert.True(station.IsError)
            Assert.Equal(ErrorCode.AccessDenied, station.ErrCode)
        End Using
    End Sub

    <Fact>
    Public Sub StationIsFoundByItsTokenAndAnUnknownTokenFindsNone()
        Dim name = Db.AddStation(AuthToken:="token-" & Guid.NewGuid().ToString())
        ' The token is read back from the table, so the lookups use the value as stored.
        Dim token = CStr(Db.Scalar("Select AuthToken from StationMaster where Name = @name", {"@name", name}))
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            CabineTrackCoreService.OpenConnection(conn)
            Assert.Equal(name, CabineTrackCoreService.GetStationByAuthToken(conn, token).Name)
            Assert.Null(CabineTrackCoreService.GetStationByAuthToken(conn, "unknown token"))
            Assert.Null(CabineTrackCoreService.GetStationByAuthToken(conn, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub ScanIsCommittedAndAScanThatFailsToWriteIsRolledBack()
        Dim token = Guid.NewGuid().ToString()
        Dim name = Db.AddStation(AuthToken:=token)
        ' Only this station's rows are counted, because other tests write observations into the
        ' same shared database.
        Dim rows = Function() CInt(Db.Scalar("Select count(*) from TagObservations where StationName = @name", {"@name", name}))
        Assert.False(CabineTrackCoreService.InternalLogScanObservation(token, Read(ItemTag(1001))).IsError)
        Assert.Equal(1, rows())
        ' An observation time of Date.MinValue makes the write fail with SystemComError, and the
        ' count staying at 1 shows that nothing from the failed scan was kept.
        Dim failed = CabineTrackCoreService.InternalLogScanObservation(token, Read(ItemTag(1001), Date.MinValue))
        Assert.Equal(ErrorCode.SystemComError, failed.ErrCode)
        Assert.Equal(1, rows())
    End Sub

    <Fact>
    Public Sub StationListHoldsEveryStation()
        Dim first = Db.AddStation()
        Dim second = Db.AddStation()
        Dim stations As List(Of StationMaster) = Nothing
        Assert.True(CabineTrackCoreService.GetStationMasterList(stations))
        ' Contains is used rather than an exact list, because the shared database also holds
        ' stations added by other tests.
        Assert.Contains(stations, Function(s) s.Name = first AndAlso s.ActivationKey = first & "-KEY")
        Assert.Contains(stations, Function(s) s.Name = second)
    End Sub

    <Fact>
    Public Sub StationUpdateChangesOnlyAKnownStation()
        Dim name = Db.AddStation()
        Dim station As New StationMaster With {.Name = name, .StationType = "PORTAL", .Description = "Dock 4", .ActivationKey = name & "-NEW", .TampDelay = 9, .TagMgrTimeOut = 8, .TagMgrDupTime = 7}
        Assert.True(CabineTrackCoreService.UpdateStationMaster(station))
        ' The row is found by the new activation key, so the update changed the key as well as the
        ' type.
        Assert.Equal("PORTAL", Db.Scalar("Select Type from StationMaster where ActivationKey = @key", {"@key", name & "-NEW"}))
        station.Name = "nobody"
        ' A name that matches no row makes the update return False.
        Assert.False(CabineTrackCoreService.UpdateStationMaster(station))
    End Sub

End Class
