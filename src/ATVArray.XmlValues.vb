' Reads and writes the element values of an ATVArray: loading them from an XML values section,
' saving them into one, taking single values from an Excel cell or as pure-SI strings, and
' counting or clearing the values of one stream. Element numbers passed between these methods are
' 1-based, while the backing arrays (mInputs, mSource, mText, mInputsPureSI and the rest) are
' 0-based, so reads and writes use index - 1. Loading accepts two layouts, one arrayvalue element
' per value or comma-joined valueslist/sourcelist/textlist attributes, and SaveValuesSection
' chooses between them from the application name and SaveAsNonMultiStream. A stream spans
' m_SetsPerStream * mSizePerSet consecutive elements.
Option Strict Off
Option Explicit On

Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports ATVDataServer.modCommon
Imports ATVDataServer.ATVNameSpace
Imports ATVINTERFACESLib
Imports ATVInterfacesVB
Imports ATVInterfacesVB.ATVInterfaces
Imports System.ComponentModel
Imports System.Linq
Imports System.Xml

Partial Public Class ATVArray
    Implements ATVPersistence
    Implements ATVInterfacesVB.IATVArray


    ''' <summary>
    ''' Copies one Excel cell into this array according to the cell's display type. Only the last
    ''' two digits of DisplayType are used, so 211 and 11 both take the first case. Case 11 writes
    ''' the cell text for any category except list and vocab. Case 13 writes only for lists. Case 12
    ''' sets the unit of measure after ReplaceUnitSpecialCode.
    ''' </summary>
    Private Sub GetValueFromExcel(ByRef myCell As clsExcelCell)
        'use the new data types for list, vocab, optionpushbutton, and checkbox
        With myCell
            Select Case (.DisplayType Mod 100)
                Case 11
                    Select Case mCategory
                        Case AtvDataType.adList
                        Case AtvDataType.adVocab
                        Case Else
                            Me.szInputs(CType(.Element, Short)) = CStr(.xlCell.Value)
                    End Select
                Case 13 ' OptionPushButton
                    If mCategory <> AtvDataType.adList Then Return
                    Me.szInputs(CType(.Element, Short)) = CStr(.xlCell.Value)
                Case 12
                    Uom = SpecialCharacterHelper.ReplaceUnitSpecialCode(CStr(.xlCell.Value), True)
            End Select

        End With
    End Sub

    ''' <summary>
    ''' Stores a pure-SI value and derives the value shown to the user by converting it into the
    ''' array's current unit. An empty input, or a variable type with no unit object, is shown
    ''' unchanged. Nothing at all is stored when mApp is Nothing.
    ''' </summary>
    Private Sub SetFieldPureSI(ByVal DatPureSI As String, Optional ByVal Index As Short = 1)
        Dim displayValue As String
        Dim objATVService As ATVInterfacesVB.IATVService
        Dim UomPureSI As ATVUOMCls
        If Not (mApp Is Nothing) Then
            objATVService = mApp.ATVService
            UomPureSI = CType(objATVService.GetUom(mVType), ATVUOMCls)

            If UomPureSI Is Nothing Or DatPureSI = "" Then
                displayValue = DatPureSI
            Else
                With UomPureSI
                    ' Converts from the unit at DefaultUOM(9) to the unit whose index matches
                    ' mUom, then formats the result for the array's category through
                    ' GetStringData.
                    displayValue = modCommon.GetStringData(.ConvertUnit(modCommon.CDouble(DatPureSI), .DefaultUOM(9), .GetUOMIndex(mUom)), mCategory)
                End With
            End If

            ' A scalar-backed array forwards only the display value. The pure-SI value is not kept
            ' in that case.
            If mScalar IsNot Nothing Then
                mScalar.SetField(displayValue)
            Else
                ' Writing past the end grows the array first. Index 5 on a size-3 array calls
                ' SetSize(5), so slot 4 exists for both writes below.
                If Index > mSize Then SetSize(Index, "", False)
                'Save the pure SI value
                mInputsPureSI(Index - 1) = DatPureSI
                mInputs(Index - 1) = displayValue
                If Not mApp Is Nothing Then RefreshExcel(Index)
                If Not mApp Is Nothing Then RefreshExcelGear(Index)
                If Not mControl Is Nothing Then
                    ' Refreshes the bound control on the UI thread. When called from another
                    ' thread, BeginInvoke queues SetData and returns at once, so the control may
                    ' be updated after this method has finished.
                    If System.Windows.Application.Current.Dispatcher.CheckAccess() Then
                        mControl.SetData(mVName, Index)
                    Else

                        System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub() mControl.SetData(mVName, Index))
                    End If
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores only the pure-SI text, with no unit conversion and no refresh of the displayed value.
    ''' The index is first translated by GetAbsIndex, and ResetGetAbsIndex is then called with the
    ''' same flag.
    ''' </summary>
    Friend Sub SetPureSIString(ByVal DatPureSI As String, Optional ByVal Index As Short = 1)
        Dim wasAbsIndex As Boolean
        Index = CShort(GetAbsIndex(Index, wasAbsIndex))
        mInputsPureSI(Index - 1) = DatPureSI
        ResetGetAbsIndex(wasAbsIndex)
    End Sub

    ''' <summary>
    ''' Reads one XML values section into the array starting at element i. Because i is ByRef, it
    ''' returns to the caller as the element after the last one written. Child elements are handled
    ''' in document order. A sourcelist uses the value list split by an earlier valueslist element,
    ''' so valueslist has to come before sourcelist, which is the order SaveValuesSection writes
    ''' them.
    ''' </summary>
    Private Function LoadValuesSection(ByRef xmlElem As XElement, ByRef i As Short) As Integer
        Dim tempValue As String
        Dim TempStringArray() As String
        Dim TempStringArray1() As String
        Dim wasAbsIndex As Boolean
        Dim indentX6, indentX5 As String
        Dim j As Short ' for startigIndex used in SetSource and SetTexttag when we load single value
        Dim AbsIndex As Integer
        Dim bRTFIsCompressed As Boolean = False

        indentX6 = vbTab & vbTab & vbTab & vbTab & vbTab & vbTab
        indentX5 = vbTab & vbTab & vbTab & vbTab & vbTab
        ' GetAbsIndex and ResetGetAbsIndex must be called as a pair with the same wasAbsIndex flag.
        AbsIndex = GetAbsIndex(1, wasAbsIndex)
        ' j keeps the section's starting element, so list entries land at j + position while i
        ' moves on.
        j = i

        For Each n As XElement In xmlElem.Nodes.OfType(Of XElement)()
            Select Case n.Name
                Case "arrayvalue"
                    If n.Attribute("value") Is Nothing Then
                        tempValue = String.Empty
                    Else
                        tempValue = n.Attribute("value").Value
                        ' Once an arrayvalue holds "RTFDATA" with text "COMPRESSED", or with no text
                        ' (non-results arrays save none), every later arrayvalue in this element is
                        ' decompressed, while the marker itself stays plain; this pairs with the
                        ' compression in SaveValuesSection.
                        If bRTFIsCompressed Then
                            ' Compressed entries are decompressed before the marker test, which is
                            ' why the marker entry itself, stored plain, is still recognised.
                            tempValue = StringCompressor.Decompress(tempValue)
                        End If
                        If tempValue = "RTFDATA" AndAlso (n.Attribute("text") Is Nothing OrElse n.Attribute("text").Value = "COMPRESSED") Then
                            bRTFIsCompressed = True
                        End If
                    End If
                    tempValue = Replace(tempValue, "&amp;", "&")
                    tempValue = Replace(tempValue, "&gt;", ">") ' hack for broken data in 13.0.pbx
                    tempValue = Replace(tempValue, "&lt;", "<") ' hack for broken data in 13.0.pbx
                    ' The six-character marker is replaced before the five-character one;
                    ' otherwise its first five characters would be consumed by the shorter pattern
                    ' and one stray character would be left.
                    tempValue = Replace(tempValue, "??????", indentX6)
                    tempValue = Replace(tempValue, "?????", indentX5)

                    ' Each SetField call below is wrapped in a save and restore of Source(i), so
                    ' writing the value leaves the element's source as it was loaded. The source
                    ' attribute read further down may then override it.
                    If tempValue = "" Then
                        Dim mSourceLoc As ATVDataSource
                        mSourceLoc = Source(i)
                        SetField(tempValue, i)
                        Source(i) = mSourceLoc
                    Else
                        Select Case Category
                            ' Categories 0 to 2 are parsed with Val, which reads the leading
                            ' number in invariant form and stops at the first non-numeric
                            ' character. For example, "12.5abc" is stored as "12.5" and an
                            ' unparseable string as "0".
                            Case 0, 1, 2
                                Dim mSourceLoc As ATVDataSource
                                mSourceLoc = Source(i)
                                SetField(CStr(Val(tempValue)), i)
                                Source(i) = mSourceLoc
                            Case Else
                                Dim mSourceLoc As ATVDataSource
                                mSourceLoc = Source(i)
                                SetField(tempValue, i)
                                Source(i) = mSourceLoc
                        End Select
                    End If


                    ' Display text is only loaded for results arrays. For numbers, Str adds a
                    ' leading space to non-negative values, so 3 becomes " 3".
                    If m_Type = "results" Then
                        If n.Attribute("text") Is Nothing Then
                            tempValue = String.Empty
                        Else
                            tempValue = CStr(n.Attribute("text").Value)
                        End If
                        If tempValue = "" Then
                            Text(i) = tempValue
                        Else
                            Select Case Category
                                Case 0, 1, 2
                                    Text(i) = Str(Val(tempValue))
                                Case Else
                                    Text(i) = tempValue
                            End Select
                        End If
                    End If


                    ' An absent or unrecognised source attribute leaves the source that the value
                    ' write preserved.
                    Select Case n.Attribute("source")
                        Case "User"
                            Source(i) = ATVDataSource.adUser
                        Case "Calculated"
                            Source(i) = ATVDataSource.adCalculated
                        Case "Default"
                            Source(i) = ATVDataSource.adDefault
                        Case "Simulator"
                            Source(i) = ATVDataSource.adSimulator
                    End Select


                    i = CShort(i + 1)
                Case "valueslist", "sourcelist", "textlist"
                    ' List attributes are capped at 32000 characters before splitting, so any
                    ' entries beyond that point are dropped or cut short.
                    tempValue = n.Attribute("list")
                    tempValue = Replace(tempValue, "&amp;", "&")
                    tempValue = Replace(tempValue, "&gt;", ">") ' hack for broken data in 13.0.pbx
                    tempValue = Replace(tempValue, "&lt;", "<") ' hack for broken data in 13.0.pbx
                    If tempValue IsNot Nothing Then
                        If tempValue.Length > 32000 Then
                            tempValue = tempValue.Substring(0, 32000)
                        End If
                    End If
                    TempStringArray = Split(tempValue, ",")
                    ' Grows the array only when the highest list index exceeds mSize and still
                    ' fits in a Short. Six entries give UBound 5, so a size-3 array becomes size
                    ' 5.
                    If UBound(TempStringArray) < 32767 AndAlso UBound(TempStringArray) > mSize Then
                        SetSize(CShort(UBound(TempStringArray)), "", False)
                    End If

                    Select Case n.Name
                        Case "valueslist"
                            ' For variables whose name contains "Msg", entries end in ";" and are
                            ' joined by ";,", so splitting on ";," keeps commas inside a message.
                            ' The loop restores the ";" that the split removed. The final piece,
                            ' after the last separator, is left as it is.
                            If InStr(1, mVName, "Msg") > 0 Then
                                Dim j1 As Integer

                                TempStringArray1 = Split(tempValue, ";,")

                                For j1 = 0 To TempStringArray1.Length - 2 ' Last element is empty. we don't need this
                                    TempStringArray1(j1) = TempStringArray1(j1) + ";"
                                Next
                            Else
                                TempStringArray1 = Split(tempValue, ",")
                            End If
                        ' Handles both sources and values. Sources are applied first, then each
                        ' value from the valueslist split is written with that source preserved.
                        Case "sourcelist"
                            Dim jSource As Short
                            Dim iStartingIndex As Short
                            Dim iEndingIndex As Short

                            iStartingIndex = CShort(LBound(TempStringArray))
                            iEndingIndex = CShort(UBound(TempStringArray))

                            For jSource = iStartingIndex To iEndingIndex
                                Select Case TempStringArray(jSource)
                                    Case "User"
                                        Source(j + jSource) = ATVDataSource.adUser
                                    Case "Calculated"
                                        Source(j + jSource) = ATVDataSource.adCalculated
                                    Case "Default"
                                        Source(j + jSource) = ATVDataSource.adDefault
                                    Case "Simulator"
                                        Source(j + jSource) = ATVDataSource.adSimulator
                                End Select
                            Next

                            Dim TempStringLocal As String
                            Dim bListIsCompressed As Boolean = False
                            For jSource = LBound(TempStringArray1) To UBound(TempStringArray1)
                                If TempStringArray1(jSource) = "" Then
                                    Dim mSourceLoc As ATVDataSource
                                    mSourceLoc = Source(j + jSource)
                                    SetField(TempStringArray1(jSource), CShort(j + jSource))
                                    Source(j + jSource) = mSourceLoc
                                Else
                                    Select Case Category
                                        Case 0, 1, 2
                                            Dim mSourceLoc As ATVDataSource
                                            mSourceLoc = Source(j + jSource)

                                            SetField(CStr(Val(TempStringArray1(jSource))), CShort(j + jSource))
                                            Source(j + jSource) = mSourceLoc
                                        Case Else
                                            Select Case mApp.Name
                                                ' For these applications, string values were saved
                                                ' with commas escaped and with entries after an
                                                ' "RTFDATA" entry compressed, so both steps are
                                                ' undone here in the reverse order.
                                                Case "Aple", "Fire", "PlateFin", "Tasc", "Acol", "CoilWound"
                                                    Dim mSourceLoc As ATVDataSource
                                                    mSourceLoc = Source(j + jSource)
                                                    TempStringLocal = TempStringArray1(jSource)
                                                    If bListIsCompressed Then
                                                        TempStringLocal = StringCompressor.Decompress(TempStringLocal)
                                                    End If
                                                    If TempStringLocal = "RTFDATA" Then
                                                        bListIsCompressed = True
                                                    End If
                                                    TempStringLocal = Replace(TempStringLocal, "??????", indentX6)
                                                    TempStringLocal = Replace(TempStringLocal, "?????", indentX5)
                                                    TempStringLocal = Replace(TempStringLocal, "???", ",")
                                                    SetField(TempStringLocal, CShort(j + jSource))
                                                    Source(j + jSource) = mSourceLoc
                                                Case Else
                                                    Dim mSourceLoc As ATVDataSource
                                                    mSourceLoc = Source(j + jSource)

                                                    SetField(TempStringArray1(jSource), CShort(j + jSource))
                                                    Source(j + jSource) = mSourceLoc
                                            End Select
                                    End Select
                                End If
                            Next
                            ' Moves i past the list. A 4-entry list starting at j = 1 leaves i =
                            ' 5.
                            i = CShort(j + UBound(TempStringArray) - LBound(TempStringArray) + 1)
                            ' Arrays saved with a smaller per-set size are reshaped once their
                            ' values are in place.
                            If mOldSizePerSet > 0 And mOldSizePerSet < mSizePerSet Then UpgradeArray()
                        Case "textlist"
                            Dim jText As Short
                            ' Text lists are ignored for non-results arrays, and in that case i is
                            ' not advanced.
                            If m_Type = "results" Then
                                For jText = LBound(TempStringArray) To UBound(TempStringArray)
                                    If TempStringArray(jText) = "" Then
                                        Text(j + jText) = CStr(TempStringArray(jText))
                                    Else
                                        Select Case Category
                                            Case 0, 1, 2
                                                Text(j + jText) = Str(Val(TempStringArray(jText)))
                                            Case Else
                                                Text(j + jText) = TempStringArray(jText)
                                        End Select
                                    End If
                                Next
                                i = CShort(j + UBound(TempStringArray) - LBound(TempStringArray) + 1)
                            End If
                    End Select
            End Select
        Next
        ResetGetAbsIndex(wasAbsIndex)
    End Function

    ''' <summary>
    ''' Counts the non-empty inputs between the 1-based elements iStart and iEnd. When iEnd is
    ''' beyond mSize, the scan starts from mInputs.Count instead. The result is a count, not the
    ''' position of the last filled element.
    ''' </summary>
    Public Function GetNonEmptyStreamSize(ByRef iStart As Short, ByRef iEnd As Short) As Short
        Dim j As Short
        Dim iLast As Short = iEnd
        GetNonEmptyStreamSize = 0
        If iLast > mSize Then
            iLast = CShort(mInputs.Count)
        End If
        For j = iLast To iStart Step -1
            If mInputs(j - 1) <> "" Then
                GetNonEmptyStreamSize = CShort(GetNonEmptyStreamSize + 1)
            End If
        Next
    End Function

    ''' <summary>
    ''' Counts the non-empty inputs of one 1-based stream. With m_SetsPerStream = 2 and mSizePerSet
    ''' = 3, stream 2 covers elements 7 to 12.
    ''' </summary>
    Public Function GetNonEmptyStreamSize2(ByVal iStream As Integer) As Integer
        Dim iStartingIndex As Short
        Dim iEndingIndex As Short
        iStartingIndex = CShort((m_SetsPerStream * mSizePerSet * (iStream - 1)) + 1)
        iEndingIndex = CShort(m_SetsPerStream * mSizePerSet * iStream)
        GetNonEmptyStreamSize2 = GetNonEmptyStreamSize(iStartingIndex, iEndingIndex)
    End Function

    ''' <summary>
    ''' Writes elements iStart to iEnd into valueElem, either as one arrayvalue element each or as
    ''' comma-joined list attributes. For the six named applications with SaveAsNonMultiStream off,
    ''' only the lists are written. With it on, and for every other application, only the arrayvalue
    ''' elements are written. The return value is always 0.
    ''' </summary>
    Private Function SaveValuesSection(ByRef xmldoc As XmlDocument, ByRef valueElem As XmlElement, ByRef iStart As Short, ByRef iEnd As Short) As Integer
        Dim nodeNewArrayValue As XmlElement
        Dim nodeValuesList As XmlElement
        Dim nodeSourceList As XmlElement
        Dim nodeTextList As XmlElement
        Dim tValueList As String
        Dim tSourceList As String
        Dim tTextList As String
        Dim i As Integer
        Dim tStringValue As String
        Dim indentX6, indentX5 As String
        Dim tIndent As String
        Dim objATVService As ATVInterfacesVB.IATVService
        Dim tstring As String
        Dim bRTFIsCompressed As Boolean = False


        If xmldoc Is Nothing Or valueElem Is Nothing Then
            Return 0
        End If

        nodeValuesList = CType(xmldoc.CreateElement("valueslist"), XmlElement)

        nodeSourceList = CType(xmldoc.CreateElement("sourcelist"), XmlElement)
        nodeTextList = CType(xmldoc.CreateElement("textlist"), XmlElement)
        tValueList = String.Empty
        tSourceList = String.Empty
        tTextList = String.Empty

        objATVService = mApp.ATVService

        For i = iStart To iEnd
            nodeNewArrayValue = CType(xmldoc.CreateElement("arrayvalue"), XmlElement)

            ' adSimulator is written as "User", so after a reload such elements read back as
            ' adUser.
            Select Case mSource(i - 1)
                Case ATVDataSource.adDefault

                    nodeNewArrayValue.SetAttribute("source", "Default")
                    tSourceList = tSourceList & "Default" & ","
                Case ATVDataSource.adCalculated

                    nodeNewArrayValue.SetAttribute("source", "Calculated")
                    tSourceList = tSourceList & "Calculated" & ","
                Case ATVDataSource.adUser

                    nodeNewArrayValue.SetAttribute("source", "User")
                    tSourceList = tSourceList & "User" & ","
                Case ATVDataSource.adSimulator

                    nodeNewArrayValue.SetAttribute("source", "User")
                    tSourceList = tSourceList & "User" & ","
            End Select

            'added to prevent the error in file save then reload
            Select Case mCategory
                ' String values are escaped so that LoadValuesSection can undo the changes. A run
                ' of six tabs becomes the six-character marker, or else a run of five becomes the
                ' five-character one. When neither is present, the leading spaces are measured and
                ' the " "+Chr(30) and "-"+Chr(16) pairs are rewritten.
                Case AtvDataType.adString
                    indentX6 = vbTab & vbTab & vbTab & vbTab & vbTab & vbTab
                    indentX5 = vbTab & vbTab & vbTab & vbTab & vbTab

                    tStringValue = objATVService.StripChr34(szValues(CShort(i)))

                    If InStr(1, tStringValue, indentX6) <> 0 Then
                        tStringValue = Replace(tStringValue, indentX6, "??????")
                    ElseIf InStr(1, tStringValue, indentX5) <> 0 Then
                        tStringValue = Replace(tStringValue, indentX5, "?????")
                    Else
                        ' tIndent holds as many spaces as lead the value. For example, "  ab"
                        ' gives two, and these are prepended below unless the application is
                        ' Teams.
                        If Mid(tStringValue, 1, 1) = " " Then
                            tIndent = New String(" "c, Len(tStringValue) - Len(LTrim(tStringValue)))
                        Else

                            tIndent = ""

                        End If
                        tStringValue = Replace(tStringValue, " " & Chr(30), " |") ' Convert back " " & Chr(30) as " |" 
                        tStringValue = Replace(tStringValue, "-" & Chr(16), "--")
                        Select Case mApp.Name
                            Case "Teams"
                                tIndent = ""
                        End Select
                        tstring = tIndent & tStringValue
                        tStringValue = tstring

                    End If

                    Select Case mApp.Name
                        Case "Aple", "Fire", "PlateFin", "Tasc", "Acol", "CoilWound"
                            ' Commas are escaped because these values will be joined into a
                            ' comma-separated list.
                            If Not objATVService.SaveAsNonMultiStream Then
                                tStringValue = Replace(tStringValue, ",", "???")
                            End If
                    End Select

                    ' Once an entry equal to "RTFDATA" has been written, every later string in
                    ' this section is compressed. The marker entry itself stays plain, because the
                    ' flag is set only after the compression test.
                    If bRTFIsCompressed Then
                        tStringValue = StringCompressor.Compress(tStringValue)
                    End If

                    If tStringValue = "RTFDATA" Then
                        bRTFIsCompressed = True
                    End If

                    nodeNewArrayValue.SetAttribute("value", tStringValue)

                    tValueList += tStringValue & ","
                Case AtvDataType.adInteger, AtvDataType.adBoolean, AtvDataType.adList
                    nodeNewArrayValue.SetAttribute("value", szValues(CShort(i)))
                    tValueList += szValues(CShort(i)) & ","
                Case Else
                    If IsNum(szValues(CShort(i))) Then
                        ' Numbers are written through the type converter of the value's runtime
                        ' type in invariant form. For example, 1.5 is saved as "1.5" even under a
                        ' culture that uses a decimal comma, which matches the invariant Val
                        ' parsing on load.
                        Dim converter As TypeConverter = Global.System.ComponentModel.TypeDescriptor.GetConverter(Values(CShort(i), ""))
                        If converter IsNot Nothing Then
                            tStringValue = converter.ConvertToInvariantString(Values(CShort(i), ""))
                        End If


                        If tStringValue IsNot Nothing Then
                            tStringValue = tStringValue.Trim
                        Else
                            tStringValue = String.Empty
                        End If

                        nodeNewArrayValue.SetAttribute("value", tStringValue)

                        tValueList += tStringValue & ","
                    Else
                        ' A non-numeric entry in a numeric category is saved as an empty value,
                        ' keeping its slot in the list.
                        nodeNewArrayValue.SetAttribute("value", "")
                        tValueList += ","
                    End If
            End Select



            If m_Type = "results" Then
                ' The "COMPRESSED" text on the marker entry is what LoadValuesSection checks to
                ' switch on decompression. The text list still receives the real text.
                If tStringValue = "RTFDATA" Then
                    nodeNewArrayValue.SetAttribute("text", "COMPRESSED")

                Else
                    nodeNewArrayValue.SetAttribute("text", Text(CShort(i)))
                End If

                tTextList += Text(CShort(i)) & ","

            End If

            Select Case mApp.Name
                Case "Aple", "Fire", "PlateFin", "Tasc", "Acol", "CoilWound"
                    If Not objATVService.SaveAsNonMultiStream Then
                    Else
                        valueElem.AppendChild(nodeNewArrayValue)
                    End If
                Case Else
                    valueElem.AppendChild(nodeNewArrayValue)

            End Select
        Next i


        ' save Source List, text list and Value List, only one time.

        Select Case mApp.Name
            Case "Aple", "Fire", "PlateFin", "Tasc", "Acol", "CoilWound"
                If Not objATVService.SaveAsNonMultiStream Then
                    ' Mid drops the trailing comma added after every entry. For example, "1,2,3,"
                    ' becomes "1,2,3".
                    nodeValuesList.SetAttribute("list", Mid(tValueList, 1, Len(tValueList) - 1))
                    nodeSourceList.SetAttribute("list", Mid(tSourceList, 1, Len(tSourceList) - 1))

                    If m_Type = "results" Then
                        nodeTextList.SetAttribute("list", Mid(tTextList, 1, Len(tTextList) - 1))
                    End If

                    valueElem.AppendChild(nodeValuesList)
                    valueElem.AppendChild(nodeSourceList)
                    If m_Type = "results" Then
                        valueElem.AppendChild(nodeTextList)
                    End If
                Else

                End If
        End Select
    End Function


    ''' <summary>
    ''' Clears values in one of three ways. With ZeroSize, every per-element array shrinks to one
    ''' default slot and mSize becomes 0. With a valid stream, only that stream's values, texts,
    ''' pure-SI values, sources and initial values are blanked. Otherwise every array is reallocated
    ''' at its current size. An empty array returns at once without marking anything dirty.
    ''' </summary>
    Public Sub ClearStream(ByRef iStream As Short, Optional ByVal ZeroSize As Boolean = True)
        Dim i As Short
        Dim iStartingIndex As Short
        Dim iEndingIndex As Short
        If mSize = 0 Then
            Exit Sub
        End If
        If ZeroSize Then
            ReDim mInputs(0)

            ReDim mText(0)

            ReDim mInputsPureSI(0)
            ReDim mTextPureSI(0)
            ReDim mSource(0)
            ReDim m_InitialValue(0)
            ReDim mRequiredElement(0)
            ReDim mEnabledElement(0)
            ReDim mStatusElement(0)
            ReDim m_EngineStatus(0)
            ReDim m_ErrorElement(0)
            ReDim m_WarningElement(0)
            mSize = 0
            ' Sets the defaults for the single remaining slot, so status, source and enabled flags
            ' stay readable after zeroing.
            mSource(0) = ATVDataSource.adDefault
            m_EngineStatus(0) = ATVEngineStatus.ATVEngineStatusDefault
            mStatusElement(0) = 1

            mEnabledElement(0) = True

        Else

            If iStream > 0 And m_Streams > 0 And m_SetsPerStream > 0 Then
                ' Fix this code to avoid the error when user clear the array length has changes
                iStartingIndex = CShort((iStream - 1) * m_SetsPerStream * mSizePerSet + 1)
                ' The stream range is clamped to mSize, so the last stream of an array shorter
                ' than its nominal size clears only up to its end. For example, elements 7 to 12
                ' become 7 to 10 when mSize is 10.
                iEndingIndex = CShort(iStream * m_SetsPerStream * mSizePerSet)
                If iEndingIndex > mSize Then iEndingIndex = mSize
                For i = iStartingIndex To iEndingIndex
                    mInputs(i - 1) = ""
                    mText(i - 1) = ""
                    mInputsPureSI(i - 1) = ""
                    mTextPureSI(i - 1) = ""
                    mSource(i - 1) = ATVDataSource.adDefault
                    m_InitialValue(i - 1) = ""
                Next i

            Else

                ' Without stream information, all element data is discarded by reallocation while
                ' the size stays the same. Status, engine status and enabled flags are then
                ' reinitialised, with the enabled flags taken from mEnabled.
                ReDim mInputs(mSize - 1)

                ReDim mText(mSize - 1)

                ReDim mInputsPureSI(mSize - 1)
                ReDim mTextPureSI(mSize - 1)

                ReDim mSource(mSize - 1)
                ReDim m_InitialValue(mSize - 1)

                ReDim mRequiredElement(mSize - 1)
                ReDim mEnabledElement(mSize - 1)
                ReDim mStatusElement(mSize - 1)

                ReDim m_EngineStatus(mSize - 1)
                ReDim m_ErrorElement(mSize - 1)
                ReDim m_WarningElement(mSize - 1)

                For i = 0 To CShort(mSize - 1)
                    m_EngineStatus(i) = ATVEngineStatus.ATVEngineStatusDefault

                    mStatusElement(i) = 1
                    mEnabledElement(i) = mEnabled
                Next i
            End If

        End If


        ' The application is marked dirty only when DoCheck is set and a control is attached.
        If mApp.DoCheck Then
            If Not mControl Is Nothing Then
                mControl.SetAppDirty(mApp) ' marks the application dirty
            End If

        End If

    End Sub
End Class
