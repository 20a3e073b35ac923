Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Logger

''' <summary>
''' Keeps what the monitoring UI is shown: each station with its sign-in state, last status and last transaction,
''' and the state of the databases. It listens to CabineTrackCoreService's events and raises its own for
''' CabineTrackCoreUIService to forward.
''' </summary>
Friend Module SystemManager

    Friend SAP_RFCs As SAP_RemoteFunctionCalls
    Friend DisposedCalled As Boolean

    Friend Event StationChanged(EvType As StationEventType, Station As StationInfo)
    Friend Event DatabaseConnectionStateChanged As ServiceStateChangedDelegate

    Private ReadOnly Stations As New List(Of StationInfo)
    Private ReadOnly DatabaseStatuses As New List(Of ServiceStatus)

    ''' <summary>
    ''' Listens to the service, loads the station list, tests both databases and connects to the ERP. Settings that
    ''' can't be used are logged and the service starts without that part.
    ''' </summary>
    Friend Sub Start()
        AddHandler CabineTrackCoreService.ClientConnectionChanged, AddressOf OnClientConnectionChanged
        AddHandler CabineTrackCoreService.ClientStatusUpdate, AddressOf OnClientStatusUpdate
        AddHandler CabineTrackCoreService.ClientTransactionReceived, AddressOf OnClientTransactionReceived
        AddHandler CabineTrackCoreService.DatabaseConnectionStateChanged, AddressOf OnDatabaseConnectionStateChanged
        Try
            UpdateStationList()
            CabineTrackCoreService.TestDBConnection(GlobalFunctions.CabineTrackConnectionString())
            CabineTrackCoreService.TestDBConnection(GlobalFunctions.CustomerConnectionString())
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Database settings can't be used: {0}", ex.Message)
        End Try
        Try
            SAP_RFCs = New SAP_RemoteFunctionCalls()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "ERP destination can't be used: {0}", ex.Message)
        End Try
    End Sub

    Friend Sub [Stop]()
        DisposedCalled = True
    End Sub

    Friend Function GetAllStations() As List(Of StationInfo)
        SyncLock Stations
            Return Stations.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Reloads the stations from the database; each keeps what was known of it. On failure the list stays.
    ''' </summary>
    Friend Function UpdateStationList() As Boolean
        Dim masters As List(Of StationMaster) = Nothing
        If Not CabineTrackCoreService.GetStationMasterList(masters) Then Return False
        SyncLock Stations
            Dim known = Stations.ToList()
            Stations.Clear()
            For Each master In masters
                Dim info = If(known.Find(Function(s) s.Station.Name = master.Name), New StationInfo())
                info.Station = master
                Stations.Add(info)
            Next
        End SyncLock
        Return True
    End Function

    Friend Function GetDatabaseStatus() As List(Of ServiceStatus)
        SyncLock DatabaseStatuses
            Return DatabaseStatuses.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Applies one station event to the station's info and tells the UI. A station not in the list is not tracked.
    ''' </summary>
    Private Sub OnStationEvent(StnMaster As StationMaster, EvType As StationEventType, Change As Action(Of StationInfo))
        Dim info As StationInfo
        SyncLock Stations
            info = Stations.Find(Function(s) s.Station.Name = StnMaster.Name)
        End SyncLock
        If info Is Nothing Then Return
        Change(info)
        RaiseEvent StationChanged(EvType, info)
    End Sub

    Private Sub OnClientConnectionChanged(StnMaster As StationMaster, IsLoggedOn As Boolean)
        OnStationEvent(StnMaster, StationEventType.ConnectionChanged, Sub(info)
                                                                          info.Station = StnMaster
                                                                          info.IsLoggedOn = IsLoggedOn
                                                                      End Sub)
    End Sub

    Private Sub OnClientStatusUpdate(StnMaster As StationMaster, StnStatus As StationStatus)
        OnStationEvent(StnMaster, StationEventType.StatusUpdated, Sub(info) info.Status = StnStatus)
    End Sub

    Private Sub OnClientTransactionReceived(StnMaster As StationMaster, TransactionType As String)
        OnStationEvent(StnMaster, StationEventType.TransactionReceived, Sub(info) info.LastTransaction = TransactionType)
    End Sub

    Private Sub OnDatabaseConnectionStateChanged(Status As ServiceStatus)
        SyncLock DatabaseStatuses
            If Not DatabaseStatuses.Contains(Status) Then DatabaseStatuses.Add(Status)
        End SyncLock
        RaiseEvent DatabaseConnectionStateChanged(Status)
    End Sub

End Module
