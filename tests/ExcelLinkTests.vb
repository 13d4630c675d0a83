Imports ATVDataServer
Imports ATVInterfacesVB

' A case's variables linked to worksheet cells through their drag-drop strings, with the
' spreadsheet program's stand-in (stubs/Excel.vb) running.
Public Class ExcelLinkTests
    Implements IDisposable

    ''' <summary>
    ''' The test framework builds this class once per test, so each test gets its own service, Tasc
    ''' case and spreadsheet, and no link carries over between tests.
    ''' </summary>
    Private ReadOnly service As New ATVService()
    Private ReadOnly app As ATVApp
    Private ReadOnly xl As Excel.Application = Excel.Application.Start()
    Private ReadOnly sheet As Excel.Worksheet

    ''' <summary>
    ''' The case looks for the running spreadsheet before EnableExcel is set; with nothing found,
    ''' EnableExcel reads back False, as the last test shows. Drop type 0 is the plain variable
    ''' drop; one test switches to type 3.
    ''' </summary>
    Public Sub New()
        app = service.LoadNewApp("Tasc")
        sheet = xl.Sheets(1)
        app.LocateExcelApp()
        app.EnableExcel = True
        service.VarDragDropType = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        xl.Quit()
        service.CleanUp()
    End Sub

    ' The host pastes the link string at the cell and selects it; the case links what it finds.
    Private Sub Drop(ByVal address As String, ByVal linkString As String)
        ' Each line of a multi-line link string goes one row further down from the address. An
        ' array string therefore fills consecutive cells, and empty lines still keep their row.
        Dim lines As String() = linkString.Split(New String() {vbCrLf}, StringSplitOptions.None)
        For i As Integer = 0 To lines.Length - 1
            sheet.Range(address).Offset(i, 0).Value = lines(i)
        Next
        sheet.Range(address).Select()
        app.ConnectExcelCells()
    End Sub

    ''' <summary>
    ''' Links work both ways. After a drop, the cell shows the variable's value and carries its link
    ''' string as the cell comment. An edit passed to ExcelSheetChange sets the variable and raises
    ''' ExcelSheetChanged exactly once, and a later change to the variable rewrites its cell.
    ''' </summary>
    <Fact>
    Public Sub DroppedLinkStringsLinkCellsBothWays()
        Assert.True(app.EnableExcel)
        Dim tempIn As IATVScalar = app.Scalars("TempInHS")
        Dim tempOut As IATVScalar = app.Scalars("TempOutHS")
        tempIn.szValue = "150"
        tempOut.szValue = "90"
        Drop("B2", service.GetDragDropString(tempIn, 0))
        Drop("B3", service.GetDragDropString(tempOut, 0))
        Assert.Equal("JALDEVIKVariable.ISXV.TempInHS", sheet.Range("B2").Comment.Text)
        Assert.Equal("150", sheet.Range("B2").Text)
        Assert.Equal("90", sheet.Range("B3").Text)

        Dim changed As Integer = 0
        AddHandler app.ExcelSheetChanged, Sub() changed += 1
        sheet.Range("B3").Value = "95"
        app.ExcelSheetChange(sheet.Range("B3"))
        Assert.Equal("95", tempOut.szValue)
        Assert.Equal(1, changed)

        tempIn.szValue = "155"
        Assert.Equal("155", sheet.Range("B2").Text)
    End Sub

    ''' <summary>
    ''' The third argument of GetDragDropString gives a result-variable link. The cell is set to "0"
    ''' after SetField, so the final "42" can only come from RefreshExcel.
    ''' </summary>
    <Fact>
    Public Sub RefreshWritesResultsIntoLinkedCells()
        Dim heatLoad As ATVScalar = app.ResultScalars("HeatLoad")
        Drop("C2", service.GetDragDropString(heatLoad, 0, True))
        Assert.Equal("JALDEVIKVariable.RSXV.HeatLoad", sheet.Range("C2").Comment.Text)
        heatLoad.SetField("42")
        sheet.Range("C2").Value = "0"
        app.RefreshExcel()
        Assert.Equal("42", sheet.Range("C2").Text)
    End Sub

    ''' <summary>
    ''' The array string puts one element per row from the drop cell, so B3, one row down, holds
    ''' element 2 with "0.25". An edit at B4 reaches element 3.
    ''' </summary>
    <Fact>
    Public Sub ArrayLinkStringsLinkEachElementDownTheRows()
        Dim composition As IATVArray = app.Arrays("CompositionHS")
        composition.szValues(2) = "0.25"
        Drop("B2", service.GetArrayDragDropString(composition, False, 0))
        Assert.Equal("JALDEVIKVariable.IAVV.CompositionHS@2", sheet.Range("B3").Comment.Text)
        Assert.Equal("0.25", sheet.Range("B3").Text)

        sheet.Range("B4").Value = "0.5"
        app.ExcelSheetChange(sheet.Range("B4"))
        Assert.Equal("0.5", composition.szValues(3))

        ' A variable-and-multiply drop of type 3 counts the dropped cell as the first of its cells.
        service.VarDragDropType = 3
        ' With drop type 3 and this drop count, the three-line string dropped at D2 links D3 to
        ' element 2 but leaves D4, the third line's cell, with no comment.
        service.ExcelDropCount = 10002
        Drop("D2", String.Join(vbCrLf, {"JALDEVIKVariable.IAVV.CompositionHS@1", "JALDEVIKVariable.IAVV.CompositionHS@2", "JALDEVIKVariable.IAVV.CompositionHS@3"}))
        Assert.Equal("JALDEVIKVariable.IAVV.CompositionHS@2", sheet.Range("D3").Comment.Text)
        Assert.Null(sheet.Range("D4").Comment)
    End Sub

    ''' <summary>
    ''' A bare variable name is not a link string. The cell gets no comment, and a later change of
    ''' TempInHS leaves the pasted text in place.
    ''' </summary>
    <Fact>
    Public Sub CellWhoseTextIsNotALinkStringIsNotLinked()
        Dim tempIn As IATVScalar = app.Scalars("TempInHS")
        tempIn.szValue = "150"
        service.ExcelDropCount = 1
        Drop("B2", "TempInHS")
        Assert.Null(sheet.Range("B2").Comment)
        tempIn.szValue = "160"
        Assert.Equal("TempInHS", sheet.Range("B2").Text)
    End Sub

    ''' <summary>
    ''' DeleteField removes the link comment but keeps the last written value: the cell still shows
    ''' "150" after the variable becomes "160". ConvertCellToLabel keeps the raw quoted expression
    ''' in a label-kind comment and shows the joined text "Inlet side".
    ''' </summary>
    <Fact>
    Public Sub DeleteFieldUnlinksAndConvertCellToLabelShowsALabel()
        Dim tempIn As IATVScalar = app.Scalars("TempInHS")
        tempIn.szValue = "150"
        Drop("B2", service.GetDragDropString(tempIn, 0))
        app.DeleteField(sheet.Range("B2"))
        Assert.Null(sheet.Range("B2").Comment)
        tempIn.szValue = "160"
        Assert.Equal("150", sheet.Range("B2").Text)

        sheet.Range("B3").Value = "'Inlet'+' side'"
        app.ConvertCellToLabel(sheet.Range("B3"))
        Assert.Equal("JALDEVIKVariable.XXXL.'Inlet'+' side'", sheet.Range("B3").Comment.Text)
        Assert.Equal("Inlet side", sheet.Range("B3").Text)

        ' A drawing cell links no variable, and its link goes too.
        sheet.Range("B5").AddComment("JALDEVIKVariable.XXXH.1")
        ' A cell carrying a drawing tag links no variable, yet DeleteField still removes its
        ' comment.
        app.DeleteField(sheet.Range("B5"))
        Assert.Null(sheet.Range("B5").Comment)
    End Sub

    ''' <summary>
    ''' Quitting the spreadsheet first leaves LocateExcelApp nothing to attach to, so EnableExcel
    ''' reads back False. A second service is used because the fixture's case attached in the
    ''' constructor.
    ''' </summary>
    <Fact>
    Public Sub WithoutARunningSpreadsheetNothingIsAttached()
        xl.Quit()
        Dim otherService As New ATVService()
        Dim other As ATVApp = otherService.LoadNewApp("Tasc")
        other.LocateExcelApp()
        other.EnableExcel = True
        Assert.False(other.EnableExcel)
        otherService.CleanUp()
    End Sub

End Class
