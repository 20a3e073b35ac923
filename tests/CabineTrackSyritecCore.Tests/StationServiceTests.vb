Imports RenleTro.CabineTrack.Syritec.Core

''' <summary>
''' The station calls, each through a WCF client against the running service. Stations are signed in by giving
''' them a token in the database, as a sign-in would: the licence check stays in force.
''' </summary>
<Collection("Service")>
Public Class StationServiceTests

    Private ReadOnly Db As SqlServerStandIn
    Private ReadOnly Service As ServiceProcess

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test repoints the settings at the shared
    ''' database's port before calling the service.
    ''' </summary>
    Public Sub New(Running As RunningService)
        Db = Running.Db
        Service = Running.Service
        TestSettings.UseThisMachine(Db.Port)
    End Sub

    ''' <summary>
    ''' Each call adds a new station with a fresh GUID token and returns that name through ByRef, so
    ''' tests never share a station and row counts cover only their own writes.
    ''' </summary>
    Private Function SignedIn(ByRef Name As String) As String
        Dim token = Guid.NewGuid().ToString()
        Name = Db.AddStation(AuthToken:=token)
        Return token
    End Function

    Private Function Rows(Name As String, Optional Where As String = "1 = 1") As Integer
        Return CInt(Db.Scalar("Select count(*) from TagObservations where StationName = @name and " & Where, {"@name", Name}))
    End Function

    <Fact>
    Public Sub VersionIsTheProgramsVersion()
        Assert.Equal("1.0.0.0", Service.Station().GetVersion())
    End Sub

    <Fact>
    Public Sub SignInIsRefusedByTheLicenceAndUnknownKeysAreNotAuthorized()
        Dim licensed = Db.AddStation(LicenseKey:="LICENCE")
        Dim unlicensed = Db.AddStation()
        ' The service answers from its own station list, so it must reload after the two stations
        ' are added straight to the database.
        Assert.True(Service.UI().UpdateStationList())
        Dim embedded = Service.Embedded()
        ' Activation keys are the station name plus "-KEY"; the licensed station is refused with
        ' InvalidLicense, while the unlicensed one and an unknown key both get NotAuthorized.
        Assert.Equal(ErrorCode.InvalidLicense, embedded.AuthenticateStation(licensed & "-KEY").ErrCode)
        Assert.Equal(ErrorCode.NotAuthorized, embedded.AuthenticateStation(unlicensed & "-KEY").ErrCode)
        Assert.Equal(ErrorCode.NotAuthorized, embedded.AuthenticateStation("no such key").ErrCode)
        ' A refused sign-in leaves AuthToken null, and neither station shows as logged on.
        Assert.True(IsDBNull(Db.Scalar("Select AuthToken from StationMaster where Name = @name", {"@name", licensed})))
        Assert.DoesNotContain(Service.UI().GetAllStations(), Function(s) s.IsLoggedOn AndAlso (s.Station.Name = licensed OrElse s.Station.Name = unlicensed))
    End Sub

    <Fact>
    Public Sub LogOffClearsTheToken()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        ' Logging off an unknown token raises nothing at the client, and the next call still
        ' clears the real station's token.
        Service.Embedded().StationLogOff("unknown token")
        Service.Embedded().StationLogOff(token)
        Assert.True(IsDBNull(Db.Scalar("Select AuthToken from StationMaster where Name = @name", {"@name", name})))
    End Sub

    <Fact>
    Public Sub ObservationIsWritten()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        ' Item tag 1001 is stored with SeqId '0000001001', keeping the leading zeros of its
        ' ten-digit sequence.
        Assert.False(Service.Embedded().LogObservation(token, Read(ItemTag(1001))).IsError)
        Assert.Equal(1, Rows(name, "SeqId = '0000001001'"))
        ' On this call an unknown token gives ErrorCode.Unknown, not NotAuthorized.
        Assert.Equal(ErrorCode.Unknown, Service.Embedded().LogObservation("unknown token", Read(ItemTag(1001))).ErrCode)
    End Sub

    <Fact>
    Public Sub ScanGivesTheErpsOutcomeAndIsWrittenWithIt()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        Dim response = Service.Station().LogScanObservation(token, Read(ItemTag(1001)))
        Assert.False(response.IsError)
        Assert.Equal("OK", response.Outcome)
        Assert.Equal("CAB-W3012", response.MATNR)
        Assert.Equal("0000001001", response.SeqNo)
        ' Code1 holds the outcome and the ERP message joined by a dash, here 'OK-Sequence 1001
        ' found'.
        Assert.Equal(1, Rows(name, "Code1 = 'OK-Sequence 1001 found'"))
        ' Input that is not a tag is answered with MsgResponseErrUnknown instead of an exception.
        Assert.Equal(ErrorCode.MsgResponseErrUnknown, Service.Station().LogScanObservation(token, Read("NOT A TAG")).ErrCode)
    End Sub

    <Fact>
    Public Sub PortalAnswersEachTagAndWritesEach()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        ' Each tag gets its own response in the order sent: 1002 is OK and 998 is ERROR, and both
        ' are written.
        Dim response = Service.Station().LogPortalObservation(token, New List(Of Observation) From {Read(ItemTag(1002)), Read(ItemTag(998))})
        Assert.False(response.IsError)
        Assert.Equal({"OK", "ERROR"}, response.lstScanObsvResp.Select(Function(r) r.Outcome))
        Assert.Equal("CAB-B1524", response.lstScanObsvResp(0).MATNR)
        Assert.Equal(2, Rows(name))
        ' An unknown token fails the whole call with MsgResponseErrUnknown.
        Assert.Equal(ErrorCode.MsgResponseErrUnknown, Service.Station().LogPortalObservation("unknown token", New List(Of Observation) From {Read(ItemTag(1002))}).ErrCode)
        ' A label tag is no item tag (it decodes to Nothing): it is answered and written without SAP's rows.
        Dim mixed = Service.Station().LogPortalObservation(token, New List(Of Observation) From {Read(LabelTag("500002")), Read(ItemTag(1001))})
        Assert.Equal({Nothing, "OK"}, mixed.lstScanObsvResp.Select(Function(r) r.Outcome))
        Assert.False(Service.Station().LogPortalObservation(token, New List(Of Observation) From {Read(LabelTag("500002"))}).IsError)
        ' The mixed call and the lone call each wrote one label-tag read, which gives two rows
        ' with a null SeqId.
        Assert.Equal(2, Rows(name, "SeqId is null"))
    End Sub

    <Fact>
    Public Sub ShippingScanGivesTheLabelAndWhatIsLeftOnItsTruck()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        ' Label 600001 on truck T200 is expected to return ReturnCode 0 and three boxes, with
        ' labels 600002 and 600003 and their customers still left.
        Dim response = Service.Station().LogScanObservationShipping(token, "T200", " "c, "P"c, Read(LabelTag("600001")))
        Assert.False(response.IsError)
        Assert.Equal(0, response.ReturnCode)
        Assert.Equal("T200", response.TruckNum)
        Assert.Equal(3, response.Boxes)
        Assert.Equal({"600002", "600003"}, response.ObsWhatsLeft.Select(Function(left) left.LabelNum))
        Assert.Equal({"C2003", "C2004"}, response.ObsWhatsLeft.Select(Function(left) left.CustomerNum))
        ' The row keeps the label as SeqId, and Code1 starts with the return code followed by " -
        ' ".
        Assert.Equal(1, Rows(name, "SeqId = '600001' and Code1 like '0 - %'"))
        Assert.Equal(ErrorCode.ERROR_BAD_PARAMETERS, Service.Station().LogScanObservationShipping(token, "T200", " "c, "P"c, Read("NOT A TAG")).ErrCode)
    End Sub

    <Fact>
    Public Sub DockDoorScanIsWrittenButOneMoreWhatsLeftOnlyAsksTheErp()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        Dim station = Service.Station()
        ' The plain dock-door scan is written, but the OneMoreWhatsLeft scan only queries the ERP:
        ' its message names 500003, and the station's single row is the one for 500002.
        Assert.Equal(0, station.LogScanObservationDockDoor(token, "T100", "01", "P"c, Read(LabelTag("500002"))).ReturnCode)
        Dim oneMore = station.LogScanObservationDockDoor(token, "T100", "02", PickPak.OneMoreWhatsLeft, Read(LabelTag("500003")))
        Assert.False(oneMore.IsError)
        Assert.Contains("500003", oneMore.Message)
        Assert.Equal(1, Rows(name))
        Assert.Equal(1, Rows(name, "SeqId = '500002'"))
        ' An unknown token gives ServerError here.
        Assert.Equal(ErrorCode.ServerError, station.LogScanObservationDockDoor("unknown token", "T100", "01", "P"c, Read(LabelTag("500002"))).ErrCode)
    End Sub

    <Fact>
    Public Sub MalfunctionJunctionScanUsesTheEpcDataAndIsWritten()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        ' The read starts from an item tag, and its EPCData is then replaced with a label tag; the
        ' response and the row follow EPCData, giving ReturnCode 4 and SeqId 999999.
        Dim read = Observations.Read(ItemTag(1001))
        read.EPCData = LabelTag("999999")
        Dim response = Service.Station().LogScanObservationMalfuncJunc(token, read)
        Assert.False(response.IsError)
        Assert.Equal(4, response.ReturnCode)
        Assert.Equal(1, Rows(name, "SeqId = '999999' and Code1 like '4 - %'"))
        ' When the same read carries a non-tag EPCData, the call gives ERROR_BAD_PARAMETERS.
        read.EPCData = "NOT A TAG"
        Assert.Equal(ErrorCode.ERROR_BAD_PARAMETERS, Service.Station().LogScanObservationMalfuncJunc(token, read).ErrCode)
    End Sub

    <Fact>
    Public Sub InitializationIsWrittenWithItsTagValue()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        ' The 96-bit tag is stored with filter 7 and TagValue 1234, which is hex 4D2.
        Assert.False(Service.Station().LogInitialization(token, Read("C3070000" & "00000000000004D2")).IsError)
        Assert.Equal(1, Rows(name, "TagValue = 1234 and FilterType = 7"))
        ' A read dated Date.MinValue fails with DbUpdateFailure and adds no row, so the count
        ' stays at one.
        Assert.Equal(ErrorCode.DbUpdateFailure, Service.Station().LogInitialization(token, Read("C3070000" & "00000000000004D2", Date.MinValue)).ErrCode)
        Assert.Equal(1, Rows(name))
        Assert.Equal(ErrorCode.ServerError, Service.Station().LogInitialization("unknown token", Read("C3070000" & "00000000000004D2")).ErrCode)
    End Sub

    <Fact>
    Public Sub TableEntriesAreInsertedUpdatedAndRead()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        Dim station = Service.Station()
        ' A random table name starting with T keeps this test's entry apart from other runs,
        ' because the lookup by name expects exactly one entry.
        Dim table = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Assert.False(station.TableMaster_Insert(token, New TableMaster With {.TableName = table, .TableEntry = "Red", .Status = "A", .TimeStamp = #12/15/2026#}).IsError)
        ' The entry is read back to learn the RecordId the database gave it, and the update and
        ' the lookup by id both need that id.
        Dim inserted = station.TableMaster_GetByTableName(token, table).TableMasterList.Single()
        Assert.Equal("Red", inserted.TableEntry)
        inserted.TableEntry = "Blue"
        Assert.False(station.TableMaster_Update(token, inserted).IsError)
        Assert.Equal("Blue", station.TableMaster_GetByRecordId(token, inserted.RecordId).TableMasterList.Single().TableEntry)
        Assert.Contains(station.TableMaster_GetAll(token).TableMasterList, Function(entry) entry.RecordId = inserted.RecordId)
        ' No entry has RecordId 999999, so updating it gives DbUpdateFailure and reading it gives
        ' ServerError.
        inserted.RecordId = 999999
        Assert.Equal(ErrorCode.DbUpdateFailure, station.TableMaster_Update(token, inserted).ErrCode)
        Assert.Equal(ErrorCode.ServerError, station.TableMaster_GetByRecordId(token, 999999).ErrCode)
    End Sub

    <Fact>
    Public Sub StatusIsTakenFromASignedInStationOnly()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        Assert.False(Service.Station().SetStationStatus(token, New StationStatus()).IsError)
        ' An unknown token gives NotSet.
        Assert.Equal(ErrorCode.NotSet, Service.Station().SetStationStatus("unknown token", New StationStatus()).ErrCode)
    End Sub

    <Fact>
    Public Sub ActivityListsAStationsReadsNewestFirst()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        Dim station = Service.Station()
        ' The reads at 9:00 and 11:00 come back with 11:00 first, ordered by the ObservationTime
        ' passed to Read.
        station.LogScanObservation(token, Read(ItemTag(1001), #12/15/2026 9:00:00#))
        station.LogScanObservation(token, Read(ItemTag(1002), #12/15/2026 11:00:00#))
        Dim activity = station.GetStationActivity(token, name)
        Assert.False(activity.IsError)
        Assert.Equal({#12/15/2026 11:00:00#, #12/15/2026 9:00:00#}, activity.RFIDTagReadInfoList.Select(Function(r) r.ObservationTime))
        ' A station name with no reads gives NoRecord.
        Assert.Equal(ErrorCode.NoRecord, station.GetStationActivity(token, "nobody").ErrCode)
    End Sub

    <Fact>
    Public Sub SubscriberIsToldOfAnotherStationsObservation()
        ' TagReads gathers callbacks. Subscribing before the embedded call lets that observation
        ' reach this client, and the client waits up to ten seconds for it.
        Dim reads As New TagReads()
        Service.Station(reads).Subscribe()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        Assert.False(Service.Embedded().LogObservation(token, Read(ItemTag(1002))).IsError)
        Dim info As RFIDTagReadInfo = Nothing
        Assert.True(reads.Received.TryTake(info, 10000))
        Assert.Equal(ItemTag(1002), info.EPCData)
        Assert.Equal(name, info.StationName)
    End Sub

    <Fact>
    Public Sub EmbeddedReaderGetsTheIdsOfAListAndScans()
        Dim name As String = Nothing
        Dim token = SignedIn(name)
        Dim embedded = Service.Embedded()
        Assert.Equal("1.0.0.0", embedded.GetVersion())
        ' List 80001 is expected to hold labels 500001 and 500002, while list 1 gives NotFound.
        Assert.Equal({"500001", "500002"}, embedded.GetIdsByListNum(token, 80001).Ids)
        Assert.Equal(ErrorCode.NotFound, embedded.GetIdsByListNum(token, 1).ErrCode)
        Assert.Equal("OK", embedded.LogScanObservation(token, Read(ItemTag(1001))).Outcome)
    End Sub

End Class
