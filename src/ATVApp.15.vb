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
    ''' The branch of a linked input cell, from its display type Mod 100 (see GetCellType): an
    ''' input value cell (11) or an input unit-list cell (12).
    ''' </summary>
    Private Enum ExcelVarDisplay
        excelVar = 11
        ExcelGear = 12
    End Enum

    ''' <summary>
    ''' Registers a spreadsheet-control cell with the variable that its link tag names, in the
    ''' Gear cell collection; the Gear counterpart of Connect.
    ''' </summary>
    Private Sub ConnectGear(ByVal sheetID As String, ByRef xlCell As Object, ByRef xlType As ExcelVarType, ByVal unitCommentID As Integer, ByVal compositeUnitComment As String)
        ConnectGearEx(sheetID, xlCell, xlType, unitCommentID, compositeUnitComment, True)
    End Sub

    Private Sub ConnectGearEx(ByVal sheetID As String, ByRef xlCell As Object, ByRef xlType As ExcelVarType, ByVal unitCommentID As Integer, ByVal compositeUnitComment As String, ByVal showValue As Boolean)
        Dim objVar As Object = Nothing
        Dim xlTypeCode As Integer = GetCellType(xlType, objVar, Nothing)
        If objVar Is Nothing Then Exit Sub 'variable not found
        Dim sCell As String = sheetID & Format(xlCell.Column, "0000") & Format(xlCell.Row, "0000") & Format(unitCommentID, "0000")
        AddToExcelCellsGearEx(objVar, xlType.Name, xlTypeCode, xlType.nElem, sCell, compositeUnitComment, showValue)
        objVar.AddToExcelCellsGearEx(sheetID, xlCell, CShort(xlTypeCode), CShort(xlType.nElem), compositeUnitComment:=compositeUnitComment, showValue:=showValue)
    End Sub

    ''' <summary>
    ''' Checks the Aspen Properties file named by a side's scalar (suffix HS/CS or TS/OT) for the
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
