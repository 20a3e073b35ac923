' Implements the core service operations: each authenticates a station by its token, then logs a
' scan or start-up record, writes a table entry, or queries the ERP system through the SAP remote
' function calls. The Internal methods open their own SQL connection and resolve the StationMaster
' with GetStationByAuthToken. They then raise the shared ClientTransactionReceived event. The
' write operations run one SqlTransaction, which is committed only when the helper write returns
' True and rolled back otherwise. Each response starts as ServerError and is cleared only on a
' successful path. Each Internal method ends by logging its elapsed time with the token masked and
' by stamping CurrentTime on the response.
Imports System.Linq.Expressions
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.CabineTrack.Syritec.Core.My.Resources
Imports RenleTro.Logger
Imports Westwind.Utilities

Partial Public Class CabineTrackCoreService
    Implements RenleTro.CabineTrack.Syritec.Core.ICoreService

    ''' <summary>
    ''' Shared, so one handler set receives notifications from every service instance. It is raised
    ''' once per call, only after the token has resolved to a StationMaster that is not in error,
    ''' with that station and a message text.
    ''' </summary>
    Public Shared Event ClientTransactionReceived As ClientTransactionReceivedDelegate

    ''' <summary>
    ''' Logs a dock-door shipping scan. The tag is parsed first, then the station is authenticated,
    ''' then the ERP is called with the truck and drop numbers. Its item details and remaining-load
    ''' list are copied into the response, and the observation is written inside a transaction.
    ''' GetWhatsLeft is passed to the ERP unchanged and also decides whether the write happens at
    ''' all.
    ''' </summary>
    Public Shared Function InternalLogScanObservationDockDoor(AuthToken As String, TruckNum As String, DropNum As String, GetWhatsLeft As Char, Obs As RenleTro.CabineTrack.Syritec.Core.Observation) As ScanObservationResponseP2
        ' Started before the tag parse, so the logged time covers the parse, the database work and
        ' the ERP round trip.
        Dim SW As Stopwatch = Stopwatch.StartNew
        Dim Method As String = GetCurrentMethodName()
        ' The response starts as a server error. Paths that set nothing, such as an unparsable
        ' tag, return this error.
        Dim R As New ScanObservationResponseP2(ErrorCode.ServerError, ErrMsg.ServerError)
        Dim Station As StationMaster = Nothing
        Dim ObsPassed As Boolean = True
        ' Filled by AddObservation128Shipping and used as the error message when the transaction
        ' is rolled back.
        Dim Failed As String = String.Empty
        Dim TagItem As Tag128Shipping = Nothing
        Try
            ' If this throws, ObsPassed becomes False and the whole database and ERP block is
            ' skipped. The caller then gets the initial ServerError with only the bad-tag log
            ' entry behind it.
            TagItem = Tag128Shipping.TryConvertTagHexToTag128Shipping(Obs.TagId.GetHexStringFull)
            ObsPassed = True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, ErrMsg.Observation.BadTag, ex.Message)
            ObsPassed = False
        End Try
        If ObsPassed Then
            Using C As New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString)
                If OpenConnection(C) Then
                    Dim cmd As SqlClient.SqlCommand = C.CreateCommand
                    Station = GetStationByAuthToken(C, AuthToken)
                    ' GetStationByAuthToken returning Nothing leaves no error set, so the caller gets the
                    ' initial ServerError.
                    If Station Is Nothing Then
                    ElseIf Station.IsError Then
                        R.SetError(Station.ErrCode, Station.ErrMsg)
                    Else
                        RaiseEvent ClientTransactionReceived(Station, ErrMsg.Observation.IncomigObsPassed)
                        Dim Tx As SqlClient.SqlTransaction = C.BeginTransaction(ErrMsg.Observation.IncomigObsPassed)
                        ' A command on a connection with an open local transaction must carry that
                        ' transaction, or executing it throws.
                        cmd.Transaction = Tx
                        ' The stored observation records the name of the authenticated station,
                        ' overriding any name the client sent.
                        Obs.StationName = Station.Name

                        Try
                            Dim opP = New SAP_RemoteFunctionCalls.Outbound_Parms
                            ' The ERP call uses the tag's SeqId, so TagItem must have parsed. The
                            ' space character and the ShipLog text are fixed arguments for this
                            ' dock-door flow.
                            If SystemManager.SAP_RFCs.RFIDTagLoggingP2(Obs.UserId, TagItem.SeqId, ErrMsg.Observation.ShipLog, GetWhatsLeft, " "c, TruckNum, DropNum, opP) Then
                                R.Message = opP.EP_Message
                                R.ReturnCode = opP.SUBRC
                                R.Wellmade = opP.EP_P2_Item_Info.WELLMADE
                                R.Karman = opP.EP_P2_Item_Info.KARMAN
                                R.Consumption = opP.EP_P2_Item_Info.CONSUMPTION
                                R.SpecialShip = opP.EP_P2_Item_Info.SPCL_SHP
                                R.DropNum = opP.EP_P2_Item_Info.BELAD
                                R.SKU = opP.EP_P2_Item_Info.SKU
                                R.Bay = opP.EP_P2_Item_Info.BAY
                                R.TruckNum = opP.EP_P2_Item_Info.TRUCK
                                R.Boxes = opP.EP_P2_Item_Info.BOXES
                                R.Cubes = opP.EP_P2_Item_Info.CUBES
                                ' Keeps the ERP outcome on the observation, for example return
                                ' code 0 with message "OK" gives "0 OK".
                                Obs.Code1 = CStr(R.ReturnCode) & " " & R.Message
                                ' Replaced on every successful ERP call. One WhatsLeft entry is
                                ' added for each result record, in the order the ERP returned
                                ' them.
                                R.ObsWhatsLeft = New List(Of WhatsLeft)
                                For Each record In opP.WA_RESULTS_LIST
                                    Dim wl As New WhatsLeft
                                    wl.TransportNum = record.TSNUM
                                    wl.LoadingPoint = record.BELAD
                                    wl.Delivery = record.VBELN
                                    wl.CustomerNum = record.KUNNZ
                                    wl.LabelNum = record.LABEL_NUM
                                    wl.MaterialNum = record.MATNR
                                    wl.Parent = record.PARENT
                                    wl.Cabinet = record.CABINET
                                    wl.Accessory = record.ACCESSORY
                                    wl.Moulding = record.MOULDING
                                    R.ObsWhatsLeft.Add(wl)
                                Next
                            Else
                                ' When the ERP call reports failure, only these three fields are
                                ' blanked. The other item fields keep their defaults, and the
                                ' observation is still written below.
                                R.SKU = ""
                                R.TruckNum = ""
                                R.DropNum = ""

                            End If
                        Catch ex As Exception
                            ' An ERP exception is logged and swallowed. Processing continues to
                            ' the database write, so a scan can be stored even when the ERP lookup
                            ' failed.
                            AppLogger.LogMsg(LogLevel.Error, ErrMsg.FileLoad.SAPRead, ex.Message & vbCr & vbCr & ex.ToString)
                        End Try

                        If ObsPassed Then
                            ' When GetWhatsLeft equals PickPak.OneMoreWhatsLeft, no observation is
                            ' written and ObsPassed stays True. The empty transaction is then
                            ' committed and the error cleared, so the response carries only the
                            ' ERP data.
                            If GetWhatsLeft <> PickPak.OneMoreWhatsLeft Then
                                ' Clearing here means the ERP result does not decide success. Only
                                ' AddObservation128Shipping and the commit do.
                                R.ClearError()

                                AppLogger.LogMsg(LogLevel.Information, ErrMsg.Observation.Init)

                                ObsPassed = AddObservation128Shipping(cmd, TagItem,
                            Obs, Failed)
                            End If
                        Else
                            R.SetError(ErrorCode.DbUpdateFailure, Failed)
                        End If

                        ' Commit only after every write succeeded. If the commit throws, the
                        ' response becomes DbUpdateFailure with the exception text and a rollback
                        ' is attempted.
                        If ObsPassed Then
                            Try
                                Tx.Commit()
                                R.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, _
                                ErrMsg.Observation.CommitSuccessError, _
                                ex.Message)
                                R.SetError(ErrorCode.DbUpdateFailure, ex.Message)
                                Try
                                    ObsPassed = False
                                    ' A failed rollback after a failed commit is only logged. The
                                    ' response keeps the commit error.
                                    Tx.Rollback()
                                Catch exx As Exception
                                    AppLogger.LogMsg(LogLevel.Error, ErrMsg.Observation.CancelError, exx.Message)
                                End Try
                            End Try
                        Else


                            Try
                                AppLogger.LogMsg(LogLevel.Information, _
                                            ErrMsg.Observation.RollbackRequested)
                                ' Failed carries the message from AddObservation128Shipping, so
                                ' the caller learns why the write was refused.
                                R.SetError(ErrorCode.DbUpdateFailure, Failed)
                                Tx.Rollback()
                            Catch exx As Exception
                                AppLogger.LogMsg(LogLevel.Error, ErrMsg.Observation.CancelError, exx.Message)
                            End Try
                        End If
                    End If
                Else
                    R.SetError(ErrorCode.DbUnavailable, ErrMsg.DbUnavailable)
                End If

                ' Closes explicitly on the normal path. Disposal by Using covers the exception
                ' paths.
                If C.State = ConnectionState.Open Then
                    C.Close()
                End If
            End Using

        End If
        SW.Stop()

        ' The token is never written to the log. An empty token is logged as it is, and any other
        ' value as "***".
        AppLogger.LogMsg(LogLevel.Information, _
                  ErrMsg.Observation.PerfFinal, _
                  DateTime.Now.ToString, _
                  If(String.IsNullOrEmpty(AuthToken), AuthToken, "***"), _
                  Method, _
                  SW.ElapsedMilliseconds.ToString)
        ' Set after logging so every outcome, including failures, reports the server time.
        R.CurrentTime = DateTime.Now
        Return R

    End Function
    ''' <summary>
    ''' Returns the label ids the ERP holds for a list number. The database connection serves only
    ''' to authenticate the station, and no transaction is opened because nothing is written.
    ''' </summary>
    Public Shared Function InternalGetIdsByListNum(AuthToken As String, ListNum As Long) As TagListResponse
        Dim SW As Stopwatch = stopwatch.StartNew
        Dim Method As String = GetCurrentMethodName()
        Dim R As New TagListResponse(ErrorCode.ServerError, ErrMsg.ServerError)
        Dim Station As StationMaster = Nothing

        Using C As New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString)
            If OpenConnection(C) Then
                Station = GetStationByAuthToken(C, AuthToken)
                ' A Nothing station leaves the initial ServerError in place, as in the other
                ' operations.
                If Station Is Nothing Then
                ElseIf Station.IsError Then
                    R.SetError(Station.ErrCode, Station.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(Station, ErrMsg.Observation.IncomigObsPassed)
                    Try
                        ' The ids are the label numbers the ERP lists for the list number; an unknown list
                        ' comes back with a non-zero return code.
                        Dim opP = New SAP_RemoteFunctionCalls.Outbound_Parms
                        ' If the call itself returns False, no error is set and the response stays
                        ' ServerError. Only a completed call distinguishes found from not found.
                        If SystemManager.SAP_RFCs.RFIDTagLoggingMobile(ListNum, opP) Then
                            If opP.SUBRC = 0 Then
                                ' Projects each result record to its LABEL_NUM, keeping ERP order.
                                ' For example, three result records give a three-item Ids list.
                                R.Ids = opP.WA_RESULTS_LIST.Select(Function(record) record.LABEL_NUM).ToList()
                                R.ClearError()
                            Else
                                ' A non-zero SUBRC, such as 4, becomes NotFound carrying the ERP's
                                ' own message text.
                                R.SetError(ErrorCode.NotFound, opP.EP_Message)
                            End If
                        End If
                    Catch ex As Exception
                        ' An exception leaves the response at ServerError. Ids is not assigned on
                        ' this path.
                        AppLogger.LogMsg(LogLevel.Error, ErrMsg.FileLoad.SAPRead, ex.Message & vbCr & vbCr & ex.ToString)
                    End Try
                End If
            Else
                R.SetError(ErrorCode.DbUnavailable, ErrMsg.DbUnavailable)
            End If
        End Using
        SW.Stop()

        AppLogger.LogMsg(LogLevel.Information, _
                  ErrMsg.Observation.PerfFinal, _
                  DateTime.Now.ToString, _
                  If(String.IsNullOrEmpty(AuthToken), AuthToken, "***"), _
                  Method, _
                  SW.ElapsedMilliseconds.ToString)
        R.CurrentTime = DateTime.Now
        Return R
    End Function

    ''' <summary>
    ''' Service contract entry point. All the work is done by InternalLogInitialization.
    ''' </summary>
    Public Function LogInitialization(AuthToken As String, Obs As Observation) As CoreResponse Implements ICoreService.LogInitialization
        Return InternalLogInitialization(AuthToken, Obs)
    End Function

    ''' <summary>
    ''' Writes one station start-up record in its own transaction. It is committed only when
    ''' SaveObservation succeeds, otherwise it is rolled back.
    ''' </summary>
    Public Function InternalLogInitialization(AuthToken As String, _
                                                           Init As Observation) As CoreResponse
        Dim SW As Stopwatch = stopwatch.StartNew
        Dim Method As String = GetCurrentMethodName()
        Dim R As New CoreResponse(ErrorCode.ServerError, ErrMsg.ServerError)
        Dim Station As StationMaster = Nothing
        Dim ObsPassed As Boolean = True

        Using C As New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString)
            If OpenConnection(C) Then
                ' The command is created before the transaction begins, so it must be attached to
                ' Tx below before SaveObservation executes it.
                Dim cmd As SqlClient.SqlCommand = C.CreateCommand
                Station = GetStationByAuthToken(C, AuthToken)
                If Station Is Nothing Then
                ElseIf Station.IsError Then
                    R.SetError(Station.ErrCode, Station.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(Station, ErrMsg.Init.Incoming)
                    Dim Tx As SqlClient.SqlTransaction = C.BeginTransaction(ErrMsg.Init.Incoming)
                    cmd.Transaction = Tx

                    ' Stamps the authenticated station name on the record before it is saved.
                    Init.StationName = Station.Name


                    If ObsPassed Then
                        R.ClearError()
                        AppLogger.LogMsg(LogLevel.Information, ErrMsg.Init.Init)

                        ' R.ErrMsg is handed to SaveObservation, so on failure the response
                        ' message is whatever SaveObservation left there.
                        ObsPassed = SaveObservation(cmd, Init, R.ErrMsg)
                    End If

                    If ObsPassed Then
                        Try
                            ' If the commit throws, the error becomes DbUpdateFailure with the
                            ' exception text, ObsPassed is set False and a rollback is tried. A
                            ' rollback failure is only logged.
                            Tx.Commit()
                            R.ClearError()
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.Error, _
                             ErrMsg.Init.CommitFailed, _
                             ex.Message)
                            R.SetError(ErrorCode.DbUpdateFailure, ex.Message)
                            Try
                                ObsPassed = False
                                Tx.Rollback()
                            Catch exx As Exception
                                AppLogger.LogMsg(LogLevel.Error, ErrMsg.Init.CancelError, exx.Message)
                            End Try
                        End Try
                    Else

                        Try
                            ' Re-sets the code to DbUpdateFailure while keeping the message
                            ' SaveObservation wrote. ClearError earlier had reset the code before
                            ' the save.
                            R.SetError(ErrorCode.DbUpdateFailure, R.ErrMsg)
                            Tx.Rollback()
                        Catch exx As Exception
                            AppLogger.LogMsg(LogLevel.Error, ErrMsg.Init.CancelError, exx.Message)
                        End Try
                    End If
                End If
            Else
                ' OpenConnection returning False maps to DbUnavailable, and no station lookup is
                ' made.
                R.SetError(ErrorCode.DbUnavailable, ErrMsg.DbUnavailable)
            End If

        End Using
        SW.Stop()

        AppLogger.LogMsg(LogLevel.Information, _
                  ErrMsg.Init.Perfinal, _
                  DateTime.Now.ToString, _
                  If(String.IsNullOrEmpty(AuthToken), AuthToken, "***"), _
                  Method, _
                  SW.ElapsedMilliseconds.ToString)
        ' Here the connection is closed only by Using disposal, before timing stops.
        R.CurrentTime = DateTime.Now
        Return R
    End Function

    ''' <summary>
    ''' Service contract entry point that delegates to InternalTableMaster_Insert.
    ''' </summary>
    Public Function TableMaster_Insert(AuthToken As String, pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Insert
        Return InternalTableMaster_Insert(AuthToken, pTableMaster)
    End Function

    ''' <summary>
    ''' Inserts one table entry inside a transaction that is committed only when
    ''' AddTableMasterRecord returns True.
    ''' </summary>
    Public Function InternalTableMaster_Insert(AuthToken As String, _
                                                           pTableMaster As TableMaster) As CoreResponse
        Dim SW As Stopwatch = stopwatch.StartNew
        Dim Method As String = GetCurrentMethodName()
        Dim R As New CoreResponse(ErrorCode.ServerError, ErrMsg.ServerError)
        Dim Station As StationMaster = Nothing
        Dim OpPassed As Boolean = True

        Using C As New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString)
            If OpenConnection(C) Then
                Dim cmd As SqlClient.SqlCommand = C.CreateCommand
                ' The token is checked on the same connection that will carry the insert. The
                ' transaction begins only after the station is known to be valid.
                Station = GetStationByAuthToken(C, AuthToken)
                If Station Is Nothing Then
                ElseIf Station.IsError Then
                    R.SetError(Station.ErrCode, Station.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(Station, ErrMsg.Init.Incoming)
                    Dim Tx As SqlClient.SqlTransaction = C.BeginTransaction(ErrMsg.Init.Incoming)
                    cmd.Transaction = Tx

                    If OpPassed Then
                        ' Clears the initial ServerError so that AddTableMasterRecord can write
                        ' its own message into R.ErrMsg when it fails.
                        R.ClearError()
                        AppLogger.LogMsg(LogLevel.Information, ErrMsg.TableMaster.Insert)

                        ' On False, control falls to the rollback branch, which reports
                        ' DbUpdateFailure with the message left here.
                        OpPassed = AddTableMasterRecord(cmd, pTableMaster, R.ErrMsg)
                    End If

                    If OpPassed Then
                        Try
                            ' The response is cleared only after the commit itself succeeds, so an
                            ' insert that wrote but failed to commit reports DbUpdateFailure.
                            Tx.Commit()
                            R.ClearError()
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.Error, _
                             ErrMsg.TableMaster.CommitFailed, _
                             ex.Message)
                            R.SetError(ErrorCode.DbUpdateFailure, ex.Message)
                            Try
                                OpPassed = False
                                ' ObsPassed-style flag reset is informational only. The response
                                ' already carries the commit error set above.
                                Tx.Rollback()
                            Catch exx As Exception
                                AppLogger.LogMsg(LogLevel.Error, ErrMsg.TableMaster.RollbackFailed, exx.Message)
                            End Try
                        End Try
                    Else

                        Try
                            ' Keeps the helper's message but forces the code to DbUpdateFailure
                            ' before the rollback. If the rollback throws, that is logged and the
                            ' error stays.
                            R.SetError(ErrorCode.DbUpdateFailure, R.ErrMsg)
                            Tx.Rollback()
                        Catch exx As Exception
                            AppLogger.LogMsg(LogLevel.Error, ErrMsg.TableMaster.RollbackFailed, exx.Message)
                        End Try
                    End If
                End If
            Else
                R.SetError(ErrorCode.DbUnavailable, ErrMsg.DbUnavailable)
            End If

            If C.State = ConnectionState.Open Then
                C.Close()
            End If
        End Using
        SW.Stop()

        ' Uses its own performance message key. The masked-token rule is the same as in the other
        ' operations.
        AppLogger.LogMsg(LogLevel.Information, _
                  ErrMsg.TableMaster.Insert_Perfinal, _
                  DateTime.Now.ToString, _
                  If(String.IsNullOrEmpty(AuthToken), AuthToken, "***"), _
                  Method, _
                  SW.ElapsedMilliseconds.ToString)
        R.CurrentTime = DateTime.Now
        Return R
    End Function

    ''' <summary>
    ''' Service contract entry point that delegates to InternalTableMaster_Update.
    ''' </summary>
    Public Function TableMaster_Update(AuthToken As String, pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Update
        Return InternalTableMaster_Update(AuthToken, pTableMaster)
    End Function

    ''' <summary>
    ''' Updates one table entry. It has the same authenticate, commit or rollback flow as the
    ''' insert, with UpdateTableMasterRecord doing the write.
    ''' </summary>
    Public Function InternalTableMaster_Update(AuthToken As String, _
                                                           pTableMaster As TableMaster) As CoreResponse
        Dim SW As Stopwatch = stopwatch.StartNew
        Dim Method As String = GetCurrentMethodName()
        Dim R As New CoreResponse(ErrorCode.ServerError, ErrMsg.ServerError)
        Dim Station As StationMaster = Nothing
        Dim OpPassed As Boolean = True

        Using C As New SqlClient.SqlConnection(GlobalFunctions.CabineTrackConnectionString)
            If OpenConnection(C) Then
                Dim cmd As SqlClient.SqlCommand = C.CreateCommand
                Station = GetStationByAuthToken(C, AuthToken)
                If Station Is Nothing Then
                ElseIf Station.IsError Then
                    R.SetError(Station.ErrCode, Station.ErrMsg)
                Else
                    ' The same Init.Incoming text serves as the event message and as the
                    ' transaction name, as in the insert.
                    RaiseEvent ClientTransactionReceived(Station, ErrMsg.Init.Incoming)
                    Dim Tx As SqlClient.SqlTransaction = C.BeginTransaction(ErrMsg.Init.Incoming)
                    cmd.Transaction = Tx

                    If OpPassed Then
                        R.ClearError()
                        AppLogger.LogMsg(LogLevel.Information, ErrMsg.TableMaster.Update)

                        ' UpdateTableMasterRecord writes its failure message into R.ErrMsg. That
                        ' message reaches the caller through the rollback branch.
                        OpPassed = UpdateTableMasterRecord(cmd, pTableMaster, R.ErrMsg)
                    End If

                    If OpPassed Then
                        Try
                            ' A successful commit clears any message the update helper may have
                            ' left, so success always returns a clean response.
                            Tx.Commit()
                            R.ClearError()
                        Catch ex As Exception
                            AppLogger.LogMsg(LogLevel.Error, _
                             ErrMsg.TableMaster.CommitFailed, _
                             ex.Message)
                            R.SetError(ErrorCode.DbUpdateFailure, ex.Message)
                            Try
                                OpPassed = False
                                Tx.Rollback()
                            Catch exx As Exception
                                AppLogger.LogMsg(LogLevel.Error, ErrMsg.TableMaster.RollbackFailed, exx.Message)
                            End Try
                        End Try
                    Else

                        Try
                            ' Failure of the update helper gives DbUpdateFailure with the helper's
                            ' message, followed by a rollback whose own failure is only logged.
                            R.SetError(ErrorCode.DbUpdateFailure, R.ErrMsg)
                            Tx.Rollback()
                        Catch exx As Exception
                            AppLogger.LogMsg(LogLevel.Error, ErrMsg.TableMaster.RollbackFailed, exx.Message)
                        End Try
                    End If
                End If
            Else
                R.SetError(ErrorCode.DbUnavailable, ErrMsg.DbUnavailable)
            End If

            ' Explicit close on the normal path. Using still disposes the connection if an
            ' exception escapes.
            If C.State = ConnectionState.Open Then
                C.Close()
            End If
        End Using
        SW.Stop()

        AppLogger.LogMsg(LogLevel.Information, _
                  ErrMsg.TableMaster.Update_Perfinal, _
                  DateTime.Now.ToString, _
                  If(String.IsNullOrEmpty(AuthToken), AuthToken, "***"), _
                  Method, _
                  SW.ElapsedMilliseconds.ToString)
        ' CurrentTime is stamped on every response, whether the update succeeded or not.
        R.CurrentTime = DateTime.Now
        Return R
    End Function

    ''' <summary>
    ''' Service contract entry point. The lookup is done by InternalTableMaster_GetByRecordId.
    ''' </summary>
    Public Function TableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByRecordId
        Return InternalTableMaster_GetByRecordId(AuthToken, RecordId)
    End Function

End Class
