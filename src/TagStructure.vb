' The tags that stations read, decoded from their hexadecimal ids (the layouts are in README.md). Hex that is not
' hex throws; a tag of another kind (length or header) gives Nothing.
Namespace Global.MELLELIO.CabineTrack.TagStructure

    ''' <summary>
    ''' An item tag: "C1", filter, tag type (two ASCII characters), sequence id (10 decimal digits), zero fill.
    ''' </summary>
    Public Class Tag128
        Public Property FilterValue As Integer
        Public Property TagType As String
        Public Property SeqId As String

        Public Shared Function TryConvertTagHexToTag128(Hex As String) As Tag128
            Dim Bytes = TagHex.Decode(Hex, 16, &HC1)
            If Bytes Is Nothing Then Return Nothing
            Return New Tag128 With {.FilterValue = Bytes(1), .TagType = Text.Encoding.ASCII.GetString(Bytes, 2, 2), .SeqId = TagHex.Digits(Hex, 8, 10)}
        End Function
    End Class

    ''' <summary>
    ''' A shipping label tag: "C2", filter, label number (18 decimal digits, leading zeros dropped), zero fill.
    ''' </summary>
    Public Class Tag128Shipping
        Public Property FilterValue As Integer
        Public Property SeqId As String

        Public Shared Function TryConvertTagHexToTag128Shipping(Hex As String) As Tag128Shipping
            Dim Bytes = TagHex.Decode(Hex, 16, &HC2)
            If Bytes Is Nothing Then Return Nothing
            Return New Tag128Shipping With {.FilterValue = Bytes(1), .SeqId = TagHex.Digits(Hex, 4, 18).TrimStart("0"c)}
        End Function
    End Class

    ''' <summary>
    ''' A 96-bit tag: "C3", filter, two zero bytes, the tag value (64 bits).
    ''' </summary>
    Public Class Tag96
        Public Property FilterValue As Integer
        Public Property TagValue As Long

        Public Shared Function TryConvertTagHexToTag96(Hex As String) As Tag96
            Dim Bytes = TagHex.Decode(Hex, 12, &HC3)
            If Bytes Is Nothing Then Return Nothing
            Return New Tag96 With {.FilterValue = Bytes(1), .TagValue = Convert.ToInt64(Hex.Substring(8, 16), 16)}
        End Function
    End Class

    Friend Module TagHex

        ''' <summary>
        ''' The bytes of a tag of Length bytes whose first byte is Header, else Nothing.
        ''' </summary>
        Function Decode(Hex As String, Length As Integer, Header As Byte) As Byte()
            If Not Hex.All(AddressOf Uri.IsHexDigit) Then Throw New FormatException("Not a hexadecimal tag id: " & Hex)
            If Hex.Length <> 2 * Length Then Return Nothing
            Dim Bytes = Enumerable.Range(0, Length).Select(Function(i) Convert.ToByte(Hex.Substring(2 * i, 2), 16)).ToArray()
            Return If(Bytes(0) = Header, Bytes, Nothing)
        End Function

        ''' <summary>
        ''' Count hex characters from Start that must all be decimal digits.
        ''' </summary>
        Function Digits(Hex As String, Start As Integer, Count As Integer) As String
            Dim Text = Hex.Substring(Start, Count)
            If Not Text.All(AddressOf Char.IsDigit) Then Throw New FormatException("Not a decimal sequence id: " & Text)
            Return Text
        End Function

    End Module

End Namespace
