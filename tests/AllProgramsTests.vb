Imports ATVDataServer
Imports ATVInterfacesVB

' Every program the code serves: LoadNewApp makes a case of each, and the
' case-engine programs run from app.Run() (start-up mode 0) to the results their engine stand-in
' works out from the inputs.
Public Class AllProgramsTests

    Private Shared ReadOnly Programs As String() = {"Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound", "Teams", "Teamsc",
        "Hetran", "Aerotran", "Contran", "Props", "Qchex", "Ensea", "Metals", "UTILITIES", "ResearchNetwork"}

    <Fact>
    Public Sub EveryProgramMakesACaseAndTheCaseEnginesRunToResultsFromTheirInputs()
        Dim service As ATVService = RunTests.NewService()
        For Each name As String In Programs
            Assert.Equal(name, service.LoadNewApp(name).Name)
        Next

        ' Two-stream engines with their assumed overall coefficient, W/(m2*K): Q = 2 kg/s * 4187
        ' J/(kg*K) * 60 K, cold outlet 60 C, LMTD of 90 K and 70 K.
        Dim q As Double = 2 * 4187.0 * 60
        Dim lmtd As Double = 20 / Math.Log(90 / 70.0)
        ' Acol's tube side is TS, its air side has names of its own.
        Dim acolNames As New Dictionary(Of String, String) From {{"TempInHS", "TempInTS"}, {"TempOutHS", "TempOutTS"}, {"FlRaHS", "FlRaTS"},
            {"PresOperInHS", "PresOperInTS"}, {"TempInCS", "TempAirInlet"}, {"FlRaCS", "FlRaAirSide"}}
        For Each engine As KeyValuePair(Of String, Double) In New Dictionary(Of String, Double) From {{"Tasc", 500}, {"Acol", 50}, {"Aple", 2500}, {"Fire", 40}, {"PlateFin", 300}, {"CoilWound", 800}}
            Dim app As IATVApp = service.GetAppByName(engine.Key)
            app.UomSet = 2
            For Each input As String In {"TempInHS=150", "TempOutHS=90", "TempInCS=20", "FlRaHS=2", "FlRaCS=3", "PresOperInHS=300", "PresOperInCS=300"}
                Dim parts As String() = input.Split("="c)
                If engine.Key = "Acol" AndAlso acolNames.ContainsKey(parts(0)) Then parts(0) = acolNames(parts(0))
                If app.Scalars(parts(0)) IsNot Nothing Then app.Scalars(parts(0)).szValue = parts(1)
            Next
            CType(app, ATVApp).EnableRun = True

            Assert.Equal(0, app.Run())
            Assert.Equal(q / 1000, CDbl(app.ResultScalars("HeatLoad").Value("kW")), 1)
            Assert.Equal(q / (engine.Value * lmtd), CDbl(app.ResultScalars("AreaActual").Value("m2")), 2)
            Assert.True(app.HasResults, engine.Key)
        Next

        ' Teams: shell thickness t = P D / (2 S E - 1.2 P) for 1000 kPa and 500 mm.
        Dim teams As IATVApp = service.GetAppByName("Teams")
        teams.UomSet = 2
        RunTests.SetInputs(teams, "DesPressSS=1000", "ShlCylID=500", "ShlCylOD=520", "TEAMSEData=1")
        CType(teams, ATVApp).EnableRun = True
        Assert.Equal(0, teams.Run())
        Dim thickness As Double = 1000000.0 * 0.5 / (2 * 138000000.0 * 0.85 - 1.2 * 1000000.0)
        Assert.Equal(thickness * 1000, CDbl(teams.ResultScalars("ShlCylThk").Value("mm")), 4)

        ' A PlateFin split array keeps a set beyond its own sets in its continuation array.
        Dim points As ATVSplitArray = CType(service.GetAppByName("PlateFin").ResultArrays("StreamPoint_Temperature"), ATVSplitArray)
        Dim beyond As Short = CShort(points.MaxSets + 1)
        points.szValues2(3, beyond) = "75"
        Assert.Equal("75", points.szValues2(3, beyond))
        Assert.Equal("75", points.ContdArray.szValues2(3, 1))
        ' With 4 points a set, its own sets still end within a Short.
        points.SizePerSet = 4
        points.szValues2(1, 1) = "20"
        Assert.Equal("20", points.GetField(1))
        ' A range across its last own index reads its own part too, then the continuation array.
        points.Sets = points.MaxSets
        points.szValues2(3, points.MaxSets) = "21"
        points.szValues2(4, points.MaxSets) = "22"
        beyond = CShort(points.MaxSets + 1)
        points.szValues2(1, beyond) = "23"
        points.szValues2(2, beyond) = "24"
        Assert.Equal({"21", "22", "23", "24"}, points.GetValueByComment(&H15, 0, points.MaxIndex - 1, points.MaxIndex + 2))
        Assert.Equal({"23", "24"}, points.GetValueByComment(&H15, 0, points.MaxIndex + 1, points.MaxIndex + 2))
        service.CleanUp()
    End Sub

End Class
