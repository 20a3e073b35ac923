Imports System.Runtime.Serialization
Imports System.ServiceModel

' The WCF service and data contracts that stations and monitoring UIs share with the service.
Namespace Global.RenleTro.CabineTrack.Syritec.Core

    ''' <summary>
    ''' The callback contract makes this a duplex contract: a client must connect over a binding
    ''' that carries callbacks, and the service can call ICoreServiceEvents.RFIDTagRead on that
    ''' client's channel.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(ICoreServiceEvents))>
    Public Interface ICoreService
        <OperationContract> Function GetVersion() As String
        ''' <summary>
        ''' Subscribe and Unsubscribe take no arguments, so the service can tell subscribers apart
        ''' only by the session and callback channel of the call.
        ''' </summary>
        <OperationContract> Sub Subscribe()
        <OperationContract> Sub Unsubscribe()
        ''' <summary>
        ''' The AuthToken in the answer is what every later station call takes as its first
        ''' argument; StationType comes back with it.
        ''' </summary>
        <OperationContract> Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse
        <OperationContract> Sub StationLogOff(AuthToken As String)
        <OperationContract> Function LogObservation(AuthToken As String, Obs As Observation) As CoreResponse
        <OperationContract> Function LogScanObservation(AuthToken As String, Obs As Observation) As ScanObservationResponse
        ''' <summary>
        ''' A portal sends its reads as one list and gets one lstScanObservationResponse holding a
        ''' ScanObservationResponse list, besides the error part of the whole call.
        ''' </summary>
        <OperationContract> Function LogPortalObservation(AuthToken As String, ObsList As List(Of Observation)) As lstScanObservationResponse
        <OperationContract> Function LogScanObservationMalfuncJunc(AuthToken As String, Obs As Observation) As ScanObservationResponseP2
        ''' <summary>
        ''' RedDot and GetWhatsLeft are single Chars, the same type as PickPak.OneMoreWhatsLeft; the
        ''' answer's ObsWhatsLeft carries the what's-left rows.
        ''' </summary>
        <OperationContract> Function LogScanObservationShipping(AuthToken As String, TruckNum As String, RedDot As Char, GetWhatsLeft As Char, Obs As Observation) As ScanObservationResponseP2
        <OperationContract> Function LogScanObservationDockDoor(AuthToken As String, TruckNum As String, DropNum As String, GetWhatsLeft As Char, Obs As Observation) As ScanObservationResponseP2
        <OperationContract> Function LogInitialization(AuthToken As String, Obs As Observation) As CoreResponse
        <OperationContract> Function TableMaster_Insert(AuthToken As String, pTableMaster As TableMaster) As CoreResponse
        <OperationContract> Function TableMaster_Update(AuthToken As String, pTableMaster As TableMaster) As CoreResponse
        <OperationContract> Function TableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse
        <OperationContract> Function TableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse
        <OperationContract> Function TableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse
        <OperationContract> Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse
        ''' <summary>
        ''' Takes a station name, not a token-bound station, and answers with a list of that
        ''' station's tag reads.
        ''' </summary>
        <OperationContract> Function GetStationActivity(AuthToken As String, Station As String) As RFIDTagReadInfoResponse
    End Interface

    ''' <summary>
    ''' The station calls of embedded readers, which take no callbacks.
    ''' </summary>
    <ServiceContract>
    Public Interface ICoreServiceEmbedded
        ''' <summary>
        ''' Readers that can't hold a callback channel use this contract; it carries no Subscribe,
        ''' so such a reader never gets RFIDTagRead.
        ''' </summary>
        <OperationContract> Function GetVersion() As String
        <OperationContract> Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse
        <OperationContract> Sub StationLogOff(AuthToken As String)
        <OperationContract> Function LogObservation(AuthToken As String, Obs As Observation) As CoreResponse
        <OperationContract> Function LogScanObservation(AuthToken As String, Obs As Observation) As ScanObservationResponse
        ''' <summary>
        ''' WCF takes the operation's action from the method name, so this operation is
        ''' LogObservationMalfuncJunc on the wire, a different name from the one ICoreService uses
        ''' for the same kind of call.
        ''' </summary>
        <OperationContract> Function LogObservationMalfuncJunc(AuthToken As String, Obs As Observation) As ScanObservationResponseP2
        <OperationContract> Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse
        ''' <summary>
        ''' Answers with the tag ids of one list number in TagListResponse.Ids.
        ''' </summary>
        <OperationContract> Function GetIdsByListNum(AuthToken As String, ListNum As Long) As TagListResponse
    End Interface

    ''' <summary>
    ''' None of the UI's operations takes an AuthToken, and most answer with a plain list or
    ''' Boolean, so a failure here can't carry an ErrorCode the way station calls do.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(ICoreUIServiceEvents))>
    Public Interface ICoreUIService
        <OperationContract> Function GetVersion() As String
        <OperationContract> Sub Subscribe()
        <OperationContract> Sub Unsubscribe()
        <OperationContract> Function GetAllStations() As List(Of StationInfo)
        <OperationContract> Function UpdateStationList() As Boolean
        <OperationContract> Function GetServiceStatuses() As List(Of ServiceStatus)
        <OperationContract> Function GetStationList() As List(Of StationMaster)
        <OperationContract> Function InsertStation(StnMaster As StationMaster) As Boolean
        <OperationContract> Function UpdateStation(StnMaster As StationMaster) As Boolean
        ''' <summary>
        ''' Stations are removed by a LineNumber string, while SystemManager matches stations by
        ''' StationMaster.Name.
        ''' </summary>
        <OperationContract> Function DeleteStation(LineNumber As String) As Boolean
    End Interface

    ''' <summary>
    ''' A callback interface needs no ServiceContract attribute of its own; WCF picks it up through
    ''' the CallbackContract of ICoreService.
    ''' </summary>
    Public Interface ICoreServiceEvents
        ''' <summary>
        ''' One-way: the service sends the read and doesn't wait for the client to finish, which is
        ''' why a one-way operation has to be a Sub.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub RFIDTagRead(info As RFIDTagReadInfo)
    End Interface

    Public Interface ICoreUIServiceEvents
        ''' <summary>
        ''' SystemManager raises one StationChanged for each station event it applies, with the kind
        ''' of change and the station's updated info.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub StationChanged(EvType As StationEventType, Station As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub ServiceStateChanged(Status As ServiceStatus)
    End Interface

    ''' <summary>
    ''' SystemManager declares its DatabaseConnectionStateChanged event with this delegate, so its
    ''' handlers have the same shape as the UI callback ServiceStateChanged.
    ''' </summary>
    Public Delegate Sub ServiceStateChangedDelegate(Status As ServiceStatus)
    Public Delegate Sub RFIDTagReadDelegate(info As RFIDTagReadInfo)

    ''' <summary>
    ''' NotSet is the first member and so has the value 0, the default of any unset ErrCode. The
    ''' data contract serializer writes enum members by name, so renaming a member changes what goes
    ''' over the wire.
    ''' </summary>
    Public Enum ErrorCode
        NotSet
        Unknown
        UnknownError
        MsgResponseErrUnknown
        AccessDenied
        NotAuthorized
        InvalidLicense
        NotFound
        NoRecord
        ERROR_BAD_PARAMETERS
        ERROR_SQL
        DatabaseError
        DbUnavailable
        DbUpdateFailure
        ServerError
        SystemComError
    End Enum

    ''' <summary>
    ''' The error part that every answer carries, with the server's time.
    ''' </summary>
    <DataContract>
    Public Class CoreResponse
        <DataMember> Public Property IsError As Boolean
        <DataMember> Public Property ErrCode As ErrorCode
        <DataMember> Public Property ErrMsg As String
        ''' <summary>
        ''' Nothing in this class sets CurrentTime; it stays Date.MinValue unless the code that
        ''' builds the answer fills it.
        ''' </summary>
        <DataMember> Public Property CurrentTime As Date

        ''' <summary>
        ''' A response built this way reads as a success: IsError False, ErrCode NotSet, ErrMsg
        ''' Nothing. On the client side the serializer doesn't run constructors at all; the fields
        ''' come from the message.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Marks the response as failed from the start; a caller that goes on to succeed must call
        ''' ClearError.
        ''' </summary>
        Public Sub New(Code As ErrorCode, Message As String)
            SetError(Code, Message)
        End Sub

        Public Sub SetError(Code As ErrorCode, Message As String)
            IsError = True
            ErrCode = Code
            ErrMsg = Message
        End Sub

        ''' <summary>
        ''' Leaves ErrMsg as an empty string, not Nothing as after the parameterless constructor, so
        ''' a check for "no message" should allow for both.
        ''' </summary>
        Public Sub ClearError()
            IsError = False
            ErrCode = ErrorCode.NotSet
            ErrMsg = String.Empty
        End Sub
    End Class

    <DataContract>
    Public Class CoreAuthResponse
        Inherits CoreResponse
        <DataMember> Public Property AuthToken As String
        <DataMember> Public Property StationType As String

        Public Sub New()
        End Sub

        Public Sub New(Code As ErrorCode, Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    <DataContract>
    Public Class ScanObservationResponse
        Inherits CoreResponse
        ''' <summary>
        ''' Outcome and Message belong to the scan's result and are separate from the ErrMsg of the
        ''' error part.
        ''' </summary>
        <DataMember> Public Property Outcome As String
        <DataMember> Public Property Message As String
        <DataMember> Public Property SeqNo As String
        <DataMember> Public Property SeriesString As String
        <DataMember> Public Property Buggy As Integer
        <DataMember> Public Property Slot As Integer
        <DataMember> Public Property Series As String
        <DataMember> Public Property Finish As String
        <DataMember> Public Property DoorStyle As String
        <DataMember> Public Property Species As String
        <DataMember> Public Property Hinge As String
        <DataMember> Public Property KDAUF As String
        <DataMember> Public Property KDPOS As Integer
        <DataMember> Public Property Rueck As Integer
        ''' <summary>
        ''' A BDTER that is never set travels as Date.MinValue.
        ''' </summary>
        <DataMember> Public Property BDTER As Date
        <DataMember> Public Property MATNR As String

        Public Sub New()
        End Sub

        Public Sub New(Code As ErrorCode, Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    <DataContract>
    Public Class ScanObservationResponseP2
        Inherits CoreResponse
        <DataMember> Public Property Message As String
        <DataMember> Public Property ReturnCode As Integer
        <DataMember> Public Property Wellmade As String
        <DataMember> Public Property Karman As String
        <DataMember> Public Property Consumption As String
        <DataMember> Public Property SpecialShip As String
        <DataMember> Public Property DropNum As String
        <DataMember> Public Property SKU As String
        <DataMember> Public Property Bay As String
        <DataMember> Public Property TruckNum As String
        <DataMember> Public Property Boxes As Integer
        <DataMember> Public Property Cubes As Double
        ''' <summary>
        ''' Stays Nothing until filled, so a client should check for Nothing before iterating.
        ''' </summary>
        <DataMember> Public Property ObsWhatsLeft As List(Of WhatsLeft)

        Public Sub New()
        End Sub

        Public Sub New(Code As ErrorCode, Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    ''' <summary>
    ''' Like TagListResponse, CoreTableMasterResponse and RFIDTagReadInfoResponse, this class has
    ''' only the error constructor, so every instance built in code starts with IsError True and
    ''' needs ClearError before it can answer a success.
    ''' </summary>
    <DataContract>
    Public Class lstScanObservationResponse
        Inherits CoreResponse
        ''' <summary>
        ''' The list is Nothing until it is assigned.
        ''' </summary>
        <DataMember> Public Property lstScanObsvResp As List(Of ScanObservationResponse)

        Public Sub New(Code As ErrorCode, Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    ''' <summary>
    ''' The tag ids that belong to one list number.
    ''' </summary>
    <DataContract>
    Public Class TagListResponse
        Inherits CoreResponse
        <DataMember> Public Property Ids As List(Of String)

        Public Sub New(Code As ErrorCode, Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    <DataContract>
    Public Class CoreTableMasterResponse
        Inherits CoreResponse
        <DataMember> Public Property TableMasterList As List(Of TableMaster)

        Public Sub New(Code As ErrorCode, Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    <DataContract>
    Public Class RFIDTagReadInfoResponse
        Inherits CoreResponse
        <DataMember> Public Property RFIDTagReadInfoList As List(Of RFIDTagReadInfo)

        Public Sub New(Code As ErrorCode, Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    ''' <summary>
    ''' One station's record in the StationMaster table. A lookup that fails carries its error part.
    ''' </summary>
    <DataContract>
    Public Class StationMaster
        Inherits CoreResponse
        ''' <summary>
        ''' Name is what SystemManager matches stations on in UpdateStationList and OnStationEvent,
        ''' so a changed Name makes the station lose its known sign-in state, status and last
        ''' transaction.
        ''' </summary>
        <DataMember> Public Property Name As String
        <DataMember> Public Property StationType As String
        <DataMember> Public Property Description As String
        <DataMember> Public Property CreationDate As Date
        <DataMember> Public Property ActivationKey As String
        <DataMember> Public Property IPAddress As String
        <DataMember> Public Property AuthToken As String
        <DataMember> Public Property AuthTimestamp As Date
        <DataMember> Public Property LicenseKey As String
        <DataMember> Public Property TampDelay As Integer
        <DataMember> Public Property TagMgrTimeOut As Integer
        <DataMember> Public Property TagMgrDupTime As Integer

        Public Sub New()
        End Sub

        Public Sub New(Code As ErrorCode, Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    ''' <summary>
    ''' Not derived from CoreResponse; a table answer's error part is carried by
    ''' CoreTableMasterResponse around the list.
    ''' </summary>
    <DataContract>
    Public Class TableMaster
        <DataMember> Public Property RecordId As Integer
        <DataMember> Public Property TableName As String
        <DataMember> Public Property TableEntry As String
        <DataMember> Public Property Description As String
        <DataMember> Public Property Status As String
        <DataMember> Public Property TimeStamp As Date
    End Class

    <DataContract>
    Public Class WhatsLeft
        <DataMember> Public Property TransportNum As String
        <DataMember> Public Property LoadingPoint As String
        <DataMember> Public Property Delivery As String
        <DataMember> Public Property CustomerNum As String
        <DataMember> Public Property LabelNum As String
        <DataMember> Public Property MaterialNum As String
        <DataMember> Public Property Parent As String
        <DataMember> Public Property Cabinet As String
        <DataMember> Public Property Accessory As String
        <DataMember> Public Property Moulding As String
    End Class

    ''' <summary>
    ''' One tag read as the service stores and broadcasts it.
    ''' </summary>
    <DataContract, KnownType(GetType(Observation))>
    Public Class RFIDTagReadInfo
        ''' <summary>
        ''' The KnownType on this class lets an Observation travel wherever an RFIDTagReadInfo is
        ''' declared, such as the RFIDTagRead callback or GetStationActivity's list; without it the
        ''' serializer would reject the derived type.
        ''' </summary>
        <DataMember> Public Property ObservationTime As Date
        <DataMember> Public Property EPCData As String
        <DataMember> Public Property SerializedTID As String
        <DataMember> Public Property Portal As Integer
        <DataMember> Public Property StationName As String
        <DataMember> Public Property Antenna As Integer
        ''' <summary>
        ''' Inside this class and Observation the name ErrorCode means this Integer, so the
        ''' ErrorCode enum has to be written with its namespace there.
        ''' </summary>
        <DataMember> Public Property ErrorCode As Integer
        <DataMember> Public Property Code1 As String
        <DataMember> Public Property PalletId As ULong
        ''' <summary>
        ''' Protected yet still a DataMember: the data contract serializer also writes non-public
        ''' members that carry the attribute. Code outside the class sets it through SetObsType and
        ''' reads it through Observation.ObsTypeAsCode.
        ''' </summary>
        <DataMember> Protected Property ObsType As String

        Public Sub SetObsType(Code As String)
            ObsType = Code
        End Sub
    End Class

    ''' <summary>
    ''' A tag read as a station reports it: the read, the tag and the station's user.
    ''' </summary>
    <DataContract>
    Public Class Observation
        Inherits RFIDTagReadInfo
        <DataMember> Public Property TagId As Global.RenleTro.RFID.EpcGlobal.TagId
        <DataMember> Public Property UserId As String

        ''' <summary>
        ''' Has no DataMember, so it isn't sent; it only exposes the protected ObsType to readers of
        ''' an Observation.
        ''' </summary>
        Public ReadOnly Property ObsTypeAsCode As String
            Get
                Return ObsType
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The state of one outside service, such as a database, as the monitoring UI is shown it.
    ''' </summary>
    <DataContract>
    Public Class ServiceStatus
        ''' <summary>
        ''' ServiceStatus doesn't override Equals, so the List.Contains in SystemManager compares by
        ''' reference and each new instance counts as a new entry.
        ''' </summary>
        <DataMember> Public Property ServiceName As String
        <DataMember> Public Property IsOpen As Boolean
        <DataMember> Public Property ErrMsg As String

        ''' <summary>
        ''' There is no parameterless constructor; the data contract serializer doesn't need one
        ''' when it reads the message.
        ''' </summary>
        Public Sub New(ServiceName As String, IsOpen As Boolean, ErrMsg As String)
            Me.ServiceName = ServiceName
            Me.IsOpen = IsOpen
            Me.ErrMsg = ErrMsg
        End Sub

        ''' <summary>
        ''' Not sent. Derived only from IsOpen, so it is only ever Opened or Closed, never Faulted
        ''' or another state.
        ''' </summary>
        Public ReadOnly Property state As CommunicationState
            Get
                Return If(IsOpen, CommunicationState.Opened, CommunicationState.Closed)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' What a station reports about itself.
    ''' </summary>
    <DataContract>
    Public Class StationStatus
    End Class

    Public Enum StationEventType
        ConnectionChanged
        StatusUpdated
        TransactionReceived
    End Enum

    ''' <summary>
    ''' A station as the monitoring UI sees it.
    ''' </summary>
    <DataContract>
    Public Class StationInfo
        ''' <summary>
        ''' A StationInfo made for a station not seen before has IsLoggedOn False and Status and
        ''' LastTransaction Nothing until an event sets them.
        ''' </summary>
        <DataMember> Public Property Station As StationMaster
        <DataMember> Public Property IsLoggedOn As Boolean
        <DataMember> Public Property Status As StationStatus
        <DataMember> Public Property LastTransaction As String
    End Class

    ''' <summary>
    ''' Messages of the station calls; the Perfinal lines take the time, the token, the method and the milliseconds.
    ''' </summary>
    Public Class ErrMsg
        ''' <summary>
        ''' Within CoreResponse the name ErrMsg means the property, not this class.
        ''' </summary>
        Public Const ServerError As String = "Server error"
        Public Const DbUnavailable As String = "Database unavailable"

        ''' <summary>
        ''' Inside ErrMsg this nested class hides the Observation data contract, so code here has to
        ''' qualify the contract class to reach it.
        ''' </summary>
        Public Class Observation
            Public Const BadTag As String = "Tag does not decode: {0}"
            Public Const IncomigObsPassed As String = "Incoming observation"
            Public Const ShipLog As String = "DOCKDOOR_STATION"
            Public Const Init As String = "Writing observation"
            Public Const CommitSuccessError As String = "Observation commit failed: {0}"
            Public Const CancelError As String = "Observation rollback failed: {0}"
            Public Const RollbackRequested As String = "Observation rolled back"
            ''' <summary>
            ''' For example String.Format(PerfFinal, t, token, "LogObservation", 42) gives
            ''' "LogObservation finished at t for token token in 42 ms".
            ''' </summary>
            Public Const PerfFinal As String = "{2} finished at {0} for token {1} in {3} ms"
        End Class

        Public Class Init
            Public Const Incoming As String = "Incoming initialization"
            Public Const Init As String = "Writing initialization"
            Public Const CommitFailed As String = "Initialization commit failed: {0}"
            Public Const CancelError As String = "Initialization rollback failed: {0}"
            Public Const Perfinal As String = "{2} finished at {0} for token {1} in {3} ms"
        End Class

        Public Class TableMaster
            Public Const Insert As String = "Inserting table entry"
            Public Const Update As String = "Updating table entry"
            Public Const CommitFailed As String = "Table entry commit failed: {0}"
            Public Const RollbackFailed As String = "Table entry rollback failed: {0}"
            Public Const Insert_Perfinal As String = "{2} finished at {0} for token {1} in {3} ms"
            ''' <summary>
            ''' Has the same text as Insert_Perfinal, so both take the same four arguments in the
            ''' same order.
            ''' </summary>
            Public Const Update_Perfinal As String = "{2} finished at {0} for token {1} in {3} ms"
        End Class

        Public Class FileLoad
            ''' <summary>
            ''' {0} takes the text of the ERP call's failure.
            ''' </summary>
            Public Const SAPRead As String = "ERP call failed: {0}"
        End Class
    End Class

    Public Class PickPak
        ''' <summary>
        ''' Asks the ERP for one more what's-left list; the scan itself is not written.
        ''' </summary>
        Public Const OneMoreWhatsLeft As Char = "D"c
    End Class

End Namespace

Namespace Global.RenleTro.RFID.EpcGlobal

    ''' <summary>
    ''' A tag's id as the reader read it, in hexadecimal.
    ''' </summary>
    <DataContract>
    Public Class TagId
        <DataMember> Public Property Hex As String

        ''' <summary>
        ''' TagId has only this constructor; the serializer fills Hex directly when it reads a
        ''' message.
        ''' </summary>
        Public Sub New(Hex As String)
            Me.Hex = Hex
        End Sub

        ''' <summary>
        ''' Returns Hex as it was stored, with no padding or reformatting.
        ''' </summary>
        Public Function GetHexStringFull() As String
            Return Hex
        End Function
    End Class

End Namespace
