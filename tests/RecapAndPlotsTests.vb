Imports System.IO
Imports ATVDataServer
Imports ATVInterfacesVB

' A new case gets the shipped default plots; the user's default plots and recap profiles
' are written to the user's files and a new case reads them; a run's results land in the recap.
Public Class RecapAndPlotsTests

    Private Shared Function Objects(ByVal app As IATVApp) As Dictionary(Of String, IATVObjectVB)
        Return app.Objects.ObjectDictionary
    End Function

    <Fact>
    Public Sub NewCaseLoadsTheDefaultPlots()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        Dim plot As ATVPlotObject.ATVPlot = Objects(app)("Hot stream heat release curve").Value
        Assert.True(plot.Default)
        Assert.Equal("Stream properties", app.DefaultPlotCategories)
        Assert.Contains("Shell side operating pressure and temperature", Objects(service.LoadNewApp("Teams")).Keys)
    End Sub

    <Fact>
    Public Sub UserDefaultPlotsAndRecapProfilesReachANewCase()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        Dim plot As Object = CreateObject("ATVPlotObject.ATVPlot")
        plot.ChartTitle = "Outlet temperatures"
        plot.User = True
        plot.Default = True
        app.Objects.Add(app, plot, "Outlet temperatures", "ATVPlotObject.ATVPlot")
        Dim recap As New ATVRecapProfile.ATVRecap
        recap.SetProperty("RecapName", "Prices")
        recap.SetProperty("RecapVariables", "arTotalPrice")
        app.Objects.Add(app, recap, "Prices", "ATVRecapProfile.ATVRecap")
        Dim plots As String = service.UserCustomizedFilesPath & "NORVEMEX_User_Plots.xml"
        Dim recaps As String = service.UserCustomizedFilesPath & "NORVEMEX_User_Recap.xml"
        File.Delete(plots)
        Try
            Assert.True(service.SaveDefaultPlots(plots))
            service.SaveRecap(recaps)

            Dim app2 As IATVApp = New ATVService().LoadNewApp("Tasc")
            Dim plot2 As ATVPlotObject.ATVPlot = Objects(app2)("Outlet temperatures").Value
            Assert.True(plot2.User And plot2.Default)
            Assert.Equal("Stream properties;User default plots", app2.DefaultPlotCategories)
            Assert.Equal("arTotalPrice", CType(Objects(app2)("Prices").Value, ATVINTERFACESLib.ATVObject).GetProperty("RecapVariables"))
        Finally
            File.Delete(plots)
            File.Delete(recaps)
        End Try
    End Sub

    ' Each run of a case adds its results to the recap arrays and keeps the case in a recap file;
    ' LoadFileForRecap brings a kept case back into the case, which is then checked again.
    <Fact>
    Public Sub RunResultsLandInTheRecapAndACaseLoadsBack()
        Dim service As ATVService = RunTests.NewService()
        Dim app As IATVApp = RunTests.NewTascCase(service)
        CType(app, ATVApp).EnableRun = True
        service.RunApp("Tasc")
        Dim firstPrice As String = app.ResultArrays("arTotalPrice").szValues(1)
        app.Scalars("TempOutHS").szValue = "100"
        service.RunApp("Tasc")

        Dim recap As IATVArray = app.RecapArrays("arTotalPrice")
        Assert.Equal(firstPrice, recap.szValues(1))
        Assert.Equal(app.ResultArrays("arTotalPrice").szValues(1), recap.szValues(2))
        Assert.NotEqual(recap.szValues(1), recap.szValues(2))
        Assert.Equal(2, app.RecapCaseNum)
        Dim isResult As Boolean
        Dim stored As IATVArray = service.LoadDataForRecap(1, app, "arTotalPrice", isResult)
        Assert.True(isResult)
        Assert.Equal(CDbl(firstPrice), CDbl(stored.szValuesPureSI(1)), 2)
        Assert.Equal("Total price", service.GetRecapDescription("Tasc", "arTotalPrice", 2))

        ' A changed case would ask the user first (a message box).
        app.IsDirty = False
        Assert.True(service.LoadFileForRecap(1, app))
        Assert.Equal(1, app.RecapCaseNum)
        Assert.Equal(90.0, CDbl(app.Scalars("TempOutHS").Value("C")), 3)
        Assert.Equal(firstPrice, app.ResultArrays("arTotalPrice").szValues(1))
        Assert.True(app.Objects.ObjectDictionary.ContainsKey("TubeLayout"))
        service.CleanUp()
    End Sub

End Class
