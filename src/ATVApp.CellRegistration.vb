' Registers sheet cells whose comments hold variable descriptions and removes those registrations
' again. There are two parallel families: workbook cells kept in mExcelCells and gear-sheet cells
' kept in mExcelGearCells. A comment is either one description, connected with element index 0, or
' a composite unit comment matching UnitCommentReg. The entries of a composite comment come from
' GetUnitCommentList and are connected with indices from 1 upward, and the Clear methods rebuild
' keys ending in that same index to remove them. The AddToExcelCells variants first replace any
' entry already held under a key. For whole arrays they also collect labels from neighbouring
' cells, then add the entry and display it.
Imports BelneLia.EDR.Components.Configuration
Imports AtvVCDll.AtvRefValue
Imports ATVInterfacesVB
Imports System.ComponentModel

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVApp
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Removes the unit-list registrations of a workbook cell using the comment text it carried. A
    ''' comment that is empty or is not a composite unit comment leaves the collection untouched.
    ''' </summary>
    Private Sub ClearUnitListCell(cell As Object, comment As String)
        Dim s As String = comment
        If String.IsNullOrEmpty(s) OrElse Not UnitCommentReg.IsMatch(s) Then
            Return
        End If
        Dim lstComment As List(Of String) = GetUnitCommentList(s)
        If (lstComment Is Nothing) Then
            Return
        End If

        Dim strExcelID As String
        Dim cellEx As clsExcelCell
        For i As Integer = 0 To lstComment.Count - 1
            ' The key is a two-digit sheet index, a four-digit column, a four-digit row and a
            ' four-digit entry number counted from 1. For example, sheet 3, column 5, row 12,
            ' first entry gives "03000500120001".
            strExcelID = Format(cell.Parent.Index, "00") & Format(cell.Column, "0000") & Format(cell.Row, "0000") & Format(i + 1, "0000")
            cellEx = mExcelCells.Item(strExcelID)
            If (cellEx IsNot Nothing) Then
                ' The entry leaves the collection first. Only scalar and array objects are then
                ' asked to drop the range held under the same key.
                mExcelCells.Remove(strExcelID)
                If TypeName(cellEx.xlCell) = "ATVScalar" Or _
                       TypeName(cellEx.xlCell) = "ATVArray" Then
                    cellEx.xlCell.RemoveRange(strExcelID)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gear counterpart of ClearUnitListCell. The key starts with the caller's sheetID string
    ''' instead of a formatted sheet index, entries come from mExcelGearCells, and RemoveRangeGear
    ''' is called.
    ''' </summary>
    Private Sub ClearUnitListCellGear(sheetID As String, ByRef cell As Object,
                                      preCompositeUnitComment As String)
        If String.IsNullOrEmpty(preCompositeUnitComment) OrElse Not UnitCommentReg.IsMatch(preCompositeUnitComment) Then
            Return
        End If
        Dim lstComment As List(Of String) = GetUnitCommentList(preCompositeUnitComment)
        If (lstComment Is Nothing) Then
            Return
        End If

        Dim strExcelID As String
        Dim cellEx As clsExcelCell
        For i As Integer = 0 To lstComment.Count - 1
            strExcelID = sheetID & Format(cell.Column, "0000") & Format(cell.Row, "0000") & Format(i + 1, "0000")
            cellEx = mExcelGearCells.Item(strExcelID)
            If (cellEx IsNot Nothing) Then
                mExcelGearCells.Remove(strExcelID)
                If TypeName(cellEx.xlCell) = "ATVScalar" Or
                        TypeName(cellEx.xlCell) = "ATVArray" Then
                    cellEx.xlCell.RemoveRangeGear(strExcelID)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Connects a workbook cell from its comment object. A cell with no comment or no comment text
    ''' is skipped, and the optional scalar is handed to every Connect call.
    ''' </summary>
    Private Sub AddCell(ByRef cell As Object, Optional ByVal scalar As ATVScalar = Nothing)
        Dim varType As New ExcelVarType
        Dim strExcelID As String
        Dim strLabelComment As String = String.Empty
        Dim Vbac As Object = Nothing
        Dim xlCellComment As Object
        xlCellComment = cell.Comment
        If (xlCellComment Is Nothing) Then
            Exit Sub
        End If
        Dim compositeUnitComment As String = xlCellComment.Text
        If (compositeUnitComment Is Nothing) Then
            Exit Sub
        End If
        If (Not UnitCommentReg.IsMatch(compositeUnitComment)) Then
            ' A plain comment is connected only if it parses as a variable description, with
            ' element index 0 and an empty unit comment.
            If (IsJALDEVIKVar(compositeUnitComment, varType)) Then
                Connect(cell, varType, scalar, 0, "")
            End If
        Else
            Dim lstComment As List(Of String) = GetUnitCommentList(compositeUnitComment)
            If (lstComment Is Nothing) Then
                Exit Sub
            End If
            ' A composite comment without a readable unit type connects nothing at all.
            strLabelComment = GetUnitType(compositeUnitComment)
            If (String.IsNullOrEmpty(strLabelComment)) Then
                Exit Sub
            End If
            Dim cellValue As String = cell.Value
            ' The consistency check runs once against the cell's current value, before any entry
            ' is connected.
            CheckUnitConsistenceForCell(compositeUnitComment, cellValue)
            For i As Integer = 0 To lstComment.Count - 1
                strExcelID = lstComment(i)
                If (IsJALDEVIKVar(strExcelID, varType)) Then
                    ' Entries are numbered from 1, matching the key suffix that ClearUnitListCell
                    ' rebuilds. An entry that does not parse is skipped but keeps its number: if
                    ' the second fails, the third is still connected as 3.
                    Connect(cell, varType, scalar, i + 1, compositeUnitComment)
                End If
            Next
        End If
    End Sub

    '-----------------------------------------------------------------------------
    'purpose:
    '   add cell
    '-----------------------------------------------------------------------------
    Private Sub AddCellGear(sheetID As String, ByRef cell As Object, ByRef setUnitList As Action(Of String, Object))
        ' The cell's Comment is read here directly as a string rather than through a Text
        ' property.
        Dim varType As New ExcelVarType
        Dim strExcelID As String
        Dim strLabelComment As String = String.Empty
        Dim Vbac As Object = Nothing
        Dim compositeUnitComment As String
        compositeUnitComment = cell.Comment
        If (compositeUnitComment Is Nothing) Then
            Exit Sub
        End If
        If (Not UnitCommentReg.IsMatch(compositeUnitComment)) Then
            If (IsJALDEVIKVar(compositeUnitComment, varType)) Then
                ConnectGear(sheetID, cell, varType, 0, "")
                ' Chars is zero-based, so this tests the 21st character, the last of the type. Only
                ' a comment with "U" there gets a unit list after the single connection.
                If (compositeUnitComment.Chars(20) <> "U") Then
                    Exit Sub
                End If
                strLabelComment = GetUnitType(compositeUnitComment)
                If (String.IsNullOrEmpty(strLabelComment)) Then
                    Exit Sub
                End If
                ' The callback receives "tbl" followed by the unit type, so a type X gives "tblX",
                ' together with the cell itself.
                setUnitList.Invoke("tbl" & strLabelComment, cell)
            End If
        Else

            Dim lstComment As List(Of String) = GetUnitCommentList(compositeUnitComment)
            If (lstComment Is Nothing) Then
                Exit Sub
            End If
            strLabelComment = GetUnitType(compositeUnitComment)
            If (String.IsNullOrEmpty(strLabelComment)) Then
                Exit Sub
            End If
            Dim cellValue As String = cell.Value
            CheckUnitConsistenceForCell(compositeUnitComment, cellValue)
            For i As Integer = 0 To lstComment.Count - 1
                strExcelID = lstComment(i)
                If (IsJALDEVIKVar(strExcelID, varType)) Then
                    ConnectGear(sheetID, cell, varType, i + 1, compositeUnitComment)
                End If
            Next

            ' In the composite case the callback runs after the loop, even if no entry parsed.
            setUnitList.Invoke("tbl" & strLabelComment, cell)
        End If
    End Sub

    '-----------------------------------------------------------------------------
    'purpose:
    '   add cell
    '-----------------------------------------------------------------------------
    Private Sub AddCellGearEx(sheetID As String, ByRef cell As Object, comment As String, ByRef setUnitList As Action(Of String, Object), Optional showValue As Boolean = True)

        ' Same flow as AddCellGear, but the comment text comes from the caller and showValue is
        ' forwarded to every ConnectGearEx call.
        Dim varType As New ExcelVarType
        Dim strExcelID As String
        Dim strLabelComment As String = String.Empty
        Dim Vbac As Object = Nothing
        Dim compositeUnitComment As String
        compositeUnitComment = comment
        If (compositeUnitComment Is Nothing) Then
            Exit Sub
        End If
        If (Not UnitCommentReg.IsMatch(compositeUnitComment)) Then
            If (IsJALDEVIKVar(compositeUnitComment, varType)) Then
                ConnectGearEx(sheetID, cell, varType, 0, "", showValue)
                If (compositeUnitComment.Chars(20) <> "U") Then
                    Exit Sub
                End If
                strLabelComment = GetUnitType(compositeUnitComment)
                If (String.IsNullOrEmpty(strLabelComment)) Then
                    Exit Sub
                End If
                setUnitList.Invoke("tbl" & strLabelComment, cell)
            End If
        Else

            Dim lstComment As List(Of String) = GetUnitCommentList(compositeUnitComment)
            If (lstComment Is Nothing) Then
                Exit Sub
            End If
            ' Unlike AddCellGear, this path does not stop on an empty unit type and does not check
            ' the cell value's unit consistency.
            strLabelComment = GetUnitType(compositeUnitComment)

            For i As Integer = 0 To lstComment.Count - 1
                strExcelID = lstComment(i)
                If (IsJALDEVIKVar(strExcelID, varType)) Then
                    ConnectGearEx(sheetID, cell, varType, i + 1, compositeUnitComment, showValue)
                End If
            Next

            ' Any exception thrown by the callback is discarded, so the connections already made
            ' remain.
            Try
                setUnitList.Invoke("tbl" & strLabelComment, cell)
            Catch ex As Exception
            End Try

        End If
    End Sub


    '---------------------------------------------------------------------------------------
    ' Procedure : getCellLabelArrayList
    ' Purpose   : get labels for cell array
    '---------------------------------------------------------------------------------------
    Private Function GetCellLabelArrayList(ByRef xlCell As Object, ByRef nType As Integer) As List(Of String)
        ' Only array types 100 and 200 are accepted, and any other type or a missing cell returns
        ' Nothing. Type 200 walks down the rows below the cell, and type 100 walks across the
        ' columns to its right.
        If (xlCell Is Nothing) Or Not (nType = 100 Or nType = 200) Then
            Exit Function
        End If
        ' ACHTUNG: 1-based name (col.1) for internal index
        '  get arraylist of labels for cell array

        Dim labelArray As New List(Of String)

        Dim xlComment As Object
        Dim s As String
        Dim labelVT As New ExcelVarType

        Dim i As Integer = 1I
        Dim tmp As String = Nothing
        Dim cell As Object
' Each pass looks at the cell i steps away, starting at 1, so the array's own cell is never read
' as a label.
nextCell:
        If nType = 200 Then
            cell = xlCell.Offset(i, 0)
        Else
            cell = xlCell.Offset(0, i)
        End If
        If cell Is Nothing Then GoTo exitGetCellLabelArrayList

        xlComment = cell.Comment

        If xlComment Is Nothing Then GoTo exitGetCellLabelArrayList

        ' do we have something that looks like varinfo?
        s = xlComment.Text
        ' The walk stops at the first neighbour without a comment or with empty comment text.
        If (String.IsNullOrEmpty(s)) Then GoTo exitGetCellLabelArrayList

        labelVT = Nothing
        ' A neighbour whose comment is not a variable description also ends the walk. For example,
        ' with type 200 on B2, described comments on B3 and B4 and none on B5, the result holds
        ' two names.
        If (IsJALDEVIKVar(s, labelVT)) Then
            labelArray.Add(labelVT.Name)
            i = i + 1I
            GoTo nextCell
        End If

        ' if array has no entries:
exitGetCellLabelArrayList:
        ' An empty result is returned as Nothing rather than as an empty list.
        If (labelArray.Count = 0) Then
            Return Nothing
        End If
        Return labelArray
    End Function

    ''' <summary>
    ''' Gear variant that addresses neighbours through Sheet.Cell with row or column plus i. Any
    ''' nType other than 100 or 200 leaves VBac Nothing on the first pass, so the function returns
    ''' Nothing.
    ''' </summary>
    Private Function GetCellLabelArrayListGear(ByRef xlCell As Object, ByRef nType As Integer) As List(Of String)
        If (xlCell Is Nothing) Then
            Exit Function
        End If
        ' ACHTUNG: 1-based name (col.1) for internal index
        '  get arraylist of labels for cell array

        Dim labelArray As New List(Of String)

        Dim VBac As Object
        Dim xlComment As Object
        Dim s As String
        Dim labelVT As New ExcelVarType

        Dim i As Integer = 1I
        Dim tmp As String = Nothing
