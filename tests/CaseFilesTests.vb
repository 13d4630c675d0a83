Imports System.IO
Imports ATVDataServer
Imports ATVInterfacesVB

' A case saved by ATVService.SaveApp and opened again by LoadApp in a new
' service keeps its input values, their units, its results and its drawings, in each file format.
Public Class CaseFilesTests
    Inherits CaseFolderTests

    <Theory>
    <InlineData("case.edr")>
    <InlineData("case.edt")>
    <InlineData("case.dat")>
    Public Sub SavedCaseReopensWithItsValuesUnitsAndResults(ByVal name As String)
        Dim file As String = Path.Combine(mFolder, name)
        Dim service As ATVService = NewService()
        Dim app As IATVApp = service.LoadNewApp("Props")
        app.Scalars("TempIn").szValue = "150"
        app.Scalars("PresOperIn").Uom = "kPa"
        app.Scalars("PresOperIn").szValue = "620"
        app.ResultScalars("HeatLoad").szValue = "12.5"
        Dim bfd As String = Path.Combine(mFolder, "drawings.BFD")
        IO.File.WriteAllLines(bfd, New String() {"DRAWING PROPS_Plan", "LINE 0 0 10 5", "END", "DRAWING TEAMS_Plan", "END"})
        Dim doc As New BJDFile_NET.BJDFile
        Assert.True(doc.OpenDocumentEx(bfd, "Props"))
        CType(app, ATVApp).BFDDoc = doc
        Assert.True(service.SaveApp(file))
        Assert.True(IO.File.Exists(Path.ChangeExtension(file, "BFD")))

        Dim service2 As ATVService = NewService()
        Assert.True(service2.LoadApp(file, 1))
        Dim app2 As IATVApp = service2.GetAppByName("Props")
        Assert.Equal("150", app2.Scalars("TempIn").szValue)
        Assert.Equal("F", app2.Scalars("TempIn").Uom)
        Assert.Equal("620", app2.Scalars("PresOperIn").szValue)
        Assert.Equal("kPa", app2.Scalars("PresOperIn").Uom)
        Assert.Equal("12.5", app2.ResultScalars("HeatLoad").szValue)
        Assert.Equal(app.ResultScalars("HeatLoad").Uom, app2.ResultScalars("HeatLoad").Uom)
        Dim doc2 As BJDFile_NET.BJDFile = CType(app2, ATVApp).BFDDoc
        Assert.Equal(1, doc2.GetSize())
        Assert.Equal("PROPS_Plan", doc2.GetName(0))
    End Sub

    ' A text case of two programs saved without results opens with both.
    <Fact>
    Public Sub InputOnlyTextCaseOfTwoProgramsReopensWithBoth()
        Dim file As String = Path.Combine(mFolder, "case.dat")
        Dim service As ATVService = NewService()
        service.LoadNewApp("Props").Scalars("TempIn").szValue = "150"
        service.LoadNewApp("Tasc").Scalars("TempInHS").szValue = "77"
        Assert.True(service.SaveApp(file, 0))

        Dim service2 As ATVService = NewService()
        Assert.True(service2.LoadApp(file, 1))
        Assert.Equal("150", service2.GetAppByName("Props").Scalars("TempIn").szValue)
        Assert.Equal("77", service2.GetAppByName("Tasc").Scalars("TempInHS").szValue)
    End Sub

    ' An appendix naming a program not yet open gives the new case the file's unit set.
    <Fact>
    Public Sub AppendixOfAProgramNotYetOpenKeepsTheFilesUnitSet()
        Dim file As String = Path.Combine(mFolder, "appendix.dat")
        IO.File.WriteAllLines(file, New String() {"""x""", """BelneLia/EDR"",""[AspenPlus/B-JAC]"","""",0,0,0,0",
            """[BeginApplication]"",""Hetran"",0,0,2,""key""", """[EndApplication]"","""","""","""",0,0"})
        Dim service As ATVService = NewService()
        service.StartUpMode = 3
        Assert.True(service.LoadApp(file, 1))
        Assert.Equal(2, service.GetAppByName("Hetran").UomSet)
    End Sub

    ' The XMLApp getter gives the case as XML, and its setter loads that XML into another service.
    <Fact>
    Public Sub XmlAppCarriesTheCaseToAnotherService()
        Dim service As ATVService = NewService()
        service.LoadNewApp("Props").Scalars("TempIn").szValue = "150"

        Dim service2 As ATVService = NewService()
        service2.XMLApp = service.XMLApp
        Assert.Equal("150", service2.GetAppByName("Props").Scalars("TempIn").szValue)
    End Sub

    ' Notes keep their tab runs, commas and the text after the "RTFDATA" marker through the XML
    ' case, in the list form (Tasc) and in the element form (Teams).
    <Theory>
    <InlineData("Tasc")>
    <InlineData("Teams")>
    Public Sub NotesKeepTabsCommasAndRichTextThroughXml(ByVal name As String)
        Dim service As ATVService = NewService()
        Dim notes As IATVArray = service.LoadNewApp(name).Arrays("Heading")
        Dim values As String() = {StrDup(5, vbTab), StrDup(6, vbTab) & "A, B", "RTFDATA", "x, y", "z"}
        For i As Short = 1 To 5
            notes.szValues(i) = values(i - 1)
        Next

        Dim service2 As ATVService = NewService()
        service2.XMLApp = service.XMLApp
        Dim notes2 As IATVArray = service2.GetAppByName(name).Arrays("Heading")
        Assert.Equal(values, {notes2.szValues(1), notes2.szValues(2), notes2.szValues(3), notes2.szValues(4), notes2.szValues(5)})
    End Sub

    ' The recap file a run keeps is a .BJB case: it opens in a new service, and again after that.
    <Fact>
    Public Sub RecapFileOfARunOpensAsACase()
        Dim service As ATVService = RunTests.NewService()
        Dim app As IATVApp = RunTests.NewTascCase(service)
        CType(app, ATVApp).EnableRun = True
        service.RunApp("Tasc")
        Dim file As String = app.RecapFileNames(0)

        Dim service2 As ATVService = NewService()
        Assert.True(service2.LoadApp(file, 1))
        Assert.True(service2.LoadApp(file, 1))
        Assert.Equal(90.0, CDbl(service2.GetAppByName("Tasc").Scalars("TempOutHS").Value("C")), 3)
        ' Names the model does not define, as in a case of another version, are skipped.
        Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Dim other As String = Path.Combine(mFolder, "other.BJB")
        IO.File.WriteAllBytes(other, latin1.GetBytes(latin1.GetString(IO.File.ReadAllBytes(file)).Replace("TempInHS", "TempInQQ").Replace("arTotalPrice", "arTotalPricX")))
        Assert.True(service2.LoadApp(other, 1))
        Assert.Equal(90.0, CDbl(service2.GetAppByName("Tasc").Scalars("TempOutHS").Value("C")), 3)
        service2.CleanUp()
        service.CleanUp()
    End Sub

    ' A simulator (start-up mode 3) opens Hetran and Aerotran text cases with their design-path prices.
    <Fact>
    Public Sub HetranAndAerotranCasesOpenInStartUpMode3WithTheirPrices()
        Dim file As String = Path.Combine(mFolder, "case.dat")
        Dim service As ATVService = NewService()
        service.LoadNewApp("Hetran").ResultArrays("arTotalPrice").szValues(1) = "41000"
        service.LoadNewApp("Aerotran").ResultArrays("arTotPrice").szValues(1) = "52000"
        Assert.True(service.SaveApp(file))

        Dim service2 As ATVService = NewService()
        service2.StartUpMode = 3
        Assert.True(service2.LoadApp(file, 1))
        Assert.Equal("41000", service2.GetAppByName("Hetran").ResultArrays("arTotalPrice").szValues(1))
        Assert.Equal("52000", service2.GetAppByName("Aerotran").ResultArrays("arTotPrice").szValues(1))
    End Sub

    <Fact>
    Public Sub OpeningAMissingOrForeignFileFails()
        Dim service As ATVService = NewService()
        Assert.False(service.LoadApp(Path.Combine(mFolder, "none.dat"), 1))
        Assert.Equal(1205, service.GetExecErrorNum)

        Dim file As String = Path.Combine(mFolder, "foreign.dat")
        IO.File.WriteAllLines(file, New String() {"""first line""", """SomeOtherProgram 1.0"""})
        Assert.False(service.LoadApp(file, 1))
        Assert.Equal(1200, service.GetExecErrorNum)

        ' A file that ends before its first record fails, and is closed.
        file = Path.Combine(mFolder, "short.dat")
        IO.File.WriteAllLines(file, New String() {"""first line"""})
        Assert.ThrowsAny(Of Exception)(Function() service.LoadApp(file, 1))
        IO.File.WriteAllText(file, "")
    End Sub

End Class
