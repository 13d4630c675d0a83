Imports ATVDataServer
Imports ATVInterfacesVB

' The messages of a run read as text with their values in the case's unit set: Tasc's as
' its engine files them through the monitor (values in SI), Teamsc's as its batch engine writes
' them into the results file (values in the engine's unit set).
Public Class CalculationMessagesTests

    <Fact>
    Public Sub RunMessagesReadWithTheirValuesInTheCaseUnits()
        Dim service As ATVService = RunTests.NewService()
        Dim tasc As IATVApp = RunTests.NewTascCase(service)
        tasc.CheckData()
        Assert.Equal(0, tasc.Run())

        Dim group As String = ""
        Assert.Equal("Note 1011" & vbCrLf & "Heat load 502.44 kW, mean temperature difference 79.58 K, assumed overall coefficient 500 W/(m2*K), area 12.627 m2.",
                     tasc.GetCalculationMessageWithGroupname(1, group))
        Assert.Equal("Calculation", group)
        tasc.UomSet = 1
        Assert.Equal("Note 1011" & vbCrLf & "Heat load 1714396 Btu/h, mean temperature difference 79.58 K, assumed overall coefficient 500 W/(m2*K), area 135.92 ft2.",
                     tasc.GetCalculationMessage(1))
        Assert.Equal("", tasc.GetCalculationMessage(2))

        Dim teamsc As IATVApp = service.LoadNewApp("Teamsc")
        teamsc.Scalars("DesPressSS").szValue = "150"
        teamsc.Scalars("ShlCylID").szValue = "40"
        Assert.Equal(0, teamsc.Run())
        Assert.Equal("Note 2011" & vbCrLf & "Shell thickness 0.177 in for the design pressure 150 psi.", teamsc.GetCalculationMessageWithGroupname(1, group))
        Assert.Equal("Pressure design", group)
        teamsc.UomSet = 2
        Assert.Equal("Note 2011" & vbCrLf & "Shell thickness 4.5 mm for the design pressure 1034.214 kPa.", teamsc.GetCalculationMessage(1))
        service.CleanUp()
    End Sub

End Class
