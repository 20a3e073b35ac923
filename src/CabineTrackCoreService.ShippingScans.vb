' Records RFID tag scans made at shipping and malfunction-junction stations as observations in the
' SQL database and enriches each one with item data from an SAP remote function call. Each shared
' Internal method runs the same pipeline: it decodes the tag, opens its own connection, resolves
' the station from the auth token, begins a transaction, calls SAP, may write the observation
' through AddObservation128Shipping, then commits or rolls back. No state is shared between calls
' apart from the static helpers they use. The ICoreService entry points only forward their
' arguments to the shared methods, which can also be called without a service instance.
Imports System.Data.SqlClient
Imports System.ServiceModel

Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.Logger
Imports MELLELIO.CabineTrack.TagStructure

Partial Public Class CabineTrackCoreService
    Implements ICoreService

#Region "Scanning Logging"
    ''' <summary>
    ''' Service entry point for shipping scans; it passes every argument unchanged to the shared
    ''' implementation and returns that response.
    ''' </summary>
    Public Function LogScanObservationShipping(ByVal AuthToken As String, ByVal TruckNum As String, ByVal RedDot As Char, ByVal GetWhatsLeft As Char,
                                               ByVal Obs As Observation) As ScanObservationResponseP2 Implements ICoreService.LogScanObservationShipping
        Return InternalLogScanObservationShipping(AuthToken, TruckNum, RedDot, GetWhatsLeft, Obs)
    End Function

    ''' <summary>
    ''' The outcome depends on how far the call gets. If the tag fails to decode or the token
    ''' matches no station, the caller gets bad-parameters. If the database cannot be opened, the
    ''' caller gets ERROR_SQL with the no-database message. A station error is copied into the
    ''' response. Otherwise the SAP data is filled in, and the error is cleared after a successful
    ''' commit or set to ERROR_SQL after a failed write or commit.
    ''' </summary>
    Public Shared Function InternalLogScanObservationShipping(ByVal AuthToken As String, ByVal TruckNum As String, ByVal RedDot As Char, ByVal GetWhatsLeft As Char,
                                               ByVal Obs As Observation) As ScanObservationResponseP2
        ' Times the whole call, including tag decoding, database work and the SAP round trip; the
        ' elapsed milliseconds are logged near the end.
        Dim sw As New Stopwatch
        sw.Start()

        ' Used only in the closing timing log line.
        Dim strTagId As String = GetLogCriticalDetails()
        ' The response starts as a bad-parameters error. That error is returned as-is when the tag
        ' cannot be converted or GetStationByAuthToken returns Nothing, because neither path sets
        ' anything else.
        Dim scanObsResp As New ScanObservationResponseP2(ErrorCode.ERROR_BAD_PARAMETERS, My.Resources.ERMSG_BADPARAMS)

        Dim user As StationMaster = Nothing
        ' Gates each stage. False after a failed tag conversion skips all database work. After
        ' AddObservation128Shipping it decides between commit and rollback.
        Dim okToContinue As Boolean = True
        ' Only AddObservation128Shipping is handed this, so it carries that call's failure text
        ' into the ERROR_SQL response.
        Dim errMsg As String = String.Empty

        Dim tempTagObj As Tag128Shipping = Nothing

        ' A conversion exception is logged and stops the call before any connection is opened,
        ' leaving the initial bad-parameters error in the response.
        Try
            ' The shipping path decodes the full hex string of Obs.TagId, while the
            ' malfunction-junction path decodes Obs.EPCData.
            tempTagObj = Tag128Shipping.TryConvertTagHexToTag128Shipping(Obs.TagId.GetHexStringFull())
            okToContinue = True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationShipping - couldnt convert tag to tag128: {0}", ex.Message)
            okToContinue = False
        End Try

        If okToContinue Then
            ' Each call opens its own connection, so the transaction below never spans calls.
            Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString)
                ' When OpenConnection fails, the station is never looked up and the response
                ' becomes ERROR_SQL with the no-database message.
                If OpenConnection(conn, "") Then
                    ' This single command is shared by everything run inside the transaction and
                    ' is handed to AddObservation128Shipping.
                    Dim cmd As SqlCommand = conn.CreateCommand

                    ' The station lookup runs before the transaction is begun, so it is not part
                    ' of the rollback.
                    user = GetStationByAuthToken(conn, AuthToken)
                    If user IsNot Nothing Then
                        ' A station error is copied into the response; no transaction is begun and
                        ' SAP is not called.
                        If user.IsError Then
                            scanObsResp.SetError(user.ErrCode, user.ErrMsg)
                        Else
                            'The following will normally be done in StartTrans, but since the SQL Connection/Command objects are created here and not there..
                            RaiseEvent ClientTransactionReceived(user, My.Resources.OK_TRAN_STARTED)
                            ' cmd.Transaction must be set before AddObservation128Shipping runs cmd. SqlCommand
                            ' refuses to execute on a connection with a pending local transaction
                            ' unless the command is enlisted in it.
                            Dim trans As SqlTransaction = conn.BeginTransaction("ScanObservationTrans")
                            cmd.Transaction = trans


                            'Go out to SAP and get the information for  the observation.  We cant use OutboundController.GetItemViaSeqID because 
                            'we know what WHATSLEFT tag we are going to scan, and the RFID tag we scan doesnt have any info on WhatsLeft
                            Obs.StationName = user.Name

                            ' SAP failures are only logged. okToContinue is not changed, so the
                            ' observation is still written and committed while the SAP fields keep
                            ' their defaults.
                            Try
                                Dim SAPSyritec As New SAP_RemoteFunctionCalls.Outbound_Parms

                                ' The outbound parameter object is filled by this call. Its fields
                                ' are read only when the call returns True.
                                If SystemManager.SAP_RFCs.RFIDTagLoggingP2(Obs.UserId, tempTagObj.SeqId, "SHIPPING_STATION", GetWhatsLeft, RedDot,
                                                                           TruckNum, "", SAPSyritec) Then

                                    scanObsResp.Message = SAPSyritec.EP_Message
                                    scanObsResp.ReturnCode = SAPSyritec.SUBRC

                                    scanObsResp.Wellmade = SAPSyritec.EP_P2_Item_Info.WELLMADE
                                    scanObsResp.Karman = SAPSyritec.EP_P2_Item_Info.KARMAN
                                    scanObsResp.Consumption = SAPSyritec.EP_P2_Item_Info.CONSUMPTION
                                    scanObsResp.SpecialShip = SAPSyritec.EP_P2_Item_Info.SPCL_SHP
                                    scanObsResp.DropNum = SAPSyritec.EP_P2_Item_Info.BELAD
                                    scanObsResp.SKU = SAPSyritec.EP_P2_Item_Info.SKU    'acutally the vendor name
                                    scanObsResp.Bay = SAPSyritec.EP_P2_Item_Info.BAY    'actually the real vendor num
                                    scanObsResp.TruckNum = SAPSyritec.EP_P2_Item_Info.TRUCK
                                    scanObsResp.Boxes = SAPSyritec.EP_P2_Item_Info.BOXES
                                    scanObsResp.Cubes = SAPSyritec.EP_P2_Item_Info.CUBES

                                    ' Built from the SAP return code and message before Obs
                                    ' reaches AddObservation128Shipping; for example, code 0 with
                                    ' message OK gives "0 - OK".
                                    Obs.Code1 = scanObsResp.ReturnCode & " - " & scanObsResp.Message

                                    ' A new list is created on each successful call with one
                                    ' WhatsLeft per SAP result row, so no rows yields an empty
                                    ' list rather than Nothing.
                                    scanObsResp.ObsWhatsLeft = New List(Of WhatsLeft)   'since we are asking for a specific whats left tag (right now at least)
                                    For Each wlresp In SAPSyritec.WA_RESULTS_LIST
                                        Dim ewl As New WhatsLeft
                                        ewl.TransportNum = wlresp.TSNUM
                                        ewl.LoadingPoint = wlresp.BELAD
                                        ewl.Delivery = wlresp.VBELN
                                        ewl.CustomerNum = wlresp.KUNNZ
                                        ewl.LabelNum = wlresp.LABEL_NUM
                                        ewl.MaterialNum = wlresp.MATNR
                                        ewl.Parent = wlresp.PARENT
                                        ewl.Cabinet = wlresp.CABINET
                                        ewl.Accessory = wlresp.ACCESSORY
                                        ewl.Moulding = wlresp.MOULDING

                                        scanObsResp.ObsWhatsLeft.Add(ewl)
                                    Next
                                Else
                                    ' On a False return only these three fields are blanked. The
                                    ' other item fields and ObsWhatsLeft are left as the response
                                    ' constructor set them.
                                    scanObsResp.SKU = ""
                                    scanObsResp.TruckNum = ""
                                    scanObsResp.DropNum = ""
                                End If
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationShipping.  RFIDTagLogging threw an unexpected exception: {0}",
                                                 ex.Message & vbCrLf & ex.ToString)
                            End Try

                            If okToContinue Then
                                ' When GetWhatsLeft equals PickPak.OneMoreWhatsLeft, no
                                ' observation is written but okToContinue stays True. The empty
                                ' transaction is then committed and the error cleared, so the
                                ' caller gets the SAP data with no error.
                                If GetWhatsLeft <> PickPak.OneMoreWhatsLeft Then
                                    ' Clearing here drops the initial bad-parameters error before
                                    ' the write; if the write fails, the rollback branch sets
                                    ' ERROR_SQL instead.
                                    scanObsResp.ClearError()
                                    AppLogger.LogMsg(LogLevel.INFO, "CabineTrackCoreService.LogScanObservationP2.  not translating tag. So ClearError. ")
                                    okToContinue = AddObservation128Shipping(cmd, tempTagObj, Obs, errMsg)
                                End If
                            Else
                                scanObsResp.SetError(ErrorCode.ERROR_SQL, errMsg)
                            End If

                            If okToContinue Then
                                Try
                                    ' Only a successful commit leaves the response error-free.
                                    trans.Commit()
                                    scanObsResp.ClearError()
                                Catch ex As Exception
                                    AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationShipping, exception thrown while tryring to COMMIT a transaction: {0}", ex.Message)
                                    ' The commit exception's text becomes the error. A rollback is
                                    ' then attempted, and if that also throws it is only logged,
                                    ' so the commit error stays in the response.
                                    scanObsResp.SetError(ErrorCode.ERROR_SQL, ex.Message)
                                    Try
                                        okToContinue = False
                                        trans.Rollback()
                                    Catch ex2 As Exception
                                        AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationShipping, exception thrown while tryring to UNDO a transaction: {0}", ex2.Message)
                                    End Try
                                End Try
                            Else
                                ' This path rolls back everything written on cmd inside the
                                ' transaction, including any partial work from AddObservation128Shipping.
                                Try
                                    AppLogger.LogMsg(LogLevel.INFO, "CabineTrackCoreService.LogScanObservationShipping, !okToContinue so undo transaction")
                                    ' The error is set before Rollback, so the response reports
                                    ' the failure even if the rollback throws.
                                    scanObsResp.SetError(ErrorCode.ERROR_SQL, errMsg)
                                    trans.Rollback()
                                Catch ex As Exception
                                    AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationShipping, exception thrown while tryring to UNDO a transaction: {0}", ex.Message)
                                End Try
                            End If
                        End If
                    End If
                Else
                    scanObsResp.SetError(ErrorCode.ERROR_SQL, My.Resources.ERMSG_NODB)
                End If

                ' The explicit close happens before the Using block disposes the connection; a
                ' connection that never opened is skipped.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Using
        End If

        sw.Stop()
        ' Logged on every path, including a failed tag conversion, with the current time, the
        ' detail string and the elapsed milliseconds.
        AppLogger.LogMsg(LogLevel.INFO, "CabineTrackCoreService.LogScanObservationShipping, {0}, {1}, {2}, {3}", DateTime.Now.ToString(), "****", strTagId, sw.ElapsedMilliseconds.ToString)

        ' Stamped just before the single return, so every response carries the server time.
        scanObsResp.CurrentTime = DateTime.Now

        Return scanObsResp
    End Function


    ''' <summary>
    ''' Follows the shipping pipeline with these differences: the tag comes from Obs.EPCData, SAP is
    ''' called as MALFUNCJUNC_STATION with blank whats-left, red-dot and truck values, and no
    ''' WhatsLeft list is built. Whether the observation is written depends on the station name the
    ''' caller sent.
    ''' </summary>
    Public Shared Function InternalLogScanObservationMalfuncJunc(ByVal AuthToken As String, ByVal Obs As Observation) As ScanObservationResponseP2
        Dim sw As New Stopwatch
        sw.Start()

        Dim strTagId As String = GetLogCriticalDetails()
        Dim scanObsResp As New ScanObservationResponseP2(ErrorCode.ERROR_BAD_PARAMETERS, My.Resources.ERMSG_BADPARAMS)

        Dim user As StationMaster = Nothing
        Dim okToContinue As Boolean = True
        Dim errMsg As String = String.Empty

        Dim tempTagObj As Tag128Shipping = Nothing

        Try
            tempTagObj = Tag128Shipping.TryConvertTagHexToTag128Shipping(Obs.EPCData)
            okToContinue = True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationMalfuncJunc - couldnt convert tag to tag128: {0}", ex.Message)
            okToContinue = False
        End Try

        If okToContinue Then
            Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString)
                If OpenConnection(conn, "") Then
                    Dim cmd As SqlCommand = conn.CreateCommand

                    user = GetStationByAuthToken(conn, AuthToken)
                    If user IsNot Nothing Then
                        If user.IsError Then
                            scanObsResp.SetError(user.ErrCode, user.ErrMsg)
                        Else
                            'The following will normally be done in StartTrans, but since the SQL Connection/Command objects are created here and not there..
                            RaiseEvent ClientTransactionReceived(user, My.Resources.OK_TRAN_STARTED)
                            Dim trans As SqlTransaction = conn.BeginTransaction("ScanObservationTrans")
                            cmd.Transaction = trans


                            'Go out to SAP and get the information for  the observation.  We cant use OutboundController.GetItemViaSeqID because 
                            'we know what WHATSLEFT tag we are going to scan, and the RFID tag we scan doesnt have any info on WhatsLeft
                            Dim saveStationName As String = Obs.StationName
                            ' The caller's station name is saved before being replaced by the
                            ' authenticated station's name. It is logged here and later decides
                            ' whether an observation is written.
                            Obs.StationName = user.Name

                            AppLogger.LogMsg(LogLevel.INFO, "CabineTrackCoreService.LogScanObservationMalfuncJunc.  Overriding station: " & saveStationName & ", with: " & user.Name)

                            Try
                                Dim SAPSyritec As New SAP_RemoteFunctionCalls.Outbound_Parms

                                ' Blank characters are passed for whats-left and red-dot and an
                                ' empty truck number, since this station supplies none of them.
                                If SystemManager.SAP_RFCs.RFIDTagLoggingP2(Obs.UserId, tempTagObj.SeqId, "MALFUNCJUNC_STATION", " "c, " "c, "", "", SAPSyritec) Then
                                    scanObsResp.Message = SAPSyritec.EP_Message
                                    scanObsResp.ReturnCode = SAPSyritec.SUBRC

                                    scanObsResp.Wellmade = SAPSyritec.EP_P2_Item_Info.WELLMADE
                                    scanObsResp.Karman = SAPSyritec.EP_P2_Item_Info.KARMAN
                                    scanObsResp.Consumption = SAPSyritec.EP_P2_Item_Info.CONSUMPTION
                                    scanObsResp.SpecialShip = SAPSyritec.EP_P2_Item_Info.SPCL_SHP
                                    scanObsResp.DropNum = SAPSyritec.EP_P2_Item_Info.BELAD
                                    scanObsResp.SKU = SAPSyritec.EP_P2_Item_Info.SKU    'acutally the vendor name
                                    scanObsResp.Bay = SAPSyritec.EP_P2_Item_Info.BAY    'actually the real vendor num
                                    scanObsResp.TruckNum = SAPSyritec.EP_P2_Item_Info.TRUCK
                                    scanObsResp.Boxes = SAPSyritec.EP_P2_Item_Info.BOXES
                                    scanObsResp.Cubes = SAPSyritec.EP_P2_Item_Info.CUBES

                                    Obs.Code1 = scanObsResp.ReturnCode & " - " & scanObsResp.Message
                                Else
                                    ' Unlike the shipping path, this blanks Bay instead of DropNum
                                    ' when SAP returns False.
                                    scanObsResp.SKU = ""
                                    scanObsResp.TruckNum = ""
                                    scanObsResp.Bay = ""
                                End If
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationMalfuncJunc.  RFIDTagLogging threw an unexpected exception: {0}",
                                                 ex.Message & vbCrLf & ex.ToString)
                            End Try

                            If okToContinue Then
                                ' A caller station name of exactly "D" skips the write, yet the
                                ' transaction still commits and the error is cleared. A Nothing
                                ' name compares as empty in Visual Basic, so it writes.
                                If saveStationName <> "D" Then
                                    scanObsResp.ClearError()
                                    AppLogger.LogMsg(LogLevel.INFO, "CabineTrackCoreService.LogScanObservationP2.  not translating tag. So ClearError. ")
                                    okToContinue = AddObservation128Shipping(cmd, tempTagObj, Obs, errMsg)
                                End If
                            Else
                                scanObsResp.SetError(ErrorCode.ERROR_SQL, errMsg)
                            End If

                            If okToContinue Then
                                Try
                                    trans.Commit()
                                    scanObsResp.ClearError()
                                Catch ex As Exception
                                    ' The commit, rollback and timing messages in this method use
                                    ' the LogScanObservationShipping label, so log searches for
                                    ' this path must use that name.
                                    AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationShipping, exception thrown while tryring to COMMIT a transaction: {0}", ex.Message)
                                    scanObsResp.SetError(ErrorCode.ERROR_SQL, ex.Message)
                                    Try
                                        okToContinue = False
                                        trans.Rollback()
                                    Catch ex2 As Exception
                                        AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationShipping, exception thrown while tryring to UNDO a transaction: {0}", ex2.Message)
                                    End Try
                                End Try
                            Else
                                Try
                                    AppLogger.LogMsg(LogLevel.INFO, "CabineTrackCoreService.LogScanObservationShipping, !okToContinue so undo transaction")
                                    scanObsResp.SetError(ErrorCode.ERROR_SQL, errMsg)
                                    trans.Rollback()
                                Catch ex As Exception
                                    AppLogger.LogMsg(LogLevel.ERROR, "CabineTrackCoreService.LogScanObservationShipping, exception thrown while tryring to UNDO a transaction: {0}", ex.Message)
                                End Try
                            End If
                        End If
                    End If
                Else
                    scanObsResp.SetError(ErrorCode.ERROR_SQL, My.Resources.ERMSG_NODB)
                End If

                If conn.State = ConnectionState.Open Then
                    conn.Close()
                End If
            End Using
        End If

        sw.Stop()
        AppLogger.LogMsg(LogLevel.INFO, "CabineTrackCoreService.LogScanObservationShipping, {0}, {1}, {2}, {3}", DateTime.Now.ToString(), "****", strTagId, sw.ElapsedMilliseconds.ToString)

        scanObsResp.CurrentTime = DateTime.Now

        Return scanObsResp
    End Function

    ''' <summary>
    ''' Service entry point for dock-door scans; it forwards every argument unchanged to the shared
    ''' InternalLogScanObservationDockDoor and returns its response.
    ''' </summary>
    Public Function LogScanObservationDockDoor(ByVal AuthToken As String, ByVal TruckNum As String, ByVal DropNum As String, ByVal GetWhatsLeft As Char, ByVal Obs As Observation) As ScanObservationResponseP2 Implements ICoreService.LogScanObservationDockDoor
        Return InternalLogScanObservationDockDoor(AuthToken, TruckNum, DropNum, GetWhatsLeft, Obs)
    End Function

#End Region

End Class
