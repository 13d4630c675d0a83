Imports System.IO
Imports System.Reflection
Imports ATVDataServer
Imports ATVInterfacesVB

' Job J14: a new case gets the shipped default plots; the user's default plots and recap profiles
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

    <Fact>
    Public Sub RunResultsLandInTheRecap()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        ' No engine in this build: the tube layout object, which asks the engine, is dropped.
        app.Objects.Remove("TubeLayout")
        Dim prices As IATVArray = app.ResultArrays("arTotalPrice")
        prices.SetSize(2)
        prices.szValues(1) = "1500"
        prices.szValues(2) = "1700"
        ' What RunApp does after the engine has given its results.
        GetType(ATVService).GetMethod("MapResultsToRecap", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(service, {app, CShort(0)})

        Assert.Equal("1700", app.RecapArrays("arTotalPrice").szValues(1))
        Assert.Equal(1, app.RecapCaseNum)
        Dim isResult As Boolean
        Dim stored As IATVArray = service.LoadDataForRecap(1, app, "arTotalPrice", isResult)
        Assert.True(isResult)
        Assert.Equal(1700.0, CDbl(stored.szValuesPureSI(2)))
        Assert.Equal("Total price", service.GetRecapDescription("Tasc", "arTotalPrice", 2))
    End Sub

End Class
