Imports System.IO
Imports ATVDataServer
Imports ATVInterfacesVB

' ATVService.LoadApp reads an HTFS input file (.TAI, .ACI, ...) into a case through
' modHTFSLoadFile and the engine's ImportTAI.
Public Class HtfsImportTests
    Inherits CaseFolderTests

    ' Plain-text input records: SI units, flows in kg/h; both streams on a mass basis (1), stream 1
    ' with two component flows, stream 2 with one; the 302 record of stream 1 names NEL40 number 1
    ' (Water), the 402 record of the train names the number given for stream 2.
    Private Shared Function InputRecords(ByVal trainComponent As String) As String()
        Return New String() {
            "START",
            "101 GEOM S",
            "201 PROC S",
            "202 1" & Space(39) & "1",
            "203 1000 500",
            "202 2" & Space(39) & "1",
            "203 2000",
            "301 COMP",
            "302 1" & Space(29) & "3" & Space(9) & "1",
            "401 TRAIN",
            "402 2" & Space(29) & "3" & Space(9) & trainComponent,
            "FINI"}
    End Function

    Private Function Load(ByVal name As String, ByVal lines As String()) As IATVApp
        Dim file As String = Path.Combine(mFolder, name)
        IO.File.WriteAllLines(file, lines)
        Dim service As ATVService = NewService()
        Assert.True(service.LoadApp(file, 1))
        Return service.GetAppByName(If(name.EndsWith(".TAI"), "Tasc", "Acol"))
    End Function

    ' The XML form: its thermal section sets stream 1 to a mixture of the file's own, whose
    ' components come from the section; stream 2 is left to the plain-text records it carries.
    <Fact>
    Public Sub TaiFileLoadsIntoATascCaseWithItsValues()
        Dim xml =
            <Case>
                <ThermalData>
                    <ThermoDataConfiguration>
                        <Stream><StreamDataSource value="Hot mix"/>
                            <Component><ComponentName value="Methane"/><Composition value="0.7"/></Component>
                            <Component><ComponentName value="Ethane"/><Composition value="0.3"/></Component>
                        </Stream>
                        <Stream><StreamDataSource value="&lt;Not Set Here&gt;"/></Stream>
                        <ThermoDataSource Name="Hot mix"/>
                    </ThermoDataConfiguration>
                    <ThermalInput><%= vbLf & String.Join(vbLf, InputRecords("15")) & vbLf %></ThermalInput>
                </ThermalData>
            </Case>
        Dim app As IATVApp = Load("case.TAI", New String() {xml.ToString()})

        Assert.Equal(2, app.UomSet)
        Assert.Equal(1500.0, CDbl(app.Scalars("FlRaHS").Value("kg/h")), 2)
        Assert.Equal(2000.0, CDbl(app.Scalars("FlRaCS").Value("kg/h")), 2)
        Assert.Equal("3", app.Scalars("DBToBeUsedHS").szValue)
        Assert.Equal("1", app.Scalars("DBToBeUsedCS").szValue)
        Assert.Equal("1", app.Scalars("CompSpcCS").szValue)
        Dim symbols As IATVArray = app.Arrays("ComThermoDBSymbols")
        symbols.CurrentSet = 1
        Assert.Equal("Ethane", symbols.szValues2(2, 0))
        Dim bjac As IATVArray = app.Arrays("BJacDBSymbol")
        bjac.CurrentSet = 2
        Assert.Equal("Methane", bjac.szValues2(1, 0))
        Dim amounts As IATVArray = app.Arrays("BJacDBComposition")
        amounts.CurrentSet = 2
        Assert.Equal("2000", amounts.szValues2(1, 0))
        Dim thermo As Object = app.Objects("COMThermoInfoHS")
        Assert.Contains("<StreamDataSource value=""Hot mix"" />", thermo.SaveToXMLString())

        ' A source with its own thermo package loads that package, with its case's model, into
        ' the stream's object.
        xml...<ThermoDataSource>.First().Add(<COMThermoPackage><VaporModel name="PR"/></COMThermoPackage>)
        xml.<ThermalData>.First().Add(<MainRoot CASES="1"><Case0 NAME="Hot mix"><Model kind="Peng"/></Case0></MainRoot>)
        app = Load("package.TAI", New String() {xml.ToString()})
        Assert.Matches("<Model kind=""Peng"" />\s*<VaporModel name=""PR"" />", CObj(app.Objects("COMThermoInfoHS")).SaveToXMLString())
    End Sub

    ' A component number above 40 in a train's 402 record is passed over like one in a 302 record:
    ' the stream, left with no component it knows, is switched to direct input (4).
    <Fact>
    Public Sub TrainComponentAbove40IsPassedOver()
        Dim app As IATVApp = Load("case.ACI", InputRecords("41"))

        Assert.Equal("1", app.Scalars("DBToBeUsedTS").szValue)
        Assert.Equal("4", app.Scalars("DBToBeUsedOT").szValue)
        Dim bjac As IATVArray = app.Arrays("BJacDBSymbol")
        bjac.CurrentSet = 1
        Assert.Equal("Water", bjac.szValues2(1, 0))
        bjac.CurrentSet = 2
        Assert.Equal("", bjac.szValues2(1, 0))
    End Sub

    ' XML without a thermal section, or whose thermal section has no ThermoDataConfiguration, is
    ' read from the plain-text records it carries.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub XmlWithoutThermoDataConfigurationIsReadFromItsRecords(ByVal withThermalData As Boolean)
        Dim input = <ThermalInput><%= vbLf & String.Join(vbLf, InputRecords("15")) & vbLf %></ThermalInput>
        Dim xml = If(withThermalData, <Case><ThermalData><%= input %></ThermalData></Case>, <Case><%= input %></Case>)
        Dim app As IATVApp = Load("case.TAI", New String() {xml.ToString()})

        Assert.Equal(2, app.UomSet)
        Assert.Equal(2000.0, CDbl(app.Scalars("FlRaCS").Value("kg/h")), 2)
        Dim bjac As IATVArray = app.Arrays("BJacDBSymbol")
        bjac.CurrentSet = 1
        Assert.Equal("Water", bjac.szValues2(1, 0))
    End Sub

    ' Imports newly reached: a Hetran coded input (BJI) maps its codes through the temporary
    ' variables; the plate (.API), fired-heater (.FHI) and plate-fin (.MUI) inputs load their
    ' streams' flows, database choice, composition basis and components.
    <Fact>
    Public Sub NewlyReachedImportsLoadTheirValues()
        Dim bji As String = Path.Combine(mFolder, "case.BJI")
        IO.File.WriteAllLines(bji, New String() {"HETRANXX=1", "XMEASURE=2", "XLTUXXXX 6096", "QUTUPXXX 4", "DONOHSIN 150", "QUNOHSIN 2", "ORNOCSOU 3"})
        Dim service As ATVService = NewService()
        service.LoadAppFromBjiFile(bji, 1)
        Dim hetran As IATVApp = service.GetAppByName("Hetran")
        Assert.Equal("6096", hetran.Scalars("TubeLng").szValue)
        Assert.Equal("mm", hetran.Scalars("TubeLng").Uom)
        Assert.Equal("4", hetran.Scalars("TubePassNum").szValue)
        Assert.Equal("150", hetran.Arrays("NozDiam").szValues(1))
        Assert.Equal("2", hetran.Arrays("NozNum").szValues(1))
        Assert.Equal("3", hetran.Arrays("NozOrie").szValues(5))

        ' An Aerotran coded input in US units: its own tube length code, converted into the case's
        ' unit, and the outside air's temperature curve; RunAppDirect writes the engine's input.
        IO.File.WriteAllLines(bji, New String() {"AEROTRAN=1", "XMEASURE=1", "XLTUXXAE 240", "EQUIPTYP 2", "TEREOTXX 90"})
        service = NewService()
        service.LoadAppFromBjiFile(bji, 1)
        Dim aerotran As IATVApp = service.GetAppByName("Aerotran")
        Assert.Equal(1, aerotran.UomSet)
        Assert.Equal("2", aerotran.Scalars("EquipType").szValue)
        Assert.Equal(20.0, CDbl(aerotran.Scalars("TubeLng").Value("ft")), 6)
        Assert.Equal(90.0, CDbl(aerotran.Arrays("TempOT").Values(1, "F")), 6)
        service.RunAppDirect(bji, "Aerotran", 0, "")
        Dim lines As String() = IO.File.ReadAllLines(Path.ChangeExtension(bji, "BJT"))
        Assert.Contains("""[BeginApplication]"",""Aerotran"",#FALSE#,100,1,1", lines)
        Assert.Contains(lines, Function(l) l.StartsWith("""TubeLng"",""240"",""in"""))

        For Each input As String() In {New String() {"case.API", "Aple", "1"}, New String() {"case.FHI", "Fire", "2"}, New String() {"case.MUI", "PlateFin", "2"}}
            Dim file As String = Path.Combine(mFolder, input(0))
            IO.File.WriteAllLines(file, InputRecords("15"))
            service = NewService()
            Assert.True(service.LoadApp(file, 1))
            Dim app As IATVApp = service.GetAppByName(input(1))
            Assert.Equal(2, app.UomSet)
            Assert.Equal(1500.0, CDbl(app.Scalars("FlRaHS").Value("kg/h")), 2)
            Assert.Equal(2000.0, CDbl(app.Scalars("FlRaCS").Value("kg/h")), 2)
            Assert.Equal("1", app.Arrays("DBToBeUsed").szValues(1))
            Assert.Equal("1", app.Arrays("CompositionSpecification").szValues(CShort(input(2))))
            Dim bjac As IATVArray = app.Arrays("BJacDBSymbol")
            bjac.CurrentSet = 1
            Assert.Equal("Water", bjac.szValues2(1, 0))
            Dim amounts As IATVArray = app.Arrays("BJacDBComposition")
            amounts.CurrentSet = 1
            Assert.Equal("500", amounts.szValues2(2, 0))
        Next
    End Sub

End Class
