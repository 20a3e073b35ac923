' Handles the station-facing service calls for table master lookups, station status and recent
' station activity, plus a helper that writes one observation through a stored procedure. Each
' public call follows the same path. It opens a SqlConnection from the shared connection string,
' resolves the calling station from its auth token, raises a notification event for that station,
' runs a data helper and maps the result onto the response. A response starts as NotSet with a
' placeholder message and becomes ServerError, NoRecord or cleared as the steps succeed or fail.
' The list-returning calls time themselves with a Stopwatch and log the elapsed milliseconds at
' Trace level.
Imports System.ServiceModel
Imports RenleTro
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Data
Imports RenleTro.Logger

Partial Public Class CabineTrackCoreService
    Implements ICoreService

    ''' <summary>
    ''' Because the event is Shared, its handlers are attached to the class rather than to any one
    ''' service instance.
    ''' </summary>
    Private Shared Event ClientStatusUpdated As ClientStatusUpdatedDelegate

    ''' <summary>
    ''' Fetches table master rows for one record id on behalf of an authenticated station, filling
    ''' retVal.TableMasterList through GetTableMasterById. The outcome picks the code: a False
    ''' return gives ServerError, an empty list gives NoRecord, and anything else clears the error.
    ''' For example, a helper that returns True but adds zero rows yields NoRecord, not success.
    ''' </summary>
    Public Function InternalTableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse

        ' The timing covers opening the connection, authentication and the query.
        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Dim procName As String = GetCurrentMethodName()

        ' Any path that sets nothing leaves this NotSet response for the caller.
        Dim retVal = New CoreTableMasterResponse(ErrorCode.NotSet, "Not Implemented")

        Dim stationInfo As StationMaster = Nothing

        Dim ErrMsg As String = String.Empty

        ' The Using block disposes the connection on every exit, including an exception thrown
        ' inside it.
        Using scn As SqlClient.SqlConnection = New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            ' If the connection cannot be opened, authentication is skipped and only ServerError
            ' is reported.
            If OpenConnection(scn, "") Then
                stationInfo = GetStationByAuthToken(scn, AuthToken)
                ' When GetStationByAuthToken returns Nothing, no branch below touches retVal, so the
                ' caller gets the initial NotSet "Not Implemented" response.
                If stationInfo IsNot Nothing Then
                    ' The station's own error code and message are copied, so the caller sees why
                    ' authentication failed.
                    If stationInfo.IsError Then
                        retVal.SetError(stationInfo.ErrCode, stationInfo.ErrMsg)
                    Else
                        ' The event is raised before the query runs, so listeners are notified
                        ' even when the lookup later fails.
                        RaiseEvent ClientTransactionReceived(stationInfo, "TableMaster_GetAlls")

                        ' Whatever the helper writes into ErrMsg is not copied into the response;
                        ' the caller sees only the fixed text.
                        If GetTableMasterById(scn, RecordId, ErrMsg, retVal.TableMasterList) = False Then
                            retVal.SetError(ErrorCode.ServerError, "GetTable_GetAll Data Error")
                        ElseIf retVal.TableMasterList.Count < 1 Then
                            retVal.SetError(ErrorCode.NoRecord, "No Records Found")
                        Else
                            retVal.ClearError()
                        End If
                    End If
                End If

            Else
                retVal.SetError(ErrorCode.ServerError, "Failed to Open DB Connection")
            End If

        End Using

        ' The timing is logged after the Using block, so the figure includes disposing the
        ' connection.
        oWatch.Stop()
        AppLogger.LogMsg(LogLevel.Trace, "Procedure: {0}  Execution Time: {1} ms", procName, oWatch.ElapsedMilliseconds.ToString)

        Return retVal

    End Function

    ''' <summary>
    ''' This is the service-contract entry point. It forwards to the Public Internal method, which
    ''' can also be called directly.
    ''' </summary>
    Public Function TableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByTableName
        Return InternalTableMaster_GetByTableName(AuthToken, TableName)
    End Function

    ''' <summary>
    ''' Works like the record-id lookup but filters by table name through GetTableMasterByTableName,
    ''' with the same ServerError, NoRecord or cleared outcomes.
    ''' </summary>
    Public Function InternalTableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse

        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Dim procName As String = GetCurrentMethodName()

        Dim retVal = New CoreTableMasterResponse(ErrorCode.NotSet, "Not Implemented")

        Dim stationInfo As StationMaster = Nothing

        Dim ErrMsg As String = String.Empty

        Using scn As SqlClient.SqlConnection = New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            If OpenConnection(scn, "") Then
                stationInfo = GetStationByAuthToken(scn, AuthToken)
                If stationInfo IsNot Nothing Then
                    If stationInfo.IsError Then
                        retVal.SetError(stationInfo.ErrCode, stationInfo.ErrMsg)
                    Else
                        RaiseEvent ClientTransactionReceived(stationInfo, "TableMaster_GetAlls")

                        ' A False return means the helper failed, while True with zero rows is
                        ' handled on the next branch as NoRecord.
                        If GetTableMasterByTableName(scn, TableName, ErrMsg, retVal.TableMasterList) = False Then
                            retVal.SetError(ErrorCode.ServerError, "TableMaster_GetByTableName Data Error")
                        ElseIf retVal.TableMasterList.Count < 1 Then
                            retVal.SetError(ErrorCode.NoRecord, "No Records Found")
                        Else
                            retVal.ClearError()
                        End If
                    End If
                End If

            Else
                retVal.SetError(ErrorCode.ServerError, "Failed to Open DB Connection")
            End If

        End Using

        oWatch.Stop()
        AppLogger.LogMsg(LogLevel.Trace, "Procedure: {0}  Execution Time: {1} ms", procName, oWatch.ElapsedMilliseconds.ToString)

        Return retVal

    End Function

    Public Function TableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetAll
        Return InternalTableMaster_GetAll(AuthToken)
    End Function

    ''' <summary>
    ''' Has no filter argument and loads every table master row through GetTableMasterAll. The
    ''' outcome rules match the lookups above, so an empty table yields NoRecord.
    ''' </summary>
    Public Function InternalTableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse

        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Dim procName As String = GetCurrentMethodName()

        Dim retVal = New CoreTableMasterResponse(ErrorCode.NotSet, "Not Implemented")

        Dim stationInfo As StationMaster = Nothing

        Dim ErrMsg As String = String.Empty

        Using scn As SqlClient.SqlConnection = New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            If OpenConnection(scn, "") Then
                stationInfo = GetStationByAuthToken(scn, AuthToken)
                If stationInfo IsNot Nothing Then
                    If stationInfo.IsError Then
                        retVal.SetError(stationInfo.ErrCode, stationInfo.ErrMsg)
                    Else
                        RaiseEvent ClientTransactionReceived(stationInfo, "TableMaster_GetAlls")

                        If GetTableMasterAll(scn, ErrMsg, retVal.TableMasterList) = False Then
                            retVal.SetError(ErrorCode.ServerError, "Table_GetAll Data Error")
                        ElseIf retVal.TableMasterList.Count < 1 Then
                            retVal.SetError(ErrorCode.NoRecord, "No Records Found")
                        Else
                            retVal.ClearError()
                        End If
                    End If
                End If

            Else
                retVal.SetError(ErrorCode.ServerError, "Failed to Open DB Connection")
            End If

        End Using

        oWatch.Stop()
        AppLogger.LogMsg(LogLevel.Trace, "Procedure: {0}  Execution Time: {1} ms", procName, oWatch.ElapsedMilliseconds.ToString)

        Return retVal

    End Function

    ''' <summary>
    ''' This is the service-contract entry point for status reports. It delegates to the Shared
    ''' implementation.
    ''' </summary>
    Public Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
        Return InternalSetStationStatus(AuthToken, Status)
    End Function

    ''' <summary>
    ''' Because it is Shared, it can be called without a service instance. It authenticates the
    ''' station and hands the status to ClientStatusUpdate listeners.
    ''' </summary>
    Friend Shared Function InternalSetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse

        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Dim procName As String = GetCurrentMethodName()

        Dim retVal = New CoreResponse(ErrorCode.NotSet, "Not Implemented")

        Dim stationInfo As StationMaster

        Using scn As SqlClient.SqlConnection = New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim ErrMsg As String = ""
            If OpenConnection(scn, ErrMsg) Then
                stationInfo = GetStationByAuthToken(scn, AuthToken)
                If stationInfo IsNot Nothing Then
                    If stationInfo.IsError Then
                        retVal.SetError(stationInfo.ErrCode, stationInfo.ErrMsg)
                    Else
                        ' Success here depends only on authentication. The status is not stored by
                        ' this method; it is only passed to ClientStatusUpdate listeners.
                        retVal.ClearError()
                        ' The response is already cleared before listeners run. Handlers run
                        ' synchronously, so an exception in one propagates out of this method.
                        RaiseEvent ClientStatusUpdate(stationInfo, Status)
                    End If
                End If

            Else
                retVal.SetError(ErrorCode.ServerError, "Failed to Open DB Connection")
            End If
        End Using

        oWatch.Stop()
        ' CurrentTime is stamped with the server's local time on every path, including failed
        ' authentication and a failed connection.
        retVal.CurrentTime = Date.Now

        Return retVal

    End Function

    ''' <summary>
    ''' Returns recent tag reads for the station named in Station. That name is passed straight to
    ''' the query and is not compared with the authenticated station, so any valid token can read
    ''' any station's activity.
    ''' </summary>
    Public Function GetStationActivity(AuthToken As String, Station As String) As RFIDTagReadInfoResponse Implements ICoreService.GetStationActivity

        Dim oWatch As Stopwatch = Stopwatch.StartNew
        Dim procName As String = GetCurrentMethodName()

        Dim retVal As RFIDTagReadInfoResponse = New RFIDTagReadInfoResponse(ErrorCode.NotSet, "Not Implemented")

        Dim stationInfo As StationMaster = Nothing

        Dim success As Boolean = False

        Using scn As SqlClient.SqlConnection = New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim ErrMsg As String = ""
            If OpenConnection(scn, ErrMsg) Then
                stationInfo = GetStationByAuthToken(scn, AuthToken)
                If stationInfo IsNot Nothing Then
                    If stationInfo.IsError Then
                        retVal.SetError(stationInfo.ErrCode, stationInfo.ErrMsg)
                    Else
                        RaiseEvent ClientTransactionReceived(stationInfo, "GetStationActivity")

                        ' Results is ByRef and is reassigned to a fresh list, so the response's
                        ' list is replaced rather than appended to.
                        success = LoadStationRecentOBS(scn, Station, retVal.RFIDTagReadInfoList)

                        ' The count is logged before the outcome is decided, so after a failure it
                        ' shows only the rows read before the error.
                        AppLogger.LogMsg(LogLevel.Trace, "LoadStationRecentActivity completed  Count: {0}  Success: {1}", retVal.RFIDTagReadInfoList.Count.ToString, success.ToString)

                        If success = False Then
                            retVal.SetError(ErrorCode.ServerError, "LoadStationRecentActivity Wrapper Failed")
                        ElseIf retVal.RFIDTagReadInfoList.Count < 1 Then
                            retVal.SetError(ErrorCode.NoRecord, "No Records Found")
                        Else
                            retVal.ClearError()
                        End If
                    End If
                End If

            Else
                retVal.SetError(ErrorCode.ServerError, "Failed to Open DB Connection")
            End If
        End Using

        oWatch.Stop()
        AppLogger.LogMsg(LogLevel.Trace, "Procedure: {0}  Execution Time: {1} ms", procName, oWatch.ElapsedMilliseconds.ToString)

        Return retVal

    End Function

    ''' <summary>
    ''' Writes one observation through the caller's command and returns True only when
    ''' ExecuteNonQuery reports at least one affected row. ADO.NET returns -1 when the procedure
    ''' suppresses row counts, and that would be read as failure here. Any exception yields False,
    ''' with its message placed in ErrMsg.
    ''' </summary>
    Private Function SaveObservation(cmd As SqlClient.SqlCommand, obs As Observation, ByRef ErrMsg As String) As Boolean

        Dim retVal As Boolean = False

        Try

            AppLogger.LogMsg(LogLevel.Trace, "Saving Record")

            ' The command may be reused across calls, so old parameters are cleared to avoid
            ' duplicate names on the next execution.
            cmd.Parameters.Clear()
            ' The parameters reach Obs_Save by name as a stored procedure call.
            cmd.CommandText = "Abstraction.Obs_Save"
            cmd.CommandType = CommandType.StoredProcedure

            Dim tag96 As MELLELIO.CabineTrack.TagStructure.Tag96 = Nothing
            ' A conversion error is caught separately so that a malformed tag id does not abort
            ' the save; the observation is still written with null filter and tag value.
            Try
                tag96 = MELLELIO.CabineTrack.TagStructure.Tag96.TryConvertTagHexToTag96(obs.TagId.GetHexStringFull)

            Catch ex As Exception

                'Failed to Convert
                AppLogger.LogMsg(LogLevel.Warning, "Failed Convert TagHexString to Tag96: {0}", ex.Message)

            End Try

            ' This check covers both a thrown conversion error and a converter that simply returns
            ' Nothing.
            If Not tag96 Is Nothing Then

                ' CUShort throws OverflowException for a filter value outside 0 to 65535. The
                ' outer Catch then turns that into a failed save.
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(PN_TAG_FILTER_DBNAME, CUShort(tag96.FilterValue)))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(PN_TAG_TAGVALUE_DBNAME, tag96.TagValue))

            Else
                cmd.Parameters.AddWithValue(PN_TAG_FILTER_DBNAME, DBNull.Value)
                cmd.Parameters.AddWithValue(PN_TAG_TAGVALUE_DBNAME, DBNull.Value)
            End If


            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(SN_STATIONNAME_DBNAME, obs.StationName, 20, False))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(PN_STATION_ANTENNA_DBNAME, obs.Antenna))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(SN_STATIONOBSTYPECODE_DBNAME, obs.ObsTypeAsCode, 5, False))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(PN_STATION_ERRORCODE_DBNAME, obs.ErrorCode))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(SN_SERIAL_CODE1_DBNAME, obs.Code1, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(DTN_TAG_OBSTIME_DBNAME, obs.ObservationTime, False))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(SN_TAG_EPC_DBNAME, obs.EPCData, 37, False))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter(SN_TAG_TID_DBNAME, obs.SerializedTID, 50, True))


            cmd.CommandText = "Abstraction.Obs_Save"

            Dim RecordsAffected As Integer = 0

            ' A connection opened here is left open after the call, because the command belongs to
            ' the caller.
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If

            RecordsAffected = cmd.ExecuteNonQuery

            AppLogger.LogMsgUncond(LogLevel.Trace, "SQLCommand: {0}", cmd.CommandText)
            AppLogger.LogMsgUncond(LogLevel.Trace, "Records Affected Returned: {0}", RecordsAffected.ToString)

            ' Zero affected rows counts as failure even when no exception occurred, and ErrMsg is
            ' then left unchanged.
            If RecordsAffected > 0 Then
                retVal = True
            End If

            AppLogger.LogMsgUncond(LogLevel.Trace, "Saved Record Success: {0}", retVal.ToString)

        Catch ex As Exception
            ' ErrMsg is written only on an exception, so a caller must check the return value
            ' rather than the message.
            retVal = False
            ErrMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Error, "SaveObservation: {0}  Error: {1}", obs.ToString, ex.Message)
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Runs Obs_LoadRecentByStation for one station and maps each row into an RFIDTagReadInfo. Each
    ''' column has its own default for database nulls. Returns True only if every row was read
    ''' without an exception.
    ''' </summary>
    Private Function LoadStationRecentOBS(cmn As SqlClient.SqlConnection, StationName As String, ByRef Results As List(Of RenleTro.CabineTrack.Syritec.Core.RFIDTagReadInfo)) As Boolean

        Dim retVal As Boolean = False

        ' Results is replaced before the Try. After a failure the caller gets either an empty list
        ' or the rows mapped before the error, never the caller's original list.
        Results = New List(Of RenleTro.CabineTrack.Syritec.Core.RFIDTagReadInfo)

        Try

            ' The command and reader are both disposed on exit, but the connection stays open for
            ' the caller.
            Using cmd As SqlClient.SqlCommand = cmn.CreateCommand
                cmd.CommandText = "Abstraction.Obs_LoadRecentByStation"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue(SN_STATIONNAME_DBNAME, StationName)

                Using rdr As SqlClient.SqlDataReader = cmd.ExecuteReader()

                    While rdr.Read

                        Dim thing As New RenleTro.CabineTrack.Syritec.Core.RFIDTagReadInfo

                        ' A null ObservationTime becomes 1/1/1900, and null Antenna and ErrorCode
                        ' become -1, so missing values stay distinct from a real 0. Portal and
                        ' PalletId are read as strings and then converted, so a value that is not
                        ' numeric throws and fails the whole load.
                        thing.ObservationTime = RenleTro.Data.SqlConnectionManager.GetDateValue(rdr.Item("ObservationTime"), #1/1/1900#)
                        thing.EPCData = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr.Item("SerializedEPC"), "", True)
                        thing.SerializedTID = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr.Item("SerializedTID"), "", True)
                        ' A null Portal reads back as 0.
                        thing.Portal = CInt(RenleTro.Data.SqlConnectionManager.GetStringValue(rdr.Item("Portal"), "0", True))
                        thing.StationName = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr.Item("StationName"), "", True)
                        thing.Antenna = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr.Item("Antenna"), -1)
                        thing.SetObsType(RenleTro.Data.SqlConnectionManager.GetStringValue(rdr.Item("ObsType"), "", True))
                        thing.ErrorCode = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr.Item("ErrorCode"), -1)

                        thing.Code1 = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr.Item("Code1"), "", True)
                        ' PalletId behaves like Portal: a null value reads back as 0.
                        thing.PalletId = CULng(RenleTro.Data.SqlConnectionManager.GetStringValue(rdr.Item("PalletId"), "0", True))

                        Results.Add(thing)

                    End While

                    ' This flag is set only after the loop finishes, so an exception partway
                    ' through returns False along with a partial list.
                    retVal = True

                End Using
            End Using

        Catch ex As Exception
            ' The failure is logged at Warning level and reported only through the False return,
            ' which GetStationActivity maps to ServerError.
            AppLogger.LogMsg(LogLevel.Warning, "InternalSyncAllLocations Failed Error: {0}", ex.Message)
        End Try

        Return retVal

    End Function

End Class
