Imports ATVDataServer
Imports ATVInterfacesVB

' The service starts from its install data, makes cases from the variable tables,
' keeps values with units and converts them when the unit set changes.
Public Class ServiceTests

    <Fact>
    Public Sub StartedServiceConvertsBetweenUnitsOfACategory()
        Dim service As New ATVService()
        Dim temperature As IATVUOMCls = service.GetUom("Temperature")
        Assert.Equal(100.0, temperature.ConvertUnit(212, temperature.GetUOMIndex("F"), temperature.GetUOMIndex("C")), 6)
        Assert.Null(service.GetUom("NoSuchCategory"))
        service.CleanUp()
    End Sub

    <Fact>
    Public Sub NewCaseHoldsTheVariablesOfItsTables()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")

        Assert.Same(app, service.Apps("Tasc"))
        Assert.Equal("1", app.Scalars("DBToBeUsedHS").szValue)
        Assert.Equal("F", app.Scalars("TempInHS").Uom)
        Assert.NotNull(app.ResultScalars("HeatLoad"))
        ' The stream properties come from the Properties table and answer to their Tasc aliases.
        Assert.Same(app.Arrays("Temperature"), app.Arrays("TempCS"))
        service.CleanUp()
    End Sub

    <Fact>
    Public Sub ValuesWrittenInOneUnitReadBackInAnother()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        Dim scalar As IATVScalar = app.Scalars("TempInHS")

        scalar.Value("C") = 100
        Assert.Equal(212.0, CDbl(scalar.Value("F")), 3)
        Assert.Equal(ATVDataSource.adInputTor, scalar.Source)

        ' A stream alias addresses its own stream of the array: element 1 of TempCS is element
        ' SizePerSet + 1 of Temperature.
        Dim temperature As IATVArray = app.Arrays("Temperature")
        Dim perStream As Integer = temperature.SizePerSet
        app.Arrays("TempCS").Values(1, "C") = 50
        Assert.Equal(50.0, CDbl(app.Arrays("Temperature").Values(CShort(perStream + 1), "C")), 3)

        temperature.SetSize(CShort(temperature.GetSize() + 4), "", False)
        Assert.Equal(CShort(2 * perStream + 4), temperature.GetSize())
        service.CleanUp()
    End Sub

    <Fact>
    Public Sub SwitchingTheUnitSetConvertsInputValues()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        Dim scalar As IATVScalar = app.Scalars("TempInHS")
        scalar.szValue = "212"

        app.UomSet = 2
        Assert.Equal("C", scalar.Uom)
        Assert.Equal(100.0, CDbl(scalar.szValue), 3)

        ' A unit set outside 1-9 falls back to the service's default units (set 1).
        app.SetUom(42)
        Assert.Equal(1, app.UomSet)
        Assert.Equal(212.0, CDbl(scalar.szValue), 3)
        service.CleanUp()
    End Sub

End Class
