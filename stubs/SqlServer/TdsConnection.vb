' Part of the SQL Server stand-in (Program.vb): one client connection. It answers PRELOGIN without encryption,
' accepts any LOGIN7, and runs SQL batches, RPC requests (sp_executesql and procedures by name) and the
' transaction manager's begin, commit and rollback on its own SQLite connection.
Imports System.Net.Sockets

Friend Class TdsConnection

    Private Const PacketSize As Integer = 4096
    Private Const SpExecuteSql As Integer = 10

    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Private ReadOnly Db As Database
    Private InTransaction As Boolean
    Private TransactionId As Long

    Public Sub New(client As TcpClient, db As Database)
        Me.Client = client
        Stream = client.GetStream()
        Me.Db = db
    End Sub

    Public Sub Run()
        Try
            Dim header(7) As Byte
            Do While ReadFully(header)
                Dim type = header(0)
                Dim reset = (header(1) And &H8) <> 0
                Dim message As New MemoryStream()
                Do
                    Dim body(header(2) * 256 + header(3) - 9) As Byte
                    ReadFully(body)
                    message.Write(body, 0, body.Length)
                Loop Until (header(1) And 1) = 1 OrElse Not ReadFully(header)
                ' A reset only rolls back an open transaction here, while SQL Server also clears
                ' the session's other state, such as temporary tables and SET options.
                If reset AndAlso InTransaction Then Db.Rollback() : InTransaction = False
                Dim reply As New TokenWriter()
                Using request As New BinaryReader(New MemoryStream(message.ToArray()))
                    Select Case type
                        Case &H12 : Send(Prelogin())
                        Case &H10 : Send(Login(message.ToArray()))
                        Case &H1 : Send(Run(request, AddressOf Batch, TokenWriter.DoneToken))
                        Case &H3 : Send(Run(request, AddressOf Rpc, TokenWriter.DoneProcToken))
                        Case &HE : Send(Run(request, AddressOf TransactionRequest, TokenWriter.DoneToken))
                        ' A request runs to its end before the next packet is read, so an
                        ' attention cancels nothing and only gets its acknowledging DONE.
                        Case &H6 : reply.Done(TokenWriter.DoneToken, TokenWriter.DoneAttention, 0, 0) : Send(reply.ToArray())
                    End Select
                End Using
            Loop
        Catch ex As IOException
        Finally
            Db.Dispose()
            Client.Close()
        End Try
    End Sub

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim read = 0
        While read < buffer.Length
            Dim count = Stream.Read(buffer, read, buffer.Length - read)
            If count = 0 Then Return False
            read += count
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a reply as tabular-result packets of at most PacketSize bytes.
    ''' </summary>
    Private Sub Send(data As Byte())
        Dim offset = 0
        Dim packetId As Byte = 1
        Do
            Dim size = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last = offset + size = data.Length
            Dim length = size + 8
            ' The SPID bytes are always 0, where SQL Server sends the session's id.
            Stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte(length >> 8), CByte(length And &HFF), 0, 0, packetId, 0}, 0, 8)
            Stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
        Loop Until offset = data.Length
    End Sub

    ''' <summary>
    ''' Version 15.0, encryption not supported, no instance, no MARS.
    ''' </summary>
    Private Shared Function Prelogin() As Byte()
        Return New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                           15, 0, &H7, &HD0, 0, 0, 2, 0, 0}
    End Function

    ''' <summary>
    ''' Accepts any login and reports back the database it names.
    ''' </summary>
    Private Shared Function Login(login7 As Byte()) As Byte()
        Dim database = Encoding.Unicode.GetString(login7, BitConverter.ToUInt16(login7, 68), 2 * BitConverter.ToUInt16(login7, 70))
        Dim reply As New TokenWriter()
        reply.LoginAccepted(database, PacketSize)
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' Skips the request's ALL_HEADERS, runs it, and turns a failure into an ERROR token; ends with a final DONE.
    ''' </summary>
    Private Shared Function Run(request As BinaryReader, handler As Action(Of BinaryReader, TokenWriter), doneToken As Byte) As Byte()
        Dim reply As New TokenWriter()
        ' The headers and their transaction descriptor are skipped, so every request uses the
        ' connection's one SQLite transaction.
        request.BaseStream.Position = request.ReadUInt32()
        Dim status As UShort = 0
        Try
            handler(request, reply)
        Catch ex As Exception
            Dim number = If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000)
            reply.Error(number, ex.Message)
            status = TokenWriter.DoneError
        End Try
        If doneToken = TokenWriter.DoneProcToken Then reply.ReturnStatus(If(status = 0, 0, -6))
        reply.Done(doneToken, status, 0, 0)
        Return reply.ToArray()
    End Function

    Private Sub Batch(request As BinaryReader, reply As TokenWriter)
        Dim text = Encoding.Unicode.GetString(request.ReadBytes(CInt(request.BaseStream.Length - request.BaseStream.Position)))
        Db.Execute(text, New List(Of KeyValuePair(Of String, Object)), reply, TokenWriter.DoneToken)
    End Sub

    ''' <summary>
    ''' sp_executesql takes the statement and the declarations first, then the named parameters; any other
    ''' procedure is one of the schema's.
    ''' </summary>
    Private Sub Rpc(request As BinaryReader, reply As TokenWriter)
        Dim nameLength = request.ReadUInt16()
        Dim name = If(nameLength = &HFFFF, request.ReadUInt16().ToString(), Encoding.Unicode.GetString(request.ReadBytes(2 * nameLength)))
        request.ReadUInt16()
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        While request.BaseStream.Position < request.BaseStream.Length
            Dim parameterName = Encoding.Unicode.GetString(request.ReadBytes(2 * request.ReadByte()))
            request.ReadByte()
            parameters.Add(New KeyValuePair(Of String, Object)(parameterName, ReadValue(request)))
        End While
        If name = SpExecuteSql.ToString() OrElse String.Equals(name, "sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Db.Execute(CStr(parameters(0).Value), parameters.Skip(2).ToList(), reply, TokenWriter.DoneInProcToken)
        Else
            Db.RunProcedure(name, parameters, reply)
        End If
    End Sub

    ''' <summary>
    ''' Begin (5), commit (7) and rollback (8), each answered with its ENVCHANGE.
    ''' </summary>
    Private Sub TransactionRequest(request As BinaryReader, reply As TokenWriter)
        Dim id = BitConverter.GetBytes(TransactionId)
        ' Other request types, such as save (9), get no ENVCHANGE, only the final DONE. The
        ' isolation level or begin-new flag that may follow is not read.
        Select Case request.ReadUInt16()
            Case 5
                Db.BeginTransaction()
                InTransaction = True
                TransactionId += 1
                reply.EnvChange(8, reply.Bytes(BitConverter.GetBytes(TransactionId)), reply.Bytes({}))
            Case 7
                Db.Commit()
                InTransaction = False
                reply.EnvChange(9, reply.Bytes({}), reply.Bytes(id))
            Case 8
                Db.Rollback()
                InTransaction = False
                reply.EnvChange(10, reply.Bytes({}), reply.Bytes(id))
        End Select
    End Sub

    ''' <summary>
    ''' One parameter value: the nullable integer, float, bit, date and GUID types, and character and binary data
    ''' (PLP for MAX types).
    ''' </summary>
    Private Shared Function ReadValue(request As BinaryReader) As Object
        Dim type = request.ReadByte()
        Select Case type
            Case &H26, &H6D, &H68, &H6F, &H24
                request.ReadByte()
                Dim length = request.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data = request.ReadBytes(length)
                Select Case type
                    Case &H26
                        Return If(length = 1, data(0), If(length = 2, BitConverter.ToInt16(data, 0), If(length = 4, BitConverter.ToInt32(data, 0), CObj(BitConverter.ToInt64(data, 0)))))
                    Case &H6D
                        Return If(length = 4, BitConverter.ToSingle(data, 0), BitConverter.ToDouble(data, 0))
                    Case &H68
                        Return data(0) <> 0
                    Case &H6F
                        If length = 4 Then Return TokenWriter.FromDateTime(BitConverter.ToUInt16(data, 0), BitConverter.ToUInt16(data, 2) * 18000L)
                        Return TokenWriter.FromDateTime(BitConverter.ToInt32(data, 0), BitConverter.ToUInt32(data, 4))
                    Case Else
                        Return New Guid(data)
                End Select
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim maxLength = request.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then request.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(request)
                Else
                    Dim length = request.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, request.ReadBytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                Select Case type
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(data)
                    Case &HA7, &HAF : Return Encoding.GetEncoding(28591).GetString(data)
                    Case Else : Return data
                End Select
            ' Other types, such as decimal, money and datetime2, throw here and the caller gets
            ' error 50000, where SQL Server accepts them.
            Case Else
                Throw New NotSupportedException("TDS type 0x" & type.ToString("X2") & " is not supported")
        End Select
    End Function

    Private Shared Function ReadPlp(request As BinaryReader) As Byte()
        If request.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream()
        Dim chunk = request.ReadUInt32()
        While chunk > 0
            data.Write(request.ReadBytes(CInt(chunk)), 0, CInt(chunk))
            chunk = request.ReadUInt32()
        End While
        Return data.ToArray()
    End Function

End Class
