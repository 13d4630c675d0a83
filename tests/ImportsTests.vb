Imports System.IO
Imports ATVDataServer
Imports ATVInterfacesVB

' Input files of other formats are read into cases.
Public Class ImportsTests
    Inherits CaseFolderTests

    ' A coded input file: program flags, the unit set, then one "CODE     value" line a field.
    Private Function WriteBji(Optional ByVal unitSet As Integer = 2, Optional ByVal tubeLength As String = "6096") As String
        Dim file As String = Path.Combine(mFolder, "case.BJI")
        IO.File.WriteAllLines(file, New String() {"TEAMSEXX=1", "XMEASURE=" & unitSet, "TUBELNGX " & tubeLength, "TUBEPATX 30"})
        Return file
    End Function

    ' The BJI import replaces the loaded programs by those the file names, in its unit set,
    ' and maps its values (TeamsMapBJI copies the pattern and the tube length, which US units
    ' give in feet).
    <Theory>
    <InlineData(2, "6096", "mm", "6096")>
    <InlineData(1, "20", "ft", "240")>
    Public Sub BjiFileLoadsTheProgramsItNamesWithItsValues(ByVal unitSet As Integer, ByVal tubeLength As String, ByVal uom As String, ByVal inches As String)
        Dim service As ATVService = NewService()
        service.LoadNewApp("Props")
        service.LoadAppFromBjiFile(WriteBji(unitSet, tubeLength), 1)

        Assert.Null(service.GetAppByName("Props"))
        Dim app As IATVApp = service.GetAppByName("Teams")
        Assert.Equal(unitSet, app.UomSet)
        Assert.Equal(tubeLength, app.Scalars("TubeLng").szValue)
        Assert.Equal(uom, app.Scalars("TubeLng").Uom)
        Assert.Equal("30", app.Scalars("TubePattern").szValue)
        Assert.Equal(inches, app.Scalars("TubeLenInches").szValue)
    End Sub

    ' RunAppDirect turns a BJI file into the engine's .BJT input of the named program, and runs
    ' the engine on it or on the input file it is given: the engine writes its .BOU results.
    <Fact>
    Public Sub RunAppDirectRunsTheEngineOnABjiFileOrAnInputFile()
        Dim service As ATVService = NewService()
        Dim bji As String = WriteBji()
        service.RunAppDirect(bji, "Teams", 0, "")

        Dim lines As String() = IO.File.ReadAllLines(Path.ChangeExtension(bji, "BJT"))
        Assert.Contains(lines, Function(l) l.StartsWith("""[BeginApplication]"",""Teams"",#FALSE#,100,2,"))
        Assert.Contains(lines, Function(l) l.StartsWith("""TubeLng"",""6096"",""mm"""))
        Assert.Empty(service.Apps)
        Assert.True(IO.File.Exists(Path.ChangeExtension(bji, "BOU")))

        ' A Props case saved as text is an input file the engine reads (values in its units, F).
        Dim props As IATVApp = service.LoadNewApp("Props")
        props.UomSet = 2
        props.Scalars("TempIn").szValue = "100"
        props.Scalars("TempOut").szValue = "20"
        Dim input As String = Path.Combine(mFolder, "props.BJT")
        Assert.True(service.SaveApp(input))
        service.RunAppDirect(input, "Props", 0, "")
        Assert.StartsWith("""TemperaturePoints"","""",5,""212"",", IO.File.ReadAllText(Path.ChangeExtension(input, "BOU")))
    End Sub

    ' The TASC and HTRI converters hand on a file already in the result layout the loader reads.
    <Fact>
    Public Sub TascFileLoadsIntoTheNamedProgram()
        Dim file As String = Path.Combine(mFolder, "case.tsc")
        IO.File.WriteAllLines(file, New String() {"""TempInSS"",150,0", """HTRIUOM"",2,0"})
        Dim service As ATVService = NewService()
        Assert.True(service.LoadAppFromTASCFile(file, "Teams"))
        Assert.Equal(150.0, CDbl(service.GetAppByName("Teams").Scalars("TempInSS").Value("C")), 3)
    End Sub

    <Fact>
    Public Sub HtriFileLoadsTheProgramAndTheThermalPrograms()
        Dim file As String = Path.Combine(mFolder, "case.DBO")
        IO.File.WriteAllLines(file, New String() {"""TempInHS"",150,0", """TempInSS"",120,0", """HTRIUOM"",2,0"})
        Dim service As ATVService = NewService()
        Assert.True(service.LoadAppFromHTRIFile(file, "Tasc"))
        Assert.Equal(150.0, CDbl(service.GetAppByName("Tasc").Scalars("TempInHS").Value("C")), 3)
        Assert.NotNull(service.GetAppByName("Acol"))
    End Sub

    <Fact>
    Public Sub ImportOfAMissingFileLoadsNothing()
        Dim service As ATVService = NewService()
        Assert.False(service.LoadAppFromHTRIFile(Path.Combine(mFolder, "none.DBO"), "Tasc"))
        Assert.False(service.LoadAppFromTASCFile(Path.Combine(mFolder, "none.tsc"), "Teams"))
        Assert.Empty(service.Apps)
    End Sub

End Class
