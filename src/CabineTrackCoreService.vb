' Implements the core WCF service that stations call to authenticate, log off and report RFID tag
' observations; the authentication, log-off and observation methods delegate to shared Internal
' functions that other code in the assembly can also call. Authentication looks up the station by
' activation key, checks its license and stores a new GUID auth token, and later calls find the
' station by that token. A committed observation raises the shared RFIDTagRead event, which the
' static constructor routes to OnRFIDTagRead, pushing the tag to every client that subscribed a
' callback channel. Connection changes are announced through the shared ClientConnectionChanged
' event.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceProcess
Imports LogicNP.CryptoLicensing
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Logger
Imports wwUtils


Partial Public Class CabineTrackCoreService
    Implements ICoreService

    ''' <summary>
    ''' These events are Shared, so handlers attached once receive notifications from every service
    ''' instance, whatever instance mode the host uses.
    ''' </summary>
    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate
    Public Shared Event DBConnectionStateChange As ServiceStateChangedDelegate
    Public Shared Event RFIDTagRead As RFIDTagReadDelegate
    ''' <summary>
    ''' Callback channels registered through Subscribe; this list is shared across service
    ''' instances, and OnRFIDTagRead locks on it while iterating.
    ''' </summary>
    Shared CoreServiceEventClients As New List(Of ICoreServiceEvents)
    Private Const CNPublicKey As String =
        "AAACgACwEToiMqJZu/IKBmu/KV41sfSydIQwTzul3pulbkD8gelQlmEKXK+edrsLpDvEp1ZaH3J9l0c1v/2t4gVIYT5ui/f+5OPr4RQ6HpCU4JmE4MfLM/TpMWRJshZzsU8zO4t2BII9VGMLw9Zc6zu/eGe0ZP4pQW4NACJ9TaiLF6/sqQMAAQAB"
    ''' <summary>
    ''' Both statuses start as not-set, with "App startup" as their description, until something
    ''' updates them.
    ''' </summary>
    Shared lastLEDMUEP As New ServiceStatus(
        "App startup", False, String.Empty)
    Shared lastLEDMainCase As New ServiceStatus(
        "App startup", False, String.Empty)
    Protected DefaultDate As Date = #1/1/1901#
    Protected Shared TestData As New ScanObservationResponse()

    ''' <summary>
    ''' Wires the shared RFIDTagRead event to the broadcaster once per AppDomain, so raising it
    ''' after a committed observation fans out to all subscribed clients.
    ''' </summary>
    Shared Sub New()
        AddHandler RFIDTagRead, AddressOf OnRFIDTagRead
    End Sub

    Friend Shared Sub OnClientConnectionChanged(ByVal Client As StationMaster, ByVal IsConnected As Boolean)
        RaiseEvent ClientConnectionChanged(Client, IsConnected)
    End Sub

    Public Function GetVersion() As String Implements ICoreService.GetVersion
        Return My.Application.Info.Version.ToString()
    End Function

    ''' <summary>
    ''' Registers the calling client's duplex callback channel, which only exists inside a WCF
    ''' operation, so this must be called through the service contract.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreService.Subscribe
        SubscribeEvent(OperationContext.Current.GetCallbackChannel(Of ICoreServiceEvents)())
    End Sub

    Public Sub Unsubscribe() Implements ICoreService.Unsubscribe
        UnSubscribeEvent(OperationContext.Current.GetCallbackChannel(Of ICoreServiceEvents)())
    End Sub

    ''' <summary>
    ''' Pushes the tag to each subscribed client; clients that throw are collected rather than
    ''' removed in the loop, because removing items from a List during For Each would throw.
    ''' </summary>
    Private Shared Sub OnRFIDTagRead(info As RFIDTagReadInfo)
        AppLogger.LogMsg(LogLevel.Debug, "RFIDTagRead:  {0}", info.EPCData)
        Dim fails As New List(Of ICoreServiceEvents)
        SyncLock CoreServiceEventClients
            For Each Client In CoreServiceEventClients
                Try
                    Client.RFIDTagRead(info)
                Catch ex1 As CommunicationException
                    fails.Add(Client)
                    AppLogger.LogMsg(LogLevel.Debug,
                                     "CabineTrackCoreService.RFIDTagRead: Communiction exception " & ex1.Message &
                                     ex1.StackTrace)
                Catch ex As Exception
                    'maybe the client is dead.  forgive me, Father.
                    fails.Add(Client)
                    AppLogger.LogMsg(LogLevel.Error, "CabineTrackCoreService.RFIDTagRead: {0}", ex.ToString())
                End Try
            Next
        End SyncLock
        ' Runs after the lock is released, handing over every client that failed during this
        ' broadcast.
        RemoveDeadCallBacks(fails)
    End Sub

    Public Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse _
        Implements ICoreService.AuthenticateStation
        Return InternalAuthenticateStation(ActivationKey)
    End Function

    ''' <summary>
    ''' Returns NotAuthorized for unknown or unlicensed stations, InvalidLicense when the key check
    ''' fails, DatabaseError when the connection or save fails, and a new auth token on success.
    ''' </summary>
    Friend Shared Function InternalAuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim clientIP As String = GetClientAddress()
        ' Starts as Unknown; each branch below either sets a specific error or clears it.
        Dim resp As New CoreAuthResponse(ErrorCode.Unknown, "")
        Dim station As StationMaster
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim openErr As String = ""
            If OpenConnection(conn, openErr) Then
                station = GetStationMaster(conn, ActivationKey)
                If station.IsError Then
                    ' AccessDenied from the lookup is reported to the client as NotAuthorized,
                    ' while other lookup errors pass through with their own code and message.
                    If station.ErrCode = ErrorCode.AccessDenied Then
                        resp.SetError(ErrorCode.NotAuthorized, "")
                        AppLogger.LogMsg(LogLevel.Error, "", clientIP, ActivationKey)
                    Else
                        resp.SetError(station.ErrCode, station.ErrMsg)
                    End If
                ElseIf String.IsNullOrEmpty(station.LicenseKey) Then
                    resp.SetError(ErrorCode.NotAuthorized, "")
                Else
                    Dim lic As New CryptoLicense(station.LicenseKey, "<license validation key>")
                    ' Authentication passes when the presented activation key equals the machine
                    ' code carried by the station's license, or when either of the two fixed-value
                    ' comparisons on the stored keys holds.
                    If ActivationKey = lic.MachineCodeAsString Or station.LicenseKey = "<master license key>" Or station.ActivationKey = "<master activation key>" Then
                        AppLogger.LogMsg(LogLevel.Debug, "", clientIP, ActivationKey)
                        resp.ClearError()
                        ' A fresh GUID is issued on every successful authentication and stored on
                        ' the station, so GetStationByAuthToken can match it in later
                        ' LogObservation and StationLogOff calls.
                        resp.AuthToken = Guid.NewGuid().ToString()
                        resp.StationType = station.StationType
                        station.AuthTimestamp = Date.Now
                        station.IPAddress = clientIP
                        station.AuthToken = resp.AuthToken
                        AppLogger.LogMsg(LogLevel.Debug, "")
                        ' If persisting the token fails, the response becomes DatabaseError, so
                        ' the connection event below reports the station as not connected.
                        If Not SaveStationAuth(conn, station) Then
                            resp.SetError(ErrorCode.DatabaseError, "")
                        Else
                            AppLogger.LogMsg(LogLevel.Debug, "", station.Name)
                        End If
                    Else
                        AppLogger.LogMsg(LogLevel.Error, "", clientIP, ActivationKey)
                        resp.SetError(ErrorCode.InvalidLicense, "")
                    End If
                End If
                AppLogger.LogMsg(LogLevel.Debug, "", station.Name, station.IsError.ToString())
                ' The connection event fires on both success and failure, with IsConnected
                ' false whenever the response carries an error.
                RaiseEvent ClientConnectionChanged(station, Not resp.IsError)
            Else
                resp.SetError(ErrorCode.DatabaseError, "")
            End If
        End Using
        sw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "", clientIP, ActivationKey, sw.ElapsedMilliseconds.ToString())
        Return resp
    End Function

    ''' <summary>
    ''' Drops the caller's callback subscription before clearing its stored authentication.
    ''' </summary>
    Public Sub StationLogOff(AuthToken As String) Implements ICoreService.StationLogOff
        Unsubscribe()
        InternalStationLogOff(AuthToken)
    End Sub

    Friend Shared Sub InternalStationLogOff(ByVal AuthToken As String)
        GetClientAddress()
        Dim station As StationMaster = Nothing
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim openErr As String = ""
            If OpenConnection(conn, openErr) Then
                station = GetStationByAuthToken(conn, AuthToken)
                ' An unknown token or a lookup error ends log-off quietly, with no connection
                ' event raised.
                If station Is Nothing Then
                    Return
                End If
                If station.IsError Then
                    Return
                End If
                ' A failed clear is only logged; the station is still announced as disconnected.
                If Not ClearStationAuth(conn, station) Then
                    AppLogger.LogMsg(LogLevel.Warning, "", station.ToString())
                End If
                RaiseEvent ClientConnectionChanged(station, False)
            End If
        End Using
    End Sub

    Public Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse _
        Implements ICoreService.LogObservation
        Return InternalLogObservation(AuthToken, Obs)
    End Function

    ''' <summary>
    ''' Returns the response untouched, still at Unknown, when no station matches the token;
    ''' otherwise the observation is written in a transaction and broadcast only after the commit
    ''' succeeds.
    ''' </summary>
    Friend Shared Function InternalLogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim clientIP As String = GetClientAddress()
        Dim resp As New CoreResponse(ErrorCode.Unknown, "")
        Dim station As StationMaster = Nothing
        Dim success As Boolean = True
        Dim errMsg As String = String.Empty
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim openErr As String = ""
            If OpenConnection(conn, openErr) Then
                Dim cmd As SqlCommand = conn.CreateCommand()
                station = GetStationByAuthToken(conn, AuthToken)
                If station IsNot Nothing Then
                    If station.IsError Then
                        resp.SetError(station.ErrCode, station.ErrMsg)
                    Else
                        Dim tag As Tag128
                        Dim trans As SqlTransaction
                        RaiseEvent ClientTransactionReceived(station, "")
                        ' If tag conversion throws, tag stays Nothing and the observation is
                        ' still passed to AddObservation128.
                        tag = Nothing
                        Try
                            tag = Tag128.TryConvertTagHexToTag128(Obs.TagId.GetHexStringFull())
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.Error, "", ex.Message)
                        End Try
                        ' The transaction starts only after tag conversion, so a conversion
                        ' failure never leaves an open transaction; the command is enlisted so
                        ' AddObservation128 writes inside it.
                        trans = conn.BeginTransaction("")
                        cmd.Transaction = trans
                        ' Stamps the observation with the authenticated station's name before it
                        ' is stored and broadcast.
                        Obs.StationName = station.Name
                        If success Then
                            resp.ClearError()
                            AppLogger.LogMsg(LogLevel.Debug, "")
                            success = AddObservation128(cmd, tag, Obs, errMsg)
                        Else
                            resp.SetError(ErrorCode.DatabaseError, errMsg)
                        End If
                        ' Subscribers are notified only after the commit, so clients never see a
                        ' tag whose write was rolled back.
                        If success Then
                            Try
                                trans.Commit()
                                resp.ClearError()
                                RaiseEvent RFIDTagRead(Obs)
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, "", ex.Message)
                                resp.SetError(ErrorCode.DatabaseError, ex.Message)
                                Try
                                    success = False
                                    trans.Rollback()
                                Catch ex2 As Exception
                                    AppLogger.LogMsg(LogLevel.Error, "", ex2.Message)
                                End Try
                            End Try
                        Else
                            ' AddObservation128 failed, so its error message goes back to the
                            ' client and the transaction is rolled back.
                            Try
                                AppLogger.LogMsg(LogLevel.Debug, "")
                                resp.SetError(ErrorCode.DatabaseError, errMsg)
                                trans.Rollback()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, "", ex.Message)
                            End Try
                        End If
                    End If
                End If
            Else
                resp.SetError(ErrorCode.DatabaseError, "")
            End If
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Using
        sw.Stop()
        ' The elapsed time covers the whole call, including the connection, lookup and
        ' transaction.
        AppLogger.LogMsg(LogLevel.Debug, "", Date.Now.ToString(), clientIP, sw.ElapsedMilliseconds.ToString())
        ' Every response carries the server's current time, whether the call succeeded or failed.
        resp.CurrentTime = Date.Now
        Return resp
    End Function

    Public Function LogScanObservation(AuthToken As String, Obs As Observation) _
        As ScanObservationResponse _
        Implements ICoreService.LogScanObservation

        ' Follows the same pattern as the other entry points, handing the token and observation to
        ' the shared internal implementation.
        Return InternalLogScanObservation(AuthToken, Obs)
    End Function
End Class
