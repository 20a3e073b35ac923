Imports MELLELIO.CabineTrack.TagStructure

Public Class TagStructureTests

    ''' <summary>
    ''' Both constants are 32 hex digits. The item tag keeps its sequence with leading zeros, while
    ''' the shipping tag's label loses them.
    ''' </summary>
    Private Const ItemTag As String = "C10F41310000001001" & "00000000000000"
    Private Const ShippingTag As String = "C20A000000000000500001" & "0000000000"

    <Fact>
    Public Sub ItemTagGivesFilterTypeAndSequence()
        Dim tag = Tag128.TryConvertTagHexToTag128(ItemTag)
        Assert.Equal(15, tag.FilterValue)
        Assert.Equal("A1", tag.TagType)
        Assert.Equal("0000001001", tag.SeqId)
    End Sub

    <Fact>
    Public Sub ShippingTagGivesLabelWithoutLeadingZeros()
        Dim tag = Tag128Shipping.TryConvertTagHexToTag128Shipping(ShippingTag)
        Assert.Equal(10, tag.FilterValue)
        Assert.Equal("500001", tag.SeqId)
    End Sub

    <Fact>
    Public Sub Tag96GivesFilterAndValue()
        Dim tag = Tag96.TryConvertTagHexToTag96("C3070000" & "00000000000004D2")
        Assert.Equal(7, tag.FilterValue)
        Assert.Equal(1234L, tag.TagValue)
    End Sub

    <Fact>
    Public Sub TagOfAnotherKindGivesNothing()
        ' Each converter gives Nothing for a tag of the other kind instead of throwing.
        Assert.Null(Tag128.TryConvertTagHexToTag128(ShippingTag))
        Assert.Null(Tag96.TryConvertTagHexToTag96(ItemTag))
    End Sub

    <Fact>
    Public Sub BadHexOrSequenceThrows()
        ' A tag of the right kind throws FormatException if it has non-hex digits, or hex letters
        ' inside the decimal sequence.
        Assert.Throws(Of FormatException)(Function() Tag128.TryConvertTagHexToTag128("C1ZZ" & ItemTag.Substring(4)))
        Assert.Throws(Of FormatException)(Function() Tag128.TryConvertTagHexToTag128(ItemTag.Replace("1001", "10AB")))
    End Sub

End Class
