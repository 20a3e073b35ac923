Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free local port with a new database for the tests of one
''' collection, and adds stations to it as the StationMaster table holds them.
''' </summary>
Public Class SqlServerStandIn
    Implements IDisposable

    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly DatabaseFile As String = Path.Combine(Path.GetTempPath(), "cabinetrack-" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly Server As Process

    Public Sub New()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}""", Path.Combine(folder, "SqlServerStandIn.exe"), Port, DatabaseFile, Path.Combine(folder, "CabineTrack_Syritec.sql"))) With {.UseShellExecute = False})
        For attempt = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", Port)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        TestSettings.UseThisMachine(Port)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' A new station with a unique name; its activation key is the name with "-KEY".
    ''' </summary>
    Public Function AddStation(Optional AuthToken As String = Nothing, Optional LicenseKey As String = Nothing) As String
        Dim name = "ST" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Execute("Insert into StationMaster (Name, Type, Description, CreationDate, ActivationKey, AuthToken, LicenseKey, TampDelay, TagMgrTimeOut, TagMgrDupTime) " &
                "values (@name, 'SCANNER', 'Test station', @created, @key, @token, @licence, 5, 30, 10)",
                {"@name", name}, {"@created", #12/1/2026#}, {"@key", name & "-KEY"}, {"@token", If(CObj(AuthToken), DBNull.Value)}, {"@licence", If(CObj(LicenseKey), DBNull.Value)})
        Return name
    End Function

    ' Enlist=false: a WCF client in the test process leaves an ambient transaction that would hold these writes.
    Public Function Scalar(Sql As String, ParamArray Parameters As Object()()) As Object
        Using conn As New SqlConnection(GlobalFunctions.CabineTrackConnectionString() & ";Enlist=false"), cmd As New SqlCommand(Sql, conn)
            conn.Open()
            For Each parameter In Parameters
                cmd.Parameters.AddWithValue(CStr(parameter(0)), parameter(1))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Execute(Sql As String, ParamArray Parameters As Object()())
        Scalar(Sql, Parameters)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        For Each file In Directory.GetFiles(Path.GetTempPath(), Path.GetFileName(DatabaseFile) & "*")
            IO.File.Delete(file)
        Next
    End Sub

End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of SqlServerStandIn)
End Class
