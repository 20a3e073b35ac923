' Part of the SQL Server stand-in (Program.vb): writes the TDS 7.4 tokens of one reply.
Imports System.Data.Common
Imports System.Globalization

Friend Class TokenWriter

    Public Const DoneToken As Byte = &HFD
    Public Const DoneProcToken As Byte = &HFE
    Public Const DoneInProcToken As Byte = &HFF
    Public Const DoneMore As UShort = &H1
    Public Const DoneError As UShort = &H2
    Public Const DoneCount As UShort = &H10
    Public Const DoneAttention As UShort = &H20
    Public Const SelectCommand As UShort = &HC1
    Public Const OtherCommand As UShort = &HC3

    ' Latin1_General_CI_AS: LCID 1033 with its flags, sort id 52.
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Epoch As New Date(1900, 1, 1)

    Private ReadOnly Buffer As New MemoryStream()
    Private ReadOnly Out As New BinaryWriter(Buffer)

    Public Function ToArray() As Byte()
        Return Buffer.ToArray()
    End Function

    Private Shared Function Build(write As Action(Of BinaryWriter)) As Byte()
        Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
            write(writer)
            writer.Flush()
            Return stream.ToArray()
        End Using
    End Function

    Private Shared Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Shared Sub BVarByte(w As BinaryWriter, bytes As Byte())
        w.Write(CByte(bytes.Length))
        w.Write(bytes)
    End Sub

    Private Sub Token(type As Byte, body As Byte())
        Out.Write(type)
        Out.Write(CUShort(body.Length))
        Out.Write(body)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Token(&HE3, Build(Sub(w)
                              w.Write(type)
                              w.Write(newValue)
                              w.Write(oldValue)
                          End Sub))
    End Sub

    Public Function Text(value As String) As Byte()
        Return Build(Sub(w) BVarChar(w, value))
    End Function

    Public Function Bytes(value As Byte()) As Byte()
        Return Build(Sub(w) BVarByte(w, value))
    End Function

    ''' <summary>
    ''' The reply to LOGIN7: the database, the collation, the login acknowledgement and the packet size.
    ''' </summary>
    Public Sub LoginAccepted(database As String, packetSize As Integer)
        EnvChange(1, Text(database), Text(""))
        EnvChange(7, Bytes(Collation), Bytes({}))
        ' Every login is acknowledged with the same fixed interface, version and program name,
        ' while SQL Server reports its own product name and build here.
        Token(&HAD, Build(Sub(w)
                              w.Write(CByte(1))
                              w.Write(New Byte() {&H74, 0, 0, &H4})
                              BVarChar(w, "SQL Server stand-in")
                              w.Write(New Byte() {15, 0, &H7, &HD0})
                          End Sub))
        EnvChange(4, Text(packetSize.ToString()), Text(packetSize.ToString()))
        Done(DoneToken, 0, 0, 0)
    End Sub

    Public Sub [Error](number As Integer, message As String)
        Token(&HAA, Build(Sub(w)
                              w.Write(number)
                              w.Write(CByte(1))
                              w.Write(CByte(16))
                              w.Write(CUShort(message.Length))
                              w.Write(Encoding.Unicode.GetBytes(message))
                              BVarChar(w, "")
                              BVarChar(w, "")
                              w.Write(1)
                          End Sub))
    End Sub

    Public Sub Done(token As Byte, status As UShort, command As UShort, count As Long)
        Out.Write(token)
        Out.Write(status)
        Out.Write(command)
        Out.Write(count)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        Out.Write(CByte(&H79))
        Out.Write(value)
    End Sub

    ''' <summary>
    ''' Writes all rows of the reader's current result set and gives their count. Each column takes the type of its
    ''' first value that is not NULL: integers, floats, dates, or else text.
    ''' </summary>
    Public Function ResultSet(reader As DbDataReader) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        ' Column types come from the rows rather than from a schema, so a column that is all NULL
        ' falls back to the reader's field type; SQL Server instead describes each column by its
        ' declared type.
        Dim codes = Enumerable.Range(0, reader.FieldCount).Select(
            Function(i) Type.GetTypeCode(If(rows.Select(Function(r) r(i)).FirstOrDefault(Function(v) Not IsDBNull(v))?.GetType(), reader.GetFieldType(i)))).ToArray()

        Out.Write(CByte(&H81))
        Out.Write(CUShort(codes.Length))
        For i = 0 To codes.Length - 1
            Out.Write(0)
            Out.Write(CUShort(1))
            Select Case codes(i)
                Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64
                    Out.Write(New Byte() {&H26, 8})
                ' Booleans go out as 4-byte integers and, in the next case, decimals as 8-byte
                ' floats, where SQL Server sends bit and decimal columns in their own types.
                Case TypeCode.Boolean, TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    Out.Write(New Byte() {&H26, 4})
                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Out.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime
                    Out.Write(New Byte() {&H6F, 8})
                Case Else
                    Out.Write(CByte(&HE7))
                    Out.Write(CUShort(8000))
                    Out.Write(Collation)
            End Select
            BVarChar(Out, reader.GetName(i))
        Next

        For Each row In rows
            Out.Write(CByte(&HD1))
            For i = 0 To codes.Length - 1
                Dim value = row(i)
                Select Case codes(i)
                    Case TypeCode.Int64, TypeCode.UInt32, TypeCode.UInt64
                        If IsDBNull(value) Then Out.Write(CByte(0)) Else Out.Write(CByte(8)) : Out.Write(Convert.ToInt64(value))
                    Case TypeCode.Boolean, TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                        If IsDBNull(value) Then Out.Write(CByte(0)) Else Out.Write(CByte(4)) : Out.Write(Convert.ToInt32(value))
                    Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                        If IsDBNull(value) Then Out.Write(CByte(0)) Else Out.Write(CByte(8)) : Out.Write(Convert.ToDouble(value))
                    Case TypeCode.DateTime
                        If IsDBNull(value) Then
                            Out.Write(CByte(0))
                        Else
                            Dim moment = Convert.ToDateTime(value)
                            Out.Write(CByte(8))
                            Out.Write((moment.Date - Epoch).Days)
                            Out.Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Else
                        If IsDBNull(value) Then
                            Out.Write(UShort.MaxValue)
                        Else
                            Dim data = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                            Out.Write(CUShort(data.Length))
                            Out.Write(data)
                        End If
                End Select
            Next
        Next
        Return rows.Count
    End Function

    ''' <summary>
    ''' Decodes a DATETIME value: days since 1900 and three-hundredths of a second since midnight.
    ''' </summary>
    Public Shared Function FromDateTime(days As Integer, ticks As Long) As Date
        Return Epoch.AddDays(days).AddMilliseconds(ticks * 10 / 3.0)
    End Function

End Class
