' Exposes the embedded-station service contract as a thin adapter. Each operation except
' GetVersion forwards its arguments unchanged to the matching shared Internal method on
' CabineTrackCoreService and returns that result. So all authentication, logging and status logic
' lives in those methods. The AuthToken taken by most calls is passed through without being
' checked here.
Imports RenleTro.CabineTrack.Syritec.Core

'Embedded service
Public Class CabineTrackCoreServiceEmbedded
    Implements ICoreServiceEmbedded

    Public Function GetVersion() As String Implements ICoreServiceEmbedded.GetVersion
        ' Reports the running application's assembly version, read through My.Application.Info,
        ' not a value kept in the database.
        Return My.Application.Info.Version.ToString()
    End Function

    ''' <summary>
    ''' The activation key is handed over as is; any rejection comes back inside the
    ''' CoreAuthResponse rather than as an exception from this layer.
    ''' </summary>
    Public Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse Implements ICoreServiceEmbedded.AuthenticateStation

        Return CabineTrackCoreService.InternalAuthenticateStation(ActivationKey)

    End Function

    Public Sub StationLogOff(AuthToken As String) Implements ICoreServiceEmbedded.StationLogOff

        CabineTrackCoreService.InternalStationLogoff(AuthToken)

    End Sub

    Public Function LogObservation(AuthToken As String, Obs As Observation) As CoreResponse Implements ICoreServiceEmbedded.LogObservation

        Return CabineTrackCoreService.InternalLogObservation(AuthToken, Obs)

    End Function

    Public Function LogScanObservation(AuthToken As String, Obs As Observation) As ScanObservationResponse Implements ICoreServiceEmbedded.LogScanObservation

        Return CabineTrackCoreService.InternalLogScanObservation(AuthToken, Obs)

    End Function

    ''' <summary>
    ''' Takes the same token and observation as LogScanObservation but is routed to the MalfuncJunc
    ''' variant, which answers with ScanObservationResponseP2.
    ''' </summary>
    Public Function LogObservationMalfuncJunc(AuthToken As String, Obs As Observation) As ScanObservationResponseP2 Implements ICoreServiceEmbedded.LogObservationMalfuncJunc

        Return CabineTrackCoreService.InternalLogScanObservationMalfuncJunc(AuthToken, Obs)

    End Function

    Public Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse Implements ICoreServiceEmbedded.SetStationStatus

        Return CabineTrackCoreService.InternalSetStationStatus(AuthToken, Status)

    End Function

    Public Function GetIdsByListNum(AuthToken As String, ListNum As Long) As TagListResponse Implements ICoreServiceEmbedded.GetIdsByListNum

        Return CabineTrackCoreService.InternalGetIdsByListNum(AuthToken, ListNum)

    End Function

End Class
