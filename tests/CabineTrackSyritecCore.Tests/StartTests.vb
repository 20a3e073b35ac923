Imports System.IO

<Collection("Start")>
Public Class StartTests

    <Fact>
    Public Sub SettingsFileThatDoesNotParseIsMovedAsideAndTheServiceStarts()
        ' The moved-aside file's name carries today's date as MMddyyyy, so the test builds the
        ' same name and deletes any leftover copy first.
        Dim moved = Path.Combine(Path.GetDirectoryName(ServiceProcess.SettingsFile), "CabineTrack_" & Date.Now.ToString("MMddyyyy") & "_old.config")
        File.Delete(moved)
        ' Changing 180 to "many" makes only the purge-days value unparseable, and the whole text
        ' is then expected in the moved file.
        Dim settings = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CabineTrack.config")).Replace("""PortalObservationsPurgeDays"" value=""180""", """PortalObservationsPurgeDays"" value=""many""")
        Using Service As New ServiceProcess(settings)
            Assert.Equal("1.0.0.0", Service.Embedded().GetVersion())
        End Using
        Assert.Equal(settings, File.ReadAllText(moved))
        Assert.DoesNotContain("many", File.ReadAllText(ServiceProcess.SettingsFile))
        File.Delete(moved)
    End Sub

End Class
