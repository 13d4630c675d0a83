Imports ATVDataServer
Imports ATVInterfacesVB

' A case's variables linked to the cells of the host's spreadsheet control. The control is
' the host's object; GearSheet and GearCell below are shaped only as the data server calls them.
Public Class GearLinkTests
    Implements IDisposable

    ''' <summary>
    ''' Cells are made on demand and cached by address, so Cell and Range return the same object for
    ''' one address, and a test reads back what the data server wrote.
    ''' </summary>
    Public Class GearSheet
        Public Property Name As String = "Data"
        Private ReadOnly mCells As New Dictionary(Of String, GearCell)

        Public Function Cell(ByVal row As Integer, ByVal column As Integer) As GearCell
            ' Column number to a single letter: column 2 gives "A" plus 1, that is "B", so Cell(3,
            ' 2) has the key "B3". Only columns 1 to 26 give one letter.
            Dim key As String = ChrW(AscW("A"c) + column - 1) & row
            If Not mCells.ContainsKey(key) Then mCells(key) = New GearCell With {.Sheet = Me, .Row = row, .Column = column, .Address = key}
            Return mCells(key)
        End Function

        ''' <summary>A cell by an address of one column letter and a row, such as "B3".</summary>
        Public Function Range(ByVal address As String) As GearCell
            ' The row comes from the text after the first character and the column from the
            ' letter, so "B3" gives Cell(3, 2).
            Return Cell(CInt(address.Substring(1)), AscW(address(0)) - AscW("A"c) + 1)
        End Function
    End Class

    Public Class GearCell
        Public Property Sheet As GearSheet
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property Address As String
        Public Property Comment As String
        Public Property Value As Object

        Public Property StringValue As String
            Get
                ' A never-written cell reads as "", the same as a blank one; the setter stores the
                ' string in Value.
                Return If(Value Is Nothing, "", CStr(Value))
            End Get
            Set(ByVal v As String)
                Value = v
            End Set
        End Property
    End Class

    Private ReadOnly service As New ATVService()
    Private ReadOnly app As ATVApp
    Private ReadOnly sheet As New GearSheet()
    Private ReadOnly unitLists As New List(Of String)
    ''' <summary>
    ''' Records each unit table name the data server asks for; the cell argument is ignored.
    ''' </summary>
    Private ReadOnly setUnitList As Action(Of String, Object) = Sub(table, cell) unitLists.Add(table)

    Public Sub New()
        app = service.LoadNewApp("Tasc")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        service.CleanUp()
    End Sub

    ''' <summary>
    ''' The tag goes in the comment of column B at the given row, where the data server reads a
    ''' cell's link.
    ''' </summary>
    Private Function TaggedCell(ByVal row As Integer, ByVal tag As String) As GearCell
        Dim cell As GearCell = sheet.Cell(row, 2)
        cell.Comment = tag
        Return cell
    End Function

    ''' <summary>
    ''' SetExcelSheetGearEx registers the sheet under "S1" with no listed cells, and AddThisCellGear
    ''' then links the tagged cell and writes "150" into it at once. ExcelSheetGearChange carries
    ''' the cell's edit to the variable, and RefreshExcelGear rewrites the "0" with the case's
    ''' "160".
    ''' </summary>
    <Fact>
    Public Sub GearCellIsRegisteredChangedAndRefreshed()
        Dim tempIn As IATVScalar = app.Scalars("TempInHS")
        tempIn.szValue = "150"
        Dim cell As GearCell = TaggedCell(2, "JALDEVIKVariable.ISXV.TempInHS")
        app.SetExcelSheetGearEx(sheet, New List(Of Object), "S1", False, Nothing, setUnitList)
        app.AddThisCellGear("S1", cell, setUnitList)
        Assert.Equal("150", cell.StringValue)

        cell.Value = "160"
        app.ExcelSheetGearChange(cell, "S1", "")
        Assert.Equal("160", tempIn.szValue)

        cell.Value = "0"
        app.RefreshExcelGear()
        Assert.Equal("160", cell.StringValue)
    End Sub

    ' A range cell shows its elements down the column and blanks only its own cells past the data.
    <Fact>
    Public Sub RangeGearCellBlanksOnlyItsOwnCells()
        ' The tag @3-7 on B2 covers five cells, B2 to B6. Elements 3 and 4 fill B2 and B3.
        ' Elements 5 to 7 have no data, so B4 to B6 are blanked, while B7 and B8 lie outside the
        ' range and keep "x".
        Dim price As IATVArray = app.ResultArrays("arTotalPrice")
        For i As Short = 1 To 4
            price.szValues(i) = CStr(i)
        Next
        For row As Integer = 2 To 8
            sheet.Cell(row, 2).Value = "x"
        Next
        Dim cell As GearCell = TaggedCell(2, "JALDEVIKVariable.RAVV.arTotalPrice@3-7")
        app.SetExcelSheetGearEx(sheet, New List(Of Object), "S1", False, Nothing, setUnitList)
        app.AddThisCellGear("S1", cell, setUnitList)
        Assert.Equal({"3", "4", "", "", "", "x", "x"}, Enumerable.Range(2, 7).Select(Function(row) sheet.Cell(row, 2).StringValue).ToArray())
    End Sub

    <Fact>
    Public Sub UnitTaggedGearCellAsksForItsUnitList()
        ' A tag of kind ISXU rather than ISXV makes AddThisCellGear ask for one unit table, the
        ' temperature table of TempInHS.
        Dim cell As GearCell = TaggedCell(2, "JALDEVIKVariable.ISXU.TempInHS")
        app.SetExcelSheetGearEx(sheet, New List(Of Object), "S1", False, Nothing, setUnitList)
        app.AddThisCellGear("S1", cell, setUnitList)
        Assert.Equal({"tblTemperature"}, unitLists)
    End Sub

    <Fact>
    Public Sub ClearedSheetDropsItsCellsAndRefusesNewOnes()
        Dim tempOut As IATVScalar = app.Scalars("TempOutHS")
        tempOut.szValue = "90"
        Dim listed As GearCell = TaggedCell(3, "JALDEVIKVariable.ISXV.TempOutHS")
        ' A cell listed when the sheet is registered, with the flag True, is linked without
        ' AddThisCellGear.
        app.SetExcelSheetGearEx(sheet, New List(Of Object) From {listed}, "S1", True, Nothing, setUnitList)
        tempOut.szValue = "95"
        Assert.Equal("95", listed.StringValue)
        ' A listed cell is linked both ways: an edit reaches the case and a refresh rewrites it.
        listed.Value = "85"
        app.ExcelSheetGearChange(listed, "S1", "")
        Assert.Equal("85", tempOut.szValue)
        listed.Value = "0"
        app.RefreshExcelGear()
        Assert.Equal("85", listed.StringValue)

        ' The dictionary pairs each linked cell's address with its tag. After ClearSheetGear, a
        ' change of the variable no longer reaches the cell, and AddThisCellGear under "S1" leaves
        ' a new cell unwritten.
        app.ClearSheetGear(sheet, "S1", New Dictionary(Of String, String) From {{listed.Address, listed.Comment}})
        tempOut.szValue = "80"
        Assert.Equal("85", listed.StringValue)

        Dim later As GearCell = TaggedCell(4, "JALDEVIKVariable.ISXV.TempOutHS")
        app.AddThisCellGear("S1", later, setUnitList)
        Assert.Null(later.Value)
    End Sub

End Class
