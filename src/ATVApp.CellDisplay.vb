' Fills spreadsheet cells described by clsExcelCell objects with labels, captions or drawings, in
' three variants that share the same dispatch on the cell's DisplayType. For list cell types,
' GetLabelSizeForListCell first decides how many cells to fill, GetLabelInfoForListCell resolves
' the label text, and GetLabelForListCell supplies one label per position. Any cells left over up
' to the absolute value of Element are then blanked. A negative Element is overwritten with minus
' the new size, so the next call knows how many cells the previous list used. DisplayCell does
' nothing unless mEnableExcel is set, and DisplayCellGear addresses cells by absolute row and
' column instead of Offset.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports ATVInterfacesVB
Imports ATVInterfaces
Imports ATVDB2Exchanger
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports ATVPersistanceInterfaces
Imports ATVThermoInfo
Imports HTFSPSF.NET
Imports ATVRecapProfile
Imports ATVBEXStructure

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVApp
    Implements INotifyPropertyChanged

#Region "local fields"
#End Region

#Region "Private properties"

    ''' <summary>
    ''' Sets exactly one of the two ByRef outputs: a comma-separated input fills labelList with
    ''' GetLabel of each part and leaves labelStr alone, while a single name sets only labelStr.
    ''' </summary>
    Private Sub GetLabelInfoForListCell(ByVal labelInput As String, _
                                        ByRef labelList As List(Of String), _
                                        ByRef labelStr As String)

        If labelInput.Contains(",") Then
            Dim labelArray As List(Of String)
            labelArray = ParseStringA(labelInput, ",")
            ' If ParseStringA returns Nothing, labelList keeps whatever the caller passed in,
            ' which is Nothing at every call site here.
            If labelArray IsNot Nothing Then
                labelList = New List(Of String)
                For Each itm As String In labelArray
                    labelList.Add(GetLabel(itm))
                Next
            End If
        Else
            ' The AUTONUMBERVAR name resolves to an empty label rather than going through
            ' GetLabel.
            If labelInput = AUTONUMBERVAR Then
                labelStr = String.Empty
            Else
                labelStr = GetLabel(labelInput)
            End If
        End If

    End Sub

    ''' <summary>
    ''' A negative elem means the size is dynamic and comes from the data, while zero or a positive
    ''' elem is returned unchanged as a fixed size.
    ''' </summary>
    Private Function GetLabelSizeForListCell(ByVal elem As Integer, ByRef labelArrayList As List(Of String)) As Integer

        Dim RetVal As Integer = 0

        If elem < 0 Then
            If labelArrayList IsNot Nothing Then
                ' Takes the largest non-empty size over all named result arrays. For example,
                ' arrays with 4 and 7 non-empty entries give 7, and names with no array are
                ' skipped; a Nothing list or all-missing names give 0.
                For Each itm As String In labelArrayList
                    Dim resArr As ATVArray
                    resArr = ResultArrays(itm)

                    If resArr Is Nothing Then
                        Continue For
                    Else

                        Dim tmpSize As Integer

                        tmpSize = resArr.GetNonEmptySize()
                        If tmpSize > RetVal Then
                            RetVal = tmpSize
                        End If

                    End If

                Next
            End If
        Else
            RetVal = elem
        End If

        Return RetVal

    End Function

    Private Sub DisplayCell(ByRef myCell As clsExcelCell)
        ' When spreadsheet output is disabled, the cell and its Element are left untouched.
        If Not mEnableExcel Then
            Return
        End If
        With myCell
            Select Case .DisplayType
                Case ExcelCellTypeENM.CT_NAME_VALUE
                    .xlCell.Value = GetLabel(.Name)
                Case ExcelCellTypeENM.CT_LIST_NAME_VALUE, ExcelCellTypeENM.CT_LIST_VALUE_INCOLS
                    ' With no array list and a fixed Element of 0, the list cell is treated as a
                    ' single plain label.
                    If (.LabelArrayList Is Nothing) And (.Element = 0) Then
                        .xlCell.Value = GetLabel(.Name)
                    Else
                        Dim size As Integer
                        size = GetLabelSizeForListCell(.Element, .LabelArrayList)

                        Dim labels As List(Of String) = Nothing
                        Dim labels1 As String = Nothing

                        GetLabelInfoForListCell(.Name, labels, labels1)

                        ' A size of 0 or 1 writes nothing here and leaves Element unchanged.
                        If size > 1 Then
                            If .DisplayType = ExcelCellTypeENM.CT_LIST_NAME_VALUE Then
                                ' CT_LIST_NAME_VALUE grows downward from the anchor cell, one row
                                ' per label.
                                For cnt As Integer = 1 To size
                                    .xlCell.Offset(cnt - 1, 0).Value2 = GetLabelForListCell(labels, labels1, cnt)
                                Next
                                ' Blanks the cells a previous, longer list occupied. For example,
                                ' with Element -5 and a new size of 3, cells 4 and 5 are cleared
                                ' and Element becomes -3.
                                If size < Math.Abs(.Element) Then
                                    For cnt As Integer = size + 1 To Math.Abs(.Element)
                                        .xlCell.Offset(cnt - 1, 0).Value2 = String.Empty
                                    Next
                                End If
                            Else
                                ' CT_LIST_VALUE_INCOLS grows to the right, one column per label.
                                For cnt As Integer = 1 To size
                                    .xlCell.Offset(0, cnt - 1).Value2 = GetLabelForListCell(labels, labels1, cnt)
                                Next
                                If size < Math.Abs(.Element) Then
                                    For cnt As Integer = size + 1 To Math.Abs(.Element)
                                        .xlCell.Offset(0, cnt - 1).Value2 = String.Empty
                                    Next
                                End If
                            End If
                            ' Only dynamic cells record their size, so a fixed positive Element is
                            ' never changed and keeps blanking up to the same count.
                            If .Element < 0 Then
                                .Element = -size
                            End If

                        End If
                    End If
                Case ExcelCellTypeENM.CT_NAME
                    .xlCell.Value = GetCaption(.Name, False)
                Case ExcelCellTypeENM.CT_VALUE
                    .xlCell.Value = GetCaption(.Name, True)
                Case ExcelCellTypeENM.CT_DRAWING, ExcelCellTypeENM.CT_DRAWINGEX
                    ' Clears the anchor cell's text before the drawing routine renders into it.
                    .xlCell.Value = ""
                    DisplayDrawingForExecel(myCell)
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Same logic as DisplayCell but without the mEnableExcel check. Cells are written through the
    ''' sheet by absolute row and column rather than by Offset.
    ''' </summary>
    Private Sub DisplayCellGear(ByRef myCell As clsExcelCell)
        With myCell
            Select Case .DisplayType
                Case ExcelCellTypeENM.CT_NAME_VALUE

                    .xlCell.Value = GetLabel(.Name)

                Case ExcelCellTypeENM.CT_LIST_NAME_VALUE, ExcelCellTypeENM.CT_LIST_VALUE_INCOLS
                    If (.LabelArrayList Is Nothing) And (.Element = 0) Then
                        .xlCell.Value = GetLabel(.Name)
                    Else
                        Dim size As Integer
                        size = GetLabelSizeForListCell(.Element, .LabelArrayList)

                        Dim labels As List(Of String) = Nothing
                        Dim labels1 As String = Nothing

                        GetLabelInfoForListCell(.Name, labels, labels1)

                        Dim rIdx As Integer
                        Dim cIdx As Integer

                        If size > 1 Then
                            ' The anchor position is captured once so every write in the loops is
                            ' relative to the original cell.
                            rIdx = .xlCell.Row
                            cIdx = .xlCell.Column

                            If .DisplayType = ExcelCellTypeENM.CT_LIST_NAME_VALUE Then
                                For cnt As Integer = 1 To size
                                    ' Row grows with cnt, so labels go downward from the anchor,
                                    ' matching the Offset(cnt - 1, 0) layout in DisplayCell.
                                    .xlCell.Sheet.Cell(rIdx + cnt - 1, cIdx).Value = GetLabelForListCell(labels, labels1, cnt)
                                Next

                                If size < Math.Abs(.Element) Then
                                    For cnt As Integer = size + 1 To Math.Abs(.Element)
                                        .xlCell.Sheet.Cell(rIdx + cnt - 1, cIdx).Value = String.Empty
                                    Next
                                End If
                            Else
                                For cnt As Integer = 1 To size
                                    ' Column grows with cnt, so labels go rightward from the
                                    ' anchor.
                                    .xlCell.Sheet.Cell(rIdx, cIdx + cnt - 1).Value = GetLabelForListCell(labels, labels1, cnt)
                                Next
                                If size < Math.Abs(.Element) Then
                                    For cnt As Integer = size + 1 To Math.Abs(.Element)
                                        .xlCell.Sheet.Cell(rIdx, cIdx + cnt - 1).Value = String.Empty
                                    Next

                                End If
                            End If

                            ' As in DisplayCell, storing minus the size lets the next call blank
                            ' any surplus cells from this run.
                            If .Element < 0 Then
                                .Element = -size
                            End If
                        End If
                    End If
                Case ExcelCellTypeENM.CT_NAME
                    .xlCell.Value = GetCaption(.Name, False)
                Case ExcelCellTypeENM.CT_VALUE
                    .xlCell.Value = GetCaption(.Name, True)
                Case ExcelCellTypeENM.CT_DRAWING, ExcelCellTypeENM.CT_DRAWINGEX
                    .xlCell.Value = ""
                    ' The drawing is rendered by the Gear-specific routine, unlike
                    ' DisplayCellGearEx, which uses DisplayDrawingForExecel.
                    DisplayDrawingForExecelGear(myCell)
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Mirrors DisplayCell's Offset-based writes and drawing call but omits the mEnableExcel check,
    ''' so it always writes to the cell.
    ''' </summary>
    Private Sub DisplayCellGearEx(ByRef myCell As clsExcelCell)
        With myCell
            Select Case .DisplayType
                Case ExcelCellTypeENM.CT_NAME_VALUE

                    .xlCell.Value = GetLabel(.Name)

                Case ExcelCellTypeENM.CT_LIST_NAME_VALUE, ExcelCellTypeENM.CT_LIST_VALUE_INCOLS
                    If (.LabelArrayList Is Nothing) And (.Element = 0) Then
                        .xlCell.Value = GetLabel(.Name)
                    Else
                        Dim size As Integer
                        size = GetLabelSizeForListCell(.Element, .LabelArrayList)

                        Dim labels As List(Of String) = Nothing
                        Dim labels1 As String = Nothing

                        GetLabelInfoForListCell(.Name, labels, labels1)

                        ' A size of 0 or 1 skips the writes and leaves Element as it was.
                        If size > 1 Then
                            If .DisplayType = ExcelCellTypeENM.CT_LIST_NAME_VALUE Then
                                For cnt As Integer = 1 To size
                                    .xlCell.Offset(cnt - 1, 0).Value2 = GetLabelForListCell(labels, labels1, cnt)
                                Next
                                ' Clears cells beyond the new size up to the previous count held
                                ' in Element, then records the new size when Element is negative.
                                If size < Math.Abs(.Element) Then
                                    For cnt As Integer = size + 1 To Math.Abs(.Element)
                                        .xlCell.Offset(cnt - 1, 0).Value2 = String.Empty
                                    Next
                                End If
                            Else
                                For cnt As Integer = 1 To size
                                    .xlCell.Offset(0, cnt - 1).Value2 = GetLabelForListCell(labels, labels1, cnt)
                                Next
                                If size < Math.Abs(.Element) Then
                                    For cnt As Integer = size + 1 To Math.Abs(.Element)
                                        .xlCell.Offset(0, cnt - 1).Value2 = String.Empty
                                    Next
                                End If
                            End If

                            If .Element < 0 Then
                                .Element = -size
                            End If
                        End If
                    End If
                Case ExcelCellTypeENM.CT_NAME
                    .xlCell.Value = GetCaption(.Name, False)
                Case ExcelCellTypeENM.CT_VALUE
                    .xlCell.Value = GetCaption(.Name, True)
                Case ExcelCellTypeENM.CT_DRAWING, ExcelCellTypeENM.CT_DRAWINGEX
                    .xlCell.Value = ""

                    ' Uses the same drawing routine as DisplayCell, not the Gear variant.
                    DisplayDrawingForExecel(myCell)
            End Select
        End With

    End Sub

#End Region

End Class
