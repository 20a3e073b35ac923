Imports System.IO
Imports System.ServiceModel
Imports RenleTro.CabineTrack.Syritec.Core

''' <summary>
''' Runs the service program (CabineTrackSyritecCore.exe) with its endpoints on free local ports and the given
''' settings file, and makes WCF clients for its three services.
''' </summary>
Public Class ServiceProcess
    Implements IDisposable

    ''' <summary>
    ''' These three ports replace 8731, 8732 and 8733 in the service's endpoint addresses, and the
    ''' client factories below use the same fields.
    ''' </summary>
    Public ReadOnly StationPort As Integer = SqlServerStandIn.FreePort()
    Public ReadOnly EmbeddedPort As Integer = SqlServerStandIn.FreePort()
    Public ReadOnly UIPort As Integer = SqlServerStandIn.FreePort()
    Public ReadOnly Output As New Text.StringBuilder()
    Private ReadOnly Service As Process
    Private ReadOnly Started As New Threading.ManualResetEventSlim()

    Public Shared ReadOnly SettingsFile As String = Path.Combine(GlobalFunctions.CabineTrackProgramDataFolder(), "CabineTrack.config")

    Public Sub New(Settings As String)
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        File.WriteAllText(SettingsFile, Settings)
        ' The service's config is regenerated from service.config on each start; matching ":8731/"
        ' with its colon and slash keeps the replacement from touching other digits in the file.
        File.WriteAllText(Path.Combine(folder, "CabineTrackSyritecCore.exe.config"),
                          File.ReadAllText(Path.Combine(folder, "service.config")).Replace(":8731/", ":" & StationPort & "/").Replace(":8732/", ":" & EmbeddedPort & "/").Replace(":8733/", ":" & UIPort & "/"))
        ' The service runs under mono with its path quoted so that folders with spaces still work;
        ' standard input is redirected so Dispose can write to it, and standard output so its log
        ' can be captured and the start detected.
        Service = New Process With {.StartInfo = New ProcessStartInfo("mono", """" & Path.Combine(folder, "CabineTrackSyritecCore.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}}
        ' Output lines arrive on another thread, so appending is locked; e.Data is Nothing when
        ' the stream ends, which the start check has to allow for.
        AddHandler Service.OutputDataReceived, Sub(sender, e)
                                                   SyncLock Output
                                                       Output.AppendLine(e.Data)
                                                   End SyncLock
                                                   If e.Data IsNot Nothing AndAlso e.Data.Contains("Service started") Then Started.Set()
                                               End Sub
        Service.Start()
        Service.BeginOutputReadLine()
        ' If the start line does not appear within 60 seconds, the exception carries the output
        ' collected so far, so the service's own log shows why.
        If Not Started.Wait(TimeSpan.FromSeconds(60)) Then Throw New TimeoutException("The service did not start: " & Output.ToString())
    End Sub

    ' The duplex clients are sessions, and the service takes only so many at a time: the tests share one of each
    ' and open their own only to receive callbacks.
    Private SharedStation As ICoreService
    Private SharedUI As ICoreUIService
    Private ReadOnly Channels As New List(Of ICommunicationObject)

    ''' <summary>
    ''' Every channel is recorded so that Dispose can abort it; the cast works because channels made
    ''' by a channel factory implement ICommunicationObject.
    ''' </summary>
    Private Function Track(Of T)(Channel As T) As T
        Channels.Add(CType(Channel, ICommunicationObject))
        Return Channel
    End Function

    ''' <summary>
    ''' Without a callback, the first call creates the shared channel with a TagReads that no test
    ''' reads, and every later call reuses it; with a callback, each call opens a new channel that
    ''' is never shared.
    ''' </summary>
    Public Function Station(Optional Callback As ICoreServiceEvents = Nothing) As ICoreService
        If Callback Is Nothing AndAlso SharedStation IsNot Nothing Then Return SharedStation
        Dim channel = Track(New DuplexChannelFactory(Of ICoreService)(New InstanceContext(If(Callback, New TagReads())), New NetTcpBinding(SecurityMode.None), "net.tcp://127.0.0.1:" & StationPort & "/CabineTrackCoreService").CreateChannel())
        If Callback Is Nothing Then SharedStation = channel
        Return channel
    End Function

    ''' <summary>
    ''' This binding is not duplex, so there is no callback and no sharing: each call opens a new
    ''' channel.
    ''' </summary>
    Public Function Embedded() As ICoreServiceEmbedded
        Return Track(New ChannelFactory(Of ICoreServiceEmbedded)(New BasicHttpBinding(), "http://127.0.0.1:" & EmbeddedPort & "/CabineTrackCoreServiceEmbedded").CreateChannel())
    End Function

    Public Function UI(Optional Callback As ICoreUIServiceEvents = Nothing) As ICoreUIService
        If Callback Is Nothing AndAlso SharedUI IsNot Nothing Then Return SharedUI
        Dim channel = Track(New DuplexChannelFactory(Of ICoreUIService)(New InstanceContext(If(Callback, New StationChanges())), New NetTcpBinding(SecurityMode.None), "net.tcp://127.0.0.1:" & UIPort & "/CabineTrackCoreUIService").CreateChannel())
        If Callback Is Nothing Then SharedUI = channel
        Return channel
    End Function

    ''' <summary>
    ''' Channels are aborted rather than closed, so shutdown does not wait on the service; if the
    ''' process has not exited 10 seconds after the line written to its input, it is killed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each channel In Channels
            channel.Abort()
        Next
        Service.StandardInput.WriteLine()
        If Not Service.WaitForExit(10000) Then Service.Kill()
    End Sub

End Class

''' <summary>
''' A station's callback: the tag reads it is told of.
''' </summary>
<CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class TagReads
    Implements ICoreServiceEvents

    ''' <summary>
    ''' Callbacks run on WCF threads and may overlap because of the attributes above, which the
    ''' thread-safe collection allows; a test can block on it until a read arrives.
    ''' </summary>
    Public ReadOnly Received As New Concurrent.BlockingCollection(Of RFIDTagReadInfo)

    Public Sub RFIDTagRead(info As RFIDTagReadInfo) Implements ICoreServiceEvents.RFIDTagRead
        Received.Add(info)
    End Sub
End Class

''' <summary>
''' A monitoring UI's callback: the station changes it is told of.
''' </summary>
<CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class StationChanges
    Implements ICoreUIServiceEvents

    Public ReadOnly Received As New Concurrent.BlockingCollection(Of KeyValuePair(Of StationEventType, StationInfo))

    Public Sub StationChanged(EvType As StationEventType, Station As StationInfo) Implements ICoreUIServiceEvents.StationChanged
        Received.Add(New KeyValuePair(Of StationEventType, StationInfo)(EvType, Station))
    End Sub

    ''' <summary>
    ''' State changes of the service are ignored; only station changes are recorded.
    ''' </summary>
    Public Sub ServiceStateChanged(Status As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
    End Sub
End Class

''' <summary>
''' The service running against the SQL Server stand-in, for the tests of one collection.
''' </summary>
Public Class RunningService
    Implements IDisposable

    Public ReadOnly Db As New SqlServerStandIn()
    Public ReadOnly Service As ServiceProcess

    Public Sub New()
        Service = New ServiceProcess(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CabineTrack.config")).Replace("127.0.0.1,1433", "127.0.0.1," & Db.Port))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is stopped first, while the database it uses is still running.
        Service.Dispose()
        Db.Dispose()
    End Sub

End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of RunningService)
End Class