nextCell:
        If nType = 200 Then
            VBac = xlCell.Sheet.Cell(xlCell.Row + i, xlCell.Column)
        End If
        If nType = 100 Then
            VBac = xlCell.Sheet.Cell(xlCell.Row, xlCell.Column + i)
        End If
        If VBac Is Nothing Then GoTo exitGetCellLabelArrayList

        xlComment = VBac.Comment

        If xlComment Is Nothing Then GoTo exitGetCellLabelArrayList

        ' do we have something that looks like varinfo?
        s = xlComment.Text
        If (String.IsNullOrEmpty(s)) Then GoTo exitGetCellLabelArrayList

        labelVT = Nothing
        If (IsJALDEVIKVar(s, labelVT)) Then
            labelArray.Add(labelVT.Name)
            i = i + 1I
            GoTo nextCell
        End If

        ' if array has no entries:
exitGetCellLabelArrayList:
        If (labelArray.Count = 0) Then
            Return Nothing
        End If
        Return labelArray
    End Function


    Private Sub AddToExcelCells(ByRef xlCell As Object,
                                  ByRef Name As String,
                                  ByRef nType As Integer,
                                  ByRef nElem As Integer,
                                  ByRef sKey As String, Optional ByVal compositeUnitComment As String = "")

        ' A registration already held under the same key is replaced. Its cell object is asked to
        ' drop the range unless that object is a plain Range.
        Dim cell As clsExcelCell = mExcelCells.Item(sKey)
        If (cell IsNot Nothing) Then
            mExcelCells.Remove(sKey)
            If TypeName(cell.xlCell) <> "Range" Then
                cell.xlCell.RemoveRange(sKey)
            End If
        End If
        Dim nlabelList As List(Of String) = Nothing
        ' Labels are gathered only when nElem is negative and the type is one of the two array
        ' types.
        If (nElem < 0) And (nType = 100 Or nType = 200) Then
            nlabelList = GetCellLabelArrayList(xlCell, nType)
        End If

        cell = mExcelCells.Add(xlCell, Name, nType, nElem, 0, 0, sKey,
                               compositeUnitComment, nlabelList)

        ' The cell stays registered when Excel output is disabled; only the display step is
        ' skipped.
        If (Not mEnableExcel) Then
            Exit Sub
        End If

        DisplayCell(cell)

    End Sub

    Private Sub AddToExcelCellsGear(ByRef xlCell As Object,
                              ByRef Name As String,
                              ByRef nType As Integer,
                              ByRef nElem As Integer,
                              ByRef sKey As String, Optional ByVal compositeUnitComment As String = "")

        ' Gear counterpart of AddToExcelCells working on mExcelGearCells. The range is dropped
        ' unless the stored object has the gear sheet's own cell type name tested here.
        Dim cell As clsExcelCell = mExcelGearCells.Item(sKey)
        If (cell IsNot Nothing) Then
            mExcelGearCells.Remove(sKey)
            If TypeName(cell.xlCell) <> "AspenCell" Then
                cell.xlCell.RemoveRange(sKey)
            End If
        End If
        Dim nlabelList As List(Of String) = Nothing
        If (nElem < 0) And (nType = 100 Or nType = 200) Then
            ' Neighbouring labels are read through the gear sheet's Cell addressing rather than
            ' Offset.
            nlabelList = GetCellLabelArrayListGear(xlCell, nType)
        End If

        cell = mExcelGearCells.Add(xlCell, Name, nType, nElem, 0, 0, sKey,
                               compositeUnitComment, nlabelList)

        ' Unlike AddToExcelCells, the display runs unconditionally, with no check of mEnableExcel.
        DisplayCellGear(cell)
    End Sub

    Private Sub AddToExcelCellsGearEx(ByRef xlCell As Object,
                              ByRef Name As String,
                              ByRef nType As Integer,
                              ByRef nElem As Integer,
                              ByRef sKey As String,
                              Optional ByVal compositeUnitComment As String = "",
                              Optional showValue As Boolean = True)

        ' Same replacement rule as AddToExcelCells, skipping RemoveRange when the stored object is
        ' a plain Range.
        Dim cell As clsExcelCell = mExcelGearCells.Item(sKey)
        If (cell IsNot Nothing) Then
            mExcelGearCells.Remove(sKey)
            If TypeName(cell.xlCell) <> "Range" Then
                cell.xlCell.RemoveRange(sKey)
            End If
        End If

        Dim nlabelList As List(Of String) = Nothing
        If (nElem < 0) And (nType = 100 Or nType = 200) Then
            nlabelList = GetCellLabelArrayListGear(xlCell, nType)
        End If

        cell = mExcelGearCells.Add(xlCell, Name, nType, nElem, 0, 0, sKey,
                               compositeUnitComment, nlabelList)

        ' With showValue False the cell is registered but its display is not written.
        If showValue Then DisplayCellGearEx(cell)
    End Sub


End Class
