Imports ATVDataServer
Imports ATVInterfacesVB

' Job J3: a case's variables are found by their name and by their alias.
Public Class ScalarsTests

    <Fact>
    Public Sub ScalarIsFoundByNameAndByAlias()
        Dim app As New ATVApp()
        Dim scalars As New ATVScalars()
        Dim scalar As IATVScalar = scalars.Add(app, "12.5", "TempInHS", "Temperature", 0, "C")
        CType(scalar, ATVScalar).Alias_Renamed = "TINHOT"

        Assert.Same(scalar, scalars("TempInHS"))
        Assert.Same(scalar, scalars("tinhot"))
        Assert.Null(scalars("NoSuchName"))
    End Sub

End Class
