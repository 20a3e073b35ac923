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

    Private Function FindStation(StnMaster As StationMaster) As StationInfo
        SyncLock Stations
            Return Stations.Find(Function(s) s.Station.Name = StnMaster.Name)
        End SyncLock
    End Function

    Private Sub OnClientConnectionChanged(StnMaster As StationMaster, IsLoggedOn As Boolean)
        Dim info = FindStation(StnMaster)
        If info Is Nothing Then Return
        info.Station = StnMaster
        info.IsLoggedOn = IsLoggedOn
        RaiseEvent StationChanged(StationEventType.ConnectionChanged, info)
    End Sub

    Private Sub OnClientStatusUpdate(StnMaster As StationMaster, StnStatus As StationStatus)
        Dim info = FindStation(StnMaster)
        If info Is Nothing Then Return
        info.Status = StnStatus
        RaiseEvent StationChanged(StationEventType.StatusUpdated, info)
    End Sub

    Private Sub OnClientTransactionReceived(StnMaster As StationMaster, TransactionType As String)
        Dim info = FindStation(StnMaster)
        If info Is Nothing Then Return
        info.LastTransaction = TransactionType
        RaiseEvent StationChanged(StationEventType.TransactionReceived, info)
    End Sub

    Private Sub OnDatabaseConnectionStateChanged(Status As ServiceStatus)
        SyncLock DatabaseStatuses
            If Not DatabaseStatuses.Contains(Status) Then DatabaseStatuses.Add(Status)
        End SyncLock
        RaiseEvent DatabaseConnectionStateChanged(Status)
    End Sub

End Module
