Imports ATVDataServer
Imports ATVInterfacesVB

' A case's variables are found by their name and by their alias, and CopyArray puts one
' array's values in place of another's.
Public Class ScalarsTests

    <Fact>
    Public Sub VariablesAreFoundByNameAndAliasAndArraysCopy()
        Dim service As New ATVService()
        Dim acol As IATVApp = service.LoadNewApp("Acol")
        Assert.Equal("FlRaTS", acol.Scalars("FlRaTS").Name)
        Assert.Null(acol.Scalars("NoSuchName"))
        ' An alias names one stream of a properties array: TempOT is the second of Temperature.
        Dim temperature As IATVArray = acol.Arrays("TempOT")
        Assert.Equal("Temperature", temperature.Name)
        Assert.Equal(2, temperature.CurrentStream)
        ' Reading an element's text through the alias leaves the next write in the alias's stream.
        Dim text As String = temperature.Text(1)
        temperature.szValues(1) = "42"
        Assert.Equal({"", "42"}, {CType(temperature, ATVArray).szValues3(1, 1, 1), CType(temperature, ATVArray).szValues3(1, 1, 2)})
        ' Neither an unchanged warning flag nor the source of element 0 leaves the alias's stream.
        Dim aliased As ATVArray = CType(temperature, ATVArray)
        aliased.WarningElement(1) = False
        aliased.szValues(2) = "43"
        Dim first As ATVArray = CType(acol.Arrays("TempTS"), ATVArray)
        first.Source(0) = ATVDataSource.atvUserDefined
        first.CurrentStream = 2
        first.szValues(3) = "44"
        Assert.Equal({"", "43", "", "44"}, {aliased.szValues3(2, 1, 1), aliased.szValues3(2, 1, 2), aliased.szValues3(3, 1, 1), aliased.szValues3(3, 1, 2)})
        ' A value given in SI shows in the array's unit.
        Dim plain As ATVArray = CType(acol.Arrays("Temperature"), ATVArray)
        plain.Values2PureSI(4, 1) = 373.15
        Assert.Equal(100.0, CDbl(plain.Values2(4, 1, "C")), 6)
        ' A value set in a unit keeps its SI copy at full precision.
        Dim tempIn As IATVScalar = acol.Scalars("TempInTS")
        tempIn.Uom = "F"
        tempIn.SetField("150")
        Assert.Equal(338.7055556, Val(tempIn.szValuePureSI), 6)

        Dim app As IATVApp = service.LoadNewApp("Tasc")
        Dim source As IATVArray = app.Arrays("NozNumTS")
        Dim target As IATVArray = app.Arrays("NozNumSS")
        For i As Short = 1 To 6
            target.szValues(i) = CStr(10 * i)
            If i <= 4 Then source.szValues(i) = CStr(i)
        Next
        service.CopyArray(source, target)
        Assert.Equal({"1", "2", "3", "4", "", ""}, {target.szValues(1), target.szValues(2), target.szValues(3), target.szValues(4), target.szValues(5), target.szValues(6)})
        service.CleanUp()
    End Sub

End Class
