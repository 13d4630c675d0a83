Imports ATVDataServer
Imports ATVInterfacesVB

' Data moves between programs through the mapping tables and modTransfer's routines.
Public Class TransferTests

    Private Shared Function Container(ByVal app As IATVApp, ByVal name As String) As ATVINTERFACESLib.IATVObject
        Return CType(app.Objects(name).Value, ATVINTERFACESLib.IATVObject)
    End Function

    <Fact>
    Public Sub AcolToTascCopiesMappedInputsResultsAndThermoConverted()
        Dim service As New ATVService()
        Dim tasc As IATVApp = service.LoadNewApp("Tasc")
        Dim acol As IATVApp = service.LoadNewApp("Acol")
        acol.UomSet = 1
        acol.Scalars("TempInTS").szValue = "100"
        acol.Scalars("TempOutTS").szValue = "200"
        acol.Scalars("TubeOD").szValue = "1"
        acol.ResultScalars("HeatLoad").szValue = "3412.14"
        service.InitializeThermoInfo(acol)
        service.InitializeThermoInfo(tasc)
        Container(acol, "COMThermoInfoTS").SetProperty("Fluid", "water")

        ' With input checking, as the host transfers: the target's engine checks the copied inputs.
        service.TransferData("Acol", "Tasc")

        ' A heated tube-side stream becomes Tasc's cold stream.
        Assert.Equal(37.78, CDbl(tasc.Scalars("TempInCS").Value("C")), 2)
        Assert.Equal(93.33, CDbl(tasc.Scalars("TempOutCS").Value("C")), 2)
        Assert.Equal("", tasc.Scalars("TempInHS").szValue)
        ' The check marked the hot inlet temperature, which the engine needs, as missing.
        Assert.Equal(2, CType(tasc.Scalars("TempInHS"), ATVScalar).Status)
        Assert.Equal(25.4, CDbl(tasc.Scalars("TubeOD").Value("mm")), 3)
        Assert.Equal(1000.0, CDbl(tasc.ResultScalars("HeatLoad").Value("W")), 0)
        Assert.Equal("water", Container(tasc, "COMThermoInfoCS").GetProperty("Fluid"))

        ' A program that is not loaded leaves the target as it is.
        service.TransferData("Hetran", "Tasc")
        Assert.Equal(37.78, CDbl(tasc.Scalars("TempInCS").Value("C")), 2)
    End Sub

    <Fact>
    Public Sub HetranToTascMapsAndRecodesInputs()
        Dim service As New ATVService()
        Dim tasc As IATVApp = service.LoadNewApp("Tasc")
        Dim hetran As IATVApp = service.LoadNewApp("Hetran")
        tasc.UomSet = 2
        hetran.UomSet = 2
        hetran.Scalars("TempInHS").szValue = "150"
        hetran.Scalars("FlashOptionHS").szValue = "1"
        hetran.Scalars("TwstTapeWd").szValue = "20"
        hetran.Scalars("TwstTapeRatio").szValue = "3"
        hetran.Scalars("PresVacDsgnCS").szValue = "-0.5"
        hetran.ResultScalars("HeatLoad").szValue = "250"

        service.TransferData("Hetran", "Tasc")

        Assert.Equal(150.0, CDbl(tasc.Scalars("TempInHS").Value("C")), 3)
        Assert.Equal(3, CInt(tasc.Scalars("FlashOptionHS").Value("")))
        Assert.Equal(120.0, CDbl(tasc.Scalars("TwstTape360DegPitch").Value("")), 3)
        Assert.Equal(0.5, CDbl(tasc.Scalars("PresVacDsgnCS").Value("")), 3)
        Assert.Equal(250.0, CDbl(tasc.ResultScalars("HeatLoad").Value("kW")), 3)
    End Sub

    <Fact>
    Public Sub AerotranToAcolCopiesNozzleCountsAndLogsWithoutChecking()
        Dim service As New ATVService()
        Dim acol As IATVApp = service.LoadNewApp("Acol")
        Dim aero As IATVApp = service.LoadNewApp("Aerotran")
        aero.Scalars("NozNumIn").szValue = "2"
        aero.Scalars("NozNumOut").szValue = "3"
        aero.Scalars("TubeFinType").szValue = "2"
        aero.Scalars("HTCSpecOT").szValue = "40"
        Dim log As String = service.GetTempPath() & "Transfer.log"
        If IO.File.Exists(log) Then IO.File.Delete(log)

        service.TransferDataNoChecking("Aerotran", "Acol")

        Assert.Equal(2, CInt(acol.Arrays("NozNumTS").Values(1, "")))
        Assert.Equal(3, CInt(acol.Arrays("NozNumTS").Values(2, "")))
        ' Without checking, the message goes to the log, not to a message box.
        Assert.Contains("Outside flow specified heat transfer coefficient", IO.File.ReadAllText(log))
    End Sub

    ' A condensing wet vapour given by its vapour and liquid flows alone reaches Acol with their total.
    <Fact>
    Public Sub AerotranCondenserFlowTotalReachesAcol()
        Dim service As New ATVService()
        Dim acol As IATVApp = service.LoadNewApp("Acol")
        Dim aero As IATVApp = service.LoadNewApp("Aerotran")
        aero.UomSet = 2
        RunTests.SetInputs(aero, "EquipType=1", "ApplTypeTS=3", "FlRaVapInHS=3", "FlRaLiqInHS=1")

        service.TransferDataNoChecking("Aerotran", "Acol")

        Assert.Equal(4.0, CDbl(acol.Scalars("FlRaTS").Value("kg/s")), 3)
        Assert.Equal(0.75, CDbl(acol.Scalars("VapFrcInTS").Value("")), 3)
    End Sub

    <Fact>
    Public Sub UpdateAppMovesResultsIntoInputs()
        Dim service As New ATVService()
        Dim acol As IATVApp = service.LoadNewApp("Acol")
        acol.UomSet = 2
        acol.Scalars("AcolProgMode").szValue = "4"
        acol.Scalars("RowsPerPass").szValue = "3"
        acol.ResultScalars("TubeLengthAct").szValue = "6000"
        acol.ResultScalars("FlRaOT").szValue = "12"

        service.UpdateApp(acol)

        Assert.Equal(6000.0, CDbl(acol.Scalars("TubeLength").Value("mm")), 3)
        ' Simulation mode (4) takes the air flow from the results before the mode becomes 2.
        Assert.Equal(12.0, CDbl(acol.Scalars("FlRaAirSide").Value("kg/s")), 3)
        Assert.Equal(2, CInt(acol.Scalars("AcolProgMode").Value("")))
        Assert.Equal("", acol.Scalars("RowsPerPass").szValue)
    End Sub

End Class
