' Records RFID scan observations from an authorised station. Each tag's hex ID is converted to a
' Tag128, and its sequence number and tag type are sent to SAP through remote function calls. The
' SAP outcome is copied into the response and into the observation's Code1, and the observation is
' written to the database by AddObservation128 inside a transaction that is committed only when
' that call returns True. The single-observation path makes one SAP call and then runs one
' transaction. The portal path authorises once, sends all staged tags in a single list call, then
' matches the returned rows back to each observation by sequence number and writes each
' observation in its own connection and transaction.
Imports System.Data.SqlClient
Imports System.ServiceModel.Security
Imports CabineTrack.Syritec.Core.GlobalFunctions
Imports Westwind.Utilities
Imports RenleTro.CabineTrack.Syritec.Core
Imports RenleTro.RFID.EpcGlobal
Imports RenleTro.Logger

Imports System.ServiceModel

Partial Public Class CabineTrackCoreService
    Implements ICoreService

    ''' <summary>
    ''' Log the scan observation, entering any records, or comments that may need to be entered, and assessing the outcome if
    ''' appropriate.
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="Obs"></param>
    ''' <returns></returns>
    Public Shared Function InternalLogScanObservation(ByVal AuthToken As String, ByVal Obs As RenleTro.CabineTrack.Syritec.Core.Observation) As ScanObservationResponse
        ' Times the whole call; the elapsed milliseconds appear only in the debug line logged just
        ' before returning.
        Dim sw = Stopwatch.StartNew()

        ' Captured at the start and used only in the final debug log line.
        Dim lstMsg = GetLogCriticalDetails()

        ' The response starts as an unknown error, and only the commit and rollback branches
        ' change it. If GetStationByAuthToken returns Nothing, or the tag conversion throws, this
        ' initial error is what the caller receives.
        Dim res As New ScanObservationResponse(ErrorCode.MsgResponseErrUnknown, "Unknown Error")
        Dim stn As StationMaster = Nothing
        Dim fDoThisTag As Boolean = True
        Dim ErrDetail As String = String.Empty
        ' Get the details for the tag 
        Dim newTag As MELLELIO.CabineTrack.TagStructure.Tag128 = Nothing

        Try
            ' A conversion exception sets fDoThisTag to False, which skips all database and SAP
            ' work for this call.
            newTag = MELLELIO.CabineTrack.TagStructure.Tag128.TryConvertTagHexToTag128(Obs.TagId.GetHexStringFull())
            fDoThisTag = True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Unable to convert Hex Tag to Tag128, skipping. Error: {0}", ex.Message)
            fDoThisTag = False
        End Try

        If fDoThisTag Then
            ' using a database connection and cmd, saves having to create a command each time, and means the lifecycle of the cmd object is neater.
            Using con As New SqlConnection(CabineTrackConnectionString())

                Dim cmd As SqlCommand
                Dim reply As String = ""
                ' A failed open leads to the connection error set in the Else branch; no station
                ' lookup or transaction happens.
                If OpenConnection(con, reply) Then
                    cmd = con.CreateCommand

                    ' The station is resolved on the same connection that later carries the
                    ' transaction, so no second connection is opened.
                    stn = GetStationByAuthToken(con, AuthToken)
                    If stn IsNot Nothing Then
                        If stn.IsError Then
                            res.SetError(stn.ErrCode, stn.ErrMsg)
                        Else
                            RaiseEvent ClientTransactionReceived(stn, "Authorised Station")
                            ' Attaching the transaction to cmd ties every write AddObservation128
                            ' makes through cmd to the commit or rollback below.
                            Dim tran = con.BeginTransaction("LogScanObservation Transaction")
                            cmd.Transaction = tran
                            ' The caller's station name is kept before Obs.StationName is
                            ' overwritten with the authorised station's name. The saved value is
                            ' what decides whether the observation is recorded.
                            Dim saveStationName As String = Obs.StationName
                            Obs.StationName = stn.Name

                            Try
                                ' SubmitRFCTag fills these output parameters; they are read only
                                ' when it returns True.
                                Dim myReturnParams As SAP_RemoteFunctionCalls.Outbound_Parms = New SAP_RemoteFunctionCalls.Outbound_Parms

                                ' SeqId is a string; CInt turns, for example, "0000001234" into
                                ' 1234 for SAP. On success, Code1 becomes the outcome and message
                                ' joined by a hyphen, so this text is stored with the observation.
                                If (SystemManager.SAP_RFCs.SubmitRFCTag(Obs.UserId, CInt(newTag.SeqId), newTag.TagType, myReturnParams)) Then
                                    res.Outcome = myReturnParams.EP_Outcome
                                    res.Message = myReturnParams.EP_Message
                                    res.BDTER = myReturnParams.EP_Item_Info.BDTER
                                    res.Finish = myReturnParams.EP_Item_Info.FINISHN
                                    res.MATNR = myReturnParams.EP_Item_Info.MATNR
                                    res.SeqNo = newTag.SeqId
                                    Obs.Code1 = res.Outcome & "-" & res.Message
                                Else
                                    ' When SAP reports failure, fixed placeholder values are
                                    ' returned. Outcome, Message and SeqNo are left as they were.
                                    res.BDTER = #01/01/1901#
                                    res.MATNR = ""
                                    res.Finish = ""
                                End If
                            Catch ex As Exception
                                ' An SAP exception is only logged. The observation is still
                                ' recorded below without Code1 from SAP.
                                AppLogger.LogMsg(LogLevel.Error, "My.Application.SystemSettings.SAP_RFCs.SubmitRFC_Tag TODO Error: {0}", ex.Message & vbCrLf & ex.ToString())
                            End Try


                            If fDoThisTag Then
                                ' When the caller sent the station name "error", AddObservation128
                                ' is skipped but fDoThisTag stays True. The empty transaction is
                                ' then committed and the response cleared.
                                If saveStationName <> "error" Then
                                    res.ClearError()
                                    AppLogger.LogMsg(LogLevel.Debug, "InternalLogScanObservation Did processing.")
                                    ' The Boolean result alone chooses commit or rollback;
                                    ' ErrDetail supplies the error text on the rollback path.
                                    fDoThisTag = AddObservation128(cmd, newTag, Obs, ErrDetail)
                                End If
                            Else
                                res.SetError(ErrorCode.SystemComError, ErrDetail)
                            End If
                            ' Commit happens only when processing returned True. A failed commit
                            ' is rolled back and answered as an error.
                            If fDoThisTag Then
                                Try
                                    ' The error is cleared only after the commit succeeds, so a
                                    ' commit failure still reports as an error.
                                    tran.Commit()
                                    res.ClearError()
                                Catch ex As Exception
                                    AppLogger.LogMsg(LogLevel.Error, "Transaction Commit exception: {0}", ex.Message)
                                    res.SetError(ErrorCode.SystemComError, ex.Message)
                                    ' After a failed commit a rollback is attempted. A rollback
                                    ' exception is only logged, and the response keeps the commit
                                    ' error message.
                                    Try
                                        fDoThisTag = False
                                        tran.Rollback()
                                    Catch ex2 As Exception
                                        AppLogger.LogMsg(LogLevel.Error, "Transaction Rollback exception: {0}", ex2.Message)
                                    End Try
                                End Try
                            Else
                                Try
                                    AppLogger.LogMsg(LogLevel.Debug, "LogScanObservation Did processing, about to rollback transaction for success final tag.")
                                    ' The error is set before the rollback, so the caller sees
                                    ' ErrDetail even if the rollback itself throws.
                                    res.SetError(ErrorCode.SystemComError, ErrDetail)
                                    tran.Rollback()
                                Catch ex2 As Exception
                                    AppLogger.LogMsg(LogLevel.Error, "Transaction Rollback exception: {0}", ex2.Message)
                                End Try
                            End If



                        End If

                    End If
                Else
                    res.SetError(ErrorCode.SystemComError, "Unable to obtain a DB connection: ")
                End If
                ' The connection is closed explicitly before Using disposes it; both are needed
                ' only if it was opened.
                If con.State = ConnectionState.Open Then
                    con.Close()
                End If
            End Using
        End If
        sw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "InternalLogScanObservation finished at {0}, for cmd session {1}, with obs: {2}, in {3} ms", DateTime.Now.ToString, AuthToken, lstMsg, sw.ElapsedMilliseconds.ToString())
        ' Every path that enters the Using block, or skips it after a conversion failure, gets a
        ' timestamp here.
        res.CurrentTime = DateTime.Now
        Return res
    End Function

    ''' <summary>
    ''' Log the  observations, entering any records, adding comments that may need to be entered, and assessing the outcome if
    ''' appropriate.
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="ObsList"></param>
    ''' <returns></returns>
    Public Function LogPortalObservation(ByVal AuthToken As String, ByVal ObsList As List(Of RenleTro.CabineTrack.Syritec.Core.Observation)) As lstScanObservationResponse Implements ICoreService.LogPortalObservation

        ' Service entry point that passes both arguments unchanged to the shared implementation.
        Return InternalLogPortalObservation(AuthToken, ObsList)
    End Function

    Public Shared Function InternalLogPortalObservation(ByVal AuthToken As String, ByVal ObsList As List(Of RenleTro.CabineTrack.Syritec.Core.Observation)) As lstScanObservationResponse
        ' New implem, 20/1/2014
        Dim sw = Stopwatch.StartNew()

        Dim lstMsg = GetLogCriticalDetails()

        ' This list-level status is separate from the per-observation entries. Database errors in
        ' the second loop are written here, not into the individual responses.
        Dim res As New lstScanObservationResponse(ErrorCode.MsgResponseErrUnknown, "Unknown Error")
        Dim stn As StationMaster = Nothing
        Dim fDoThisTag As Boolean = True
        Dim ErrDetail As String = String.Empty
        ' Get the details for the tag 
        Dim newTag As MELLELIO.CabineTrack.TagStructure.Tag128 = Nothing
        ' Used only in the staging loop, so the catch handler can log the sequence number of the
        ' last tag converted.
        Dim testTag As MELLELIO.CabineTrack.TagStructure.Tag128 = Nothing
        ' stageData and messageData are filled by SubmitRFCTagList. They stay Nothing if anything
        ' in the staging Try throws, and the matching blocks below check for that.
        Dim stageData As List(Of SAP_RemoteFunctionCalls.ZPP_Buggy_Slot) = Nothing
        Dim messageData As List(Of SAP_RemoteFunctionCalls.ZPPS_RFID_MESSAGE) = Nothing
        Dim msgCallRes As Boolean = False
        Dim singleObsResp As ScanObservationResponse = Nothing
        Dim newObs As SAP_RemoteFunctionCalls.ZPP_RFID_Stage
        Dim stageList As New List(Of SAP_RemoteFunctionCalls.ZPP_RFID_Stage)
        res.lstScanObsvResp = New List(Of ScanObservationResponse)

        Dim stationAuthorised As Boolean = False
        ' This first connection is used only to authorise the station. It is disposed before the
        ' SAP call, so no connection is held while SAP is working.
        Using con As New SqlConnection(CabineTrackConnectionString())
            Dim reply As String = ""
            If OpenConnection(con, reply) Then
                stn = GetStationByAuthToken(con, AuthToken)
                If stn IsNot Nothing Then
                    If stn.IsError Then
                        res.SetError(stn.ErrCode, stn.ErrMsg)
                    Else
                        stationAuthorised = True
                    End If
                End If
            Else
                res.SetError(ErrorCode.SystemComError, "Unable to obtain a DB connection: ")
            End If
        End Using
        ' An unauthorised station, a missing station or a failed connection returns before any SAP
        ' call. No per-observation responses are produced.
        If Not stationAuthorised Then
            sw.Stop()
            AppLogger.LogMsg(LogLevel.Debug, "InternalLogScanObservation finished at {0}, for cmd session {1}, with obs: {2}, in {3} ms", DateTime.Now.ToString, AuthToken, lstMsg, sw.ElapsedMilliseconds.ToString())
            res.CurrentTime = DateTime.Now
            Return res
        End If

        ' The error is cleared before the SAP call, so a failed or throwing SAP list call does not
        ' mark the response as an error.
        res.ClearError()
        AppLogger.LogMsg(LogLevel.Debug, "Calling THE SendRFCs.")


        Try
            For Each obs In ObsList
                ' A tag that converts to Nothing is left out of the batch. An exception from any
                ' conversion leaves the loop and skips SubmitRFCTagList for every observation.
                testTag = MELLELIO.CabineTrack.TagStructure.Tag128.TryConvertTagHexToTag128(obs.TagId.GetHexStringFull())
                If testTag IsNot Nothing Then
                    newObs = New SAP_RemoteFunctionCalls.ZPP_RFID_Stage()
                    newObs.Location = obs.UserId
                    ' Location takes the observation's UserId, SEQ_NO is the integer form of the
                    ' tag's string SeqId, and Printer is the trimmed tag type.
                    newObs.SEQ_NO = CInt(testTag.SeqId)
                    newObs.Printer = testTag.TagType.Trim()

                    stageList.Add(newObs)
                End If
            Next

            AppLogger.LogMsg(LogLevel.Debug, "Calling THE SendRFCs ({0} obs).", stageList.Count)
            msgCallRes = SystemManager.SAP_RFCs.SubmitRFCTagList(stageList, stageData, messageData)
            AppLogger.LogMsg(LogLevel.Debug, "SendRFCs result: {0}", msgCallRes)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Debug, "Error during SendRFCs for Obs Seq: {0} Error: {1}", If(testTag IsNot Nothing, testTag.SeqId, ""), ex.Message)
        End Try

        ' Second pass: each observation is converted again and gets its own response object, so
        ' the result list has one entry per input observation, in input order.
        For Each obs In ObsList
            singleObsResp = New RenleTro.CabineTrack.Syritec.Core.ScanObservationResponse
            Try
                newTag = MELLELIO.CabineTrack.TagStructure.Tag128.TryConvertTagHexToTag128(obs.TagId.GetHexStringFull())
                fDoThisTag = True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Unable to convert Hex Tag to Tag128, skipping. Error: {0}", ex.Message)
                fDoThisTag = False
            End Try
            AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.")
            ' A tag that converts to Nothing is matched with no SAP row, as in the staging loop.
            If newTag IsNot Nothing AndAlso messageData IsNot Nothing AndAlso messageData.Count > 0 Then
                AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.   1")
                For Each itm In messageData
                    AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.   2    loop   ({0}) ({1})", newTag.SeqId, itm.SEQ_NO.ToString().PadLeft(10, "0"c))
                    If newTag.SeqId = itm.SEQ_NO.ToString().PadLeft(10, "0"c) Then
                        AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.   3")
                        ' Code1 is set only when SAP returned a message for this sequence number.
                        ' Otherwise the observation is stored with its incoming Code1.
                        obs.Code1 = itm.OUTCOME & "-" & itm.MESSAGE
                        singleObsResp.Message = itm.MESSAGE
                        singleObsResp.Outcome = itm.OUTCOME
                        singleObsResp.SeqNo = newTag.SeqId
                        Exit For
                    End If
                Next
            End If
            AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.    (469)")
            ' Stage rows are matched the same way. On a match, SeqNo is replaced by SAP's integer
            ' value, and the finish, date and material fields are filled in.
            If newTag IsNot Nothing AndAlso stageData IsNot Nothing AndAlso stageData.Count > 0 Then
                AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.   5")
                For Each itm In stageData
                    AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.   6    loop   ({0}) ({1})", newTag.SeqId, itm.SEQ_NO.ToString().PadLeft(10, "0"c))
                    If newTag.SeqId = itm.SEQ_NO.ToString().PadLeft(10, "0"c) Then
                        AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.   7")
                        singleObsResp.SeqNo = itm.SEQ_NO
                        singleObsResp.Finish = itm.FINISHN
                        singleObsResp.BDTER = itm.BDTER
                        singleObsResp.MATNR = itm.MATNR
                        Exit For
                    End If
                Next
            End If
            AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.    (502)")
            ' singleObsResp is created at the top of each iteration, so every observation's
            ' response is added even when no SAP row matched.
            If singleObsResp IsNot Nothing Then
                AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.  Singles   {0}   {1}  {2}  {3}", singleObsResp.SeqNo, singleObsResp.Finish, singleObsResp.BDTER, singleObsResp.MATNR)
                res.lstScanObsvResp.Add(singleObsResp)
                AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.   NOW SO FAR   {0}", res.lstScanObsvResp.Count)
            End If

            ' does not support failure lists of returned messages, so split between success/fail
            If fDoThisTag Then
                ' Observations whose conversion threw skip the database and leave the list-level
                ' status unchanged.
                AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.   1  ({0})", If(newTag IsNot Nothing, newTag.SeqId, ""))
                ' using a database connection and cmd, saves having to create a command each time, and means the lifecycle of the cmd object is neater.
                Using con As New SqlConnection(CabineTrackConnectionString())

                    Dim cmd As SqlCommand
                    Dim reply As String = ""
                    If OpenConnection(con, reply) Then
                        cmd = con.CreateCommand

                        stn = GetStationByAuthToken(con, AuthToken)
                        If stn IsNot Nothing Then
                            If stn.IsError Then
                                res.SetError(stn.ErrCode, stn.ErrMsg)
                            Else
                                RaiseEvent ClientTransactionReceived(stn, "Authorised Station")
                                Dim tran = con.BeginTransaction("LogScanObservation Transaction")
                                cmd.Transaction = tran

                                ' Unlike the single-observation path, the incoming station name is
                                ' overwritten without checking for "error".
                                obs.StationName = stn.Name

                                If fDoThisTag Then
                                    ' The status is cleared before each write and again after each
                                    ' commit. The final list-level status therefore reflects the
                                    ' last observation that reached the database, not the earliest
                                    ' failure.
                                    res.ClearError()
                                    AppLogger.LogMsg(LogLevel.Debug, "InternalLogScanObservation Did processing.")
                                    fDoThisTag = AddObservation128(cmd, newTag, obs, ErrDetail)
                                Else
                                    res.SetError(ErrorCode.SystemComError, ErrDetail)
                                End If
                                If fDoThisTag Then
                                    Try
                                        ' A commit failure sets the list-level error, attempts a
                                        ' rollback and logs any rollback exception. Later
                                        ' observations are still processed.
                                        tran.Commit()
                                        res.ClearError()
                                    Catch ex As Exception
                                        AppLogger.LogMsg(LogLevel.Error, "Transaction Commit exception: {0}", ex.Message)
                                        res.SetError(ErrorCode.SystemComError, ex.Message)
                                        Try
                                            fDoThisTag = False
                                            tran.Rollback()
                                        Catch ex2 As Exception
                                            AppLogger.LogMsg(LogLevel.Error, "Transaction Rollback exception: {0}", ex2.Message)
                                        End Try
                                    End Try
                                Else
                                    Try
                                        AppLogger.LogMsg(LogLevel.Debug, "LogScanObservation Did processing, about to rollback transaction for success final tag.")

                                        ' The rollback branch reports ErrDetail from
                                        ' AddObservation128 on the shared list-level response.
                                        res.SetError(ErrorCode.SystemComError, ErrDetail)
                                        tran.Rollback()
                                    Catch ex2 As Exception
                                        AppLogger.LogMsg(LogLevel.Error, "Transaction Rollback exception: {0}", ex2.Message)
                                    End Try
                                End If
                            End If

                        End If
                    Else
                        ' A connection failure for one observation is recorded and the loop
                        ' continues with the next one.
                        res.SetError(ErrorCode.SystemComError, "Unable to obtain a DB connection: ")
                    End If
                End Using
            End If
        Next
        AppLogger.LogMsg(LogLevel.Debug, "logScanObs: SAP_RFCs.    (619)")
        sw.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "InternalLogScanObservation finished at {0}, for cmd session {1}, with obs: {2}, in {3} ms", DateTime.Now.ToString, AuthToken, lstMsg, sw.ElapsedMilliseconds.ToString())
        ' Stamped once for the whole batch after all observations are processed.
        res.CurrentTime = DateTime.Now
        Return res
    End Function

    Public Function LogScanObservationMalfuncJunc(ByVal AuthToken As String, ByVal Obs As RenleTro.CabineTrack.Syritec.Core.Observation) As RenleTro.CabineTrack.Syritec.Core.ScanObservationResponseP2 Implements RenleTro.CabineTrack.Syritec.Core.ICoreService.LogScanObservationMalfuncJunc
        ' Service entry point that passes both arguments unchanged to the shared implementation.
        Return InternalLogScanObservationMalfuncJunc(AuthToken, Obs)
    End Function

End Class
