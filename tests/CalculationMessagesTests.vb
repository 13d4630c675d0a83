Imports ATVDataServer
Imports ATVInterfacesVB

' Job J12: a record of the case's message array reads as its message, with the values it carries
' converted to the case's unit set.
Public Class CalculationMessagesTests

    <Fact>
    Public Sub MessageRecordReadsWithConvertedValuesAndItsGroup()
        Dim service As New ATVService()
        service.Language = 1
        Dim app As IATVApp = service.LoadNewApp("Tasc", 1, 2)
        Dim messages As IATVArray = app.ResultArrays("TascMsg")
        messages.SetSize(2)
        messages.szValues(1) = "Warning;1003;0;15000;2;10000;2"
        messages.szValues(2) = "Warning;1001;0;373.15;1"

        Dim group As String = ""
        Assert.Equal("Warning 1003" & vbCrLf & "The pressure drop 15 kPa is more than the allowed pressure drop 10 kPa.",
                     app.GetCalculationMessageWithGroupname(1, group))
        Assert.Equal("Pressure drop", group)
        Assert.Equal("Warning 1001" & vbCrLf & "The hot stream outlet temperature 100 C is above the hot stream inlet temperature.",
                     app.GetCalculationMessage(2))
        Assert.Equal("", app.GetCalculationMessage(3))
    End Sub

End Class
