' Reads and updates rows of the StationMaster SQL table and maps each row onto a StationMaster
' object. The lookups by activation key or IP address run on a connection the caller has already
' opened. They always return an object and signal the outcome through its error state. The update
' helpers return True only when exactly one row matched by Name changed. DoActivation,
' ResetStationAuthentication, GetStationMasterList and UpdateStationMaster instead open their own
' connection from GlobalFunctions.CabineTrackConnectionString through OpenConnection and close it
' themselves. GetOrderDataBySeqNo does not return the order it finds; it fills the shared TestData
' member, which callers read after a True result.
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Linq
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime.MediaTypeNames
Imports CabineTrack.Syritec.Core.MasterDataFiles
Imports RenleTro.CabineTrack.TagStructure
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Data
Imports RenleTro.IO.CSV
Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal
Imports Westwind.Utilities

Partial Public Class CabineTrackCoreService
    Implements RenleTro.CabineTrack.Syritec.Core.ICoreService

    Friend Shared Function GetStationMaster(ByVal dbc As SqlConnection, ByVal activationKey As String) As RenleTro.CabineTrack.Syritec.Core.StationMaster
        ' Every path below replaces this initial error. A found row clears it, an unknown key
        ' turns it into AccessDenied, and an exception turns it into UnknownError.
        Dim st As New StationMaster(ErrorCode.NotFound, "Station Master not found")
        Try
            Using cmd As SqlCommand = dbc.CreateCommand()
                cmd.CommandText = "Select * from StationMaster where ActivationKey=@actk;"
                cmd.Parameters.AddWithValue("@actk", activationKey)
                Using dsr As SqlDataReader = cmd.ExecuteReader()
                    ' Only the first matching row is read, so if several rows share the same
                    ' ActivationKey the others are ignored.
                    If (dsr.Read()) Then
                        ' The error is cleared before the fields are filled. If reading a column
                        ' throws after this, the catch sets UnknownError again and keeps the
                        ' fields read so far.
                        st.ClearError()
                        ' The second argument is the fallback handed to the helper. Here strings
                        ' fall back to Nothing, dates to DateTime.MinValue and integers to 0.
                        st.Name = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Name"), Nothing)
                        st.StationType = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Type"), Nothing)
                        st.Description = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Description"), Nothing)
                        st.CreationDate = RenleTro.Data.SqlConnectionManager.GetDateValue(dsr("CreationDate"), DateTime.MinValue)
                        st.ActivationKey = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("ActivationKey"), Nothing)
                        st.IPAddress = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("IPAddress"), Nothing)
                        st.AuthToken = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("AuthToken"), Nothing)
                        st.AuthTimestamp = RenleTro.Data.SqlConnectionManager.GetDateValue(dsr("AuthTimestamp"), DateTime.MinValue)
                        st.LicenseKey = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("LicenseKey"), Nothing)
                        st.TampDelay = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TampDelay"), 0)
                        st.TagMgrTimeOut = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TagMgrTimeOut"), 0)
                        st.TagMgrDupTime = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TagMgrDupTime"), 0)
                    Else
                        st.SetError(ErrorCode.AccessDenied, "Please use the correct ActivationKey.")
                    End If

                End Using

            End Using

        Catch ex As Exception
            ' The whole exception, not just its message, is passed as the format argument.
            AppLogger.LogMsg(LogLevel.Warning, "Error while looking for station activation key: {0}.", ex)
            st.SetError(ErrorCode.UnknownError, ex.Message)
        End Try
        Return st

    End Function

    Private Shared Function GetStationMasterIP(ByVal dbc As SqlConnection, ByVal ipaddr As String) As RenleTro.CabineTrack.Syritec.Core.StationMaster
        Dim st As New StationMaster(ErrorCode.NotFound, "Station Master not found")
        Try
            Using cmd As SqlCommand = dbc.CreateCommand()
                cmd.CommandText = "Select * from StationMaster where IPAddress=@ipaddr;"
                cmd.Parameters.AddWithValue("@ipaddr", ipaddr)
                Using dsr As SqlDataReader = cmd.ExecuteReader()
                    If (dsr.Read()) Then
                        ' Unlike GetStationMaster, which clears the error on the same object, this
                        ' replaces the object with one from the parameterless constructor.
                        st = New StationMaster()
                        st.Name = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Name"), Nothing)
                        st.StationType = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Type"), Nothing)
                        st.Description = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Description"), Nothing)
                        st.CreationDate = RenleTro.Data.SqlConnectionManager.GetDateValue(dsr("CreationDate"), DateTime.MinValue)
                        st.ActivationKey = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("ActivationKey"), Nothing)
                        st.IPAddress = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("IPAddress"), Nothing)
                        st.AuthToken = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("AuthToken"), Nothing)
                        st.AuthTimestamp = RenleTro.Data.SqlConnectionManager.GetDateValue(dsr("AuthTimestamp"), DateTime.MinValue)
                        st.LicenseKey = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("LicenseKey"), Nothing)
                        st.TampDelay = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TampDelay"), 0)
                        st.TagMgrTimeOut = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TagMgrTimeOut"), 0)
                        st.TagMgrDupTime = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TagMgrDupTime"), 0)
                    Else
                        ' A missing address also gives AccessDenied, but with its own message, so
                        ' callers can tell the two lookups apart by text only.
                        st = New StationMaster(ErrorCode.AccessDenied, "Station Master IPAddress not found.")
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' As in GetStationMaster, any failure is reported as UnknownError with the exception
            ' text.
            AppLogger.LogMsg(LogLevel.Warning, "Error while looking for station ipaddress: {0}.", ex)
            st.SetError(ErrorCode.UnknownError, ex.Message)
        End Try
        Return st
    End Function

    ''' <summary>
    ''' st is ByRef, but it is only changed through its properties. The caller's object sees the
    ''' cleared token and new timestamp whether or not the database update succeeds.
    ''' </summary>
    Private Shared Function ClearStationAuth(ByVal dbc As SqlConnection, ByRef st As RenleTro.CabineTrack.Syritec.Core.StationMaster) As Boolean
        Dim ret As Boolean = False

        ' The in-memory object is changed before the update runs. If the update fails, the object
        ' and the row no longer agree.
        st.AuthToken = Nothing
        ' Local server time is stored, not UTC.
        st.AuthTimestamp = DateTime.Now
        Try
            Using cmd As SqlCommand = dbc.CreateCommand()
                cmd.CommandText = "Update StationMaster set AuthToken = @token, AuthTimestamp = @stamp where Name = @stname"
                ' DBNull.Value is passed explicitly because SqlClient treats a parameter whose
                ' value is Nothing as not supplied.
                cmd.Parameters.AddWithValue("@token", DBNull.Value)
                cmd.Parameters.AddWithValue("@stamp", st.AuthTimestamp)
                cmd.Parameters.AddWithValue("@stname", st.Name)

                ' True only when exactly one row has this Name. Zero rows, or duplicate names,
                ' give False even though the statement ran.
                ret = (cmd.ExecuteNonQuery() = 1)
            End Using
        Catch ex As Exception
            ret = False
            ' Only the message is logged here, not the exception object as in the lookups.
            AppLogger.LogMsg(LogLevel.Warning, "Failed to update StationMaster '{0}': {1}", st.ToString(), ex.Message)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Writes back the IP address, token and timestamp held in st for the row with st.Name. The
    ''' other columns stay as they are.
    ''' </summary>
    Friend Shared Function SaveStationAuth(ByVal dbc As SqlConnection, ByVal st As RenleTro.CabineTrack.Syritec.Core.StationMaster) As Boolean
        Dim ret As Boolean = False
        Try
            Using cmd As SqlCommand = dbc.CreateCommand()
                cmd.CommandText = "Update StationMaster set IPAddress = @ipaddr, AuthToken = @token, AuthTimestamp = @stamp where Name = @stname"
                cmd.Parameters.AddWithValue("@ipaddr", st.IPAddress)
                cmd.Parameters.AddWithValue("@token", st.AuthToken)
                cmd.Parameters.AddWithValue("@stamp", st.AuthTimestamp)
                cmd.Parameters.AddWithValue("@stname", st.Name)

                ' As in ClearStationAuth, success means exactly one row changed.
                ret = (cmd.ExecuteNonQuery() = 1)
            End Using
            ' This Debug line is written whenever the command did not throw, even when no row
            ' matched and the function returns False.
            AppLogger.LogMsg(LogLevel.Debug, "Scanning StationMaster Auth Success")
        Catch ex As Exception
            ret = False
            AppLogger.LogMsg(LogLevel.Warning, "Failed to update StationMaster: {0}", ex.Message)
        End Try

        Return ret
    End Function

    Private Shared Function GetOrderDataBySeqNo(ByVal dbc As SqlConnection, ByVal SeqNo As String, ByRef errmsg As String) As Boolean
        Dim ret As Boolean = False
        ' Used as the BDTER value when the column holds no date, so callers get 1901-01-01 instead
        ' of DateTime.MinValue.
        Dim BDTER As DateTime = New DateTime(1901, 1, 1)

        Try
            Using cmd As SqlCommand = dbc.CreateCommand()
                ' Series, DoorStyle, Species, Hinge and KDPOS are not selected. They are filled
                ' with empty strings or 0 below.
                cmd.CommandText = "Select SeqNo, SeriesString, Buggy, Slot, Finish, KDAUF, " _
                                  + " Rueck, Finish, BDTER, MATNR " _
                                  + " from CabinetOrders where SeqNo = @SeqNo "
                cmd.Parameters.AddWithValue("@SeqNo", SeqNo)
                Using sqlread As SqlDataReader = cmd.ExecuteReader()
                    ' Each row overwrites TestData, so with several rows for one SeqNo the last
                    ' row read wins. If no row matches, the function returns False and leaves both
                    ' TestData and errmsg as they were.
                    While sqlread.Read()
                        TestData = New ScanObservationResponse() With {.SeqNo = RenleTro.Data.SqlConnectionManager.GetStringValue(sqlread("SeqNo"), "", True),
                            .SeriesString = RenleTro.Data.SqlConnectionManager.GetStringValue(sqlread("SeriesString"), "", True),
                            .Buggy = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sqlread("Buggy"), 0),
                            .Slot = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sqlread("Slot"), 0),
                            .Series = "",
                            .Finish = RenleTro.Data.SqlConnectionManager.GetStringValue(sqlread("Finish"), "", True),
                            .DoorStyle = "",
                            .Species = "",
                            .Hinge = "",
                            .KDAUF = RenleTro.Data.SqlConnectionManager.GetStringValue(sqlread("KDAUF"), "", True),
                            .KDPOS = 0,
                            .Rueck = RenleTro.Data.SqlConnectionManager.GetIntegerValue(sqlread("Rueck"), 0),
                            .BDTER = RenleTro.Data.SqlConnectionManager.GetDateValue(sqlread("BDTER"), BDTER),
                            .MATNR = RenleTro.Data.SqlConnectionManager.GetStringValue(sqlread("MATNR"), "", True)}

                        ' True as soon as any row has been read.
                        ret = True
                        errmsg = "Search Orders success"
                    End While
                End Using
            End Using

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warning, "Search Orders failed: {0}", ex.Message)
            ' On an exception errmsg carries the exception text instead of the success message.
            errmsg = ex.Message
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Uses its own connection and goes on only when OpenConnection reports success. Its
    ''' message is discarded, so a failed check returns False with nothing logged here.
    ''' </summary>
    Friend Shared Function DoActivation(ByVal st As RenleTro.CabineTrack.Syritec.Core.StationMaster) As Boolean
        ' False unless ClearStationAuth reports exactly one updated row.
        Dim ret As Boolean = False

        Try
            Using cn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
                Dim errmsg As String = ""
                If OpenConnection(cn, errmsg) Then
                    ' ClearStationAuth gets the caller's object, so its AuthToken and
                    ' AuthTimestamp change here even if the update then fails.
                    ret = ClearStationAuth(cn, st)
                End If
                ' This Close only runs when nothing threw. On an exception, disposal at the end of
                ' the Using block closes the connection.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Using
        Catch ex As Exception
            ret = False
            AppLogger.LogMsg(LogLevel.Warning, "Error while activating device: {0}", ex)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Clears AuthToken on every row of StationMaster, since the update has no Where clause.
    ''' AuthTimestamp is left as it was.
    ''' </summary>
    Friend Shared Function ResetStationAuthentication() As Boolean
        Dim ret As Boolean = False

        Try
            Using cn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
                Dim errmsg As String = ""
                If OpenConnection(cn, errmsg) Then
                    ' The statement is fixed text, so no parameters are needed.
                    Using cmd As New SqlCommand("Update StationMaster set AuthToken = NULL;", cn)
                        cmd.ExecuteNonQuery()
                        ' True whatever the row count, including an empty table. Only a failed
                        ' open or an exception gives False.
                        ret = True
                    End Using
                End If
                ' Same closing pattern as DoActivation, with disposal covering the exception path.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Error while resetting station authentication: {0}", ex)
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' The caller's list is replaced before anything else, so after a call it never holds entries
    ''' from before the call.
    ''' </summary>
    Friend Shared Function GetStationMasterList(ByRef stations As List(Of RenleTro.CabineTrack.Syritec.Core.StationMaster)) As Boolean
        Dim ret As Boolean = False

        stations = New List(Of RenleTro.CabineTrack.Syritec.Core.StationMaster)()
        ' Errors from creating the connection or from OpenConnection are outside the Try and
        ' reach the caller. The same applies in UpdateStationMaster.
        Using cn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim errmsg As String = ""
            If OpenConnection(cn, errmsg) Then
                ' Only the read is guarded. On an exception, stations keeps the rows added before
                ' the failure and the result is False.
                Try
                    Using cmd As New SqlCommand("Select * from StationMaster;", cn)
                        Using dsr As SqlDataReader = cmd.ExecuteReader()
                            While dsr.Read()
                                Dim st As New StationMaster()
                                st.Name = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Name"), Nothing)
                                st.StationType = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Type"), Nothing)
                                st.Description = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("Description"), Nothing)
                                st.CreationDate = RenleTro.Data.SqlConnectionManager.GetDateValue(dsr("CreationDate"), DateTime.MinValue)
                                st.ActivationKey = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("ActivationKey"), Nothing)
                                st.IPAddress = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("IPAddress"), Nothing)
                                ' Unlike the single-row lookups, the AuthToken read passes a third
                                ' argument to the helper.
                                st.AuthToken = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("AuthToken"), Nothing, True)
                                st.AuthTimestamp = RenleTro.Data.SqlConnectionManager.GetDateValue(dsr("AuthTimestamp"), DateTime.MinValue)
                                st.LicenseKey = RenleTro.Data.SqlConnectionManager.GetStringValue(dsr("LicenseKey"), Nothing)
                                st.TampDelay = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TampDelay"), 0)
                                st.TagMgrTimeOut = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TagMgrTimeOut"), 0)
                                st.TagMgrDupTime = RenleTro.Data.SqlConnectionManager.GetIntegerValue(dsr("TagMgrDupTime"), 0)
                                stations.Add(st)
                            End While
                            ' Set after the loop, so an empty table still yields True with an
                            ' empty list.
                            ret = True
                        End Using
                    End Using
                Catch ex As Exception
                    ret = False
                    ' Logs only the message text.
                    AppLogger.LogMsg(LogLevel.Warning, "Error while loading station masters: {0}", ex.Message)
                End Try
            End If
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Updates only an existing row found by Name and never inserts one. If
    ''' no row has that Name it returns False. IPAddress, AuthToken, AuthTimestamp and CreationDate
    ''' are left unchanged.
    ''' </summary>
    Friend Shared Function UpdateStationMaster(ByVal st As RenleTro.CabineTrack.Syritec.Core.StationMaster) As Boolean
        Dim ret As Boolean = False

        Using cn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString())
            Dim errmsg As String = ""
            If OpenConnection(cn, errmsg) Then
                Try
                    Using cmd As SqlCommand = cn.CreateCommand()
                        ' The statement is built by concatenation, so each added piece starts with
                        ' a space to keep the SQL tokens apart.
                        cmd.CommandText = "Update StationMaster set Type = @Type, Description = @Desc, "
                        cmd.CommandText += " ActivationKey = @ActivationKey, "
                        cmd.CommandText += " LicenseKey = @LicenseKey, TampDelay = @TampDelay, TagMgrTimeOut = @TagMgrTimeOut, "
                        cmd.CommandText += " TagMgrDupTime = @TagMgrDupTime "
                        cmd.CommandText += " where Name = @Name;"
                        cmd.Parameters.AddWithValue("@Type", st.StationType)
                        cmd.Parameters.AddWithValue("@Desc", st.Description)
                        cmd.Parameters.AddWithValue("@ActivationKey", st.ActivationKey)
                        cmd.Parameters.AddWithValue("@LicenseKey", st.LicenseKey)
                        cmd.Parameters.AddWithValue("@TampDelay", st.TampDelay)
                        cmd.Parameters.AddWithValue("@TagMgrTimeOut", st.TagMgrTimeOut)
                        cmd.Parameters.AddWithValue("@TagMgrDupTime", st.TagMgrDupTime)
                        ' Name is only used to find the row and is never itself changed by this
                        ' update.
                        cmd.Parameters.AddWithValue("@Name", st.Name)

                        ' As with the other updates, exactly one matching row means success.
                        ' Duplicate names give False even though every duplicate was updated.
                        ret = (cmd.ExecuteNonQuery() = 1)
                    End Using
                Catch ex As Exception
                    ret = False
                    ' Only exceptions from running the command are logged here.
                    AppLogger.LogMsg(LogLevel.Warning, "Error while add station master: {0}", ex.Message)
                End Try
            End If
            ' The explicit Close is skipped if an exception escapes. Disposal at the end of the
            ' Using block then closes the connection.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Using

        Return ret
    End Function

End Class
