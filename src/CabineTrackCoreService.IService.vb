' Holds the station-table writes, the database connection check and the per-database status
' tracking for the core service, plus subscriber bookkeeping for station callbacks. Each database
' method here opens its connection through OpenConnection. OpenConnection records the outcome on
' one of two shared ServiceStatus objects, chosen by catalog name. DatabaseConnectionStateChanged
' is raised only when that object's open flag flips. Callback removal takes a list of failed
' subscribers and unsubscribes them one at a time, each under the list lock.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Discovery
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Logger
Imports MELLELIO.CabineTrack.TagStructure

Partial Public Class CabineTrackCoreService
    Implements ICoreService

    'Provides event callback for subscribers
    Private Shared clientCallbacks As List(Of ICoreServiceEvents)

    'Database connection states
    Private Shared CabineTrackDBStatus As New ServiceStatus("CabineTrack database", False, String.Empty)
    ''' <summary>
    ''' Both statuses start closed with no error. So the first successful OpenConnection for either
    ''' catalog raises DatabaseConnectionStateChanged, while a first failure raises nothing.
    ''' </summary>
    Private Shared CustomerDBStatus As New ServiceStatus("Customer database", False, String.Empty)

    ''' <summary>
    ''' Raised synchronously from SetServiceState with the ServiceStatus whose open flag just
    ''' changed, so handlers run on the thread that opened the connection.
    ''' </summary>
    Public Shared Event DatabaseConnectionStateChanged As ServiceStateChangedDelegate

    ''' <summary>
    ''' Inserts one station row from the StationMaster fields, stamped with the current local time.
    ''' Returns True only when exactly one row is affected. Returns False when the connection cannot
    ''' be opened or the command throws, and the exception message is logged.
    ''' </summary>
    Friend Shared Function InternalInsertStation(StnMaster As StationMaster) As Boolean

        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim strErr As String = ""
            If OpenConnection(conn, strErr) Then
                Try
                    Using cmd As New SqlCommand("", conn)
                        cmd.Parameters.AddWithValue("", StnMaster.Name)
                        cmd.Parameters.AddWithValue("", StnMaster.StationType)
                        cmd.Parameters.AddWithValue("", StnMaster.Description)
                        cmd.Parameters.AddWithValue("", DateTime.Now)
                        cmd.Parameters.AddWithValue("", StnMaster.ActivationKey)
                        cmd.Parameters.AddWithValue("", StnMaster.LicenseKey)
                        cmd.Parameters.AddWithValue("", StnMaster.TampDelay)
                        cmd.Parameters.AddWithValue("", StnMaster.TagMgrTimeOut)
                        cmd.Parameters.AddWithValue("", StnMaster.TagMgrDupTime)
                        ' Returning here leaves both Using blocks, which disposes the command and
                        ' the connection, so the explicit close below runs only on the failure
                        ' paths.
                        Return cmd.ExecuteNonQuery() = 1
                    End Using
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "", ex.Message)
                End Try
            End If

            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Using

        Return False

    End Function

    ''' <summary>
    ''' Deletes the station identified by LineNumber with the same open, execute and log pattern as
    ''' InternalInsertStation. Zero or several affected rows both count as failure.
    ''' </summary>
    Friend Shared Function InternalDeleteStation(LineNumber As String) As Boolean

        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim strErr As String = ""
            If OpenConnection(conn, strErr) Then
                Try
                    Using cmd As New SqlCommand("", conn)
                        cmd.Parameters.Add(New SqlParameter("", LineNumber))
                        Return cmd.ExecuteNonQuery() = 1
                    End Using
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "", ex.Message)
                End Try
            End If

            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Using

        Return False

    End Function

    ''' <summary>
    ''' Opens and immediately closes a connection to check it can be reached, then logs the data
    ''' source and the outcome. Because it goes through OpenConnection, a string naming a configured
    ''' catalog also updates that database's status and may raise the state-change event.
    ''' </summary>
    Friend Shared Function TestDBConnection(ConnectionString As String) As Object

        Dim blnOpen As Boolean = False
        Dim strSource As String = ""

        Using conn As New SqlConnection(ConnectionString)
            Dim strErr As String = ""
            ' DataSource comes from the connection string, so it is read before opening and is
            ' logged even when the open fails.
            strSource = conn.DataSource
            blnOpen = OpenConnection(conn, strErr)
            conn.Close()
        End Using

        AppLogger.LogMsg(LogLevel.Warn, "", strSource, blnOpen.ToString)

        Return blnOpen

    End Function

    ''' <summary>
    ''' Stores the ErrMsg passed in on every call, but fires the event only on a transition, for
    ''' example False to True after a reconnect. Repeated failures just update the text and log.
    ''' </summary>
    Private Shared Sub SetServiceState(Status As ServiceStatus, IsConnected As Boolean, ErrMsg As String)

        Status.ErrMsg = ErrMsg
        AppLogger.LogMsg(LogLevel.Warn, "", Status.ServiceName, Status.state.ToString, Status.IsOpen.ToString)

        If Status.IsOpen <> IsConnected Then
            Status.IsOpen = IsConnected
            RaiseEvent DatabaseConnectionStateChanged(Status)
        End If

    End Sub

    ''' <summary>
    ''' Opens Conn and turns any exception into ErrMsg and a log entry instead of throwing. It then
    ''' sends the result to the status of whichever configured catalog Conn names. A connection to
    ''' any other catalog only returns the flag.
    ''' </summary>
    Friend Shared Function OpenConnection(Conn As SqlConnection, Optional ByRef ErrMsg As String = "") As Boolean

        Dim blnOpen As Boolean = False

        Try
            Conn.Open()
            blnOpen = Conn.State = ConnectionState.Open
        Catch ex As Exception
            blnOpen = False
            ErrMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Error, "", ex.Message)
        End Try

        ' Database reflects the catalog in the connection string even when Open failed, so
        ' failures are recorded against the right status.
        Select Case Conn.Database
            Case App.Configuration.SQLCabineTrackInitialCatalog
                SetServiceState(CabineTrackDBStatus, blnOpen, ErrMsg)
            Case App.Configuration.SQLCustomerInitialCatalog
                SetServiceState(CustomerDBStatus, blnOpen, ErrMsg)
        End Select

        Return blnOpen

    End Function

    ''' <summary>
    ''' Reads the caller's address from the current WCF operation context, so it only works while a
    ''' service operation is executing.
    ''' </summary>
    Friend Shared Function GetClientAddress() As String

        Return TryCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty).Address

    End Function

    'Callbacks

    Private Sub SubscribeEvent(cb As ICoreServiceEvents)

        ' The lock on the shared subscriber list keeps concurrent subscribes and the removal path
        ' from interleaving.
        SyncLock CoreServiceEventClients
            ' A station that subscribes twice is listed once.
            If Not CoreServiceEventClients.Contains(cb) Then CoreServiceEventClients.Add(cb)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Removing a callback that is not listed leaves the list unchanged.
    ''' </summary>
    Private Shared Sub UnSubscribeEvent(cb As ICoreServiceEvents)

        SyncLock CoreServiceEventClients
            Try
                CoreServiceEventClients.Remove(cb)
            Catch ex As Exception
                'Don't want to tank for a callback error
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Unsubscribes each callback collected as failed, then empties the passed list.
    ''' </summary>
    Private Shared Sub RemoveDeadCallBacks(lstDeadCallbacks As List(Of ICoreServiceEvents))
        'Clean dead callbacks

        If lstDeadCallbacks.Count > 0 Then
            For Each cb In lstDeadCallbacks
                'Cleanup dead callback
                Try
                    UnSubscribeEvent(cb)
                Catch ex As Exception
                    'Don't want to tank for a callback error
                End Try
            Next

            lstDeadCallbacks.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Bundles an observation-log record id with the observation and its tag so they travel
    ''' together as one value. The empty constructor allows building it property by property.
    ''' </summary>
    Public Class RFCPortalCallData

        Public Property ObsvLogRecId As Long
        Public Property Obsv As Observation
        Public Property GaltatecTag As Tag128

        Public Sub New()
        End Sub

        Public Sub New(Id As Long, Observ As Observation, WBTag As Tag128)
            ObsvLogRecId = Id
            Obsv = Observ
            GaltatecTag = WBTag
        End Sub

    End Class

    ''' <summary>
    ''' Signatures for notifications about a station logging on or off, reporting a new status, and
    ''' submitting a transaction of a given type.
    ''' </summary>
    Public Delegate Sub ClientConnectionChangeDelegate(StnMaster As StationMaster, IsLoggedOn As Boolean)
    Public Delegate Sub ClientStatusUpdatedDelegate(StnMaster As StationMaster, StnStatus As StationStatus)
    Public Delegate Sub ClientTransactionReceivedDelegate(StnMaster As StationMaster, TransactionType As String)

End Class
