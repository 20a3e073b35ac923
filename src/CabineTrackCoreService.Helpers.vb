Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Logger

Partial Public Class CabineTrackCoreService

    ' Parameter names of the procedures Abstraction.Obs_Save and Abstraction.Obs_LoadRecentByStation.
    Private Const PN_TAG_FILTER_DBNAME As String = "@FilterType"
    Private Const PN_TAG_TAGVALUE_DBNAME As String = "@TagValue"
    Private Const SN_STATIONNAME_DBNAME As String = "@StationName"
    Private Const PN_STATION_ANTENNA_DBNAME As String = "@Antenna"
    Private Const SN_STATIONOBSTYPECODE_DBNAME As String = "@ObsType"
    Private Const PN_STATION_ERRORCODE_DBNAME As String = "@ErrorCode"
    Private Const SN_SERIAL_CODE1_DBNAME As String = "@Code1"
    Private Const DTN_TAG_OBSTIME_DBNAME As String = "@ObservationTime"
    Private Const SN_TAG_EPC_DBNAME As String = "@SerializedEPC"
    Private Const SN_TAG_TID_DBNAME As String = "@SerializedTID"

    ''' <summary>
    ''' The station that holds AuthToken: Nothing when no station holds it, a station in error when the lookup
    ''' fails.
    ''' </summary>
    Friend Shared Function GetStationByAuthToken(ByVal dbc As SqlConnection, ByVal AuthToken As String) As StationMaster
        Dim activationKey As Object
        Try
            Using cmd As SqlCommand = dbc.CreateCommand()
                cmd.CommandText = "Select ActivationKey from StationMaster where AuthToken=@token;"
                cmd.Parameters.AddWithValue("@token", If(CObj(AuthToken), DBNull.Value))
                activationKey = cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warning, "Error while looking for station auth token: {0}.", ex.Message)
            Return New StationMaster(ErrorCode.DatabaseError, ex.Message)
        End Try
        If activationKey Is Nothing OrElse IsDBNull(activationKey) Then Return Nothing
        Return GetStationMaster(dbc, CStr(activationKey))
    End Function

    ''' <summary>
    ''' The name of the method that calls this one.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCurrentMethodName() As String
        Return New StackFrame(1).GetMethod().Name
    End Function

    ''' <summary>
    ''' The action of the WCF call being served, for the timing log lines; empty outside a call.
    ''' </summary>
    Friend Shared Function GetLogCriticalDetails() As String
        Dim context As OperationContext = OperationContext.Current
        Return If(context Is Nothing, String.Empty, context.IncomingMessageHeaders.Action)
    End Function

End Class
