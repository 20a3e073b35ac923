' Writes tag observations and TableMaster rows to SQL Server through stored procedures, and reads
' TableMaster rows back into lists. The insert and update helpers take a command from the caller
' and reuse it: each one clears its parameters, sets the procedure name, opens the command's
' connection if needed and leaves it open. The read helpers take a connection, build their own
' command and reader, and dispose of both. Every helper catches its own exceptions, logs them,
' copies the message into errMsg and returns False instead of throwing, so callers must check the
' Boolean result.
Imports System.Data.SqlClient
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Data.SqlConnectionManager
Imports RenleTro.Logger

Partial Public Class CabineTrackCoreService
    Implements ICoreService

#Region " DB Connection "

    ''' <summary>
    ''' Builds the parameters for spInsert_TagObservations128 from the tag and the observation and
    ''' runs the procedure. It returns True only when the procedure reports at least one affected
    ''' row.
    ''' </summary>
    Private Shared Function AddObservation128(cmd As SqlCommand, tag As Tag128, obs As Observation, ByRef errMsg As String) As Boolean
        Dim success As Boolean = False
        Dim rowCount As Integer = 0
        Try
            AppLogger.LogMsg(LogLevel.Info, "Invoked:AddObservation128")

            ' The command is reused from call to call, so this clears parameters left over from an
            ' earlier procedure before the new set is added.
            cmd.Parameters.Clear()
            cmd.CommandText = "spInsert_TagObservations128"
            cmd.CommandType = CommandType.StoredProcedure

            ' A Nothing tag does not stop the insert. FilterType and SeqId go to the procedure as
            ' DBNull, and the observation fields are still sent.
            If tag IsNot Nothing Then
                cmd.Parameters.Add(AsSqlParameter("@FilterType", tag.FilterValue))
                cmd.Parameters.Add(AsSqlParameter("@SeqId", tag.SeqId, 10, False))
            Else
                cmd.Parameters.AddWithValue("@FilterType", DBNull.Value)
                cmd.Parameters.AddWithValue("@SeqId", DBNull.Value)
            End If

            ' The numeric arguments are the sizes passed to AsSqlParameter for each text field,
            ' for example 20 for StationName and 37 for EPCData.
            cmd.Parameters.Add(AsSqlParameter("@StationName", obs.StationName, 20, False))
            cmd.Parameters.Add(AsSqlParameter("@Antenna", obs.Antenna))
            cmd.Parameters.Add(AsSqlParameter("@Type", obs.ObsTypeAsCode, 5, False))
            cmd.Parameters.Add(AsSqlParameter("@UserId", obs.UserId, 20, False))
            cmd.Parameters.Add(AsSqlParameter("@ErrorLevel", obs.ErrorCode))

            cmd.Parameters.Add(AsSqlParameter("@Code1", obs.Code1, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@ObservationTime", obs.ObservationTime, False))
            cmd.Parameters.Add(AsSqlParameter("@EPCData", obs.EPCData, 37, False))
            cmd.Parameters.Add(AsSqlParameter("@TIDData", obs.SerializedTID, 50, True))

            cmd.CommandText = "spInsert_TagObservations128"

            rowCount = 0
            ' The connection is opened only when it is not already Open, and nothing here closes
            ' it, so it stays open for the next call on the same command and its owner must close
            ' it.
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If
            ' ExecuteNonQuery returns the affected-row count the server reports. If the procedure
            ' suppresses row counts, the result is -1.
            rowCount = cmd.ExecuteNonQuery()

            AppLogger.LogMsgUncond(LogLevel.Info, "The Command is [{0}]", cmd.CommandText)
            AppLogger.LogMsgUncond(LogLevel.Info, "Number of records inserted:  {0}", rowCount.ToString())

            ' With the count: 1 gives True, while 0 or -1 leave success False even when no
            ' exception occurred, and errMsg stays unchanged.
            If rowCount > 0 Then
                success = True
            End If

            AppLogger.LogMsgUncond(LogLevel.Info, "AddObservaton128 success: {0}", success.ToString())
        Catch ex As Exception
            success = False
            ' errMsg is written only on this path. After a call that returns False without an
            ' exception, it still holds whatever the caller passed in.
            errMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Error, "Error occurred in AddSingleObservation128: {0}, Error Message: {1}", obs.ToString(), ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Same insert procedure and parameters as AddObservation128. Only the SeqId length (18 instead
    ''' of 10) and the SeqId log line differ.
    ''' </summary>
    Private Shared Function AddObservation128Shipping(cmd As SqlCommand, tag As Tag128Shipping, obs As Observation, ByRef errMsg As String) As Boolean
        Dim success As Boolean = False
        Dim rowCount As Integer = 0
        Try
            AppLogger.LogMsg(LogLevel.Info, "Invoked:AddObservation128Shipping")

            cmd.Parameters.Clear()
            cmd.CommandText = "spInsert_TagObservations128"
            cmd.CommandType = CommandType.StoredProcedure

            ' Same null rule as AddObservation128: without a tag, both tag-derived parameters are
            ' sent as DBNull.
            If tag IsNot Nothing Then
                cmd.Parameters.Add(AsSqlParameter("@FilterType", tag.FilterValue))
                cmd.Parameters.Add(AsSqlParameter("@SeqId", tag.SeqId, 18, False))
            Else
                cmd.Parameters.AddWithValue("@FilterType", DBNull.Value)
                cmd.Parameters.AddWithValue("@SeqId", DBNull.Value)
            End If

            cmd.Parameters.Add(AsSqlParameter("@StationName", obs.StationName, 20, False))
            cmd.Parameters.Add(AsSqlParameter("@Antenna", obs.Antenna))
            cmd.Parameters.Add(AsSqlParameter("@Type", obs.ObsTypeAsCode, 5, False))
            cmd.Parameters.Add(AsSqlParameter("@UserId", obs.UserId, 20, False))
            cmd.Parameters.Add(AsSqlParameter("@ErrorLevel", obs.ErrorCode))

            cmd.Parameters.Add(AsSqlParameter("@Code1", obs.Code1, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@ObservationTime", obs.ObservationTime, False))
            cmd.Parameters.Add(AsSqlParameter("@EPCData", obs.EPCData, 37, False))
            cmd.Parameters.Add(AsSqlParameter("@TIDData", obs.SerializedTID, 50, True))

            cmd.CommandText = "spInsert_TagObservations128"
            rowCount = 0

            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If
            ' Success is judged only on the reported row count, exactly as in AddObservation128.
            rowCount = cmd.ExecuteNonQuery()
            If tag IsNot Nothing Then
                AppLogger.LogMsgUncond(LogLevel.Info, "The SeqID: [{0}]", tag.SeqId)
            End If
            AppLogger.LogMsgUncond(LogLevel.Info, "The Command is [{0}]", cmd.CommandText)
            AppLogger.LogMsgUncond(LogLevel.Info, "Number of records inserted:  {0}", rowCount.ToString())

            If rowCount > 0 Then
                success = True
            End If

            AppLogger.LogMsgUncond(LogLevel.Info, "AddObservaton128Shipping success: {0}", success.ToString())
        Catch ex As Exception
            success = False
            errMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Error, "Error occurred in AddSingleObservation128Shipping: {0}, Error Message: {1}", obs.ToString(), ex.Message)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Inserts one TableMaster row through spInsert_TableMaster. RecordId is not sent, so the
    ''' procedure receives only the name, entry, description, status and timestamp.
    ''' </summary>
    Private Shared Function AddTableMasterRecord(cmd As SqlCommand, record As TableMaster, ByRef errMsg As String) As Boolean
        Dim success As Boolean = False
        Dim rowCount As Integer = 0
        Try
            AppLogger.LogMsg(LogLevel.Info, "Invoked:AddTableMasterRecord")

            cmd.Parameters.Clear()
            cmd.CommandText = "spInsert_TableMaster"
            cmd.CommandType = CommandType.StoredProcedure
            ' Sizes here are 50 for TableName and TableEntry, 150 for Description and 10 for
            ' Status.
            cmd.Parameters.Add(AsSqlParameter("@TableName", record.TableName, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@TableEntry", record.TableEntry, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@Description", record.Description, 150, True))
            cmd.Parameters.Add(AsSqlParameter("@Status", record.Status, 10, True))
            cmd.Parameters.Add(AsSqlParameter("@TimeStamp", record.TimeStamp, True))

            rowCount = 0
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If
            ' Returns True only when the reported count is positive, for example 1 gives True and
            ' 0 gives False.
            rowCount = cmd.ExecuteNonQuery()
            AppLogger.LogMsgUncond(LogLevel.Info, "The Command is [{0}]", cmd.CommandText)
            AppLogger.LogMsgUncond(LogLevel.Info, "Number of records inserted:  {0}", rowCount.ToString())

            If rowCount > 0 Then
                success = True
            End If

            AppLogger.LogMsgUncond(LogLevel.Info, "AddTableMasterRecord success: {0}", success.ToString())
        Catch ex As Exception
            success = False
            errMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Error, "Error occurred in AddTableMasterRecord: {0}, Error Message: {1}", record.ToString(), ex.Message)
        End Try
        Return success
    End Function

    Private Shared Function UpdateTableMasterRecord(cmd As SqlCommand, record As TableMaster, ByRef errMsg As String) As Boolean
        Dim success As Boolean = False
        Dim rowCount As Integer = 0
        Try
            AppLogger.LogMsg(LogLevel.Info, "Invoked:UpdateTableMasterrecord")

            cmd.Parameters.Clear()
            cmd.CommandText = "spUpdate_TableMaster"
            cmd.CommandType = CommandType.StoredProcedure

            ' If no row has this Id, the procedure affects 0 rows, the method returns False and
            ' errMsg is left as it was.
            cmd.Parameters.Add(AsSqlParameter("@Id", record.RecordId))
            cmd.Parameters.Add(AsSqlParameter("@TableName", record.TableName, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@TableEntry", record.TableEntry, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@Description", record.Description, 150, True))
            cmd.Parameters.Add(AsSqlParameter("@Status", record.Status, 10, True))
            cmd.Parameters.Add(AsSqlParameter("@TimeStamp", record.TimeStamp, False))

            cmd.CommandText = "spUpdate_TableMaster"

            rowCount = 0
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If
            ' The connection handling and count check match the insert helpers: open on demand,
            ' leave open, and succeed only on a positive count.
            rowCount = cmd.ExecuteNonQuery()
            AppLogger.LogMsgUncond(LogLevel.Info, "The Command is [{0}]", cmd.CommandText)
            AppLogger.LogMsgUncond(LogLevel.Info, "Number of records updated:  {0}", rowCount.ToString())

            If rowCount > 0 Then
                success = True
            End If

            AppLogger.LogMsgUncond(LogLevel.Info, "UpdateTableMasterRecord success: {0}", success.ToString())
        Catch ex As Exception
            success = False
            errMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Error, "Error occurred in UpdateTableMasterRecord: {0}, Error Message: {1}", record.ToString(), ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Reads the TableMaster rows returned by GetTableMasterById into records. Unlike the
    ''' command-based helpers, it does not open conn, so the caller must pass an open connection.
    ''' </summary>
    Private Shared Function GetTableMasterById(conn As SqlConnection, id As Integer, ByRef errMsg As String, ByRef records As List(Of TableMaster)) As Boolean
        Dim success As Boolean = False
        ' records is replaced before the Try, so the caller always gets a list back, even when the
        ' query fails.
        records = New List(Of TableMaster)
        Try
            Using cmd As SqlCommand = conn.CreateCommand()
                cmd.CommandText = "GetTableMasterById"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@Id", id)
                ' On a closed connection, ExecuteReader throws, which lands in the Catch below and
                ' returns False.
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim item As New TableMaster()
                        ' Each column goes through a Get*Value helper whose second argument is the
                        ' fallback: 0 for Id, an empty string for text, and a fixed date built in
                        ' code for TimeStamp.
                        item.RecordId = GetIntegerValue(reader("Id"), 0)
                        item.TableName = GetStringValue(reader("TableName"), "", True)
                        item.TableEntry = GetStringValue(reader("TableEntry"), "", True)
                        item.Description = GetStringValue(reader("Description"), "", True)
                        item.Status = GetStringValue(reader("Status"), "", True)
                        item.TimeStamp = GetDateValue(reader("TimeStamp"), (New Date(1900, 1, 1)))
                        records.Add(item)
                        ' success turns True with the first row read. An empty result returns
                        ' False with errMsg untouched, which is the only way to tell it apart from
                        ' an error.
                        success = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' If a later row throws, the rows already added stay in records and success stays
            ' True, while errMsg still receives the message.
            errMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Warning, "Error occured in GetTableMasterById: {0}", ex.Message)
        End Try
        Return success
    End Function


    ''' <summary>
    ''' Same reading and mapping as GetTableMasterById, but it filters by table name. Several rows
    ''' may come back, and each one is added in reader order.
    ''' </summary>
    Private Shared Function GetTableMasterByTableName(conn As SqlConnection, tableName As String, ByRef errMsg As String, ByRef records As List(Of TableMaster)) As Boolean
        Dim success As Boolean = False
        records = New List(Of TableMaster)
        Try
            Using cmd As SqlCommand = conn.CreateCommand()
                cmd.CommandText = "GetTableMasterByTableName"
                cmd.CommandType = CommandType.StoredProcedure
                ' AddWithValue infers the parameter type from the String value, so no size is
                ' given here, unlike the write helpers.
                cmd.Parameters.AddWithValue("@TableName", tableName)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim item As New TableMaster()
                        item.RecordId = GetIntegerValue(reader("Id"), 0)
                        item.TableName = GetStringValue(reader("TableName"), "", True)
                        item.TableEntry = GetStringValue(reader("TableEntry"), "", True)
                        item.Description = GetStringValue(reader("Description"), "", True)
                        item.Status = GetStringValue(reader("Status"), "", True)
                        item.TimeStamp = GetDateValue(reader("TimeStamp"), (New Date(1900, 1, 1)))
                        records.Add(item)
                        success = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            errMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Warning, "Error occured in GetTableMasterByTableName: {0}", ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Loads every row returned by GetTableMasterAll with the same column mapping and fallbacks. It
    ''' has the same empty-result and partial-failure rules as the two filtered reads.
    ''' </summary>
    Private Shared Function GetTableMasterAll(conn As SqlConnection, ByRef errMsg As String, ByRef records As List(Of TableMaster)) As Boolean
        Dim success As Boolean = False
        records = New List(Of TableMaster)
        Try
            Using cmd As SqlCommand = conn.CreateCommand()
                ' CommandType is left at its default of Text. SQL Server runs a batch made only of
                ' a procedure name as a call to that procedure, so no parameters are involved.
                cmd.CommandText = "GetTableMasterAll"
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim item As New TableMaster()
                        item.RecordId = GetIntegerValue(reader("Id"), 0)
                        item.TableName = GetStringValue(reader("TableName"), "", True)
                        item.TableEntry = GetStringValue(reader("TableEntry"), "", True)
                        item.Description = GetStringValue(reader("Description"), "", True)
                        item.Status = GetStringValue(reader("Status"), "", True)
                        item.TimeStamp = GetDateValue(reader("TimeStamp"), (New Date(1900, 1, 1)))
                        records.Add(item)
                        success = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' Failures here are logged as Warning, the same level as the other reads, while the
            ' write helpers log theirs as Error.
            errMsg = ex.Message
            AppLogger.LogMsg(LogLevel.Warning, "Error occured in GetTableMasterAll: {0}", ex.Message)
        End Try
        Return success
    End Function

#End Region

End Class
