Imports ATVDataServer
Imports ATVInterfacesVB

' A case runs on the engine stand-in and its results come from its inputs; the licence
' check stays in force, so the runs themselves start behind it at ATVService.RunApp.
Public Class RunTests

    ' The host's main form as a run calls it (status bar, run menu); with it the run needs no display.
    Public Class HostMainForm
        Public Property UserCustomDBFilesLocation As String = ""
        Public Sub SetStatusBarMsg(ByVal msg As String, ByVal icon As Integer)
        End Sub
        Public Sub SaveFile()
        End Sub
        Public Sub EnableRunMenu(ByVal appName As String, ByVal enabled As Boolean)
        End Sub
    End Class

    Friend Shared Function NewService() As ATVService
        Dim service As New ATVService()
        service.Language = 1
        service.MainForm = New HostMainForm()
        service.ShowStatusWindow = False
        Return service
    End Function

    Friend Shared Function NewTascCase(ByVal service As ATVService) As IATVApp
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        app.UomSet = 2
        SetInputs(app, "TempInHS=150", "TempOutHS=90", "TempInCS=20", "FlRaHS=2", "FlRaCS=3", "PresOperInHS=300", "PresOperInCS=300")
        Return app
    End Function

    ' Sets the case's inputs given as name=value.
    Friend Shared Sub SetInputs(ByVal app As IATVApp, ByVal ParamArray inputs As String())
        For Each input As String In inputs
            Dim parts As String() = input.Split("="c)
            app.Scalars(parts(0)).szValue = parts(1)
        Next
    End Sub

    <Fact>
    Public Sub TascRunWorksOutResultsFromInputsAndMapsToRecap()
        Dim service As ATVService = NewService()
        Dim app As IATVApp = NewTascCase(service)
        Dim events As New List(Of String)
        AddHandler app.RunStarted, Sub() events.Add("started")
        AddHandler app.RunFinished, Sub() events.Add("finished")
        CType(app, ATVApp).EnableRun = True

        service.RunApp("Tasc")

        ' Q = 2 kg/s * 4187 J/(kg*K) * 60 K; cold outlet 60 C; LMTD of 90 K and 70 K; U = 500.
        Dim q As Double = 2 * 4187.0 * 60
        Dim area As Double = q / (500.0 * (20 / Math.Log(90 / 70.0)))
        Assert.Equal(0, service.GetExecErrorNum())
        Assert.Equal(q / 1000, CDbl(app.ResultScalars("HeatLoad").Value("kW")), 1)
        Assert.Equal(area, CDbl(app.ResultScalars("AreaActual").Value("m2")), 2)
        Assert.Equal(20000 + 1500 * area, CDbl(app.ResultArrays("arTotalPrice").Values(1)), 0)
        Assert.True(app.HasResults)
        Assert.Equal({"started", "finished"}, events)
        Assert.Equal(1, app.RecapFileNames.Count)
        Assert.True(IO.File.Exists(app.RecapFileNames(0)))
        service.CleanUp()
    End Sub

    <Fact>
    Public Sub TascRunWithMissingInputGivesNoResultsAndError1250()
        Dim service As ATVService = NewService()
        Dim app As IATVApp = NewTascCase(service)
        app.Scalars("FlRaCS").szValue = ""
        CType(app, ATVApp).EnableRun = True

        service.RunApp("Tasc")

        Assert.Equal(1250, service.GetExecErrorNum())
        Assert.Equal(0, app.ResultArrays("arTotalPrice").GetSize())
        Assert.Equal("Error 1014" & vbCrLf & "Inputs the calculation needs are missing: FlRaCS.", app.GetCalculationMessage(1))
        service.CleanUp()
    End Sub

    <Fact>
    Public Sub RunOfAProgramWithNoCaseEndsWithErrorMinus1()
        Dim service As ATVService = NewService()
        service.RunApp("Tasc")
        Assert.Equal(-1, service.GetExecErrorNum())
        service.CleanUp()
    End Sub

    ' The batch-engine branch of RunApp (SaveAppToEngFile, LoadAppVB, LoadResultsFromFile), taken
    ' step by step with no main form: with one, RunApp pumps window messages there, and without
    ' one it sets the cursor; both need a display.
    <Fact>
    Public Sub BatchRunWritesEngineInputAndReadsResultFileInCaseUnits()
        Dim service As New ATVService()
        Dim app As ATVApp = CType(service.LoadNewApp("Props"), ATVApp)
        app.UomSet = 2
        app.Scalars("TempIn").szValue = "100"
        app.Scalars("TempOut").szValue = "20"
        Dim engFile As String = service.GetTempPath() & service.GetUniqueName("PR")
        Dim monitor As New TascMonitor()
        monitor.ATVService = service
        monitor.App = app

        CallPrivate(service, "SaveAppToEngFile", engFile & ".BJT", app)
        Assert.Equal(0, service.LoadAppVB("PROPS", 0, service.GetPath(), engFile & ".BJT", "BATCH", 0, monitor))
        CallPrivate(service, "LoadResultsFromFile", engFile & ".BOU", app, 0S)

        ' The engine works in its own unit set (F here): the .BJT carries 212 F, the .BOU comes
        ' back in F and is read into the case's C.
        Assert.Contains("""TempIn"",""100"",""C"","""",1,212", IO.File.ReadAllText(engFile & ".BJT"))
        Dim points As IATVArray = app.ResultArrays("TemperaturePoints")
        Assert.Equal(5, points.GetSize())
        For i As Short = 1 To 5
            Assert.Equal(100 - 20 * (i - 1), CDbl(points.Values(i)), 3)
        Next
        Assert.Equal("Props: 5 temperature points", app.ResultArrays("PropsMsg").szValues(1))
        Dim group As String = ""
        Assert.Equal("", app.GetCalculationMessageWithGroupname(1, group))
        service.CleanUp()
    End Sub

    ' Hetran and Aerotran run through their batch engines, which calculate nothing: the run
    ' reaches them and ends with error 1250 (no results).
    <Theory>
    <InlineData("Hetran")>
    <InlineData("Aerotran")>
    Public Sub HetranAndAerotranRunsReachTheirBatchEngines(ByVal name As String)
        Dim service As ATVService = NewService()
        Dim app As IATVApp = service.LoadNewApp(name)
        CType(app, ATVApp).EnableRun = True
        ' A heat-load curve given by enthalpy fills the cumulative curve before the engine runs.
        app.UomSet = 2
        app.Scalars("FlRaHS").szValue = "2"
        app.Arrays("HtLdEnthHS").szValues(1) = "0"
        app.Arrays("HtLdEnthHS").szValues(2) = "100"

        service.RunApp(name)

        Assert.Equal(1250, service.GetExecErrorNum())
        Assert.True(IO.File.Exists(service.GetTempPath() & app.RunID & ".BJT"))
        Assert.Equal(200.0, CDbl(CType(app.Arrays("HtLdCumulHS"), ATVArray).Values2(2, 1, "kW")), 3)
        service.CleanUp()
    End Sub

    Private Shared Sub CallPrivate(ByVal target As Object, ByVal name As String, ByVal ParamArray args As Object())
        target.GetType().GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, args)
    End Sub

    <Fact>
    Public Sub LicenceStandInsRefuseRunsThroughAtvAppRun()
        ' Props asks the key library (no status window, so no licence dialog).
        Dim service As ATVService = NewService()
        Dim props As IATVApp = service.LoadNewApp("Props")
        Assert.Equal(1012, props.Run())
        Assert.False(props.HasResults)

        ' An engine program outside start-up modes 0 and 3 asks the engine's licence server.
        service.StartUpMode = 2
        Dim tasc As IATVApp = NewTascCase(service)
        Assert.Equal(1012, tasc.Run())
        Assert.False(CType(tasc, ATVApp).Licensed)
        Assert.False(tasc.HasResults)
        service.CleanUp()
    End Sub

End Class
