Imports System.Data.SqlClient

Public Class GlobalFunctionsTests

    <Fact>
    Public Sub SqlLoginIsWrittenIntoTheConnectionString()
        TestSettings.UseThisMachine(14330)
        Dim built As New SqlConnectionStringBuilder(GlobalFunctions.CabineTrackConnectionString())
        Assert.Equal("127.0.0.1,14330", built.DataSource)
        Assert.Equal("CabineTrack_Syritec", built.InitialCatalog)
        Assert.False(built.IntegratedSecurity)
        Assert.Equal("cabinetrack", built.UserID)
        Assert.Equal("cabinetrack", built.Password)
        Assert.Equal(5, built.ConnectTimeout)
        Assert.Equal("Customer", New SqlConnectionStringBuilder(GlobalFunctions.CustomerConnectionString()).InitialCatalog)
    End Sub

    <Fact>
    Public Sub IntegratedSecurityLeavesTheLoginOut()
        TestSettings.UseThisMachine()
        ' The settings are shared by every test, so the Finally block restores SQL login for the
        ' tests that run after this one.
        App.Configuration.SQLCabineTrackIntegratedSecurity = True
        Try
            Dim built As New SqlConnectionStringBuilder(GlobalFunctions.CabineTrackConnectionString())
            Assert.True(built.IntegratedSecurity)
            Assert.Equal("", built.UserID)
            Assert.Equal("", built.Password)
        Finally
            App.Configuration.SQLCabineTrackIntegratedSecurity = False
        End Try
    End Sub

End Class
