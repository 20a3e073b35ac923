' Stand-in for SAP .NET Connector (SAP.Middleware.Connector), which is not served for Mono: only the members the
' service calls. A function's invoke is answered by the in-process ERP stand-in (ErpStandIn.vb).
Namespace SAP.Middleware.Connector

    Public Class RfcConfigParameters
        Inherits Dictionary(Of String, String)

        Public Const Name As String = "NAME"
        Public Const Description As String = "DESCRIPTION"
        Public Const AppServerHost As String = "ASHOST"
        Public Const User As String = "USER"
        Public Const Password As String = "PASSWD"

        Public Enum EventType
            CHANGED
            DELETED
        End Enum

    End Class

    Public Class RfcConfigurationEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Both arguments are dropped, unlike NCo, whose event arguments carry the change type and
        ''' parameters to the handlers.
        ''' </summary>
        Public Sub New(changeType As RfcConfigParameters.EventType, Optional parameters As RfcConfigParameters = Nothing)
        End Sub

    End Class

    Public Interface IDestinationConfiguration
        Event ConfigurationChanged As RfcDestinationManager.ConfigurationChangeHandler
        Function GetParameters(destinationName As String) As RfcConfigParameters
        Function ChangeEventsSupported() As Boolean
    End Interface

    Public NotInheritable Class RfcDestinationManager

        Public Delegate Sub ConfigurationChangeHandler(destinationName As String, args As RfcConfigurationEventArgs)

        Private Shared Configuration As IDestinationConfiguration

        ''' <summary>
        ''' A second registration replaces the first here, whereas NCo throws when a destination
        ''' configuration is already registered.
        ''' </summary>
        Public Shared Sub RegisterDestinationConfiguration(config As IDestinationConfiguration)
            Configuration = config
        End Sub

        ''' <summary>
        ''' Resolves the name through the registered configuration; an unknown name throws.
        ''' </summary>
        Public Shared Function GetDestination(name As String) As RfcDestination
            Dim parameters = If(Configuration Is Nothing, Nothing, Configuration.GetParameters(name))
            If parameters Is Nothing Then Throw New InvalidOperationException("Unknown RFC destination: " & name)
            Return New RfcDestination(parameters)
        End Function

    End Class

    Public Class RfcDestination

        Private ReadOnly Parameters As RfcConfigParameters

        Friend Sub New(parameters As RfcConfigParameters)
            Me.Parameters = parameters
        End Sub

        Public ReadOnly Property Repository As New RfcRepository

        ''' <summary>
        ''' Succeeds when the destination names an application server host.
        ''' </summary>
        Public Sub Ping()
            ' Only the ASHOST parameter is checked and nothing is contacted, unlike NCo, which
            ' connects to the SAP system and fails when it can't log on.
            Dim host As String = Nothing
            If Not Parameters.TryGetValue(RfcConfigParameters.AppServerHost, host) OrElse String.IsNullOrEmpty(host) Then
                Throw New InvalidOperationException("No application server host for RFC destination")
            End If
        End Sub

    End Class

    Public Class RfcRepository

        Public Function CreateFunction(name As String) As IRfcFunction
            If Not ErpStandIn.Knows(name) Then Throw New InvalidOperationException("Unknown remote function: " & name)
            Return New RfcFunction(name)
        End Function

        ''' <summary>
        ''' The name is ignored and every structure comes back empty and untyped, unlike NCo, which
        ''' returns the named structure's field metadata.
        ''' </summary>
        Public Function GetStructureMetadata(name As String) As RfcStructureMetadata
            Return New RfcStructureMetadata()
        End Function

    End Class

    Public Class RfcStructureMetadata

        Public Function CreateStructure() As IRfcStructure
            Return New RfcStructure()
        End Function

    End Class

    Public Interface IRfcStructure
        Inherits ICloneable
        Sub SetValue(name As String, value As Object)
        Function GetValue(name As String) As Object
        Function GetString(name As String) As String
        Function GetInt(name As String) As Integer
        Function GetDouble(name As String) As Double
        Function GetStructure(name As String) As IRfcStructure
        Function GetTable(name As String) As IRfcTable
    End Interface

    Public Interface IRfcFunction
        Inherits IRfcStructure
        Sub Invoke(destination As RfcDestination)
    End Interface

    Public Interface IRfcTable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(index As Integer) As IRfcStructure
        Sub Append(row As IRfcStructure)
    End Interface

    ''' <summary>
    ''' Named fields; a field never set reads as Nothing, "" or 0, and a structure or table field is made on first
    ''' use.
    ''' </summary>
    Public Class RfcStructure
        Implements IRfcStructure

        Private ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Any field name is accepted and stored as given. NCo throws for a field the function or
        ''' structure does not define, and converts the value to the field's type.
        ''' </summary>
        Public Sub SetValue(name As String, value As Object) Implements IRfcStructure.SetValue
            Values(name) = value
        End Sub

        Public Function GetValue(name As String) As Object Implements IRfcStructure.GetValue
            Dim value As Object = Nothing
            Values.TryGetValue(name, value)
            Return value
        End Function

        Public Function GetString(name As String) As String Implements IRfcStructure.GetString
            Return Convert.ToString(GetValue(name))
        End Function

        Public Function GetInt(name As String) As Integer Implements IRfcStructure.GetInt
            Return Convert.ToInt32(GetValue(name))
        End Function

        Public Function GetDouble(name As String) As Double Implements IRfcStructure.GetDouble
            Return Convert.ToDouble(GetValue(name))
        End Function

        Public Function GetStructure(name As String) As IRfcStructure Implements IRfcStructure.GetStructure
            If GetValue(name) Is Nothing Then SetValue(name, New RfcStructure())
            Return CType(GetValue(name), IRfcStructure)
        End Function

        Public Function GetTable(name As String) As IRfcTable Implements IRfcStructure.GetTable
            If GetValue(name) Is Nothing Then SetValue(name, New RfcTable())
            Return CType(GetValue(name), IRfcTable)
        End Function

        Public Function Clone() As Object Implements ICloneable.Clone
            Dim copy As New RfcStructure()
            For Each field In Values
                copy.SetValue(field.Key, field.Value)
            Next
            Return copy
        End Function

    End Class

    Public Class RfcTable
        Implements IRfcTable

        Private ReadOnly Rows As New List(Of IRfcStructure)

        Public ReadOnly Property Count As Integer Implements IRfcTable.Count
            Get
                Return Rows.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As IRfcStructure Implements IRfcTable.Item
            Get
                Return Rows(index)
            End Get
        End Property

        Public Sub Append(row As IRfcStructure) Implements IRfcTable.Append
            Rows.Add(row)
        End Sub

    End Class

    Public Class RfcFunction
        Inherits RfcStructure
        Implements IRfcFunction

        Public ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Reaches the destination, then lets the ERP stand-in fill the export fields and tables.
        ''' </summary>
        Public Sub Invoke(destination As RfcDestination) Implements IRfcFunction.Invoke
            destination.Ping()
            ErpStandIn.Answer(Me)
        End Sub

    End Class

End Namespace
