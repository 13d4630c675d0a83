Imports ATVDataServer
Imports ATVInterfacesVB

' Job J17: a case's variables linked to worksheet cells through their drag-drop strings.
Public Class ExcelLinkTests

    <Fact>
    Public Sub DroppedLinkStringsLinkCellsBothWays()
        Dim service As New ATVService()
        Dim app As ATVApp = service.LoadNewApp("Tasc")
        Dim xl As Excel.Application = Excel.Application.Start()
        Try
            app.LocateExcelApp()
            app.EnableExcel = True
            Assert.True(app.EnableExcel)
            Dim tempIn As IATVScalar = app.Scalars("TempInHS")
            Dim tempOut As IATVScalar = app.Scalars("TempOutHS")
            tempIn.szValue = "150"
            tempOut.szValue = "90"
            service.VarDragDropType = 0
            Dim sheet As Excel.Worksheet = xl.Sheets(1)
            Dim c1 As Excel.Range = sheet.Range("B2"), c2 As Excel.Range = sheet.Range("B3")
            For Each pair In {Tuple.Create(c1, tempIn), Tuple.Create(c2, tempOut)}
                pair.Item1.Value = service.GetDragDropString(pair.Item2, 0)
                pair.Item1.Select()
                app.ConnectExcelCells()
            Next
            Assert.Equal("150", c1.Text)
            Assert.Equal("90", c2.Text)

            Dim changed As Integer = 0
            AddHandler app.ExcelSheetChanged, Sub() changed += 1
            c2.Value = "95"
            app.ExcelSheetChange(c2)
            Assert.Equal("95", tempOut.szValue)
            Assert.Equal(1, changed)

            tempIn.szValue = "155"
            Assert.Equal("155", c1.Text)
        Finally
            xl.Quit()
            service.CleanUp()
        End Try
    End Sub

End Class
