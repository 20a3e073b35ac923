Imports RenleTro.Data

Public Class SqlConnectionManagerTests

    <Fact>
    Public Sub NullColumnsGiveTheDefault()
        Assert.Equal("none", SqlConnectionManager.GetStringValue(DBNull.Value, "none"))
        ' Both DBNull and Nothing fall back to the default given.
        Assert.Equal("none", SqlConnectionManager.GetStringValue(Nothing, "none"))
        Assert.Equal(-1, SqlConnectionManager.GetIntegerValue(DBNull.Value, -1))
        Assert.Equal(#1/1/1900#, SqlConnectionManager.GetDateValue(DBNull.Value, #1/1/1900#))
    End Sub

    <Fact>
    Public Sub ValuesAreReadAndTrimmedOnRequest()
        ' Strings are returned untrimmed unless the third argument is True.
        Assert.Equal(" A1 ", SqlConnectionManager.GetStringValue(" A1 ", ""))
        Assert.Equal("A1", SqlConnectionManager.GetStringValue(" A1 ", "", True))
        ' A Long from the database is accepted where an Integer is asked for.
        Assert.Equal(42, SqlConnectionManager.GetIntegerValue(42L, 0))
    End Sub

    <Fact>
    Public Sub MissingStringsAreNullOnlyWhereNullable()
        ' With nullable True a missing string becomes DBNull; with False it is sent as an empty
        ' string instead, and the size argument sets the NVarChar size.
        Assert.Equal(DBNull.Value, SqlConnectionManager.AsSqlParameter("@a", CStr(Nothing), 10, True).Value)
        Assert.Equal("", SqlConnectionManager.AsSqlParameter("@a", CStr(Nothing), 10, False).Value)
        Dim sized = SqlConnectionManager.AsSqlParameter("@a", "x", 10, False)
        Assert.Equal(SqlDbType.NVarChar, sized.SqlDbType)
        Assert.Equal(10, sized.Size)
    End Sub

    <Fact>
    Public Sub UnsetDatesAreNullOnlyWhereNullable()
        ' Date.MinValue counts as an unset date and becomes DBNull when nullable; any other date
        ' passes through unchanged.
        Assert.Equal(DBNull.Value, SqlConnectionManager.AsSqlParameter("@d", Date.MinValue, True).Value)
        Assert.Equal(#12/1/2026#, SqlConnectionManager.AsSqlParameter("@d", #12/1/2026#, True).Value)
    End Sub

    <Fact>
    Public Sub UnsignedShortsAreSentAsInt()
        ' The value itself is converted as well, because Assert.Equal with a boxed 7 only matches
        ' an Integer, not a UShort.
        Dim parameter = SqlConnectionManager.AsSqlParameter("@f", CUShort(7))
        Assert.Equal(SqlDbType.Int, parameter.SqlDbType)
        Assert.Equal(7, parameter.Value)
    End Sub

End Class
