Imports ATVDataServer
Imports ATVInterfacesVB

' Flow-rate and heat-load helpers, and multi-stream and thermo upkeep.
Public Class StreamsTests

    ''' <summary>
    ''' These tests load a Hetran, Aple, Tasc or PlateFin case from a new service, set its unit set
    ''' and inputs, call one flow-rate, heat-load, resize or stream routine, and then read back the
    ''' arrays, scalars and thermo containers that routine rewrote. The Container helper casts a
    ''' named object's value to IATVObject so fluid properties can be set before a switch and
    ''' compared after it. No state is shared between tests, but inputs must be in place before the
    ''' routine runs.
    ''' </summary>
    Private Shared Function Container(ByVal app As IATVApp, ByVal name As String) As ATVINTERFACESLib.IATVObject
        Return CType(app.Objects(name).Value, ATVINTERFACESLib.IATVObject)
    End Function

    <Fact>
    Public Sub FlowArraysFollowTheTotalFlow()
        Dim service As New ATVService()
        Dim app As ATVApp = CType(service.LoadNewApp("Hetran"), ATVApp)
        ' In unit set 2, the numbers typed in as strings are the ones the asserts read back in
        ' kg/s and kW.
        app.UomSet = 2
        app.Scalars("FlRaHS").szValue = "10"
        app.Arrays("FlRaLiqHS").szValues(1) = "3"
        app.Arrays("FlRaLiqHS").szValues(2) = "10"

        ' At point 1 the vapour flow is 10 − 3 = 7 kg/s and the vapour fraction is 7/10 = 0.7. At
        ' point 2 the liquid flow equals the total, so the vapour flow is 0 and the liquid
        ' fraction is 1.
        app.FlowrateCalc(2, "HS")

        Assert.Equal(7.0, CDbl(app.Arrays("FlRaVapHS").Values(1, "kg/s")), 4)
        Assert.Equal(0.0, CDbl(app.Arrays("FlRaVapHS").Values(2, "kg/s")), 4)
        Assert.Equal(0.7, CDbl(app.Arrays("VapFrcHS").Values(1, "")), 4)
        Assert.Equal(1.0, CDbl(app.Arrays("LiqFrcHS").Values(2, "")), 4)
    End Sub

    <Fact>
    Public Sub HeatLoadIncrementsStayInTheirCurve()
        Dim service As New ATVService()
        Dim app As ATVApp = CType(service.LoadNewApp("Hetran"), ATVApp)
        app.UomSet = 2
        app.Scalars("FlRaHS").szValue = "2"
        For Each name As String In {"HtLdCumulHS", "HtLdIncrHS", "HtLdEnthHS"}
            Dim arr As ATVArray = CType(app.Arrays(name), ATVArray)
            ' Two sets of three points make six flat indexes: set 1 is indexes 1–3 and set 2 is
            ' indexes 4–6.
            arr.SizePerSet = 3
            arr.Sets = 2
        Next
        Dim cumul As IATVArray = app.Arrays("HtLdCumulHS")
        Dim values As String() = {"0", "100", "300", "0", "50", "150"}
        For i As Short = 1 To 6
            cumul.szValues(i) = values(i - 1)
        Next

        ' Increments are measured from the first point of each set. Set 1 point 3 is 300 − 0 =
        ' 200. Set 2 restarts at 0, giving 150 − 0 = 100 at its point 3 and 0 at its point 1.
        app.HeatLoadCalc(1, "HS")

        Dim incr As ATVArray = CType(app.Arrays("HtLdIncrHS"), ATVArray)
        Assert.Equal(200.0, CDbl(incr.Values2(3, 1, "kW")), 3)
        Assert.Equal(0.0, CDbl(incr.Values2(1, 2, "kW")), 3)
        Assert.Equal(100.0, CDbl(incr.Values2(3, 2, "kW")), 3)
        ' 50 kW at 2 kg/s adds 25 kJ/kg.
        Assert.Equal(25.0, CDbl(CType(app.Arrays("HtLdEnthHS"), ATVArray).Values2(2, 2, "kJ/kg")), 3)
    End Sub

    ' Removing an element of set 2 while set 1 is current shifts set 2 only.
    <Fact>
    Public Sub RemovingFromAnotherSetLeavesTheCurrentSet()
        Dim app As ATVApp = CType(New ATVService().LoadNewApp("Hetran"), ATVApp)
        Dim arr As ATVArray = CType(app.Arrays("HtLdCumulHS"), ATVArray)
        arr.SizePerSet = 3
        arr.Sets = 2
        For i As Short = 1 To 6
            arr.szValues(i) = CStr(i)
        Next

        ' Element 1 of set 2 is flat index 4, holding "4". Only that value goes, and the later
        ' values move down one place.
        arr.Remove(1, 2)

        Assert.Equal(5, CInt(arr.GetSize()))
        Assert.Equal({"1", "2", "3", "5", "6"}, {arr.szValues(1), arr.szValues(2), arr.szValues(3), arr.szValues(4), arr.szValues(5)})
    End Sub

    <Fact>
    Public Sub AddedStreamGetsVariablesAndContainerAndStreamsSwitch()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Aple")
        Dim temperature As IATVArray = app.Arrays("Temperature")

        ' Temperature grows to 36 entries, 12 per stream. The new stream gets FlowDirection "1"
        ' and its own COMThermoInfo3 container.
        app.NumberOfStreamsChanged(3)

        Assert.Equal(3, CInt(app.NumberOfStreams))
        Assert.Equal(36, CInt(temperature.GetSize))
        Assert.Equal("1", app.Arrays("FlowDirection").szValues(3))
        Assert.NotNull(app.Objects("COMThermoInfo3"))

        temperature.szValues(1) = "10"
        ' Index 13 is the first entry of stream 2, because stream 1 fills indexes 1–12.
        temperature.szValues(13) = "20"
        Container(app, "COMThermoInfo1").SetProperty("Fluid", "water")
        Container(app, "COMThermoInfo2").SetProperty("Fluid", "oil")

        ' The swap moves both the per-stream array blocks and the numbered thermo containers
        ' together.
        service.SwitchStreams(app, 1, 2)

        Assert.Equal("20", temperature.szValues(1))
        Assert.Equal("10", temperature.szValues(13))
        Assert.Equal("oil", Container(app, "COMThermoInfo1").GetProperty("Fluid"))
        Assert.Equal("water", Container(app, "COMThermoInfo2").GetProperty("Fluid"))
    End Sub

    <Fact>
    Public Sub LetteredContainersSwitchAndShrinkByTheirStream()
        Dim service As New ATVService()
        Dim tasc As IATVApp = service.LoadNewApp("Tasc")
        ' Tasc names its containers by stream letter, HS for stream 1 and CS for stream 2, and
        ' they exist only after this call.
        service.InitializeThermoInfo(tasc)
        Container(tasc, "COMThermoInfoHS").SetProperty("Fluid", "water")
        Container(tasc, "COMThermoInfoCS").SetProperty("Fluid", "oil")

        service.SwitchStreams(tasc, 1, 2)

        Assert.Equal("oil", Container(tasc, "COMThermoInfoHS").GetProperty("Fluid"))
        Assert.Equal("water", Container(tasc, "COMThermoInfoCS").GetProperty("Fluid"))

        ' Reloading for a single stream keeps the container of stream 1 and drops the one for
        ' stream 2.
        service.ReLoadAppForMultiStreams(tasc, 1)
        Assert.NotNull(tasc.Objects("COMThermoInfoHS"))
        Assert.Null(tasc.Objects("COMThermoInfoCS"))
    End Sub

    ' ResizeArrays sizes the arrays whose ResizeVariable names the count to the count's value, and
    ' ResizeArraysOverrideSize to the size given; arrays named for no count keep their size.
    <Fact>
    Public Sub ArraysNamedForACountFollowIt()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("PlateFin")
        app.Scalars("Exch_NumStreams").szValue = "5"

        service.ResizeArrays(app, "Exch_NumStreams")
        Assert.Equal(5, app.Arrays("NumberOfCurves").GetSize())
        Assert.Equal(5, app.Arrays("CompositionSpecification").GetSize())
        ' PFFileName keeps its size of 4 because its resize variable is not Exch_NumStreams.
        Assert.Equal(4, app.Arrays("PFFileName").GetSize())

        ' The size of 2 is taken in place of the count's value of 5.
        service.ResizeArraysOverrideSize(app, "Exch_NumStreams", False, 2)
        Assert.Equal(2, app.Arrays("AspenFileName").GetSize())
        Assert.Equal(4, app.Arrays("PFFileName").GetSize())
    End Sub

End Class
