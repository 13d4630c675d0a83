Imports ATVDataServer
Imports ATVInterfacesVB

' Captions, labels, messages and lists come from the shipped tables in the language asked
' for, with English where that language has no text.
Public Class LookupsTests

    ''' <summary>
    ''' With Language set to 2, the case's captions, labels, tab strings, messages, message groups
    ''' and help IDs come back from that language's rows, and a key with no row in any language
    ''' comes back unchanged as its own name.
    ''' </summary>
    <Fact>
    Public Sub CaptionsAndMessagesAnswerInTheLanguageWithEnglishFallback()
        Dim service As New ATVService()
        service.Language = 2
        Dim app As IATVApp = service.LoadNewApp("Tasc", 2)

        Assert.Equal("Rohraußendurchmesser", app.GetCaption("TubeOD"))
        Assert.Equal("Tube material", app.GetCaption("TubeMaterial"))
        Assert.Equal("Eintritt:", service.GetLabelWithColon("Tasc", "Inlet", 2))
        Assert.Equal("Heat load", service.GetLabel("Tasc", "HeatLoad", 2))
        Assert.Equal("Stutzen", service.GetLabel("Teams", "Nozzle", 2))
        Assert.Equal("Geometrie", service.GetTabString("Geometry", 2))
        ' The message keeps its $R1 placeholder unfilled. GetMessage takes the number as a string,
        ' while GetMessageGroup takes the same number as an integer.
        Assert.StartsWith("Der Druckverlust $R1", service.GetMessage("Tasc", "1003", 2))
        Assert.Equal("Druckverlust", service.GetMessageGroup("Tasc", 1003))
        Assert.Equal("1010", service.GetHelpID("Tasc", "frmTasCompHS", 2))
        Assert.Equal("NoSuchLabel", service.GetLabel("Tasc", "NoSuchLabel", 2))
    End Sub

    <Fact>
    Public Sub ListItemsAreFoundByTheirCodes()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc", 2)
        Dim list As IATVList = service.GetList("TubePattern", 2)

        ' GetListIndex maps an item's code to its position in the list. Code "3" sits at index 3,
        ' and a code the list lacks ("2") gives -30000 instead of an error.
        Assert.Equal(3, list.GetListIndex("3"))
        Assert.Equal("90 Grad (Quadrat)", list.Item(list.GetListIndex("3")).Item)
        ' Item 4 has no language-2 text and answers in English. GetIndexFromItem matches on the
        ' translated text.
        Assert.Equal("45 degrees (rotated square)", list.Item(4).Item)
        Assert.Equal(6, list.GetIndexFromItem("60 Grad (gedrehtes Dreieck)"))
        Assert.Equal(-30000, list.GetListIndex("2"))
        ' A coded scalar's Text is the list item for its value, in the case's language.
        app.Scalars("TubeMaterial").Value("") = 2
        Assert.Equal("Edelstahl", app.Scalars("TubeMaterial").Text)
        ' With False as the third argument, an unknown list name gives Nothing.
        Assert.Null(service.GetList("NoSuchList", 2, False))
    End Sub

    <Fact>
    Public Sub ValueHelpsComeFromTheVariableTables()
        Dim service As New ATVService()
        service.LoadNewApp("Tasc")
        Dim hi As Single, lo As Single, uom As String = ""
        ' GetBound fills the upper bound, the lower bound and the unit through its ByRef
        ' arguments: 100 and 5 mm for TubeOD.
        service.GetBound("Tasc", "TubeOD", hi, lo, uom)
        Assert.Equal({100.0F, 5.0F}, {hi, lo})
        Assert.Equal("mm", uom)

        Dim items As Object = Nothing
        ' GetSuggestionListEx returns the number of suggestions and fills items and uom by
        ' reference. Unit set 2 gives mm, with 19.05 as the third value.
        Assert.Equal(4, service.GetSuggestionListEx(2, "TubeOD", uom, items))
        Assert.Equal("mm", uom)
        Assert.Equal(19.05, CDbl(items(2)), 3)
        ' GetSuggestionList answers in the default unit set, into a String array.
        Dim names As String() = Nothing
        Assert.Equal(4, service.GetSuggestionList("TubeOD", uom, names))
        service.GetSuggestionListEx(service.DefaultUnits, "TubeOD", uom, items)
        Assert.Equal(CStr(items(2)), names(2))
        Assert.Equal("Outside diameter of the plain tubes.", service.GetDescription("Tasc", "TubeOD", 2))
        Assert.Equal("PQ", service.GetValueType("Tasc", "TubeOD"))
        Assert.Equal("tube_patterns.png", service.GetPicture("TubePattern"))
    End Sub

End Class
