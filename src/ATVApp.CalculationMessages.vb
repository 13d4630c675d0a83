' Turns calculation results into display text for the application object. FlowrateCalc keeps one
' side's total flow, vapor and liquid flow arrays and the two fraction arrays consistent after one
' of them is edited. The message functions read semicolon-separated records from the program's
' result message array. Each record's fields give an item label, a component prefix and a message
' template, all looked up through mService. FillValueFields then walks the template recursively
' and replaces each placeholder with a record value converted to the current unit set; when no
' placeholder gets a value, most programs fall back to AppendMsg. FillValueFields shares the
' bCheckState field across its recursion and resets it only when started at position 1.
Imports ATVCalculationEngineLib
Imports ATVPropertySystem1Lib
Imports BelneLia.EDR.Resources
Imports DatabaseManager

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVApp
    Implements System.ComponentModel.INotifyPropertyChanged

    'Flow Rate calculation
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Item names the array that was edited: 2 is liquid flow, 3 is vapor fraction, 4 is liquid
    ''' fraction and anything else is vapor flow. The other three arrays are resized to that array's
    ''' size and recomputed entry by entry from it and the total FlRa&lt;Side&gt;. Example with a
    ''' total of 100: liquid 40 gives vapor 60, vapor fraction 0.6 and liquid fraction 0.4.
    ''' </summary>
    Public Sub FlowrateCalc(Item As Short, Side As String) Implements ATVInterfacesVB.IATVApp.FlowrateCalc
        Dim pFlowRate As ATVScalar
        Dim FlowRate As Single
        Dim scUOM As String
        Dim pVapor As ATVArray
        Dim pLiquid As ATVArray
        Dim pVapFraction As ATVArray
        Dim pLiqFraction As ATVArray
        Dim j As Short
        Dim nSize As Short
        Dim ArraySize(0 To 3) As Short
        Dim MaxSize As Short
        Dim bOldState As Boolean
        ' mDoCheck is off while the arrays are rewritten. Its earlier value is put back at the
        ' end, whatever it was.
        bOldState = mDoCheck
        mDoCheck = False

        pFlowRate = mScalars("FlRa" & Side)

        ' With no total flow nothing can be derived, so all four arrays stay as they are.
        If Not pFlowRate.IsEmpty() Then

            pVapor = mArrays("FlRaVap" & Side)
            pLiquid = mArrays("FlRaLiq" & Side)
            pVapFraction = mArrays("VapFrc" & Side)
            pLiqFraction = mArrays("LiqFrc" & Side)


            ArraySize(0) = pVapor.GetNonEmptySize
            ArraySize(1) = pLiquid.GetNonEmptySize
            ArraySize(2) = pVapFraction.GetNonEmptySize
            ArraySize(3) = pLiqFraction.GetNonEmptySize
            ' The loop bound is the largest filled length of the four arrays. When all four are
            ' empty, nothing is resized or changed.
            MaxSize = Max(ArraySize(0), ArraySize(1), ArraySize(2), ArraySize(3))

            Select Case Item
                Case 2
                    nSize = pLiquid.GetSize
                    If MaxSize = 0 Then Exit Select
                    pVapor.SetSize(nSize, "", True)
                    scUOM = pVapor.Uom
                    pVapFraction.SetSize(nSize, "", True)
                    pLiqFraction.SetSize(nSize, "", True)
                    ' The vapor flow is the total minus the liquid flow, with both taken in the
                    ' vapor array's unit. Both fractions divide by the total in that same unit.
                    FlowRate = pFlowRate.Value(scUOM)
                    For j = 1 To MaxSize
                        If IsNumeric(pLiquid.szValues(j)) Then
                            pVapor.SetField(FlowRate - pLiquid.Values(j, scUOM), j)
                            ' Results below 1e-6 are set to exactly 0, so rounding left by the
                            ' subtraction shows as zero vapor.
                            If Math.Abs(pVapor.Values(j, "")) < 0.000001 Then pVapor.Values(j, "") = 0.0
                            pVapFraction.SetField(pVapor.Values(j, scUOM) / FlowRate, j)
                            pLiqFraction.SetField(pLiquid.Values(j, scUOM) / FlowRate, j)
                        Else
                            ' A blank or non-numeric liquid entry blanks the three derived entries
                            ' in the same row instead of leaving stale values.
                            pVapor.SetField("", j)
                            pVapFraction.SetField("", j)
                            pLiqFraction.SetField("", j)
                        End If
                    Next j

                Case 3
                    nSize = pVapFraction.GetSize
                    If MaxSize = 0 Then Exit Select
                    pLiquid.SetSize(nSize, "", True)
                    pVapor.SetSize(nSize, "", True)
                    pLiqFraction.SetSize(nSize, "", True)
                    For j = 1 To MaxSize
                        If IsNumeric(pVapFraction.szValues(j)) Then
                            ' The liquid fraction is the complement of the vapor fraction. Each
                            ' flow is the total, read in that flow array's own unit, times its
                            ' fraction. Example: total 100 and vapor fraction 0.25 give liquid
                            ' fraction 0.75, vapor 25 and liquid 75.
                            pLiqFraction.SetField(1.0 - pVapFraction.Values(j, ""), j)
                            If Math.Abs(pLiqFraction.Values(j, "")) < 0.000001 Then pLiqFraction.Values(j, "") = 0.0
                            pVapor.SetField(pFlowRate.Value(pVapor.Uom) * pVapFraction.Values(j, ""), j)
                            pLiquid.SetField(pFlowRate.Value(pLiquid.Uom) * pLiqFraction.Values(j, ""), j)
                        Else
                            pLiquid.SetField("", j)
                            pVapor.SetField("", j)
                            pLiqFraction.SetField("", j)
                        End If
                    Next j

                Case 4
                    nSize = pLiqFraction.GetSize
                    If MaxSize = 0 Then Exit Select
                    pLiquid.SetSize(nSize, "", True)
                    pVapor.SetSize(nSize, "", True)
                    pVapFraction.SetSize(nSize, "", True)
                    For j = 1 To MaxSize
                        If IsNumeric(pLiqFraction.szValues(j)) Then
                            pVapFraction.SetField(1.0 - pLiqFraction.Values(j, ""), j)
                            ' This case and the vapor-driven case snap at 1e-7, while cases 2 and
                            ' 3 snap at 1e-6.
                            If Math.Abs(pVapFraction.Values(j, "")) < 0.0000001 Then pVapFraction.Values(j, "") = 0.0
                            pVapor.SetField(pFlowRate.Value(pVapor.Uom) * pVapFraction.Values(j, ""), j)
                            pLiquid.SetField(pFlowRate.Value(pLiquid.Uom) * pLiqFraction.Values(j, ""), j)
                        Else
                            pVapor.SetField("", j)
                            pVapFraction.SetField("", j)
                            pLiquid.SetField("", j)
                        End If
                    Next j
                Case Else
                    nSize = pVapor.GetSize
                    If MaxSize = 0 Then Exit Select
                    pLiquid.SetSize(nSize, "", True)
                    scUOM = pLiquid.Uom
                    pVapFraction.SetSize(nSize, "", True)
                    pLiqFraction.SetSize(nSize, "", True)
                    FlowRate = pFlowRate.Value(scUOM)
                    For j = 1 To MaxSize
                        If IsNumeric(pVapor.szValues(j)) Then
                            ' Mirror of case 2: the liquid flow is the total minus the vapor flow,
                            ' in the liquid array's unit, and both fractions are rebuilt from the
                            ' two flows.
                            pLiquid.SetField(FlowRate - pVapor.Values(j, scUOM), j)
                            If Math.Abs(pLiquid.Values(j, "")) < 0.0000001 Then pLiquid.Values(j, "") = 0.0
                            pVapFraction.SetField(pVapor.Values(j, scUOM) / FlowRate, j)
                            pLiqFraction.SetField(pLiquid.Values(j, scUOM) / FlowRate, j)
                        Else
                            pLiquid.SetField("", j)
                            pVapFraction.SetField("", j)
                            pLiqFraction.SetField("", j)
                        End If
                    Next j
            End Select
        End If

        mDoCheck = bOldState

    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    'Send back the max of up to 4 numbers
    Private Function Max(N1 As Short, N2 As Short, Optional ByRef N3 As Short = -32000S, Optional ByRef N4 As Short = -32000S) As Short
        ' N3 and N4 default to -32000, so an omitted argument loses to any value above that.
        ' Example: Max(3, 0, 5, 2) returns 5.
        Max = N1
        If N2 > Max Then Max = N2

        If N3 > Max Then Max = N3

        If N4 > Max Then Max = N4

    End Function
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Builds the display text for message record Index. The first line is the item label and
    ''' message number. The second line is an optional component prefix followed by the message
    ''' template with its placeholders filled from the record.
    ''' </summary>
    Public Function GetCalculationMessage(Index As Short) As String Implements ATVInterfacesVB.IATVApp.GetCalculationMessage
        GetCalculationMessage = ""
        Dim Co As String
        Dim i As Short
        Dim k As Integer
        Dim n As Short
        Dim Msg As String
        Dim Comp As String
        Dim Item As String
        Dim Tube As Integer
        Dim szArray() As String
        Dim ResultMsg As ATVArray
        ' Contran reads the same message array as Hetran.
        If mName = "Contran" Then
            ResultMsg = CType(mResultArrays.Item("HetranMsg"), ATVArray)
        Else
            ResultMsg = CType(mResultArrays.Item(mName & "Msg"), ATVArray)
        End If

        ' A missing array, an index past its size, or a record with fewer than two fields all
        ' return an empty string.
        If ResultMsg Is Nothing Then Exit Function
        If Index > ResultMsg.GetSize Then Exit Function


        ' Record fields after trimming: 0 is the item key, 1 is the message number, 2 is the
        ' component code, and from index 3 on come value and unit-code pairs.
        szArray = ResultMsg.szValues(Index).Split(";"c)
        For k = 0 To szArray.Length - 1
            szArray(k) = szArray(k).Trim
        Next
        If szArray.Length < 2 Then Exit Function
        Select Case mName
            Case "Acol", "Aple", "Tasc", "Fire", "PlateFin", "CoilWound"
                ' These programs show field 0 as it stands; the others translate it through the
                ' "OTHER" label table. Either way the line reads like "<label> 12".
                Item = szArray(0) & " " & CInt(szArray(1))

            Case Else
                Item = mService.GetLabel("OTHER", szArray(0), mLanguage) & " " & CInt(szArray(1))
        End Select

        If szArray.Length < 3 Then
            Tube = 0
        Else
            Tube = CInt(szArray(2))
        End If
        If Tube > 0 Then
            ' Component codes 61 to 100 are nozzles. The component name loses its last character,
            ' and the nozzle designator is appended in its place.
            If Tube > 60 And Tube < 101 Then
                Co = UCase(mService.GetComponent(mName, szArray(2), mLanguage))
                ' The designator index runs from 1 to 10: code 73 gives 3, and code 80 gives 10
                ' instead of 0.
                Tube = Tube Mod 10
                If Tube = 0 Then Tube = 10
                Comp = Left(Co, Len(Co) - 1)
                Comp = Comp & mResultArrays.Item("ArNozDesignator").Values(Tube, "") & ": "
            Else
                Comp = UCase(mService.GetComponent(mName, szArray(2), mLanguage)) + ": "
            End If
        Else
            Comp = ""
        End If

        If szArray.Length < 2 Then
            Msg = ""
        Else
            Msg = mService.GetMessage(mName, CInt(szArray(1)), mLanguage)
        End If

        ' Starting at position 1 resets bCheckState. Column 4 means the first value is read from
        ' field index 3. Comp is passed as the output that collects the filled text, and Msg as
        ' the template.
        n = 1
        i = 4

        ' FillValueFields returns False when no placeholder got a value. Programs outside the
        ' listed set then append the record's first value pair instead.
        If FillValueFields(n, Comp, Msg, szArray, i) = False Then
            Select Case mName
                Case "Acol", "Aple", "Tasc", "Fire", "PlateFin", "CoilWound"

                Case Else
                    AppendMsg(Comp, szArray, 4)
            End Select
        End If
        ' The result is the item line, a CRLF, then the prefix and the filled message.
        GetCalculationMessage = Item & vbCrLf & Comp

    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Same message build as GetCalculationMessage, but with wider integer types. It also returns
    ''' the message's group through groupname.
    ''' </summary>
    Public Function GetCalculationMessageWithGroupname(Index As Integer, ByRef groupname As String) As String Implements ATVInterfacesVB.IATVApp.GetCalculationMessageWithGroupname
        GetCalculationMessageWithGroupname = ""
        Dim Co As String
        Dim i As Integer
        Dim n As Integer
        Dim Msg As String
        Dim Comp As String
        Dim Item As String
        Dim Tube As Long
        Dim szArray() As String
        Dim ResultMsg As ATVArray
        If mName = "Contran" Then
            ResultMsg = CType(mResultArrays.Item("HetranMsg"), ATVArray)
        Else
            ResultMsg = CType(mResultArrays.Item(mName & "Msg"), ATVArray)
        End If

        If ResultMsg Is Nothing Then Exit Function
        If Index > ResultMsg.GetSize Then Exit Function

        szArray = ResultMsg.szValues(Index).Split(";"c)

        For i = 0 To szArray.Length - 1
            szArray(i) = szArray(i).Trim
        Next
        If szArray.Length < 2 Then
            Exit Function
        End If
        Select Case mName
            Case "Acol", "Aple", "Tasc", "Fire", "PlateFin", "CoilWound"
                Item = szArray(0) & " " & CLng(szArray(1))

            Case Else
                Item = mService.GetLabel("OTHER", szArray(0), mLanguage) & " " & CLng(szArray(1))
        End Select

        If szArray.Count < 3 Then
            Tube = 0
        Else
            Tube = CLng(szArray(2))
        End If
        If Tube > 0 Then
            If Tube > 60 And Tube < 101 Then
                Co = UCase(mService.GetComponent(mName, szArray(2), mLanguage))
                Tube = Tube Mod 10
                If Tube = 0 Then Tube = 10
                Comp = Left(Co, Len(Co) - 1)
                Comp = Comp & mResultArrays.Item("arNozDesignator").Values(Tube, "") & ": "
            Else
                Comp = UCase(mService.GetComponent(mName, szArray(2), mLanguage)) + ": "
            End If
        Else
            Comp = ""
        End If

        If szArray.Count < 2 Then
            Msg = ""
        Else
            Msg = mService.GetMessage(mName, CLng(szArray(1)), mLanguage)
        End If

        n = 1
        i = 4

        If FillValueFields(n, Comp, Msg, szArray, i) = False Then
            Select Case mName
                Case "Acol", "Aple", "Tasc", "Fire", "PlateFin", "CoilWound"

                Case Else
                    AppendMsg(Comp, szArray, 4)
            End Select
        End If


        GetCalculationMessageWithGroupname = Item & vbCrLf & Comp
        ' groupname is set only when the message was built. The early exits leave the caller's
        ' value unchanged.
        groupname = mService.GetMessageGroup(mName, CLng(szArray(1)))


    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Appends "    value unit" and, if present, " VS second value" to Msg. nCol is 1-based: the
    ''' value sits at szArray(nCol - 1), its unit code at szArray(nCol) and the second value at
    ''' szArray(nCol + 1).
    ''' </summary>
    Private Sub AppendMsg(ByRef Msg As String, ByRef szArray() As String, nCol As Integer)
        Dim vp As Single
        Dim vs As Single
        Dim sUom As String = ""
        Dim ID As String
        Dim nSrc As Short
        Dim nUomSet As String   'Need this to be a string in order to compare
        Dim u As ATVUOMCls

        'Do nothing if the Col 4 is empty
        If szArray.Length < nCol Then
            vp = 0
        Else
            ' Val returns 0 for text it can't parse, so an unreadable value also ends the method
            ' with Msg unchanged.
            vp = Val(Trim(szArray(nCol - 1)))
        End If
        If vp = 0 Then Exit Sub
        Msg = Msg & "    "

        ' A positive unit code is resolved by GetNewUom to a unit name and the ID of its unit
        ' class. The value is converted from that unit to the class default for the current unit
        ' set; mUomSet is 1-based, hence the - 1.
        If CShort(szArray(nCol)) > 0 Then
            sUom = mService.GetNewUom(CShort(szArray(nCol)), ID, CShort(mEngineUom))
            u = mService.GetUom(ID)
            nSrc = u.GetUOMIndex(sUom)
            nUomSet = u.DefaultUOM(mUomSet - 1)
            vp = u.ConvertUnit(vp, nSrc, nUomSet)
            sUom = u.GetUom(nUomSet)
            Msg = Msg & u.Trim_Renamed(vp, nUomSet, False) & " " & sUom
        Else
            ' Without a unit code the value is shown through a Single round trip, with no unit
            ' text.
            Msg = Msg & CSingle(CStr(vp))
        End If
        vs = 0
        ' The second value reuses the first value's conversion. Example: fields "12.5", "0", "10"
        ' give "    12.5 VS 10".
        If szArray.Length > nCol + 1 Then vs = CSng(Val(Trim(szArray(nCol + 1))))
        If vs = 0 Then Exit Sub
        Msg = Msg & " VS "
        If sUom <> "" Then
            vs = u.ConvertUnit(vs, nSrc, nUomSet)
            Msg = Msg & CSingle(CStr(vs)) & " " & sUom
        Else
            Msg = Msg & CSingle(CStr(vs))
        End If

    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Shared by every level of the FillValueFields recursion. It is true once any placeholder had
    ''' enough fields to be filled.
    ''' </summary>
    Dim bCheckState As Boolean
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Copies template strMsg into Msg from nStart, replacing one placeholder per call and
    ''' recursing for the rest. It returns whether any placeholder was filled. nCol advances by two
    ''' per placeholder, so each "#" takes the next value and unit-code pair. Example: with nCol 4,
    ''' the first "#" reads fields 3 and 4 and the second reads fields 5 and 6.
    ''' </summary>
    Private Function FillValueFields(ByRef nStart As Short, ByRef Msg As String, ByRef strMsg As String, ByRef szArray() As String, ByRef nCol As Short) As Boolean
        Dim nEnd As Short
        Dim nPos1 As Short
        Dim nPos2 As Short
        Dim F As Double
        Dim u As ATVUOMCls
        Dim nSrc As Short
        Dim nUomSet As String
        Dim sUom As String
        Dim ID As String
        Dim AdjLen As Short
        Dim Start As Short
        Dim Str As String
        Dim bUom As Boolean
        Dim bStatus As Boolean
        Dim bIsDimension As Boolean
        Dim nAdjust As Short
        Dim ID2 As Long

        ' Only the outermost call starts at 1. Deeper calls always start past a marker, so they
        ' keep the flag.
        If nStart = 1 Then bCheckState = False
        AdjLen = 1
        Start = nStart
        nEnd = nCol - 1
        bUom = True
        bStatus = False
        bIsDimension = False
        nAdjust = 0

        ''locate ID
        nPos1 = CShort(InStr(nStart, strMsg, "#[", CompareMethod.Text))
        nPos2 = CShort(InStr(nStart, strMsg, "#", CompareMethod.Text))
        ' "#[" begins with "#", so this holds only when the next "#" is a "#[" marker. The two
        ' digits after it are a unit code, and nAdjust makes the later skip cover all of "#[nn".
        If nPos1 > 0 And nPos1 <= nPos2 Then
            ID2 = CShort(Mid(strMsg, nPos1 + 2, 2))

            nAdjust = 3
        Else
            ID2 = 0
            Select Case mName

                    ''locate Bexid
                Case "Acol", "Aple", "Tasc", "Fire", "PlateFin", "CoilWound"
                    nPos1 = CShort(InStr(nStart, strMsg, "$", CompareMethod.Text))

                    If nPos1 > 0 Then
                        ' Status markers read a fixed field (15, 16 or 17) and map it to a message
                        ' number built on the base in Str, instead of converting a unit.
                        If Mid(strMsg, nPos1, 3) = "$ST" Then
                            nEnd = 15
                            bUom = False
                            bStatus = True
                            Str = "20"
                        ElseIf Mid(strMsg, nPos1, 3) = "$SI" Then
                            nEnd = 16
                            bUom = False
                            bStatus = True
                            Str = "30"
                        ElseIf Mid(strMsg, nPos1, 3) = "$IO" Then
                            nEnd = 17
                            bUom = False
                            bStatus = True
                            Str = "40"
                        ElseIf Mid(strMsg, nPos1, 2) = "$R" Then
                            ' "$Rd" reads its value from field 2d + 1 and its unit code from the
                            ' field after it: "$R1" uses field 3 and "$R2" uses field 5.
                            nEnd = CShort(2 + 2 * CDbl(Mid(strMsg, nPos1 + 2, 1)) - 1)
                        ElseIf Mid(strMsg, nPos1, 2) = "$I" Then
                            ' "$Id" reads field 10 + d and shows it as a plain number.
                            nEnd = CShort(10 + CDbl(Mid(strMsg, nPos1 + 2, 1)))
                            bUom = False
                        ElseIf Mid(strMsg, nPos1, 2) = "$A" Then
                            ' "$Ad" reads field 18 + d and inserts its text unchanged.
                            nEnd = CShort(18 + CDbl(Mid(strMsg, nPos1 + 2, 1)))
                            bUom = False
                            bIsDimension = True
                        Else
                            ' Any other "$" sequence counts as no placeholder, so the rest of the
                            ' template is copied as it stands.
                            nPos1 = 0
                        End If
                    End If
                    ' All "$" markers are three characters long, so the skip after filling is 3.
                    AdjLen = 3
                Case Else
                    nPos1 = CShort(InStr(nStart, strMsg, "#", CompareMethod.Text))
            End Select
            nAdjust = 0

        End If
        nStart = nPos1

        If nStart > 0 Then
            ' Copies the literal template text between the previous stop and this marker.
            Msg = Msg & Mid(strMsg, Start, nStart - Start)
            ' With too few columns the rest of the template after the marker is appended as it
            ' stands. No further placeholders are filled.
            If szArray.Length < nEnd + 2 Then
                If nStart < Len(strMsg) Then
                    Msg = Msg & Mid(strMsg, nStart + 1)
                    Return bCheckState
                Else
                    Return bCheckState
                End If
            Else
                'first check the status
                bCheckState = True

                F = Val(szArray(nEnd))


                If String.IsNullOrEmpty(szArray(nEnd + 1)) Then
                    ID2 = 0
                Else
                    ' A positive unit code in the record overrides one taken from a "#[nn" marker.
                    ' An empty field clears it, and zero or a negative value keeps the marker's.
                    If CLng(szArray(nEnd + 1)) > 0 Then
                        ID2 = CLng(szArray(nEnd + 1))
                    End If

                End If

                If ID2 > 0 And bUom = True Then
                    sUom = mService.GetNewUom(CShort(ID2), ID, CShort(mEngineUom))
                    u = mService.GetUom(ID)
                    nSrc = u.GetUOMIndex(sUom)
                    nUomSet = u.DefaultUOM(mUomSet - 1)

                    Select Case mName
                        Case "Acol", "Aple", "Tasc", "Fire", "PlateFin", "CoilWound"
                            ' The listed programs convert from the unit at index 9 of the class's
                            ' default list. The others convert from the index of the engine unit.
                            F = u.ConvertUnit(F, u.DefaultUOM(9), CShort(nUomSet))
                        Case Else
                            F = u.ConvertUnit(F, nSrc, CShort(nUomSet))

                    End Select
                    F = u.TrimForMessage(F, CShort(nUomSet))
                    sUom = u.GetUom(nUomSet)
                    Msg = Msg & CSingle(CStr(F)) & " " & sUom
                    u = Nothing
                ElseIf bIsDimension Then
                    Str = szArray(nEnd)

                    Msg = Msg & Str
                ElseIf bStatus Then
                    ' The status message number is the base plus F - 1. Example: "$SI" with F = 2
                    ' gives message "31", and its first three characters are dropped before it is
                    ' appended.
                    Str = CStr(Val(Str) + F - 1)

                    Str = mService.GetMessage(mName, Str, mLanguage)

                    Msg = Msg & Mid(Str, 4)
                Else
                    ' Unitless values go through a Single round trip, so they show at Single
                    ' precision.
                    Msg = Msg & CSingle(CStr(F))
                End If

            End If
            nCol = CShort(nCol + 2)
            nStart = CShort(nStart + AdjLen + nAdjust)
            ' The call continues after the marker just filled, and its result becomes this call's
            ' result.
            bCheckState = FillValueFields(nStart, Msg, strMsg, szArray, nCol)
        Else
            If Start <= Len(strMsg) Then
                ' No marker is left, so the rest of the template from Start is copied unchanged.
                Msg = Msg & Microsoft.VisualBasic.Right(strMsg, Len(strMsg) - Start + 1)
            End If
        End If
        Return bCheckState


    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Releasing the object hands all cleanup to Destroy.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        Destroy()
    End Sub

End Class
