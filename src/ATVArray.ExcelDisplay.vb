' Writes this array's values into an Excel worksheet at the cell held by a clsExcelCell, picking a
' layout from DisplayType Mod 100 and a formatting path from mCategory. For Mod 100 = 21 it can
' fill a bounded slice of elements or the whole non-empty array. It fills in a downward or
' sideways direction and blanks cells left over from a longer earlier fill. In the whole-array
' layout it records the new length back into the cell's comment and Element so the next call knows
' how many cells to clear. mApp.EnableExcelChange is turned off before any cell is written and
' back on at the end.
Imports System.Reflection
Imports ATVInterfacesVB

Partial Public Class ATVArray
    Implements ATVINTERFACESLib.ATVPersistence, ATVInterfacesVB.IATVArray

#Region "Friend Methods"
    ''' <summary>
    ''' myCell supplies the target range (xlCell), the layout code (DisplayType) and the element
    ''' selection (Element, ElementStart, ElementEnd). Element may be rewritten here in the
    ''' whole-array layout.
    ''' </summary>
    Friend Sub DisplayExcel(ByRef myCell As clsExcelCell)
        'Display the data on the Excel Worksheet.
        Dim e As Short
        Dim kend As Short
        Dim ebuf As Short
        Dim xlComment As Object
        Dim commentText As String
        Dim atPos As Short
        Dim K As Double
        Dim Str1 As String
        Dim kminus, ekend As Integer
        Dim I As IATVService
        Dim path As String
        Dim fullPath As String
        Dim wks As Object
        Dim numofCol As Short
        Dim flagErrOrient As Boolean
        Dim exportAssembly As Assembly
        Dim exportType As String
        I = mApp.ATVService
        flagErrOrient = False
        ' Every branch below writes to cells, so the flag stays False until the final line of the
        ' method.
        mApp.EnableExcelChange = False
        ' Only the last two digits choose the layout. Hundreds are used further down: 121 and 221
        ' both reach Case 21, and the DisplayType < 200 test then sends 121 downward and 221
        ' across.
        Select Case myCell.DisplayType Mod 100
            Case 11 'Veritical
                Select Case mCategory
                    Case AtvDataType.adList
                        myCell.xlCell.Value2 = Text(myCell.Element)
                    Case AtvDataType.adVocab
                        myCell.xlCell.Value2 = mApp.GetLabel(szValues(myCell.Element))
                    Case Else
                        ' A numeric input is written as a Double so the cell holds a number rather
                        ' than text. Anything TryParse rejects is written as the raw string.
                        If Double.TryParse(szInputs(myCell.Element), K) Then
                            myCell.xlCell.Value2 = K
                        Else
                            myCell.xlCell.Value2 = szInputs(myCell.Element)
                        End If
                End Select
            Case 13 'Combo Vertical
                'Only for list type
                If mCategory <> AtvDataType.adList Then Exit Select
                ' This layout writes to Value instead of Value2, and any category other than a
                ' list leaves the cell unchanged.
                myCell.xlCell.Value = szInputs(myCell.Element)
            Case 21 'Horizonal
                'array case
                If GetNonEmptySize() = 0 Then 'Default input string is vbNullString
                    myCell.xlCell.Value = ""
                    Exit Select
                End If
                ' A slice needs Element = 0 and 0 < ElementStart < ElementEnd. Element = 0 without
                ' a valid range falls to the whole-array branch, which starts from a previous
                ' length of zero.
                If myCell.Element = 0 And myCell.ElementStart > 0 And myCell.ElementEnd > 0 And myCell.ElementEnd > myCell.ElementStart Then
                    'array case. StartingElement defines starting index, SWIndexLabel defines ending index. Use Copy if need to display
                    'the whole array;
                    kminus = myCell.ElementStart
                    ekend = myCell.ElementEnd
                    ebuf = GetNonEmptySize()
                    ' The end is clamped to the filled size. Example: ElementStart 3, ElementEnd 7
                    ' and 5 non-empty entries give ekend 5, so elements 3..5 go to offsets 0..2.
                    If ekend > ebuf Then
                        ekend = ebuf
                    End If
                    If myCell.DisplayType < 200 Then
                        'row case
                        wks = myCell.xlCell
                        Select Case mCategory
                            Case AtvDataType.adList
                                For e = kminus To ekend
                                    ' Text and szInputs are indexed from 1, while mInputs and mBuf
                                    ' are read at e - 1, which makes them zero-based. Keep this
                                    ' offset when changing the loops.
                                    wks.Offset(e - kminus, 0).Value2 = Text(e)
                                Next
                            Case AtvDataType.adVocab
                                For e = kminus To ekend
                                    wks.Offset(e - kminus, 0).Value2 = mApp.GetLabel(szInputs(e))
                                Next
                            Case AtvDataType.adString
                                For e = kminus To ekend
                                    ' An entry beginning with a tab is skipped, and its cell keeps
                                    ' whatever it held before.
                                    If Left(mInputs(e - 1), 1) <> vbTab Then wks.Offset(e - kminus, 0).Value2 = mInputs(e - 1)
                                Next
                            Case Else
                                ' mBuf is read only after TrimAll(ebuf) has run in this branch.
                                ' Keep that order in all three places that do it.
                                TrimAll(ebuf)
                                For e = kminus To ekend
                                    ' IsNum decides whether an entry becomes a numeric cell via
                                    ' CDbl or stays text.
                                    If IsNum(mBuf(e - 1)) = True Then
                                        K = CDbl(mBuf(e - 1))
                                        wks.Offset(e - kminus, 0).Value2 = K
                                    Else
                                        wks.Offset(e - kminus, 0).Value2 = mBuf(e - 1)
                                    End If
                                Next
                        End Select
                        If myCell.ElementEnd > ebuf Then
                            ' These are the cells past the filled size but inside the requested
                            ' range. In the example above, e = 6..7 blanks offsets 3..4. The Max
                            ' keeps the start at kminus when the whole range lies beyond the data,
                            ' because then the first loop wrote nothing.
                            For e = Math.Max(ebuf + 1, kminus) To myCell.ElementEnd
                                wks.Offset(e - kminus, 0).Value2 = ""
                            Next
                        End If
                    Else
                        'column case
                        wks = myCell.xlCell
                        ' This is the same slice logic as above, but it writes across columns with
                        ' Offset(0, n). This path has no separate adString case.
                        Select Case mCategory
                            Case AtvDataType.adList
                                For e = kminus To ekend
                                    wks.Offset(0, e - kminus).Value2 = Text(e)
                                Next
                            Case AtvDataType.adVocab
                                For e = kminus To ekend
                                    wks.Offset(0, e - kminus).Value2 = mApp.GetLabel(szInputs(e))
                                Next
                            Case Else
                                TrimAll(ebuf)
                                For e = kminus To ekend
                                    If IsNum(mBuf(e - 1)) = True Then
                                        K = CDbl(mBuf(e - 1))
                                        wks.Offset(0, e - kminus).Value2 = K
                                    Else
                                        wks.Offset(0, e - kminus).Value2 = mBuf(e - 1)
                                    End If
                                Next
                        End Select
                        If myCell.ElementEnd > ebuf Then
                            For e = Math.Max(ebuf + 1, kminus) To myCell.ElementEnd
                                wks.Offset(0, e - kminus).Value2 = ""
                            Next
                        End If
                    End If
                ElseIf myCell.Element < 1 Then
                    ' A non-positive Element holds minus the number of cells filled last time. For
                    ' example, -8 means eight cells were written previously.
                    kend = Math.Abs(myCell.Element)
                    ' ebuf is the new count. Entry e + 1 (or zero-based e) lands at offset e,
                    ' starting from the anchor cell.
                    ebuf = GetNonEmptySize()
                    If myCell.DisplayType < 200 Then
                        wks = myCell.xlCell
                        Select Case mCategory
                            Case AtvDataType.adList
                                For e = 0 To ebuf - 1
                                    wks.Offset(e, 0).Value2 = Text(e + 1)
                                Next
                            Case AtvDataType.adVocab
                                For e = 0 To ebuf - 1
                                    wks.Offset(e, 0).Value2 = mApp.GetLabel(szInputs(e + 1))
                                Next
                            Case AtvDataType.adString
                                numofCol = 0
                                For e = 0 To ebuf - 1
                                    If Left(mInputs(e), 1) <> vbTab Then
                                        If mInputs(0) = "RTFDATA" Then
                                            Dim args(1) As Object
                                            args(0) = Me
                                            args(1) = e
                                            If exportAssembly Is Nothing Then
                                                exportType = "BelneLia.EDR.Components.ExcelExport.CreateRTFDataHelper"
                                                path = I.GetPath()
                                                fullPath = path & "XEQ\ExcelExport.dll"
                                                exportAssembly = Assembly.LoadFrom(fullPath)
                                            End If
                                            If System.Windows.Application.Current IsNot Nothing Then
                                                System.Windows.Application.Current.Dispatcher.Invoke(New Action(Sub()
                                                                                                                End Sub))
                                            End If
                                        Else
                                            wks.Offset(e, 0).Value2 = mInputs(e)
                                        End If
                                    End If
                                Next
                                If numofCol > 0 Then ebuf = numofCol
                            Case Else
                                TrimAll(ebuf)
                                For e = 0 To ebuf - 1
                                    If IsNum(mBuf(e)) = True Then
                                        K = CDbl(mBuf(e))
                                        wks.Offset(e, 0).Value2 = K
                                    Else
                                        wks.Offset(e, 0).Value2 = mBuf(e)
                                    End If
                                Next
                        End Select
                        If flagErrOrient = False Then
                            If kend > ebuf Then
                                ' Offsets ebuf through kend - 1 held data from the previous fill
                                ' and are blanked. For example, kend 8 with ebuf 5 clears offsets
                                ' 5..7.
                                For e = ebuf + 1 To kend
                                    wks.Offset(e - 1, 0).Value2 = ""
                                Next
                            End If
                        End If
                    Else
                        wks = myCell.xlCell
                        Select Case mCategory
                            Case AtvDataType.adList
                                For e = 0 To ebuf - 1
                                    wks.Offset(0, e).Value2 = Text(e + 1)
                                Next
                            Case AtvDataType.adVocab
                                For e = 0 To ebuf - 1
                                    wks.Offset(0, e).Value2 = mApp.GetLabel(szInputs(e + 1))
                                Next
                            Case Else
                                TrimAll(ebuf)
                                For e = 0 To ebuf - 1
                                    If IsNum(mBuf(e)) = True Then
                                        K = CDbl(mBuf(e))
                                        wks.Offset(0, e).Value2 = K
                                    Else
                                        wks.Offset(0, e).Value2 = mBuf(e)
                                    End If
                                Next
                        End Select
                        ' This is the same clearing of leftover cells as above, done across
                        ' columns for the sideways layout.
                        If kend > ebuf Then
                            For e = ebuf + 1 To kend
                                wks.Offset(0, e - 1).Value2 = ""
                            Next
                        End If
                    End If
                    ' When the length changed, the anchor cell's comment keeps its text up to and
                    ' including the first "@" and gets "-" plus the new count. Element becomes
                    ' -ebuf. Example: 8 to 5 gives "...@-5" and Element -5. If the comment has no
                    ' "@", InStr returns 0 and the text becomes just "-5".
                    If kend <> ebuf Then
                        xlComment = wks.comment
                        commentText = xlComment.Text
                        atPos = InStr(1, commentText, "@")
                        xlComment.Text(Left(commentText, atPos) & "-" & CStr(ebuf))
                        myCell.Element = -ebuf
                    End If
                Else
                    ' A positive Element shows that single entry in the anchor cell. Lists and
                    ' vocab entries are one-based here, as in the loops above.
                    Select Case mCategory
                        Case AtvDataType.adList
                            myCell.xlCell.Value2 = Text(myCell.Element)
                        Case AtvDataType.adVocab
                            myCell.xlCell.Value2 = mApp.GetLabel(szInputs(myCell.Element))
                        Case Else
                            ' A single entry goes through TrimMe and then gets the same IsNum and
                            ' CDbl treatment as the bulk loops.
                            Str1 = TrimMe(myCell.Element) 'One entry down column
                            If IsNum(Str1) Then
                                K = CDbl(Str1)
                                myCell.xlCell.Value2 = K
                            Else
                                myCell.xlCell.Value2 = Str1
                            End If
                    End Select
                End If
            Case Else
                ' Layouts other than 11, 13 and 21 only write the unit of measure, and only for
                ' the adPQ category. For every other category the cell is untouched.
                If mCategory = AtvDataType.adPQ Then
                    ' The second argument, False, is passed to ReplaceUnitSpecialCode as it
                    ' stands. Its effect is set inside that helper.
                    myCell.xlCell.Value2 = SpecialCharacterHelper.ReplaceUnitSpecialCode(mUom, False)
                End If
        End Select


        ' The flag is turned back on only on this normal path through the method.
        mApp.EnableExcelChange = True
    End Sub

#End Region

End Class
