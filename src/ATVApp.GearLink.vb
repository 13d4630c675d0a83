Option Strict Off
Option Explicit On

Imports ATVInterfacesVB

' Members of ATVApp that the other parts call and no part held.
Partial Public Class ATVApp

    ''' <summary>
    ''' True while changes are not to be recorded, or while a recording is replayed: the arrays
    ''' only assert these when a value is stored without its unit class.
    ''' </summary>
    Friend Property DontRecord As Boolean
    Friend Property DoReplay As Boolean

    ''' <summary>
    ''' The branch of a linked cell, from its display type Mod 100 (see GetCellType): a value cell
    ''' ("V", 11), or the index cell ("I", 13) that a list variable's drag-drop string puts to the
    ''' right of its value cell.
    ''' </summary>
    Private Enum ExcelVarDisplay
        excelVar = 11
        ExcelGear = 13
    End Enum

    ''' <summary>
    ''' Registers a spreadsheet-control cell under the tag it carries, in the Gear cell collection;
    ''' the Gear counterpart of Connect. Caption, drawing and label cells are held as the cell
    ''' itself; a variable cell is held as its variable, which keeps the cell in its own Gear
    ''' collection. ConnectGear goes through the Gear routines, ConnectGearEx through the Ex ones
    ''' with showValue passed on.
    ''' </summary>
    Private Sub ConnectGear(ByVal sheetID As String, ByRef xlCell As Object, ByRef xlType As ExcelVarType, ByVal unitCommentID As Integer, ByVal compositeUnitComment As String)
        ConnectGearEx(sheetID, xlCell, xlType, unitCommentID, compositeUnitComment, True, False)
    End Sub

    Private Sub ConnectGearEx(ByVal sheetID As String, ByRef xlCell As Object, ByRef xlType As ExcelVarType, ByVal unitCommentID As Integer, ByVal compositeUnitComment As String, ByVal showValue As Boolean, Optional ByVal isEx As Boolean = True)
        Dim objVar As Object = Nothing
        Dim xlTypeCode As Integer
        Dim nElem As Integer = xlType.nElem
        Dim sCell As String = sheetID & Format(xlCell.Column, "0000") & Format(xlCell.Row, "0000") & Format(unitCommentID, "0000")
        Select Case Mid(xlType.Type, 4, 1)
            Case "D"
                xlTypeCode = 3
            Case "H"
                xlTypeCode = 4
            Case "C" 'caption cell: 1 input, 2 result
                xlTypeCode = If(Left(xlType.Type, 1) = "I", 1, 2)
                nElem = 0
            Case Else
                xlTypeCode = GetCellType(xlType, objVar)
                ' An unknown variable leaves the cell unregistered; a label needs none.
                If objVar Is Nothing And Mid(xlType.Type, 4, 1) <> "L" Then Exit Sub
        End Select
        Dim entry As Object = If(objVar, xlCell)
        If isEx Then
            AddToExcelCellsGearEx(entry, xlType.Name, xlTypeCode, nElem, sCell, compositeUnitComment, showValue)
        Else
            AddToExcelCellsGear(entry, xlType.Name, xlTypeCode, nElem, sCell, compositeUnitComment)
        End If
        If objVar Is Nothing Then Exit Sub
        Dim arr As ATVArray = TryCast(objVar, ATVArray)
        If arr IsNot Nothing And isEx Then
            arr.AddToExcelCellsGearEx(sheetID, xlCell, CShort(xlTypeCode), CShort(nElem), xlType.nElemStart, xlType.nElemEnd, compositeUnitComment, showValue)
        ElseIf arr IsNot Nothing Then
            arr.AddToExcelCellsGear(sheetID, xlCell, CShort(xlTypeCode), CShort(nElem), xlType.nElemStart, xlType.nElemEnd, compositeUnitComment)
        ElseIf isEx Then
            objVar.AddToExcelCellsGearEx(sheetID, xlCell, CShort(xlTypeCode), CShort(nElem), compositeUnitComment, showValue)
        Else
            objVar.AddToExcelCellsGear(sheetID, xlCell, CShort(xlTypeCode), CShort(nElem), compositeUnitComment)
        End If
    End Sub

    ''' <summary>
    ''' Checks the properties-package file named by a side's scalar (suffix HS/CS or TS/OT) for the
    ''' given stream: a name whose file does not exist is cleared, and the stream keeps no
    ''' properties object.
    ''' </summary>
    Public Sub ValidateAPFilename(ByVal Scalar As IATVScalar, ByVal Stream As Short, ByVal Suffix As String) Implements IATVApp.ValidateAPFilename
        If Scalar Is Nothing Then Exit Sub
        Dim fileName As String = Scalar.szValue
        If fileName <> "" AndAlso Not IO.File.Exists(fileName) Then
            Scalar.szValue = ""
            objAspenProp(Stream) = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The array form of ValidateAPFilename: the stream's element of the file-name array.
    ''' </summary>
    Public Sub ValidateAPFilenameForStream(ByVal Arr As IATVArray, ByVal Stream As Short) Implements IATVApp.ValidateAPFilenameForStream
        If Arr Is Nothing Then Exit Sub
        Dim fileName As String = Arr.szValues(Stream)
        If fileName <> "" AndAlso Not IO.File.Exists(fileName) Then
            Arr.szValues(Stream) = ""
            objAspenProp(Stream) = Nothing
        End If
    End Sub

End Class
