' Wraps remote function calls made through the SAP .NET Connector for RFID scanning stations,
' copying connector results into the plain nested classes declared here. The constructor registers
' an in-memory destination configuration, and ConnectionTest then resolves that destination into
' SAPx, pings it, stores the outcome and raises SAPConnectionChanged. Each call method afterwards
' reuses SAPx to create a function, set its imports, invoke it and copy exports and tables into
' ByRef replies. Each call method wraps its work in a Try that catches Exception, logs it and
' returns False, so callers must check the Boolean before trusting a reply.
Imports System.ServiceModel
Imports SAP.Middleware.Connector
Imports RenleTro.Logger
Public Class SAP_RemoteFunctionCalls

    ''' <summary>
    ''' Groups a scan request's inputs: scanner id, sequence id, staged tag rows and printer. The
    ''' call methods in this class take their inputs as separate parameters instead of this object.
    ''' </summary>
    Public Class InputParms
        Public Property IP_Scanner_Id As String
        Public Property IP_Seq_Id As Integer
        Public Property IT_Tags As List(Of ZPP_RFID_Stage)
        Public Property IP_Printer As String

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Stores the list reference it is given rather than a copy, so later changes the caller
        ''' makes to that list show through IT_Tags.
        ''' </summary>
        Public Sub New(IPScannerId As String, IpSeqId As Integer, ItTags As List(Of ZPP_RFID_Stage), IpPrinter As String)
            Me.IP_Scanner_Id = IPScannerId
            Me.IP_Seq_Id = IpSeqId
            Me.IT_Tags = ItTags
            Me.IP_Printer = IpPrinter

        End Sub
    End Class

    ''' <summary>
    ''' Reply container that the call methods fill through ByRef. SubmitRFCTag sets EP_Item_Info,
    ''' EP_Message, EP_Outcome and EP_Scanner_Direction. RFIDTagLoggingP2 sets EP_P2_Item_Info,
    ''' WA_RESULTS_LIST, EP_Message and SUBRC. RFIDTagLoggingMobile sets WA_RESULTS_LIST, EP_Message
    ''' and SUBRC, and every other property keeps its default.
    ''' </summary>
    Public Class Outbound_Parms
        Public Property EP_Outcome As String
        Public Property EP_Message As String

        Public Property EP_Item_Info As ZPP_Buggy_Slot

        Public Property EP_Scanner_Direction As String

        Public Property ET_Item_Info As List(Of ZPP_Buggy_Slot)
        Public Property ET_Messages As List(Of ZPPS_RFID_MESSAGE)
        Public Property ET_Directions As List(Of ZPPS_RFID_DIRECTIONS)
        ''' <summary>
        ''' Filled by parsing the SUBRC export string with CInt, so a non-numeric value throws and
        ''' the calling method returns False.
        ''' </summary>
        Public Property SUBRC As Integer

        Public Property EP_P2_Item_Info As ZPP_Phase_2

        Public Property ET_P2_Item_Info As List(Of ZPP_Phase_2)
        Public Property WA_RESULTS As ZPP_WHATS_LEFT_RFID
        Public Property WA_RESULTS_LIST As List(Of ZPP_WHATS_LEFT_RFID)
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Field-based counterpart carrying the first sixteen members of ZPP_RFID_Stage under the same
    ''' names; the methods here neither build nor read it.
    ''' </summary>
    Public Class RFID_Stage
        Public MANDT As String
        Public Rueck As Integer
        Public SEQ_NO As Integer
        Public Location As String
        Public Printer As String
        Public Matnr As String
        Public SeriesN As String
        Public FinishN As String
        Public DoorStyleN As String
        Public SpeciesN As String
        Public Hinge As String
        Public ReScan_Count As Integer
        Public Scan_Date As Date
        Public Scan_Time As Date
        Public Prod_Order As String
        Public Processed As String
    End Class

    ''' <summary>
    ''' One staged scan row. SubmitRFCTagList copies only Location, Printer and SEQ_NO of each row
    ''' into the IT_STAGE table, so the other properties never reach the remote function.
    ''' </summary>
    Public Class ZPP_RFID_Stage
        Public Property MANDT As String
        Public Property Rueck As Integer
        Public Property SEQ_NO As Integer
        Public Property Location As String
        Public Property Printer As String
        Public Property Matnr As String
        Public Property SeriesN As String
        Public Property FinishN As String
        Public Property DoorStyleN As String
        Public Property SpeciesN As String
        Public Property Hinge As String
        Public Property ReScan_Count As Integer
        Public Property Scan_Date As Date
        Public Property Scan_Time As Date
        Public Property Prod_Order As String
        Public Property Processed As String
        Public Property RFID_Label As String
        Public Property UName As String
        Public Property Get_Whats_Left As Char
        Public Property TKNum As String
        Public Property Belad As String
        Public Property [Type] As String
        Public Property Scan_ID As String
        Public Property MID As String

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Flat view of the EP_P2_ITEM_* exports of ZPP_GET_PACK_LIST_P2. RFIDTagLoggingP2 fills each
    ''' property from the export with the matching suffix, reading BOXES with GetInt and CUBES with
    ''' GetDouble.
    ''' </summary>
    Public Class ZPP_Phase_2
        Public Property WELLMADE As String
        Public Property KARMAN As String
        Public Property CONSUMPTION As String
        Public Property SPCL_SHP As String
        Public Property BELAD As String
        Public Property SKU As String
        Public Property BAY As String
        Public Property TRUCK As String
        Public Property BOXES As Integer
        Public Property CUBES As Double

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' One row of the WA_RESULTS_LIST table. RFIDTagLoggingP2 fills all ten columns, while
    ''' RFIDTagLoggingMobile fills only LABEL_NUM and leaves the rest Nothing.
    ''' </summary>
    Public Class ZPP_WHATS_LEFT_RFID
        Public Property TSNUM As String
        Public Property BELAD As String
        Public Property KUNNZ As String
        Public Property VBELN As String
        Public Property LABEL_NUM As String
        Public Property MATNR As String
        Public Property PARENT As String
        Public Property CABINET As String
        Public Property ACCESSORY As String
        Public Property MOULDING As String

        Public Sub New()

        End Sub
    End Class


    ''' <summary>
    ''' Wide item record. SubmitRFCTag fills only BDTER, FINISHN and MATNR, and SubmitRFCTagList
    ''' fills those plus SEQ_NO and AUFNR, so every other property stays at its type default after
    ''' either call.
    ''' </summary>
    Public Class ZPP_Buggy_Slot
        Public Property MANDT As String
        Public Property WERKS As String
        Public Property BDTER As Date
        Public Property SERIES_STRING As String
        Public Property KTSCH As String
        Public Property MATNR As String
        Public Property BUGGY As Integer
        Public Property SLOT As Integer
        Public Property AUFNR As String
        Public Property SEQ_NO As Integer
        Public Property EBELN As String
        Public Property UFN1 As String
        Public Property MAKTX As String
        Public Property SERIESN As String
        Public Property FINISHN As String
        Public Property DOORSTYLEN As String
        Public Property SPECIESN As String
        Public Property HINGE As String
        Public Property IMP_FLAG As String
        Public Property KDAUF As String
        Public Property KDPOS As Integer
        Public Property PSMNG As Double
        Public Property PROD_DAY As Integer
        Public Property SCAN_TIME As Date
        Public Property SCAN_DATE As Date
        Public Property RUECK As Integer
        Public Property REC_FLAG As Integer
        Public Property MISS_FLAG As Integer
        Public Property REORDER_FLAG As Integer
        Public Property EBELP As Integer
        Public Property ATWTB As String
        Public Property STO_AUFNR As String
        Public Property DISPO As String
        Public Property STATUS As String
        Public Property VBELN As String
        Public Property SD_WERKS As String
        Public Property PROC_FLAG As Integer
        Public Property MSG_TYPE As String
        Public Property MSG_NUM As Integer
        Public Property MSG_MSG As String
        '
        '  Legacy Additions to tracking table to assist with data
        '  collection before ERPS.
        Public Property CRBY As String
        Public Property PID_AUFNR As String
        Public Property V_BUGGY As Integer
        Public Property V_SLOT As Integer
        Public Property TCODE As String
        Public Property RSND_DATE As Date
        Public Property RSND_TIME As Date
        Public Property RTC_DATE As Date
        Public Property RTC_TIME As Date
        Public Property RBC_DATE As Date
        Public Property RBC_TIME As Date
        Public Property RSND_CNT As Integer
        Public Property RTC_CNT As Integer
        Public Property RBC_CNT As Integer
        Public Property UREC_CNT As Integer

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Per-sequence result row built from ET_MESSAGES. SubmitRFCTagList sets SEQ_NO, OUTCOME and
    ''' MESSAGE, and RUECK, LOCATION and MATNR stay unset.
    ''' </summary>
    Public Class ZPPS_RFID_MESSAGE
        Public Property RUECK As Integer
        Public Property SEQ_NO As Integer
        Public Property LOCATION As String
        Public Property MATNR As String
        Public Property OUTCOME As String
        Public Property MESSAGE As String
        Public Sub New()

        End Sub
    End Class

    Public Class ZPPS_RFID_DIRECTIONS
        Public Property SEQ_NO As Integer
        Public Property Printer As String
        Public Property OnLoading_Scan As String

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Handler signature for SAPConnectionChanged, receiving the instance and the ping outcome that
    ''' ConnectionTest stored in fb_SAPConnected.
    ''' </summary>
    Public Delegate Sub SAPConnectionChangedDelegate(SAP_RFC As SAP_RemoteFunctionCalls, Connected As Boolean)

    ''' <summary>
    ''' Destination that ConnectionTest resolves and that every CreateFunction, GetStructureMetadata
    ''' and Invoke below reuses; it is Nothing until the constructor reaches ConnectionTest.
    ''' </summary>
    Private SAPx As SAP.Middleware.Connector.RfcDestination = Nothing
    ''' <summary>
    ''' Result of the ping made in ConnectionTest, exposed read-only through SAPConnected. Only
    ''' ConnectionTest writes it, so later call failures do not change it.
    ''' </summary>
    Private fb_SAPConnected As Boolean = False
    Private ConfigParameters As SAP.Middleware.Connector.RfcConfigParameters = Nothing
    ''' <summary>
    ''' Raised from the constructor, before a caller can attach a handler to the new instance, so
    ''' callers read SAPConnected after construction to learn the initial state.
    ''' </summary>
    Public Event SAPConnectionChanged As SAPConnectionChangedDelegate

    Public Sub New()
        '
        ' Register the RFC destination configuration
        '
        ConfigParameters = New RfcConfigParameters()
        ' Builds the in-memory destination list first, because the next line looks up the
        ' configured destination name in availableDestinations.
        DestinationConfiguration.AddDestination()
        ConfigParameters = DestinationConfiguration.inMemoryDestinationConfiguration.availableDestinations.Item(App.Configuration.RFC_Destination)
        ' Registration must come before ConnectionTest, because GetDestination resolves the
        ' configured name through the registered configuration.
        RfcDestinationManager.RegisterDestinationConfiguration(DestinationConfiguration.inMemoryDestinationConfiguration)
        '
        ConnectionTest()
    End Sub
    Public ReadOnly Property SAPConnected As Boolean
        Get
            Return Me.fb_SAPConnected
        End Get
    End Property


    ''' <summary>
    ''' Runs the configured function for one scan. It trims StationId and TagType, sends them with
    ''' SEQNbr, and after Invoke copies the EP_ITEM_INFO structure and three scalar exports into
    ''' Rply. Rply must be an existing instance, because its properties are set rather than
    ''' replaced. They are set one by one, so on a False return Rply may already hold some new
    ''' values.
    ''' </summary>
    Public Function SubmitRFCTag(StationId As String, SEQNbr As Integer, TagType As String, ByRef Rply As Outbound_Parms) As Boolean
        Dim lb_Return As Boolean = False
        Dim SAPFunctionCall As IRfcFunction = Nothing
        Dim EP_Item_Info As ZPP_Buggy_Slot

        Try
            AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTag -> Adding to Queue -> Scanner {0}, Seq {1}, Tag = {2}", StationId, SEQNbr.ToString, TagType)
            '
            '  Call RFC
            SAPFunctionCall = SAPx.Repository.CreateFunction(App.Configuration.RFC_FunctionName)
            '
            SAPFunctionCall.SetValue("IP_SCANNER_ID", StationId.Trim())
            SAPFunctionCall.SetValue("IP_SEQ_ID", SEQNbr)
            SAPFunctionCall.SetValue("IP_TAG_TYPE", TagType.Trim)
            AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTag -> Sent to Queue -> Scanner {0}, Seq {1}, Tag = {2}", StationId, SEQNbr.ToString, TagType)
            '
            ' Actual Remote Call To Execute Function Call
            SAPFunctionCall.Invoke(SAPx)
            AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTag -> Recived From Queue -> Scanner {0}, Seq {1}, Tag = {2}", StationId, SEQNbr.ToString, TagType)
            '
            Dim EP_Item_Info_Structure As IRfcStructure = SAPFunctionCall.GetStructure("EP_ITEM_INFO")
            '
            EP_Item_Info = New ZPP_Buggy_Slot
            ' BDTER arrives as an object and goes through CDate; a value CDate cannot convert
            ' throws and sends the call to the Catch with False.
            EP_Item_Info.BDTER = CDate(EP_Item_Info_Structure.GetValue("BDTER"))
            EP_Item_Info.FINISHN = EP_Item_Info_Structure.GetString("FINISHN")
            EP_Item_Info.MATNR = EP_Item_Info_Structure.GetString("MATNR")
            ' From here Rply is being changed, so an exception while reading the remaining exports
            ' leaves it partly updated.
            Rply.EP_Item_Info = EP_Item_Info
            Rply.EP_Message = SAPFunctionCall.GetString("EP_MESSAGE")
            Rply.EP_Outcome = SAPFunctionCall.GetString("EP_OUTCOME")
            Rply.EP_Scanner_Direction = SAPFunctionCall.GetString("EP_SCANNER_DIRECTION")
            AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTag -> Processed Results From Queue -> BDTER = {0}, FINISHN = {1}", EP_Item_Info.BDTER.ToString, EP_Item_Info.FINISHN)
            lb_Return = True
        Catch ex As Exception
            ' The exception is logged with its message and full ToString separated by a tab and is
            ' not rethrown; False is the only failure signal to the caller.
            lb_Return = False
            AppLogger.LogMsg(LogLevel.Error, "Sap -> SubmitRFCTag -> FATAL ERROR -> {0}", ex.Message + vbTab + ex.ToString)
        End Try
        Return lb_Return

    End Function

    ''' <summary>
    ''' Batch form of the same configured function. Each staged row becomes one IT_STAGE line, and
    ''' after Invoke the ET_ITEM_INFO and ET_MESSAGES tables become new lists assigned to rply and
    ''' rplyMsg. Both ByRef lists are replaced rather than filled, so callers may pass Nothing. An
    ''' empty ZppRFIDStage still invokes the function, with an empty input table.
    ''' </summary>
    Public Function SubmitRFCTagList(ZppRFIDStage As List(Of ZPP_RFID_Stage), ByRef rply As List(Of ZPP_Buggy_Slot), ByRef rplyMsg As List(Of ZPPS_RFID_MESSAGE)) As Boolean
        Dim lb_Return As Boolean = False
        Dim SAPFunctionCall As IRfcFunction = Nothing
        '
        '
        Try
            AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTagList -> Starting SAP Connection")
            '
            '  Call RFC
            SAPFunctionCall = SAPx.Repository.CreateFunction(App.Configuration.RFC_FunctionName)
            '
            ' Create Connection To Imput Structure
            Dim sapInStru As IRfcStructure = SAPx.Repository.GetStructureMetadata("ZPP_RFID_STAGE").CreateStructure()
            '
            ' Create Output Structure
            Dim OutputStru As IRfcStructure = SAPFunctionCall.GetStructure("EP_ITEM_INFO")
            '
            ' Create Connection To Imput Table
            Dim TabIn As IRfcTable = SAPFunctionCall.GetTable("IT_STAGE")
            '
            ' Populate Input Structure
            For Each ZppRfidStageItem In ZppRFIDStage
                ' sapInStru is only an empty template built from the ZPP_RFID_STAGE metadata, and
                ' each row starts from a fresh clone of it, so no values carry over from the
                ' previous row.
                Dim SapNewStru As IRfcStructure = CType(sapInStru.Clone(), IRfcStructure)
                SapNewStru.SetValue("LOCATION", ZppRfidStageItem.Location)
                SapNewStru.SetValue("PRINTER", ZppRfidStageItem.Printer)
                ' Only these three fields are set, so the other columns of each IT_STAGE line keep
                ' the template's initial values.
                SapNewStru.SetValue("SEQ_NO", ZppRfidStageItem.SEQ_NO)
                TabIn.Append(SapNewStru)
            Next
            ' Actual Remote Call To Execute Function Call
            SAPFunctionCall.Invoke(SAPx)

            ' Create table from function
            Dim tableData As IRfcTable = SAPFunctionCall.GetTable("ET_ITEM_INFO")
            Dim tableMsgs As IRfcTable = SAPFunctionCall.GetTable("ET_MESSAGES")
            '
            ' Process Return Structures
            Dim rplyLst As New List(Of ZPP_Buggy_Slot)
            ' With three returned rows rr runs 0, 1, 2. With none the range is 0 To -1, the body
            ' never runs, and rply becomes an empty list.
            For rr As Integer = 0 To tableData.Count - 1
                Dim BuggyItem As New ZPP_Buggy_Slot
                ' SEQ_NO is read as a string and parsed with CInt, unlike the message loop, which
                ' uses GetInt; a non-numeric string throws and fails the whole call.
                BuggyItem.SEQ_NO = CInt(tableData(rr).GetString("SEQ_NO"))
                BuggyItem.BDTER = CDate(tableData(rr).GetValue("BDTER"))
                BuggyItem.MATNR = CStr(tableData(rr).GetValue("MATNR"))
                BuggyItem.FINISHN = tableData(rr).GetString("FINISHN")
                BuggyItem.AUFNR = tableData(rr).GetString("AUFNR")
                rplyLst.Add(BuggyItem)
                AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTagList -> Returned Results -> SEQ_NO={0}, BDTER = {1}, MATNR = {2}, FINISHN = {3}, AUFNR = {4}", BuggyItem.SEQ_NO, BuggyItem.BDTER, BuggyItem.MATNR, BuggyItem.FINISHN, BuggyItem.AUFNR)
            Next
            '
            ' Update Reference Mater
            rply = rplyLst
            ' rply is already replaced at this point, so if a message row fails below, the caller
            ' gets the new item list while rplyMsg keeps its old value and the method returns
            ' False.
            AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTagList -> Updated return List Values")

            '
            ' Process Return Messages
            Dim rplyLstMsgs As New List(Of ZPPS_RFID_MESSAGE)
            ' Messages are read independently of the item rows, so their count and order follow
            ' ET_MESSAGES, not IT_STAGE.
            For rr As Integer = 0 To tableMsgs.Count - 1
                Dim msgItem As New ZPPS_RFID_MESSAGE
                msgItem.SEQ_NO = tableMsgs(rr).GetInt("SEQ_NO")
                msgItem.OUTCOME = tableMsgs(rr).GetString("OUTCOME")
                msgItem.MESSAGE = tableMsgs(rr).GetString("MESSAGE")
                rplyLstMsgs.Add(msgItem)
                AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTagList -> Returned Message -> SEQ_NO = {0}, OUTCOME = {1}, MESSAGE = {2}", msgItem.SEQ_NO, msgItem.OUTCOME, msgItem.MESSAGE)
            Next
            '
            ' Update Communicaiton Reference with The Messages
            rplyMsg = rplyLstMsgs
            AppLogger.LogMsg(LogLevel.Info, "Sap -> SubmitRFCTagList -> Processed RFC Call Successfully")
            lb_Return = True
        Catch ex As Exception
            lb_Return = False
            AppLogger.LogMsg(LogLevel.Error, "Sap -> SubmitRFCTagList -> FATAL ERROR -> {0}", ex.Message + vbTab + ex.ToString)
        End Try
        Return lb_Return

    End Function

    ''' <summary>
    ''' Calls ZPP_GET_PACK_LIST_P2 for one scanned label. After a successful Invoke it reads the
    ''' EP_P2_ITEM_* exports into a new ZPP_Phase_2 and reads WA_RESULTS_LIST only when GetWhatsLeft
    ''' is "P". For example, RedDotMode "P" with GetWhatsLeft "P" sends three imports and still
    ''' returns the what's-left rows. Rply must already exist, because only its properties are
    ''' assigned.
    ''' </summary>
    Public Function RFIDTagLoggingP2(StationId As String, RFIDLabel As String, UName As String, GetWhatsLeft As Char,
                                     RedDotMode As Char, TruckNum As String, DropNum As String, ByRef Rply As Outbound_Parms) As Boolean
        Dim lb_Return As Boolean = False
        Dim SAPFunctionCall As IRfcFunction = Nothing
        '
        ' Output Data Container
        Dim EP_Item_Info As ZPP_Phase_2
        ' Stays Nothing unless the what's-left flag requests the table, and that decides whether
        ' the row loop below runs.
        Dim WhatsLeftTable As IRfcTable = Nothing
        ' Created before the Try, so on success Rply.WA_RESULTS_LIST is set to a list, which is
        ' empty when the table was not requested.
        Dim WhatsLeftList As New List(Of ZPP_WHATS_LEFT_RFID)
        '

        Try
            AppLogger.LogMsg(LogLevel.Info, "Sap -> RFIDTagLogging -> Scanner {0}, Tag = {1}, UserName = {2}", StationId, RFIDLabel.ToString, UName)
            '
            '  Call RFC
            SAPFunctionCall = SAPx.Repository.CreateFunction("ZPP_GET_PACK_LIST_P2")
            '
            If RedDotMode = "P" Then
                ' In red-dot mode "P" only scanner, tag and mode are sent, and the user,
                ' what's-left flag, truck and drop imports are not set.
                SAPFunctionCall.SetValue("IP_SCANNER_ID", StationId.Trim())
                SAPFunctionCall.SetValue("IP_TAG", RFIDLabel)
                SAPFunctionCall.SetValue("IP_RED_DOT_MODE", RedDotMode)
            Else
                ' Every other mode sends all seven imports. Trim is called on UName, TruckNum and
                ' DropNum, so none of them may be Nothing, or the call ends in the Catch.
                SAPFunctionCall.SetValue("IP_SCANNER_ID", StationId.Trim())
                SAPFunctionCall.SetValue("IP_TAG", RFIDLabel)
                SAPFunctionCall.SetValue("IP_UNAME", UName.Trim)
                SAPFunctionCall.SetValue("IP_WHATS_LEFT", GetWhatsLeft)
                SAPFunctionCall.SetValue("IP_TRK_NUM", TruckNum.Trim)
                SAPFunctionCall.SetValue("IP_DROP_NUM", DropNum.Trim)
                SAPFunctionCall.SetValue("IP_RED_DOT_MODE", RedDotMode)

            End If
            '
            ' Actual Remote Call To Execute Function Call
            SAPFunctionCall.Invoke(SAPx)
            '
            If GetWhatsLeft = "P" Then
                ' Reading this table depends only on GetWhatsLeft, not on RedDotMode.
                WhatsLeftTable = SAPFunctionCall.GetTable("WA_RESULTS_LIST")
            End If

            '
            EP_Item_Info = New ZPP_Phase_2
            EP_Item_Info.WELLMADE = SAPFunctionCall.GetString("EP_P2_ITEM_WELLMADE")
            EP_Item_Info.KARMAN = SAPFunctionCall.GetString("EP_P2_ITEM_KARMAN")
            EP_Item_Info.CONSUMPTION = SAPFunctionCall.GetString("EP_P2_ITEM_CONSUMPTION")
            EP_Item_Info.SPCL_SHP = SAPFunctionCall.GetString("EP_P2_ITEM_SPCL_SHP")
            EP_Item_Info.BELAD = SAPFunctionCall.GetString("EP_P2_ITEM_BELAD")
            EP_Item_Info.SKU = SAPFunctionCall.GetString("EP_P2_ITEM_SKU")
            EP_Item_Info.BAY = SAPFunctionCall.GetString("EP_P2_ITEM_BAY")
            EP_Item_Info.TRUCK = SAPFunctionCall.GetString("EP_P2_ITEM_TRUCK")
            ' BOXES and CUBES use typed getters, so a non-numeric export throws here and the
            ' method returns False.
            EP_Item_Info.BOXES = SAPFunctionCall.GetInt("EP_P2_ITEM_BOXES")
            EP_Item_Info.CUBES = SAPFunctionCall.GetDouble("EP_P2_ITEM_CUBES")
            Rply.EP_P2_Item_Info = EP_Item_Info
            '
            If Not WhatsLeftTable Is Nothing Then
                ' Copies each table row into a new ZPP_WHATS_LEFT_RFID, keeping the table's order;
                ' a table with no rows leaves the list empty.
                For rr As Integer = 0 To WhatsLeftTable.Count - 1
                    Dim rfiditem As New ZPP_WHATS_LEFT_RFID
                    rfiditem.TSNUM = WhatsLeftTable(rr).GetString("TSNUM")
                    rfiditem.BELAD = WhatsLeftTable(rr).GetString("BELAD")
                    rfiditem.VBELN = WhatsLeftTable(rr).GetString("VBELN")
                    rfiditem.KUNNZ = WhatsLeftTable(rr).GetString("KUNNZ")
                    rfiditem.LABEL_NUM = WhatsLeftTable(rr).GetString("LABEL_NUM")
                    rfiditem.MATNR = WhatsLeftTable(rr).GetString("MATNR")
                    rfiditem.PARENT = WhatsLeftTable(rr).GetString("PARENT")
                    rfiditem.CABINET = WhatsLeftTable(rr).GetString("CABINET")
                    rfiditem.ACCESSORY = WhatsLeftTable(rr).GetString("ACCESSORY")
                    rfiditem.MOULDING = WhatsLeftTable(rr).GetString("MOULDING")
                    WhatsLeftList.Add(rfiditem)
                Next
            End If
            '
            Rply.WA_RESULTS_LIST = WhatsLeftList
            Rply.EP_Message = SAPFunctionCall.GetString("EP_P2_MESSAGE")
            ' SUBRC arrives as a string and is converted with CInt; the log below reports this
            ' number under the OUTCOME label.
            Rply.SUBRC = CInt(SAPFunctionCall.GetString("SUBRC"))
            AppLogger.LogMsg(LogLevel.Info, "Sap -> RFIDTagLogging -> Processed Results From Queue -> MESSAGE = {0}, OUTCOME = {1}, BELAD = {2}, SKU = {3}, BAY = {4}, TRUCK = {5}, BOXES = {6}, CUBES = {7}", Rply.EP_Message.ToString, Rply.SUBRC, Rply.EP_P2_Item_Info.BELAD, Rply.EP_P2_Item_Info.SKU, Rply.EP_P2_Item_Info.BAY, Rply.EP_P2_Item_Info.TRUCK, Rply.EP_P2_Item_Info.BOXES, Rply.EP_P2_Item_Info.CUBES)

            lb_Return = True
        Catch ex As Exception
            lb_Return = False
            AppLogger.LogMsg(LogLevel.Error, "Sap -> RFIDTagLogging -> FATAL ERROR -> {0}", ex.Message + vbTab + ex.ToString)
        End Try
        Return lb_Return

    End Function

    ''' <summary>
    ''' Asks for the pack list ListNum. Its labels come back in WA_RESULTS_LIST (LABEL_NUM only), with the message
    ''' and SUBRC; a failure returns False.
    ''' </summary>
    Public Function RFIDTagLoggingMobile(ListNum As Long, ByRef Rply As Outbound_Parms) As Boolean
        Dim lb_Return As Boolean = False
        Dim SAPFunctionCall As IRfcFunction = Nothing
        Dim ListTable As IRfcTable = Nothing

        Try
            AppLogger.LogMsg(LogLevel.Info, "Sap -> RFIDTagLoggingMobile -> List {0}", ListNum)
            '
            '  Call RFC
            SAPFunctionCall = SAPx.Repository.CreateFunction("ZPP_GET_PACK_LIST_P2")
            ' Only the list number is set; no scanner, tag, user or mode import is sent on this
            ' path.
            SAPFunctionCall.SetValue("IP_LIST_NUM", ListNum)
            '
            ' Actual Remote Call To Execute Function Call
            SAPFunctionCall.Invoke(SAPx)
            '
            ListTable = SAPFunctionCall.GetTable("WA_RESULTS_LIST")
            ' A new list replaces any earlier one before filling, so rows from a previous call are
            ' not kept. For example, four returned rows give four entries, and the log reports
            ' LABELS = 4.
            Rply.WA_RESULTS_LIST = New List(Of ZPP_WHATS_LEFT_RFID)
            For rr As Integer = 0 To ListTable.Count - 1
                Rply.WA_RESULTS_LIST.Add(New ZPP_WHATS_LEFT_RFID With {.LABEL_NUM = ListTable(rr).GetString("LABEL_NUM")})
            Next
            Rply.EP_Message = SAPFunctionCall.GetString("EP_P2_MESSAGE")
            ' Same CInt conversion of SUBRC as in RFIDTagLoggingP2, so a non-numeric value ends in
            ' the Catch.
            Rply.SUBRC = CInt(SAPFunctionCall.GetString("SUBRC"))
            AppLogger.LogMsg(LogLevel.Info, "Sap -> RFIDTagLoggingMobile -> Processed Results From Queue -> MESSAGE = {0}, SUBRC = {1}, LABELS = {2}", Rply.EP_Message, Rply.SUBRC, Rply.WA_RESULTS_LIST.Count)

            lb_Return = True
        Catch ex As Exception
            lb_Return = False
            AppLogger.LogMsg(LogLevel.Error, "Sap -> RFIDTagLoggingMobile -> FATAL ERROR -> {0}", ex.Message + vbTab + ex.ToString)
        End Try
        Return lb_Return
    End Function


    ''' <summary>
    ''' Resolves the configured destination into SAPx, pings it and stores the outcome in
    ''' fb_SAPConnected, then raises SAPConnectionChanged with that outcome. GetDestination runs
    ''' outside the Try, so a lookup failure propagates out of the constructor instead of clearing
    ''' the flag.
    ''' </summary>
    Private Sub ConnectionTest()
        AppLogger.LogMsg(LogLevel.Info, "RFC Initiate Connection Establishment")
        '
        ' Create connection respecitory and test connection
        SAPx = RfcDestinationManager.GetDestination(App.Configuration.RFC_Destination)
        Try
            '
            ' Test Sap Connection
            SAPx.Ping()
            ' Reached only when Ping returns without throwing.
            fb_SAPConnected = True
            AppLogger.LogMsg(LogLevel.Info, "RFC Connection Successfully Established")
            '
        Catch ex As Exception
            ' A failed ping still leaves SAPx assigned, so the call methods still try the
            ' destination and report their own failures through a False return.
            fb_SAPConnected = False
            AppLogger.LogMsg(LogLevel.Error, "RFC Ping failed -> ERROR => {0}", ex.Message + vbTab + ex.ToString)
        End Try
        ' Raised after either branch, giving subscribers one notification per test that carries
        ' the stored state.
        RaiseEvent SAPConnectionChanged(Me, Me.SAPConnected)
    End Sub


End Class
