' Serves the management UI. Station listing and editing calls go to SystemManager or
' CabineTrackCoreService, and duplex clients can subscribe to hear about station changes and
' database status changes. A shared constructor hooks SystemManager's two events once. Each
' handler walks the shared subscriber list under its lock, calls every callback and collects any
' that throw. Failed callbacks are unsubscribed only after the loop and lock end, because removing
' from a List while For Each enumerates it throws.
Imports System.ServiceProcess
Imports System.ServiceModel.Description
Imports System.ServiceModel.Discovery
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Logger


Public Class CabineTrackCoreUIService
    Implements ICoreUIService


    'Events

    'Provides event callback for subscribers
    Private Shared clientCallbacks As New List(Of ICoreUIServiceEvents)

    'Service Config and metadata Events

    Shared Sub New()
        'Forwards UI Events
        AddHandler SystemManager.StationChanged, AddressOf OnStationChanged
        ' A shared constructor runs once, before first use of the type, so the handlers are
        ' attached once however many service instances WCF creates.
        AddHandler SystemManager.DatabaseConnectionStateChanged, AddressOf OnDatabaseConnectionStateChanged
    End Sub

    '-- forward station change event to subscribers
    Private Shared Sub OnStationChanged(EvType As StationEventType, Station As StationInfo)

        ' Any exception from a callback, not only a communication failure, marks that subscriber
        ' for removal.
        Dim lstDeadCallbacks As New List(Of ICoreUIServiceEvents)

        SyncLock clientCallbacks
            For Each cb In clientCallbacks
                Try
                    ' Calls are made inside the lock, so a slow subscriber delays the others and
                    ' holds up Subscribe and Unsubscribe until it returns.
                    cb.StationChanged(EvType, Station)
                Catch objCommEx As ServiceModel.CommunicationException
                    lstDeadCallbacks.Add(cb)
                    AppLogger.LogMsg(LogLevel.Warn, "StationChanged: " &
                        "Exception, removing from event list: " & objCommEx.Message & objCommEx.StackTrace)
                Catch ex As Exception
                    lstDeadCallbacks.Add(cb)
                    AppLogger.LogMsg(LogLevel.Error, "StationChanged: " &
                  "Unknown exception, removing from event list: {0}", ex.ToString)
                End Try

            Next
        End SyncLock

        ' Runs outside the lock; UnSubscribeEvent takes the lock again for each callback.
        RemoveDeadCallBacks(lstDeadCallbacks)

    End Sub

    '-- forward database connection change changed event to subscribers
    Private Shared Sub OnDatabaseConnectionStateChanged(DBStatus As ServiceStatus)

        'Bail if shutting down
        If DisposedCalled Then Exit Sub

        Dim lstDeadCallbacks As New List(Of ICoreUIServiceEvents)

        SyncLock clientCallbacks
            For Each cb In clientCallbacks
                ' Logged once per subscriber, so nothing is traced when nobody is subscribed.
                AppLogger.LogMsg(LogLevel.Trace, "ServiceStateCHanged {0} = {1}. isopen: {2}", DBStatus.ServiceName, DBStatus.state.ToString, DBStatus.IsOpen.ToString)
                Try
                    cb.ServiceStateChanged(DBStatus)
                Catch objCommEx As ServiceModel.CommunicationException
                    lstDeadCallbacks.Add(cb)
                    AppLogger.LogMsg(LogLevel.Warn, "ServiceStateChanged: " &
                        "Exception, removing from event list: " & objCommEx.Message & objCommEx.StackTrace)
                Catch ex As Exception
                    lstDeadCallbacks.Add(cb)
                    AppLogger.LogMsg(LogLevel.Error, "ServiceStateChanged: " &
                  "Unknown exception, removing from event list: " & ex.ToString)
                End Try
            Next
        End SyncLock

        RemoveDeadCallBacks(lstDeadCallbacks)

    End Sub

    'UI Support

    Public Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return My.Application.Info.Version.ToString()
    End Function

    ''' <summary>
    ''' Only valid inside a duplex call. A client that calls this twice is listed once.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreUIService.Subscribe

        'Create object to handle callbacks
        SubscribeEvent(ServiceModel.OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents))

    End Sub

    ''' <summary>
    ''' Removes the caller's callback channel; for a client that never subscribed this changes
    ''' nothing.
    ''' </summary>
    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe

        'Get callback object
        UnSubscribeEvent(ServiceModel.OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents))

    End Sub

    Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations

        Return SystemManager.GetAllStations()

    End Function

    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList

        Return SystemManager.UpdateStationList()

    End Function

    Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses

        Return SystemManager.GetDatabaseStatus

    End Function

    ''' <summary>
    ''' Returns Nothing rather than a partial list when GetStationMasterList reports failure, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList

        Dim lst As List(Of StationMaster) = Nothing

        If Not CabineTrackCoreService.GetStationMasterList(lst) Then
            lst = Nothing
        End If

        Return lst

    End Function

    ''' <summary>
    ''' Insert, update and delete return the core service's flag unchanged. For insert and delete,
    ''' True means exactly one row was affected.
    ''' </summary>
    Public Function InsertStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation

        Return CabineTrackCoreService.InternalInsertStation(StnMaster)

    End Function

    Public Function UpdateStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation

        Return CabineTrackCoreService.UpdateStationMaster(StnMaster)

    End Function

    Public Function DeleteStation(LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation

        Return CabineTrackCoreService.InternalDeleteStation(LineNumber)

    End Function


    'UI Callbacks

    Private Sub SubscribeEvent(cb As ICoreUIServiceEvents)

        ' A Nothing callback is never stored, so the broadcast loops need no null check.
        SyncLock clientCallbacks

            'Add to list
            If (cb IsNot Nothing) AndAlso Not clientCallbacks.Contains(cb) Then
                clientCallbacks.Add(cb)
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Shared, unlike SubscribeEvent, so RemoveDeadCallBacks can call it from the shared event
    ''' handlers.
    ''' </summary>
    Private Shared Sub UnSubscribeEvent(cb As ICoreUIServiceEvents)
        SyncLock clientCallbacks
            Try
                clientCallbacks.Remove(cb)
            Catch ex As Exception
                'Don't want to tank for a UI callback error
            End Try

        End SyncLock
    End Sub

    ''' <summary>
    ''' Called by both event handlers after their loops; each removal locks the list separately.
    ''' </summary>
    Private Shared Sub RemoveDeadCallBacks(lstDeadCallbacks As List(Of ICoreUIServiceEvents))
        'Clean dead callbacks

        If lstDeadCallbacks.Count > 0 Then
            For Each cb In lstDeadCallbacks
                'Cleanup dead callback
                Try
                    UnSubscribeEvent(cb)
                Catch ex As Exception
                    'Don't want to tank for a UI callback error
                End Try
            Next

            lstDeadCallbacks.Clear()
        End If
    End Sub

End Class
