' Part of the SQL Server stand-in (Program.vb): runs T-SQL on SQLite. The schema's procedures are kept by name and
' run as SQL Server runs them: named parameters, each one required, and a bare procedure name runs it with none.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Class Procedure
    Public Name As String
    Public Parameters As List(Of String)
    Public Body As String
End Class

Friend Class SqlError
    Inherits Exception

    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Friend Class Database
    Implements IDisposable

    Private ReadOnly Connection As SqliteConnection
    Private ReadOnly Procedures As Dictionary(Of String, Procedure)

    Public Sub New(file As String, procedures As Dictionary(Of String, Procedure))
        Connection = New SqliteConnection("Data Source=" & file & ";Version=3;Default Timeout=30")
        Connection.Open()
        Me.Procedures = procedures
    End Sub

    ''' <summary>
    ''' Reads the procedures of the schema file, and creates the SQLite file from its tables when it is missing.
    ''' </summary>
    Public Shared Function LoadSchema(schemaFile As String, file As String) As Dictionary(Of String, Procedure)
        Dim procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
        Dim create = Not IO.File.Exists(file)
        Using db As New Database(file, procedures)
            If create Then db.Run("PRAGMA journal_mode=WAL")
            Dim text = Regex.Replace(IO.File.ReadAllText(schemaFile), "--.*$", "", RegexOptions.Multiline)
            For Each batch In Regex.Split(text, "^\s*GO\s*$", RegexOptions.Multiline).Select(Function(b) b.Trim()).Where(Function(b) b <> "")
                Dim proc = Regex.Match(batch, "^CREATE\s+PROC(?:EDURE)?\s+([\w.]+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                If proc.Success Then
                    procedures(proc.Groups(1).Value) = New Procedure With {
                        .Name = proc.Groups(1).Value,
                        .Parameters = Regex.Matches(proc.Groups(2).Value, "@\w+").Cast(Of Match).Select(Function(m) m.Value).ToList(),
                        .Body = proc.Groups(3).Value.Trim()}
                ElseIf create AndAlso Not Regex.IsMatch(batch, "^CREATE\s+SCHEMA\b", RegexOptions.IgnoreCase) Then
                    db.Run(Regex.Replace(batch, "\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "", RegexOptions.IgnoreCase))
                End If
            Next
        End Using
        Return procedures
    End Function

    Private Sub Run(sql As String)
        Using cmd = Connection.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs SQL text with its parameters and writes each result set and row count.
    ''' </summary>
    Public Sub Execute(sql As String, parameters As List(Of KeyValuePair(Of String, Object)), reply As TokenWriter, doneToken As Byte)
        Dim procedure As Procedure = Nothing
        If Procedures.TryGetValue(sql.Trim().TrimEnd(";"c).Replace("[", "").Replace("]", ""), procedure) Then
            RunProcedure(procedure.Name, New List(Of KeyValuePair(Of String, Object)), reply)
            Return
        End If
        Using cmd = Connection.CreateCommand()
            ' The text runs on SQLite as written, so T-SQL that SQLite lacks, such as TOP or
            ' GETDATE(), fails here but not on SQL Server.
            cmd.CommandText = sql
            For Each parameter In parameters
                cmd.Parameters.AddWithValue(parameter.Key, parameter.Value)
            Next
            Using reader = cmd.ExecuteReader()
                Dim query = False
                Do
                    If reader.FieldCount > 0 Then
                        query = True
                        reply.Done(doneToken, TokenWriter.DoneMore Or TokenWriter.DoneCount, TokenWriter.SelectCommand, reply.ResultSet(reader))
                    End If
                Loop While reader.NextResult()
                reader.Close()
                If Not query Then reply.Done(doneToken, TokenWriter.DoneMore Or TokenWriter.DoneCount, TokenWriter.OtherCommand, Math.Max(0, reader.RecordsAffected))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs a schema procedure with named parameters; a missing or unknown parameter is an error, as in SQL Server.
    ''' </summary>
    Public Sub RunProcedure(name As String, parameters As List(Of KeyValuePair(Of String, Object)), reply As TokenWriter)
        Dim procedure As Procedure = Nothing
        If Not Procedures.TryGetValue(name.Replace("[", "").Replace("]", ""), procedure) Then
            Throw New SqlError(2812, String.Format("Could not find stored procedure '{0}'.", name))
        End If
        ' Every declared parameter is required, even one the schema gives a default value. SQL
        ' Server lets a caller omit such a parameter and uses its default.
        For Each declared In procedure.Parameters
            If Not parameters.Any(Function(p) String.Equals(p.Key, declared, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlError(201, String.Format("Procedure or function '{0}' expects parameter '{1}', which was not supplied.", procedure.Name, declared))
            End If
        Next
        For Each supplied In parameters
            If Not procedure.Parameters.Contains(supplied.Key, StringComparer.OrdinalIgnoreCase) Then
                Throw New SqlError(8145, String.Format("{0} is not a parameter for procedure {1}.", supplied.Key, procedure.Name))
            End If
        Next
        Execute(procedure.Body, parameters, reply, TokenWriter.DoneInProcToken)
    End Sub

    Public Sub BeginTransaction()
        ' SQLite refuses BEGIN inside an open transaction, whereas SQL Server nests BEGIN
        ' TRANSACTION by raising @@TRANCOUNT.
        Run("BEGIN")
    End Sub

    Public Sub Commit()
        Run("COMMIT")
    End Sub

    Public Sub Rollback()
        Run("ROLLBACK")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Dispose()
    End Sub

End Class
