' Ties an ATVArray's values to Excel cells, kept in two keyed collections: mExcelCells for plain
' cells and mExcelGearCells for gear cells. AddToExcelCellsGearEx registers a gear cell under a
' key made from sheet, column and row. Depending on mApp.Status, it then either draws a border or
' calls GetValueFromExcel, and finally displays the cell. The refresh methods walk one collection
' and redisplay either every cell or only those bound to one element; the gear variants lift sheet
' protection first and restore it afterwards. GetValueByComment turns a display type and an
' element range into the strings to show.
Option Strict Off
Option Explicit On
Imports System.Math
Imports ATVPropertiesHelper

Partial Public Class ATVArray
    Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVArray


    Sub AddToExcelCellsGearEx(ByVal sheetID As String, ByRef xlCell As Object, ByRef DisplayType As Short, ByRef Element As Short, Optional elemStart As Integer = 0, Optional elemEnd As Integer = 0, Optional compositeUnitComment As String = "", Optional showValue As Boolean = True)
        If mApp Is Nothing Then Exit Sub
        Dim obj As clsExcelCell
        Dim key As String

        'add reference in range
        With xlCell
            ' Column and row are each zero-padded to four digits, so sheet "S1", column 3, row 12
            ' gives the key "S100030012".
            key = sheetID & Format(.Column, "0000") & Format(.Row, "0000")
        End With

        ' A cell registered earlier at the same sheet position is dropped, so the new registration
        ' replaces it rather than sitting beside it.
        obj = mExcelGearCells.Item(key)
        If (Not obj Is Nothing) Then
            mExcelGearCells.Remove(key)
        End If

        obj = mExcelGearCells.Add(xlCell, "", DisplayType, Element, elemStart, elemEnd, key, compositeUnitComment, Nothing)
        ' With status 200 the cell is only decorated with border colour index 5; with status 100
        ' the array instead takes its value from the cell. Any other status does neither.
        If (mApp.Status = 200) Then
            With obj
                ' Only the last two decimal digits choose the type, so DisplayType 111 is treated
                ' like 11 (&HB). Type &HB gets no border on list arrays.
                Select Case DisplayType Mod 100
                    Case &HB
                        If mCategory <> AtvDataType.adList Then
                            .xlCell.BorderAround(ColorIndex:=5)
                        End If
                    Case &HD
                        With .xlCell
                            .BorderAround(ColorIndex:=5)
                        End With
                End Select
            End With
        ElseIf (mApp.Status = 100) Then
            GetValueFromExcel(obj)
        End If

        ' With showValue False the cell stays registered but nothing is written to it now.
        If (Not showValue) Then Exit Sub
        DisplayExcel(obj)

    End Sub

    Sub RemoveRange(ByRef sKey As String)
        ' Keys shorter than eight characters are ignored. The last four characters are cut off
        ' before lookup, so "S1000300120005" removes the entry "S100030012".
        If String.IsNullOrEmpty(sKey) OrElse sKey.Length < 8 Then Exit Sub
        Dim s As String
        s = sKey.Substring(0, sKey.Length - 4)
        mExcelCells.Remove(s)
    End Sub

    ''' <summary>
    ''' Same trimming as RemoveRange, but applied to the gear collection.
    ''' </summary>
    Sub RemoveRangeGear(ByRef sKey As String)
        If String.IsNullOrEmpty(sKey) OrElse sKey.Length < 8 Then Exit Sub
        Dim s As String
        s = sKey.Substring(0, sKey.Length - 4)
        mExcelGearCells.Remove(s)
    End Sub

    ''' <summary>
    ''' Only the plain collection is disposed and recreated; gear cells are kept.
    ''' </summary>
    Sub ClearExcel()
        If (Not mExcelCells Is Nothing) Then
            mExcelCells.Dispose()
        End If
        mExcelCells = Nothing
        mExcelCells = New clsExcelCells
    End Sub

    ''' <summary>
    ''' An nIndex of 0 redraws every cell, and any other value redraws only the cells whose Element
    ''' equals it. Unlike the gear refresh, this does nothing while mApp.EnableExcel is off.
    ''' </summary>
    Sub RefreshExcel(Optional ByRef nIndex As Short = 0) Implements ATVInterfacesVB.IATVArray.RefreshExcel
        Dim obj As clsExcelCell
        If mApp Is Nothing Then Exit Sub
        If (Not mApp.EnableExcel) Then Exit Sub
        If (mExcelCells.Count = 0) Then Exit Sub
        If (nIndex = 0) Then
            For Each obj In mExcelCells.Values()
                DisplayExcel(obj)
            Next
        Else
            For Each obj In mExcelCells.Values()
                If obj.Element = nIndex Then
                    DisplayExcel(obj)
                End If
            Next
        End If
    End Sub

    Sub RefreshExcelGear(Optional ByRef nIndex As Short = 0) Implements ATVInterfacesVB.IATVArray.RefreshExcelGear
        Dim obj As clsExcelCell
        If mApp Is Nothing Then Exit Sub
        If (mExcelGearCells.Count = 0) Then Exit Sub

        ' Protection is restored only when this method lifted it, so sheets that were unlocked on
        ' entry stay unlocked.
        Dim bLocked As Boolean = True

        If (mApp.IsSheetsLocked) Then
            mApp.UnProtectedSheets()
        Else
            bLocked = False
        End If

        If (nIndex = 0) Then
            For Each obj In mExcelGearCells.Values()
                DisplayExcelGear(obj)
            Next
            If (bLocked) Then mApp.ProtectedSheets()
        Else
            For Each obj In mExcelGearCells.Values()
                If obj.Element = nIndex Then
                    DisplayExcelGear(obj)
                End If
            Next
            If (bLocked) Then mApp.ProtectedSheets()
        End If
    End Sub

    ''' <summary>
    ''' Identical to RefreshExcelGear, except that gear cells are drawn through DisplayExcel instead
    ''' of DisplayExcelGear.
    ''' </summary>
    Sub RefreshExcelGearEx(Optional ByRef nIndex As Short = 0)
        Dim obj As clsExcelCell
        If mApp Is Nothing Then Exit Sub
        If (mExcelGearCells.Count = 0) Then Exit Sub

        Dim bLocked As Boolean = True
        If (mApp.IsSheetsLocked) Then
            mApp.UnProtectedSheets()
        Else
            bLocked = False
        End If

        If (nIndex = 0) Then
            For Each obj In mExcelGearCells.Values()
                DisplayExcel(obj)
            Next
            If (bLocked) Then mApp.ProtectedSheets()
        Else
            For Each obj In mExcelGearCells.Values()
                If obj.Element = nIndex Then
                    DisplayExcel(obj)
                End If
            Next
            If (bLocked) Then mApp.ProtectedSheets()
        End If
    End Sub

    ''' <summary>
    ''' Builds the display strings for one cell. &amp;HB gives one element's value, &amp;HD gives
    ''' one input only for list arrays, and &amp;H15 gives a range, all elements, or a single
    ''' element, depending on elem.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Overridable Function GetValueByComment(nType As Integer, elem As Integer, elemStart As Integer, elemEnd As Integer) As List(Of String)
        Dim n As Short
        Dim nTotal As Short
        Dim nEnd As Short
        Dim nStart As Short
        Dim rtv As New List(Of String)
        Select Case (nType Mod 100)
            Case &HB 'single cell
                Select Case mCategory
                    Case AtvDataType.adList
                        rtv.Add(Text(elem))
                    Case AtvDataType.adVocab
                        rtv.Add(mApp.GetLabel(szValues(elem)))
                    Case Else
                        rtv.Add(szValues(elem))
                End Select
            Case &HD 'gear single cell
                If mCategory = AtvDataType.adList Then
                    rtv.Add(szInputs(elem))
                End If
            Case &H15 'gear range cell
                ' A range request is honoured only when elem is 0 and 0 < elemStart < elemEnd.
                ' elemEnd is clamped to the filled size, while nEnd keeps the requested end for
                ' padding. Example: start 2, end 6 and 4 filled give elements 2 to 4, then two
                ' empty strings for 5 and 6.
                If elem = 0 And elemStart > 0 And elemEnd > 0 And elemEnd > elemStart Then
                    'non repeat array
                    nTotal = GetNonEmptySize()
                    nEnd = elemEnd
                    If elemEnd > nTotal Then
                        elemEnd = nTotal
                    End If
                    Select Case mCategory
                        Case AtvDataType.adList
                            For n = elemStart To elemEnd
                                rtv.Add(Text(n)) '- starts with 1 'value start with 0
                            Next
                        Case AtvDataType.adVocab
                            For n = elemStart To elemEnd
                                rtv.Add(mApp.GetLabel(szInputs(n))) '- starts with 1 'value start with 0
                            Next
                        Case AtvDataType.adString
                            For n = elemStart To elemEnd
                                ' String entries that begin with a tab are skipped, so the result
                                ' can be shorter than the range.
                                If (Left(mInputs(n - 1), 1) <> vbTab) Then rtv.Add(mInputs(n - 1))
                            Next
                        Case Else
                            ' TrimAll runs on the filled size before mBuf is read.
                            TrimAll(nTotal)
                            For n = elemStart To elemEnd
                                rtv.Add(mBuf(n - 1)) '- starts with 1 'value start with 0
                            Next
                    End Select

                    If nEnd > nTotal Then
                        For n = Max(nTotal + 1, elemStart) To nEnd
                            rtv.Add(String.Empty) '- starts with 1 'value start with 0
                        Next
                    End If
                ElseIf elem < 1 Then
                    ' Reached for negative elem, and for elem 0 without a valid range. Abs(elem)
                    ' is the minimum length: elem -5 with 3 filled elements gives 3 values plus 2
                    ' empty strings, while elem 0 adds no padding.
                    nEnd = Abs(elem)
                    'get all elements
                    nTotal = GetNonEmptySize()

                    Select Case mCategory
                        Case AtvDataType.adList
                            For n = 1 To nTotal
                                rtv.Add(Text(n)) '- starts with 1 'value start with 0
                            Next
                        Case AtvDataType.adVocab
                            For n = 1 To nTotal
                                rtv.Add(mApp.GetLabel(szInputs(n))) '- starts with 1 'value start with 0
                            Next
                        Case AtvDataType.adString
                            For n = 1 To nTotal
                                If (Left(mInputs(n - 1), 1) <> vbTab) Then rtv.Add(mInputs(n - 1))
                            Next

                        Case Else
                            TrimAll(nTotal)
                            For n = 1 To nTotal
                                rtv.Add(mBuf(n - 1)) '- starts with 1 'value start with 0
                            Next
                    End Select

                    If nEnd > nTotal Then
                        For n = nTotal + 1 To nEnd
                            rtv.Add(String.Empty) '- starts with 1 'value start with 0
                        Next
                    End If
                Else 'elem > 0 then
                    'start value (first number)
                    nStart = elem
                    ' A positive elem picks exactly that one element.
                    Select Case mCategory
                        Case AtvDataType.adList
                            rtv.Add(Text(nStart)) '- starts with 1 'value start with 0
                        Case AtvDataType.adVocab
                            rtv.Add(mApp.GetLabel(szInputs(nStart))) '- starts with 1 'value start with 0
                        Case Else
                            rtv.Add(TrimMe(nStart)) '- starts with 1 'value start with 0
                    End Select
                End If
        End Select

        ' An empty result gives Nothing rather than an empty list, for example type &HD on a
        ' non-list array or an unrecognised type.
        If (rtv.Count = 0) Then Return Nothing
        Return rtv
    End Function

End Class
