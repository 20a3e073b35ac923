''' <summary>
''' Points the loaded settings at this machine: the ERP stand-in's destination and, once a port is given, the SQL
''' Server stand-in with a SQL login.
''' </summary>
Friend Module TestSettings

    Friend Sub UseThisMachine(Optional SqlPort As Integer = 1433)
        ' Mono's WCF client leaves an ambient transaction on the thread; the project's own connections would enlist.
        Transactions.Transaction.Current = Nothing
        Dim settings = App.Configuration
        settings.RFC_Destination = "WCI"
        settings.RFC_AppServerHost = "127.0.0.1"
        settings.RFC_FunctionName = "Z_RFID_TAG_LOGGING"
        settings.RFC_UserId = "RFIDUSER"
        settings.RFC_Password = ""
        settings.SQLCabineTrackDataSource = "127.0.0.1," & SqlPort
        settings.SQLCabineTrackInitialCatalog = "CabineTrack_Syritec"
        settings.SQLCabineTrackIntegratedSecurity = False
        settings.SQLCabineTrackUser = "cabinetrack"
        settings.SQLCabineTrackPassword = "cabinetrack"
        settings.SQLCustomerDataSource = settings.SQLCabineTrackDataSource
        settings.SQLCustomerInitialCatalog = "Customer"
        settings.SQLCustomerIntegratedSecurity = False
        settings.SQLCustomerUser = "cabinetrack"
        settings.SQLCustomerPassword = "cabinetrack"
    End Sub

End Module
