Imports System.IO
Imports ATVDataServer
Imports BelneLia.EDR.Components.Configuration

' Material names and lists come from the ASME tables of the year and units chosen and from
' the other material databases.
Public Class MaterialsTests

    ''' <summary>
    ''' ASMEMatYear starts at 2019. A code resolves only in the table it belongs to: 1500 is in the
    ''' gasket list but not the material list, and a code in no table gives an empty name.
    ''' </summary>
    <Fact>
    Public Sub NamesAndListsFollowTheYearAndUnits()
        Dim service As New ATVService()
        Assert.Contains(2019, service.GetASMEMatYears())
        Assert.Equal(2019, service.ASMEMatYear)
        Assert.True(service.CurrentASMEMatYearHasMetric())
        ' Finally puts ASMEMatUnits back to 1 even when an assertion fails, so the case loaded
        ' below reads names in set 1.
        Try
            service.ASMEMatUnits = 1
            Assert.Equal("SA-516 Gr 70", service.GetMaterialName("1001", 1))
            Assert.Equal("Compressed fiber sheet", service.GetMaterialName("1500", 2))
            Assert.Equal("P265GH (AD 2000)", service.GetMaterialName("2001", 1))
            Assert.Equal("", service.GetMaterialName("999", 1))
            Assert.Contains("6001", service.GetMatList().Keys)
            Assert.DoesNotContain("1500", service.GetMatList().Keys)
            Assert.Contains("1500", service.GetGaskMatList().Keys)

            ' Unit set 2 gives the metric designation of the same code: SA-516 Gr 70 becomes
            ' SA-516M Gr 485.
            service.ASMEMatUnits = 2
            Assert.Equal("SA-516M Gr 485", service.GetMaterialName("1001", 1))
        Finally
            service.ASMEMatUnits = 1
        End Try

        Dim app = service.LoadNewApp("Tasc")
        app.Scalars("TubeMaterial").Value("") = 5001
        Assert.Equal("SB410 (JIS G3103)", app.Scalars("TubeMaterial").Text)
    End Sub

    <Fact>
    Public Sub AFailedLoadIsTriedAgain()
        ' Writing a file that is not a database at the index path makes the material load fail, so
        ' the name is empty. Once the file is deleted, the next call loads again and finds the
        ' name, which shows the failure was not kept.
        Dim index As String = Path.Combine(ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder, "MaterialDBIndex.mdf")
        Dim service As New ATVService()
        Directory.CreateDirectory(Path.GetDirectoryName(index))
        File.WriteAllText(index, "not a database" & vbLf)
        Try
            Assert.Equal("", service.GetMaterialName("2001", 1))
        Finally
            File.Delete(index)
        End Try
        Assert.Equal("P265GH (AD 2000)", service.GetMaterialName("2001", 1))

        ' A year that is not installed gives no names; the year set back gives them again.
        Try
            service.ASMEMatYear = 2015
            Assert.Equal("", service.GetMaterialName("1001", 1))
        Finally
            service.ASMEMatYear = 2019
        End Try
        Assert.Equal("SA-516 Gr 70", service.GetMaterialName("1001", 1))
        ' The material list is rebuilt along with the names once the installed year is back.
        Assert.Contains("6001", service.GetMatList().Keys)
    End Sub

End Class
