Imports System.Windows.Forms
Imports ATVDataServer
Imports ATVInterfacesVB

' A VBLabel shows a case's variable on a WinForms label and its unit on the buddy unit
' control; the scalar's control set (CControls) carries each change to every control it holds.
' Needs an X display (run under xvfb-run).
Public Class WinFormsControlsTests

    <Fact>
    Public Sub VBLabelShowsTheValueAndUnitAndFollowsChanges()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        app.Scalars("TempInHS").szValue = "150"
        Using form As New Form()
            Dim label As New Label()
            Dim unit As New BUom With {.DisplayName = "TempInHS unit"}
            form.Controls.Add(label)
            form.Controls.Add(unit)
            Dim vbl As New VBLabel()
            vbl.SetParent(form)
            vbl.SetUp(app, label, "TempInHS", "TempInHS unit", 0, False)
            Assert.Equal("150", label.Text)
            Assert.Equal("F", unit.unit)

            app.Scalars("TempInHS").szValue = "212"
            Assert.Equal("212", label.Text)
            app.UomSet = 2
            Assert.Equal("100", label.Text)
            Assert.Equal("C", unit.unit)
            vbl.UnloadControl()
        End Using
        service.CleanUp()
    End Sub

    ' A list variable shows its item's text for the stored code, in the case's language.
    <Fact>
    Public Sub VBLabelShowsTheListItemOfTheCode()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        app.Scalars("TubeMaterial").szValue = "2"
        Using label As New Label()
            Dim vbl As New VBLabel()
            vbl.SetUp(app, label, "TubeMaterial", "", 0, False)
            Assert.Equal("Stainless steel", label.Text)
            app.Language = 2
            vbl.LoadLanguage()
            Assert.Equal("Edelstahl", label.Text)
            vbl.UnloadControl()
        End Using
        service.CleanUp()
    End Sub

    <Fact>
    Public Sub ControlSetCarriesAChangeToEachControl()
        Dim controls As New CControls()
        Using first As New TextBox(), second As New Label()
            controls.Add(first)
            controls.Add(second)
            controls.Add(first)
            controls.Text = "Counterflow"
            Assert.Equal(2, controls.Count)
            Assert.Equal("Counterflow", first.Text)
            Assert.Equal("Counterflow", second.Text)
        End Using
    End Sub

End Class

' The host's unit control beside a label, found by its type name and display name.
Public Class BUom
    Inherits Label
    Public DisplayName As String
    Public unit As String

    Public Function GetDisplayName() As String
        Return DisplayName
    End Function
End Class
