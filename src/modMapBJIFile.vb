' Moves values held in temporary scalars and arrays, whose names carry the HET_TEMP_ prefix, into
' the application's named scalars and arrays, and rewrites some codes to the form the current
' inputs expect. The public routines Qchex_, Hetran_ and Aerotran_AssignFromBjiFile each take an
' ATVApp that holds both sets of values, and they change it in place. Hetran and Aerotran first
' pass the side application types to Common_AssignFromBjiFile. That routine clears the side
' property tables and refills them through Hetran_MapBjiProp. The two callers then adjust nozzle,
' flange and flow data, and run the app's flow-rate and heat-load calculations last. The shared
' flags mIsCond and mIsVap choose how type-4 hot and cold sides are mapped.
Imports ATVInterfaces.ATVCalculations
Imports DBInterface, System.Reflection

Module modMapBJIFile

    ''' <summary>
    ''' When True and the HET_TEMP_SYFLHS01 temp array has entries, a type-4 hot side takes its
    ''' component symbols, interaction tables and per-component flows from the temp arrays;
    ''' otherwise only CompTypeHS is rebuilt. Nothing in this module sets it, so it must hold the
    ''' intended value before an AssignFromBjiFile call.
    ''' </summary>
    Public mIsCond As Boolean
    ''' <summary>
    ''' Cold-side counterpart of mIsCond, read only in the type-4 branch for iCSType; when False, or
    ''' when SYFLCS01 is empty, that branch goes straight to the VapCurOpt block.
    ''' </summary>
    Public mIsVap As Boolean

    ''' <summary>
    ''' Fills elements 1 through 6 of NozDiam from six temp scalars in turn. Each copy is skipped if
    ''' its temp scalar or the array is missing, and NozDiam ends with the unit of the last
    ''' category-0 scalar copied.
    ''' </summary>
    Public Sub Qchex_AssignFromBjiFile(ByVal mApp As ATVApp)
        TempScalarToArray(mApp, "NozDiam", 1, "DONOSSIN")
        TempScalarToArray(mApp, "NozDiam", 2, "DONOSSOU")
        TempScalarToArray(mApp, "NozDiam", 3, "DONOSSDR")
        TempScalarToArray(mApp, "NozDiam", 4, "DONOTSIN")
        TempScalarToArray(mApp, "NozDiam", 5, "DONOTSOU")
        TempScalarToArray(mApp, "NozDiam", 6, "DONOTSDR")

    End Sub

    ''' <summary>
    ''' Runs the direct scalar copies first, then the shared side mapping, then code rewrites,
    ''' nozzle and flange data, and last the flow and heat-load calls for type-3 and type-4 sides.
    ''' The calls therefore come after Common_AssignFromBjiFile has refilled the TempHS/TempCS and
    ''' flow arrays.
    ''' </summary>
    Public Sub Hetran_AssignFromBjiFile(ByVal mApp As ATVApp)
        Dim iHSType As Short
        Dim iCSType As Short
        Dim qtube As ATVScalar
        Dim ltube As ATVScalar
        Dim qexch As ATVScalar
        Dim lliq As ATVScalar
        Dim lnoz As ATVScalar
        Dim buArr(3) As ATVArray
        Dim L As Short
        With mApp

            ' Tube length is taken from the temp scalar only while TubeLng is still empty, and it
            ' is read by passing TubeLng's own unit to Value.
            qtube = .TempScalars("HET_TEMP_XLTUXXXX")
            ltube = .Scalars("TubeLng")
            If (qtube.IsEmpty = False And ltube.IsEmpty = True) Then
                ltube.SetField(qtube.Value(ltube.Uom))
            End If

            ' Unlike tube length, the pass count overwrites TubePassNum as text whenever the temp
            ' scalar holds anything.
            qtube = .TempScalars("HET_TEMP_QUTUPXXX")
            ltube = .Scalars("TubePassNum")
            If (qtube.IsEmpty = False) Then
                ltube.SetField(qtube.szValue)
            End If

            ' HtLiqLevAbvTsh and HtOutPipAbvTsh are copied, value and unit, to HtLiqLevAbvCl and
            ' HtOutPipAbvCl only when ExchPosi equals 1; for any other value those scalars keep
            ' what they had.
            qexch = mApp.Scalars("ExchPosi")
            lliq = .Scalars("HtLiqLevAbvTsh")
            lnoz = .Scalars("HtOutPipAbvTsh")
            If (lliq.IsEmpty = False) Then
                If (qexch.Value("") = 1) Then
                    .Scalars("HtLiqLevAbvCl").Value("") = lliq.Value("")
                    .Scalars("HtLiqLevAbvCl").Uom = lliq.Uom
                End If
            End If
            If (lnoz.IsEmpty = False) Then
                If (qexch.Value("") = 1) Then
                    .Scalars("HtOutPipAbvCl").Value("") = lnoz.Value("")
                    .Scalars("HtOutPipAbvCl").Uom = lnoz.Uom
                End If
            End If

            ' Side types are read with GetScalar(..., 0) before the shared mapping, which uses
            ' them to choose the arrays it clears and refills; the Select Case blocks at the end
            ' of this method test the same scalars again.
            iHSType = .GetScalar("ApplTypeHS", 0).Value("")
            iCSType = .GetScalar("ApplTypeCS", 0).Value("")
            Common_AssignFromBjiFile(mApp, iHSType, iCSType)
            ' These four indicators drop from "1" to "0"; any other text, blank included, passes
            ' through unchanged.
            If (.Scalars("HdFrCylInd").szValue = "1") Then
                .Scalars("HdFrCylInd").szValue = "0"
            End If
            If (.Scalars("HdReCylInd").szValue = "1") Then
                .Scalars("HdReCylInd").szValue = "0"
            End If
            If (.Scalars("TubeEndType").szValue = "1") Then
                .Scalars("TubeEndType").szValue = "0"
            End If
            If (.Scalars("ShlDisEngType").szValue = "1") Then
                .Scalars("ShlDisEngType").szValue = "0"
            End If
            ' Done as one ElseIf chain, so a value moves only one step per call: "-1" becomes "0"
            ' and "0" becomes blank. Calling the method twice would turn that new "0" into blank,
            ' so repeating the call changes the result.
            If (.Scalars("AreaEffUbndPerc").szValue = "-1") Then
                .Scalars("AreaEffUbndPerc").szValue = "0"
            ElseIf (.Scalars("AreaEffUbndPerc").szValue = "0") Then
                .Scalars("AreaEffUbndPerc").szValue = ""
            End If

            ' Same one-step remap as AreaEffUbndPerc: "-1" to "0", "0" to blank, anything else
            ' untouched.
            If (.Scalars("BafSupNumUbnd").szValue = "-1") Then
                .Scalars("BafSupNumUbnd").szValue = "0"
            ElseIf (.Scalars("BafSupNumUbnd").szValue = "0") Then
                .Scalars("BafSupNumUbnd").szValue = ""
            End If

            '-------------------------------------------------------------------------
            ' Map nozzle arrays, so that the right N/D loads
            '-------------------------------------------------------------------------
            ' Init Noz# hot side block
            TempScalarToArray(mApp, "NozDiam", 1, "DONOHSIN")
            ' In each nozzle array, elements 1 to 3 take hot-side entries and elements 4 and 5
            ' take cold-side entries. Element 6, which Qchex_AssignFromBjiFile fills, is not
            ' written here.
            TempScalarToArray(mApp, "NozDiam", 2, "DONOHSOU")
            TempScalarToArray(mApp, "NozDiam", 3, "DONOHSDR")
            ' Init Noz# cold side block
            TempScalarToArray(mApp, "NozDiam", 4, "DONOCSIN")
            TempScalarToArray(mApp, "NozDiam", 5, "DONOCSOU")

            ' Init Noz dia hot side block
            TempScalarToArray(mApp, "NozDomDiam", 1, "DONDHSIN")
            TempScalarToArray(mApp, "NozDomDiam", 2, "DONDHSOU")
            TempScalarToArray(mApp, "NozDomDiam", 3, "DONDHSDR")
            ' Init Noz dia cold side block
            TempScalarToArray(mApp, "NozDomDiam", 4, "DONDCSIN")
            TempScalarToArray(mApp, "NozDomDiam", 5, "DONDCSOU")

            ' Init Noz num hot side block
            TempScalarToArray(mApp, "NozNum", 1, "QUNOHSIN")
            TempScalarToArray(mApp, "NozNum", 2, "QUNOHSOU")
            TempScalarToArray(mApp, "NozNum", 3, "QUNOHSDR")
            ' Init Noz num cold side block
            TempScalarToArray(mApp, "NozNum", 4, "QUNOCSIN")
            TempScalarToArray(mApp, "NozNum", 5, "QUNOCSOU")

            'Init Noz Orie hot side block
            TempScalarToArray(mApp, "NozOrie", 1, "ORNOHSIN")
            ' NozOrie receives only elements 1, 2, 4 and 5, so element 3 keeps its previous value.
            TempScalarToArray(mApp, "NozOrie", 2, "ORNOHSOU")

            'Init Noz Orie cold side block
            TempScalarToArray(mApp, "NozOrie", 4, "ORNOCSIN")
            TempScalarToArray(mApp, "NozOrie", 5, "ORNOCSOU")

            ' Shell type 5 is recoded to 9 in two cases: LocFluidHS is 1 and NozNum elements 1 and
            ' 2 are 2 and 1, or LocFluidHS is 2 and elements 4 and 5 are 2 and 1. Example:
            ' LocFluidHS 2 with NozNum(4)=2 and NozNum(5)=1 turns 5 into 9. This check must follow
            ' the NozNum copies above, because it reads the counts they just loaded.
            lnoz = .Scalars("LocFluidHS")
            qexch = .Scalars("ShlType")
            buArr(1) = .Arrays("NozNum")
            If (qexch.Value("") = 5) Then
                If (lnoz.Value("") = 1) Then
                    If buArr(1).Values(1) = 2 And buArr(1).Values(2) = 1 Then
                        qexch.Value("") = 9
                    End If
                ElseIf (lnoz.Value("") = 2) Then
                    If buArr(1).Values(4) = 2 And buArr(1).Values(5) = 1 Then
                        qexch.Value("") = 9
                    End If
                End If
            End If

            'change the dropdown test from blank to 150#  etc
            lnoz = .Scalars("NozFlgRatHS")
            ' Numeric flange ratings become list positions: 150 through 2500 map to 1 through 7,
            ' 10 through 100 map to 8 through 14, and 63, 160, 250 and 320 map to 19, 21, 22 and
            ' 23. For example, 600 is stored as "4". A value not in the table stays as it was, and
            ' the szValue assignment turns the integer into text.
            If lnoz.Value("") = 150 Then
                lnoz.szValue = 1
            ElseIf (lnoz.Value("") = 300) Then
                lnoz.szValue = 2
            ElseIf (lnoz.Value("") = 400) Then
                lnoz.szValue = 3
            ElseIf (lnoz.Value("") = 600) Then
                lnoz.szValue = 4
            ElseIf (lnoz.Value("") = 900) Then
                lnoz.szValue = 5
            ElseIf (lnoz.Value("") = 1500) Then
                lnoz.szValue = 6
            ElseIf (lnoz.Value("") = 2500) Then
                lnoz.szValue = 7
            ElseIf (lnoz.Value("") = 10) Then
                lnoz.szValue = 8
            ElseIf (lnoz.Value("") = 16) Then
                lnoz.szValue = 9
            ElseIf (lnoz.Value("") = 20) Then
                lnoz.szValue = 10
            ElseIf (lnoz.Value("") = 25) Then
                lnoz.szValue = 11
            ElseIf (lnoz.Value("") = 40) Then
                lnoz.szValue = 12
            ElseIf (lnoz.Value("") = 50) Then
                lnoz.szValue = 13
            ElseIf (lnoz.Value("") = 100) Then
                lnoz.szValue = 14
            ElseIf (lnoz.Value("") = 63) Then
                lnoz.szValue = 19
            ElseIf (lnoz.Value("") = 160) Then
                lnoz.szValue = 21
            ElseIf (lnoz.Value("") = 250) Then
                lnoz.szValue = 22
            ElseIf (lnoz.Value("") = 320) Then
                lnoz.szValue = 23
            End If

            'Cold side
            lnoz = .Scalars("NozFlgRatCS")
            ' The same rating-to-position table is applied to the cold-side rating. Any change to
            ' the table must also be made above and in Aerotran_AssignFromBjiFile.
            If lnoz.Value("") = 150 Then
                lnoz.szValue = 1
            ElseIf (lnoz.Value("") = 300) Then
                lnoz.szValue = 2
            ElseIf (lnoz.Value("") = 400) Then
                lnoz.szValue = 3
            ElseIf (lnoz.Value("") = 600) Then
                lnoz.szValue = 4
            ElseIf (lnoz.Value("") = 900) Then
                lnoz.szValue = 5
            ElseIf (lnoz.Value("") = 1500) Then
                lnoz.szValue = 6
            ElseIf (lnoz.Value("") = 2500) Then
                lnoz.szValue = 7
            ElseIf (lnoz.Value("") = 10) Then
                lnoz.szValue = 8
            ElseIf (lnoz.Value("") = 16) Then
                lnoz.szValue = 9
            ElseIf (lnoz.Value("") = 20) Then
                lnoz.szValue = 10
            ElseIf (lnoz.Value("") = 25) Then
                lnoz.szValue = 11
            ElseIf (lnoz.Value("") = 40) Then
                lnoz.szValue = 12
            ElseIf (lnoz.Value("") = 50) Then
                lnoz.szValue = 13
            ElseIf (lnoz.Value("") = 100) Then
                lnoz.szValue = 14
            ElseIf (lnoz.Value("") = 63) Then
                lnoz.szValue = 19
            ElseIf (lnoz.Value("") = 160) Then
                lnoz.szValue = 21
            ElseIf (lnoz.Value("") = 250) Then
                lnoz.szValue = 22
            ElseIf (lnoz.Value("") = 320) Then
                lnoz.szValue = 23
            End If

            ' Should reset flow and temp array
            Select Case .Scalars("ApplTypeHS").Value("")
                ' For a type-4 hot side, if FlRaVapHS has no entries but VapFrcHS does,
                ' FlowrateCalc(3, "HS") runs first. Then each point that has a temperature but no
                ' flow gets "0", so every filled temperature point has a flow entry before
                ' FlowrateCalc(1, "HS").
                Case 4
                    'Flowrate reset
                    buArr(1) = mApp.Arrays("FlRaVapHS")
                    buArr(2) = mApp.Arrays("TempHS")
                    buArr(3) = mApp.Arrays("VapFrcHS")
                    If (buArr(1).GetNonEmptySize() = 0) Then
                        If (buArr(3).GetNonEmptySize() > 0) Then
                            'computing phase traffic from vapor fraction and flowrate
                            mApp.FlowrateCalc(3, "HS")
                        End If
                    End If
                    ' Points 1 through 13 are scanned; 13 is also the last point index read
                    ' elsewhere in this module, as in TempHS(13) and FRVACS13.
                    For L = 1 To 13
                        If buArr(2).szValues(L) <> "" Then
                            If (buArr(1).szValues(L) = "") Then
                                buArr(1).szValues(L) = "0"
                            End If
                        End If
                    Next
                    mApp.FlowrateCalc(1, "HS")
                    ' FlowSpecHS is set to 3 between the flow and heat-load calls; the cold side
                    ' and Aerotran_AssignFromBjiFile keep the same order.
                    mApp.Scalars("FlowSpecHS").Value("") = 3
                    mApp.HeatLoadCalc(1, "HS")

                ' A type-3 hot side only blanks the outlet vapour flow scalar, since
                ' Common_AssignFromBjiFile has already refilled its arrays.
                Case 3
                    'Flowrate reset 'Liquid
                    mApp.Scalars("FlRaVapOutHS").szValue = ""
            End Select
            Select Case .Scalars("ApplTypeCS").Value("")
                ' The cold-side type 4 mirrors the hot side, but it fills FlRaLiqCS rather than a
                ' vapour array and then calls FlowrateCalc with 2 rather than 1.
                Case 4
                    'Flowrate reset
                    buArr(1) = mApp.Arrays("FlRaLiqCS")
                    buArr(2) = mApp.Arrays("TempCS")
                    buArr(3) = mApp.Arrays("VapFrcCS")
                    If (buArr(1).GetNonEmptySize() = 0) Then
                        If (buArr(3).GetNonEmptySize() > 0) Then
                            'computing phase traffic from vapor fraction and flowrate
                            mApp.FlowrateCalc(3, "CS")
                        End If
                    End If
                    For L = 1 To 13
                        If buArr(2).szValues(L) <> "" Then
                            If (buArr(1).szValues(L) = "") Then
                                buArr(1).szValues(L) = "0"
                            End If
                        End If
                    Next
                    mApp.FlowrateCalc(2, "CS")
                    mApp.Scalars("FlowSpecCS").Value("") = 3
                    mApp.HeatLoadCalc(1, "CS")

                ' A cold-side type 3 blanks FlRaLiqOutCS, the liquid outlet flow, where the hot
                ' side blanks the vapour one.
                Case 3
                    'Flowrate reset
                    mApp.Scalars("FlRaLiqOutCS").szValue = ""
            End Select


        End With

    End Sub


    ''' <summary>
    ''' Copies one temp scalar, looked up as HET_TEMP_ plus sName, as text into element nElement of
    ''' the named array. If either the scalar or the array is missing, it returns without change, so
    ''' the target element keeps its old value.
    ''' </summary>
    Private Sub TempScalarToArray(ByVal pApp As ATVApp, ByVal aName As String, ByVal nElement As Integer, ByVal sName As String)
        Dim eScalar As ATVScalar
        Dim eArray As ATVArray
        With pApp
            eScalar = .TempScalars("HET_TEMP_" & sName)
            If (eScalar Is Nothing) Then
                Exit Sub
            End If
            eArray = .Arrays(aName)
            If (eArray Is Nothing) Then
                Exit Sub
            End If
            eArray.szValues(nElement) = eScalar.szValue
            ' Only category-0 scalars pass their unit to the array. Because the unit covers the
            ' whole array, the last category-0 copy into it decides that unit.
            If (eScalar.Category = 0) Then
                eArray.Uom = eScalar.Uom
            End If

        End With
    End Sub

    ''' <summary>
    ''' Refills array NewVar from temp array HET_TEMP_ plus OldVar, returning without change if
    ''' either is missing. For OldVar SYNCHS01 it merges component names and symbols instead of
    ''' overwriting; for any other name it clears NewVar and copies the temp array element by
    ''' element.
    ''' </summary>
    Private Sub Hetran_MapBjiProp(ByVal pApp As ATVApp, ByVal NewVar As String, ByVal OldVar As String)
        Dim eArray As ATVArray
        Dim eOldArray As ATVArray

        Dim eSymbArray As ATVArray
        Dim eCompTypeArray As ATVArray

        Dim cntOld As Integer
        Dim cntNew As Integer
        Dim I As Integer, J As Integer
        With pApp
            eArray = .Arrays(NewVar)
            If (eArray Is Nothing) Then
                Exit Sub
            End If

            eOldArray = .TempArrays("HET_TEMP_" & OldVar)
            If (eOldArray Is Nothing) Then
                Exit Sub
            End If
            'so far only syncrude flowrate
            'for composition analysis then need to add symb and comp type
            If OldVar = "SYNCHS01" Then
                ' In the merge branch, PENCHS01 supplies one symbol for each old name. Each symbol
                ' is written into BJACDBHSNC at the position its name ends up at in NewVar.
                eSymbArray = .TempArrays("HET_TEMP_PENCHS01")
                eCompTypeArray = .Arrays("BJACDBHSNC")
                If (eSymbArray Is Nothing) Then
                    Exit Sub
                End If
                'Test amount of comp, so that avoid massive loop
                cntOld = eOldArray.GetNonEmptySize
                cntNew = eArray.GetNonEmptySize
                ' With no old names, or no names already in NewVar, nothing is merged, so names
                ' are never appended to an empty target.
                If cntOld = 0 Or cntNew = 0 Then
                    Exit Sub
                End If
                'search thru array in bji file
                For I = 1 To cntOld
                    If eOldArray.szValues(I) = "" Then Continue For
                    ' The non-empty count is read again for each old name. Names appended earlier
                    ' in this loop are therefore searched too, and a name repeated in the old list
                    ' is added only once.
                    cntNew = eArray.GetNonEmptySize
                    For J = 1 To cntNew
                        ' Check small order composition array
                        If StrComp(eOldArray.szValues(I), eArray.szValues(J), vbTextCompare) = 0 Then
                            ' StrComp with vbTextCompare makes the match ignore case; on a match
                            ' only the symbol is updated and the existing name text is kept.
                            eCompTypeArray.szValues(J) = eSymbArray.szValues(I)
                            Exit For
                        End If
                    Next J
                    ' if the component is new and no data in synched array
                    If J > cntNew Then
                        ' When the search finds nothing, the For counter ends at cntNew + 1, so
                        ' the name and its symbol go into the next slot; this relies on the filled
                        ' entries being packed from index 1. Example: NewVar holds A and B, old
                        ' names are b and C; b matches slot 2 and sets its symbol, and C is
                        ' appended at slot 3.
                        eArray.szValues(cntNew + 1) = eOldArray.szValues(I)
                        eCompTypeArray.szValues(cntNew + 1) = eSymbArray.szValues(I)
                    End If
                Next I

            Else
                ' For a plain copy, NewVar is cleared first so entries past the temp array's size
                ' don't survive. Then every element from 1 to GetSize is copied, blanks included.
                eArray.Clear(False, False)
                ' The unit is taken over only when NewVar is category 0; other categories keep
                ' their own unit.
                If (eArray.Category = 0) Then
                    eArray.Uom = eOldArray.Uom
                End If

                Dim Size As Integer = eOldArray.GetSize
                For J = 1 To Size
                    eArray.szValues(J) = eOldArray.szValues(J)
                Next

            End If

        End With

    End Sub

    ''' <summary>
    ''' Shared side mapping for Hetran and Aerotran. For each side, iHSType and iCSType choose which
    ''' property arrays are cleared (types 1 to 3) and which temp arrays refill them. A type of 0,
    ''' as Aerotran passes for its unused side, matches no Case, so that side's arrays are left
    ''' alone. The steps before the Select blocks run on every call.
    ''' </summary>
    Private Sub Common_AssignFromBjiFile(ByVal mApp As ATVApp, ByRef iHSType As Short, ByVal iCSType As Short)
        Dim eArr(3) As ATVArray
        Dim L As Short, J As Short, HNumVap As Single, sUom As String
        Dim cntOld As Short, cntNew As Short
        Dim hVaptot As ATVScalar, hLiqtot As ATVScalar

        Dim qHSflow As ATVScalar, qOp As ATVScalar, qOpEnd As ATVScalar, qinput As ATVScalar, qLiqIn As ATVScalar

        'change dry wall de-superheater
        With mApp
            'Added to set the cur opt for HS and VS depending on the temps that exist

            If .Arrays("TempHS").GetNonEmptySize > 0 Then
                ' CondCurOpt and VapCurOpt record whether TempHS and TempCS hold any entries on
                ' entry, before types 1 to 3 clear and remap those arrays; the type-4 branches
                ' below test these values.
                .Scalars("CondCurOpt").Value("") = 1
            Else
                .Scalars("CondCurOpt").Value("") = 2
            End If
            If .Arrays("TempCS").GetNonEmptySize > 0 Then
                .Scalars("VapCurOpt").Value("") = 1
            Else
                .Scalars("VapCurOpt").Value("") = 2
            End If


            ' The dry-wall flag "1" becomes "0"; other values pass through.
            If (.Scalars("DryWalDesup").szValue = "1") Then
                .Scalars("DryWalDesup").szValue = "0"
            End If

            'Change the corrcs and corrhs from -1 to zz 
            If (.Scalars("CorrCS").szValue = "-1") Then
                .Scalars("CorrCS").szValue = "0"
            End If

            If (.Scalars("CorrHS").szValue = "-1") Then
                .Scalars("CorrHS").szValue = "0"
            End If

            'change the VL dew pt issues
            hVaptot = .TempScalars("HET_TEMP_FRVACS13")
            If (hVaptot.IsEmpty = False) Then
                ' When present, FRVACS13 goes into point 13 of FlRaLiqCS. Cold types 1 to 3 clear
                ' that array further down, so the value survives only for other types.
                .Arrays("FlRaLiqCS").SetField(hVaptot.Value(""), 13)
            End If

            '-------------------------------------------------------------------------
            'make sure that if "cond only or dew pt only op selected then the pressure is not used 
            '-------------------------------------------------------------------------
            hVaptot = .Scalars("PresOperOutCS")
            ' When COCONDVC holds 2 and an outlet pressure exists, PresOperInCS is blanked and
            ' TempDePtInCS and TempBuPtInCS are filled from TEFLCSDO and TEFLCSBO. For any other
            ' non-empty COCONDVC, PresOperOutCS is blanked instead. An empty COCONDVC changes none
            ' of these.
            hLiqtot = .TempScalars("HET_TEMP_COCONDVC")
            If (hLiqtot.IsEmpty = False) Then
                If ((hLiqtot.Value("") = 2) And (hVaptot.IsEmpty = False)) Then
                    .Scalars("PresOperInCS").SetField("")
                    .Scalars("TempDePtInCS").SetField(.TempScalars("HET_TEMP_TEFLCSDO").szValue)
                    .Scalars("TempBuPtInCS").SetField(.TempScalars("HET_TEMP_TEFLCSBO").szValue)
                Else
                    .Scalars("PresOperOutCS").SetField("")
                End If
            End If

            ' Types 1 to 3 clear all eighteen hot-side arrays so the remap below starts from
            ' empty. Arrays the type doesn't remap, such as the heat-load and flow arrays, stay
            ' empty.
            Select Case iHSType
                Case 1, 2, 3
                    .Arrays("TempHS").Clear(False, False)
                    .Arrays("HtLdCumulHS").Clear(False, False)
                    .Arrays("HtLdEnthHS").Clear(False, False)
                    .Arrays("HtLdIncrHS").Clear(False, False)
                    .Arrays("FlRaLiqHS").Clear(False, False)
                    .Arrays("ViscLiqHS").Clear(False, False)
                    .Arrays("SuTeLiqHS").Clear(False, False)
                    .Arrays("ThCoLiqHS").Clear(False, False)
                    .Arrays("DensLiqHS").Clear(False, False)
                    .Arrays("SpHtLiqHS").Clear(False, False)
                    .Arrays("LatHtHS").Clear(False, False)
                    .Arrays("ViscVapHS").Clear(False, False)
                    .Arrays("SpHtVapHS").Clear(False, False)
                    .Arrays("FlRaVapHS").Clear(False, False)
                    .Arrays("MolWtVapHS").Clear(False, False)
                    .Arrays("VapFrcHS").Clear(False, False)
                    .Arrays("ThCoVapHS").Clear(False, False)
                    .Arrays("DensVapHS").Clear(False, False)
            End Select

            Select Case iHSType
                ' Type 1 maps temperature and the *FLHSXX sources into the liquid property arrays;
                ' type 2 maps the same sources into the vapour arrays.
                Case 1
                    Hetran_MapBjiProp(mApp, "TempHS", "TEREHSXX")
                    Hetran_MapBjiProp(mApp, "DensLiqHS", "DEFLHSXX")
                    Hetran_MapBjiProp(mApp, "ViscLiqHS", "VIFLHSXX")
                    Hetran_MapBjiProp(mApp, "ThCoLiqHS", "TCFLHSXX")
                    Hetran_MapBjiProp(mApp, "SpHtLiqHS", "SHFLHSXX")
                    ' BjacDBHSLiqIn is overwritten by BjacDBHSVapIn up to the vapour array's full
                    ' size; elements beyond that size keep their old values.
                    eArr(1) = .Arrays("BjacDBHSLiqIn")
                    eArr(2) = .Arrays("BjacDBHSVapIn")
                    cntNew = eArr(2).GetSize()
                    For L = 1 To cntNew
                        eArr(1).szValues(L) = eArr(2).szValues(L)
                    Next

                Case 2
                    Hetran_MapBjiProp(mApp, "TempHS", "TEREHSXX")
                    Hetran_MapBjiProp(mApp, "DensVapHS", "DEFLHSXX")
                    Hetran_MapBjiProp(mApp, "ViscVapHS", "VIFLHSXX")
                    Hetran_MapBjiProp(mApp, "ThCoVapHS", "TCFLHSXX")
                    Hetran_MapBjiProp(mApp, "SpHtVapHS", "SHFLHSXX")

                Case 3
                    ' For type 3, a missing liquid inlet flow is set to 0, in the vapour inlet
                    ' flow's unit, whenever a vapour inlet flow exists, so the sum below has both
                    ' terms.
                    qinput = .Scalars("FlRaVapInHS")
                    qLiqIn = .Scalars("FlRaLiqInHS")
                    sUom = qinput.Uom
                    HNumVap = 0
                    If (qinput.IsEmpty = False) Then
                        If (qLiqIn.IsEmpty) Then
                            .Scalars("FlRaLiqInHS").Value(sUom) = HNumVap
                        End If
                    End If
                    ' FlRaHS is blanked, then built as vapour plus liquid inlet flow, and takes
                    ' the vapour flow's unit afterwards. Example: vapour 10 and liquid empty gives
                    ' liquid 0 and FlRaHS 10.
                    qHSflow = .Scalars("FlRaHS")
                    qHSflow.szValue = ""
                    If (.Scalars("FlRaVapInHS").IsEmpty = False) Then
                        qHSflow.Value("") = .Scalars("FlRaVapInHS").Value("")
                    End If
                    If (.Scalars("FlRaLiqInHS").IsEmpty = False) Then
                        qHSflow.Value("") = qHSflow.Value("") + .Scalars("FlRaLiqInHS").Value("")
                    End If
                    qHSflow.Uom = .Scalars("FlRaVapInHS").Uom
                    ' Type 3 maps separate liquid (*LIHSXX) and vapour (*VAHSXX) sources, and adds
                    ' SuTeLiqHS and LatHtHS, which types 1 and 2 don't fill.
                    Hetran_MapBjiProp(mApp, "TempHS", "TEREHSXX")
                    Hetran_MapBjiProp(mApp, "DensLiqHS", "DELIHSXX")
                    Hetran_MapBjiProp(mApp, "ViscLiqHS", "VILIHSXX")
                    Hetran_MapBjiProp(mApp, "ThCoLiqHS", "TCLIHSXX")
                    Hetran_MapBjiProp(mApp, "SpHtLiqHS", "SHLIHSXX")
                    Hetran_MapBjiProp(mApp, "SuTeLiqHS", "STLIHSXX")
                    Hetran_MapBjiProp(mApp, "LatHtHS", "HVLIHSXX")
                    Hetran_MapBjiProp(mApp, "DensVapHS", "DEVAHSXX")
                    Hetran_MapBjiProp(mApp, "ViscVapHS", "VIVAHSXX")
                    Hetran_MapBjiProp(mApp, "ThCoVapHS", "TCVAHSXX")
                    Hetran_MapBjiProp(mApp, "SpHtVapHS", "SHVAHSXX")

                Case 4
                    ' With mIsCond set and symbols present in SYFLHS01, type 4 takes its symbols,
                    ' interaction tables and per-component flows from temp arrays; otherwise only
                    ' CompTypeHS is rebuilt. Both paths then run the CondCurOpt and TempNCHS
                    ' steps.
                    If mIsCond And .TempArrays("HET_TEMP_SYFLHS01").GetNonEmptySize > 0 Then
                        .Arrays("BjacDBSymbHS").Clear(False, False)
                        Hetran_MapBjiProp(mApp, "BjacDBSymbHS", "SYFLHS01")
                        'Heavy hydrocarbon handling
                        eArr(1) = .Arrays("EqInter01HS")
                        eArr(2) = .TempArrays("HET_TEMP_PAFLHS01")
                        ' PAFLHS01 is read as a 5 by 5 table indexed by a two-digit number, tens
                        ' digit first: element m of EqInter0kHS receives element 10*m + k. For
                        ' example, EqInter03HS(4) gets element 43. Diagonal entries such as 11 and
                        ' 22 are never copied, so those target elements keep their values.
                        eArr(1).szValues(2) = eArr(2).szValues(21)
                        eArr(1).szValues(3) = eArr(2).szValues(31)
                        eArr(1).szValues(4) = eArr(2).szValues(41)
                        eArr(1).szValues(5) = eArr(2).szValues(51)

                        eArr(1) = .Arrays("EqInter02HS")
                        eArr(1).szValues(1) = eArr(2).szValues(12)
                        eArr(1).szValues(3) = eArr(2).szValues(32)
                        eArr(1).szValues(4) = eArr(2).szValues(42)
                        eArr(1).szValues(5) = eArr(2).szValues(52)

                        eArr(1) = .Arrays("EqInter03HS")
                        eArr(1).szValues(1) = eArr(2).szValues(13)
                        eArr(1).szValues(2) = eArr(2).szValues(23)
                        eArr(1).szValues(4) = eArr(2).szValues(43)
                        eArr(1).szValues(5) = eArr(2).szValues(53)

                        eArr(1) = .Arrays("EqInter04HS")
                        eArr(1).szValues(1) = eArr(2).szValues(14)
                        eArr(1).szValues(2) = eArr(2).szValues(24)
                        eArr(1).szValues(3) = eArr(2).szValues(34)
                        eArr(1).szValues(5) = eArr(2).szValues(54)

                        eArr(1) = .Arrays("EqInter05HS")
                        eArr(1).szValues(1) = eArr(2).szValues(15)
                        eArr(1).szValues(2) = eArr(2).szValues(25)
                        eArr(1).szValues(3) = eArr(2).szValues(35)
                        eArr(1).szValues(4) = eArr(2).szValues(45)


                        ' NRTLHS01 fills EqNRTL01HS through EqNRTL05HS with the same two-digit
                        ' indexing and the same skipped diagonal.
                        eArr(1) = .Arrays("EqNRTL01HS")
                        eArr(3) = .TempArrays("HET_TEMP_NRTLHS01")
                        eArr(1).szValues(2) = eArr(3).szValues(21)
                        eArr(1).szValues(3) = eArr(3).szValues(31)
                        eArr(1).szValues(4) = eArr(3).szValues(41)
                        eArr(1).szValues(5) = eArr(3).szValues(51)

                        eArr(1) = .Arrays("EqNRTL02HS")
                        eArr(1).szValues(1) = eArr(3).szValues(12)
                        eArr(1).szValues(3) = eArr(3).szValues(32)
                        eArr(1).szValues(4) = eArr(3).szValues(42)
                        eArr(1).szValues(5) = eArr(3).szValues(52)

                        eArr(1) = .Arrays("EqNRTL03HS")
                        eArr(1).szValues(1) = eArr(3).szValues(13)
                        eArr(1).szValues(2) = eArr(3).szValues(23)
                        eArr(1).szValues(4) = eArr(3).szValues(43)
                        eArr(1).szValues(5) = eArr(3).szValues(53)

                        eArr(1) = .Arrays("EqNRTL04HS")
                        eArr(1).szValues(1) = eArr(3).szValues(14)
                        eArr(1).szValues(2) = eArr(3).szValues(24)
                        eArr(1).szValues(3) = eArr(3).szValues(34)
                        eArr(1).szValues(5) = eArr(3).szValues(54)

                        eArr(1) = .Arrays("EqNRTL05HS")
                        eArr(1).szValues(1) = eArr(3).szValues(15)
                        eArr(1).szValues(2) = eArr(3).szValues(25)
                        eArr(1).szValues(3) = eArr(3).szValues(35)
                        eArr(1).szValues(4) = eArr(3).szValues(45)

                        ' For per-component inlet flow, BjacDBHSVapIn is cleared, and then each
                        ' position gets the vapour flow from FRVCHS01 plus the liquid flow from
                        ' FRLCHS01. FlRaHS accumulates the same sums.
                        eArr(1) = .Arrays("BjacDBHSVapIn")
                        eArr(1).Clear(False, False)
                        eArr(2) = .TempArrays("HET_TEMP_FRVCHS01")
                        eArr(3) = .TempArrays("HET_TEMP_FRLCHS01")

                        qHSflow = .Scalars("FlRaHS")
                        qHSflow.szValue = ""
                        ' The loop runs to the larger of the two temp array sizes, so a component
                        ' present in only one of them is still counted.
                        cntNew = eArr(2).GetSize()
                        If cntNew < eArr(3).GetSize() Then
                            cntNew = eArr(3).GetSize()
                        End If
                        For L = 1 To cntNew
                            HNumVap = 0
                            If eArr(2).szValues(L) <> "" Then
                                HNumVap = CSng(eArr(2).Values(L))
                            End If
                            'Liquid fraction
                            If (eArr(3).szValues(L) <> "") Then
                                HNumVap = HNumVap + eArr(3).Values(L)
                            End If

                            ' Zero sums, including positions blank in both arrays, are skipped and
                            ' stay blank. Example: vapour 2 and liquid 3 store 5, while blank and
                            ' blank store nothing and add nothing.
                            If HNumVap <> 0 Then
                                eArr(1).Values(L) = HNumVap
                                If qHSflow.IsEmpty Then
                                    qHSflow.Value("") = HNumVap
                                Else
                                    qHSflow.Value("") = qHSflow.Value("") + HNumVap
                                End If
                            End If
                        Next
                        ' Both the total and the per-component array take the vapour temp array's
                        ' unit, even when only liquid entries were present.
                        qHSflow.Uom = eArr(2).Uom
                        eArr(1).Uom = eArr(2).Uom

                    Else
                        ' Without component data, CompTypeHS is cleared and set to 1 at each
                        ' position whose BJACDBSymbHS name also appears in SYNCHS01; unmatched
                        ' positions stay blank.
                        .Arrays("CompTypeHS").Clear(False, False)
                        eArr(1) = .Arrays("BJACDBSymbHS")
                        eArr(2) = .TempArrays("HET_TEMP_SYNCHS01")
                        eArr(3) = .Arrays("CompTypeHS")
                        cntOld = eArr(1).GetNonEmptySize
                        cntNew = eArr(2).GetNonEmptySize
                        For L = 1 To cntOld
                            For J = 1 To cntNew
                                ' Names are compared with =, not with the StrComp text comparison
                                ' used in Hetran_MapBjiProp. The outer loop is bounded by the
                                ' non-empty count of BJACDBSymbHS.
                                If eArr(1).szValues(L) = eArr(2).szValues(J) Then
                                    eArr(3).Values(L) = 1
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                    ' When TempHS had entries on entry, FlRaHS is rebuilt from FlRaVapInHS,
                    ' FlRaLiqInHS and FlRaNCHS, replacing any total from the component loop.
                    ' TempInHS then takes the first TempHS point.
                    qOp = .Scalars("CondCurOpt")
                    If qOp.szValue = "1" Then
                        qHSflow = .Scalars("FlRaHS")
                        qHSflow.szValue = ""
                        If (.Scalars("FlRaVapInHS").IsEmpty = False) Then
                            qHSflow.Value("") = .Scalars("FlRaVapInHS").Value("")
                        End If
                        If (.Scalars("FlRaLiqInHS").IsEmpty = False) Then
                            qHSflow.Value("") = qHSflow.Value("") + .Scalars("FlRaLiqInHS").Value("")
                        End If
                        If (.Scalars("FlRaNCHS").IsEmpty = False) Then
                            qHSflow.Value("") = qHSflow.Value("") + .Scalars("FlRaNCHS").Value("")
                        End If
                        qHSflow.Uom = .Scalars("FlRaVapInHS").Uom

                        qOpEnd = .Scalars("TempInHS")
                        eArr(2) = .Arrays("TempHS")
                        qOpEnd.szValue = eArr(2).szValues(1)
                        qOpEnd.Uom = eArr(2).Uom
                    End If
                    ' TempNCHS gets the inlet temperature as point 1. Point 2 is TempOutHS, or
                    ' point 13 of TempHS if TempOutHS is empty, and the array's unit follows
                    ' TempInHS.
                    .Arrays("TempNCHS").szValues(1) = .Scalars("TempInHS").szValue
                    If (.Scalars("TempOutHS").IsEmpty = False) Then
                        .Arrays("TempNCHS").szValues(2) = .Scalars("TempOutHS").szValue
                    Else
                        .Arrays("TempNCHS").szValues(2) = .Arrays("TempHS").szValues(13)
                    End If
                    .Arrays("TempNCHS").Uom = .Scalars("TempInHS").Uom

                Case 5
                    ' For type 5, FlRaHS takes the vapour inlet flow when one is present, and the
                    ' outlet temperature is set to the inlet's text and unit, even when the inlet
                    ' is blank.
                    qinput = .Scalars("FlRaVapInHS")
                    If (qinput.IsEmpty = False) Then
                        .Scalars("FlRaHS").Value("") = qinput.Value("")
                        .Scalars("FlRaHS").Uom = qinput.Uom
                    End If

                    qinput = .Scalars("TempInHS")
                    qOpEnd = .Scalars("TempOutHS")
                    qOpEnd.SetField(qinput.szValue)
                    qOpEnd.Uom = qinput.Uom

            End Select

            ' Cold-side counterpart of the hot-side clear: types 1 to 3 empty eighteen arrays.
            Select Case iCSType
                Case 1, 2, 3
                    .Arrays("TempCS").Clear(False, False)
                    .Arrays("HtLdCumulCS").Clear(False, False)
                    .Arrays("HtLdEnthCS").Clear(False, False)
                    .Arrays("HtLdIncrCS").Clear(False, False)
                    .Arrays("FlRaLiqCS").Clear(False, False)
                    .Arrays("ViscLiqCS").Clear(False, False)
                    .Arrays("SuTeLiqCS").Clear(False, False)
                    .Arrays("ThCoLiqCS").Clear(False, False)
                    .Arrays("DensLiqCS").Clear(False, False)
                    .Arrays("SpHtLiqCS").Clear(False, False)
                    .Arrays("LatHtCS").Clear(False, False)
                    .Arrays("ViscVapCS").Clear(False, False)
                    .Arrays("SpHtVapCS").Clear(False, False)
                    .Arrays("FlRaVapCS").Clear(False, False)
                    .Arrays("MolWtVapCS").Clear(False, False)
                    .Arrays("VapFrcCS").Clear(False, False)
                    .Arrays("ThCoVapCS").Clear(False, False)
                    .Arrays("DensVapCS").Clear(False, False)
            End Select

            Select Case iCSType
                ' Cold types 1 and 2 map the *FLCSXX sources into the liquid or vapour arrays, and
                ' type 1 copies BjacDBCSVapIn into BjacDBCSLiqIn as the hot side does.
                Case 1
                    Hetran_MapBjiProp(mApp, "TempCS", "TERECSXX")
                    Hetran_MapBjiProp(mApp, "DensLiqCS", "DEFLCSXX")
                    Hetran_MapBjiProp(mApp, "ViscLiqCS", "VIFLCSXX")
                    Hetran_MapBjiProp(mApp, "ThCoLiqCS", "TCFLCSXX")
                    Hetran_MapBjiProp(mApp, "SpHtLiqCS", "SHFLCSXX")
                    eArr(1) = .Arrays("BjacDBCSLiqIn")
                    eArr(2) = .Arrays("BjacDBCSVapIn")
                    cntNew = eArr(2).GetSize()
                    For L = 1 To cntNew
                        eArr(1).szValues(L) = eArr(2).szValues(L)
                    Next
                Case 2
                    Hetran_MapBjiProp(mApp, "TempCS", "TERECSXX")
                    Hetran_MapBjiProp(mApp, "DensVapCS", "DEFLCSXX")
                    Hetran_MapBjiProp(mApp, "ViscVapCS", "VIFLCSXX")
                    Hetran_MapBjiProp(mApp, "ThCoVapCS", "TCFLCSXX")
                    Hetran_MapBjiProp(mApp, "SpHtVapCS", "SHFLCSXX")

                ' Cold type 3 reverses the hot-side fill. When a liquid inlet flow exists, a
                ' missing vapour inlet flow becomes 0 in the liquid flow's unit, and FlRaCS takes
                ' the liquid flow's unit.
                Case 3
                    qinput = .Scalars("FlRaVapInCS")
                    qLiqIn = .Scalars("FlRaLiqInCS")
                    sUom = qLiqIn.Uom
                    HNumVap = 0
                    If (qLiqIn.IsEmpty = False) Then
                        If (qinput.IsEmpty) Then
                            .Scalars("FlRaVapInCS").Value(sUom) = HNumVap
                        End If
                    End If
                    qHSflow = .Scalars("FlRaCS")
                    qHSflow.szValue = ""
                    If (.Scalars("FlRaVapInCS").IsEmpty = False) Then
                        qHSflow.Value("") = .Scalars("FlRaVapInCS").Value("")
                    End If
                    If (.Scalars("FlRaLiqInCS").IsEmpty = False) Then
                        qHSflow.Value("") = qHSflow.Value("") + .Scalars("FlRaLiqInCS").Value("")
                    End If
                    qHSflow.Uom = .Scalars("FlRaLiqInCS").Uom
                    Hetran_MapBjiProp(mApp, "TempCS", "TERECSXX")
                    Hetran_MapBjiProp(mApp, "DensLiqCS", "DELICSXX")
                    Hetran_MapBjiProp(mApp, "ViscLiqCS", "VILICSXX")
                    Hetran_MapBjiProp(mApp, "ThCoLiqCS", "TCLICSXX")
                    Hetran_MapBjiProp(mApp, "SpHtLiqCS", "SHLICSXX")
                    Hetran_MapBjiProp(mApp, "SuTeLiqCS", "STLICSXX")
                    Hetran_MapBjiProp(mApp, "LatHtCS", "HVLICSXX")
                    Hetran_MapBjiProp(mApp, "DensVapCS", "DEVACSXX")
                    Hetran_MapBjiProp(mApp, "ViscVapCS", "VIVACSXX")
                    Hetran_MapBjiProp(mApp, "ThCoVapCS", "TCVACSXX")
                    Hetran_MapBjiProp(mApp, "SpHtVapCS", "SHVACSXX")

                Case 4
                    ' With mIsVap set and entries in SYFLCS01, cold type 4 repeats the hot-side
                    ' steps using the CS temp arrays. It writes per-component flows into
                    ' BjacDBCSLiqIn and has no fallback that rebuilds component types.
                    If mIsVap And .TempArrays("HET_TEMP_SYFLCS01").GetNonEmptySize > 0 Then
                        .Arrays("BjacDBSymbCS").Clear(False, False)
                        Hetran_MapBjiProp(mApp, "BjacDBSymbCS", "SYFLCS01")

                        'Heavy hydrocarbon handling
                        eArr(1) = .Arrays("EqInter01CS")
                        eArr(2) = .TempArrays("HET_TEMP_PAFLCS01")
                        eArr(1).szValues(2) = eArr(2).szValues(21)
                        eArr(1).szValues(3) = eArr(2).szValues(31)
                        eArr(1).szValues(4) = eArr(2).szValues(41)
                        eArr(1).szValues(5) = eArr(2).szValues(51)

                        eArr(1) = .Arrays("EqInter02CS")
                        eArr(1).szValues(1) = eArr(2).szValues(12)
                        eArr(1).szValues(3) = eArr(2).szValues(32)
                        eArr(1).szValues(4) = eArr(2).szValues(42)
                        eArr(1).szValues(5) = eArr(2).szValues(52)

                        eArr(1) = .Arrays("EqInter03CS")
                        eArr(1).szValues(1) = eArr(2).szValues(13)
                        eArr(1).szValues(2) = eArr(2).szValues(23)
                        eArr(1).szValues(4) = eArr(2).szValues(43)
                        eArr(1).szValues(5) = eArr(2).szValues(53)

                        eArr(1) = .Arrays("EqInter04CS")
                        eArr(1).szValues(1) = eArr(2).szValues(14)
                        eArr(1).szValues(2) = eArr(2).szValues(24)
                        eArr(1).szValues(3) = eArr(2).szValues(34)
                        eArr(1).szValues(5) = eArr(2).szValues(54)

                        eArr(1) = .Arrays("EqInter05CS")
                        eArr(1).szValues(1) = eArr(2).szValues(15)
                        eArr(1).szValues(2) = eArr(2).szValues(25)
                        eArr(1).szValues(3) = eArr(2).szValues(35)
                        eArr(1).szValues(4) = eArr(2).szValues(45)


                        eArr(1) = .Arrays("EqNRTL01CS")
                        eArr(3) = .TempArrays("HET_TEMP_NRTLCS01")
                        eArr(1).szValues(2) = eArr(3).szValues(21)
                        eArr(1).szValues(3) = eArr(3).szValues(31)
                        eArr(1).szValues(4) = eArr(3).szValues(41)
                        eArr(1).szValues(5) = eArr(3).szValues(51)

                        eArr(1) = .Arrays("EqNRTL02CS")
                        eArr(1).szValues(1) = eArr(3).szValues(12)
                        eArr(1).szValues(3) = eArr(3).szValues(32)
                        eArr(1).szValues(4) = eArr(3).szValues(42)
                        eArr(1).szValues(5) = eArr(3).szValues(52)

                        eArr(1) = .Arrays("EqNRTL03CS")
                        eArr(1).szValues(1) = eArr(3).szValues(13)
                        eArr(1).szValues(2) = eArr(3).szValues(23)
                        eArr(1).szValues(4) = eArr(3).szValues(43)
                        eArr(1).szValues(5) = eArr(3).szValues(53)

                        eArr(1) = .Arrays("EqNRTL04CS")
                        eArr(1).szValues(1) = eArr(3).szValues(14)
                        eArr(1).szValues(2) = eArr(3).szValues(24)
                        eArr(1).szValues(3) = eArr(3).szValues(34)
                        eArr(1).szValues(5) = eArr(3).szValues(54)

                        eArr(1) = .Arrays("EqNRTL05CS")
                        eArr(1).szValues(1) = eArr(3).szValues(15)
                        eArr(1).szValues(2) = eArr(3).szValues(25)
                        eArr(1).szValues(3) = eArr(3).szValues(35)
                        eArr(1).szValues(4) = eArr(3).szValues(45)

                        eArr(1) = .Arrays("BjacDBCSLiqIn")
                        eArr(1).Clear(False, False)
                        eArr(2) = .TempArrays("HET_TEMP_FRVCCS01")
                        eArr(3) = .TempArrays("HET_TEMP_FRLCCS01")

                        qHSflow = .Scalars("FlRaCS")
                        qHSflow.szValue = ""
                        cntNew = eArr(2).GetSize()
                        If cntNew < eArr(3).GetSize() Then
                            cntNew = eArr(3).GetSize()
                        End If

                        For L = 1 To cntNew
                            HNumVap = 0
                            If eArr(2).szValues(L) <> "" Then
                                HNumVap = CSng(eArr(2).Values(L))
                            End If
                            'Liquid fraction
                            If (eArr(3).szValues(L) <> "") Then
                                HNumVap = HNumVap + eArr(3).Values(L)
                            End If
                            ' As on the hot side, zero sums are skipped, and the total collects
                            ' only the non-zero positions.
                            If (HNumVap <> 0) Then
                                eArr(1).Values(L) = HNumVap
                                If (qHSflow.IsEmpty) Then
                                    qHSflow.Value("") = HNumVap
                                Else
                                    qHSflow.Value("") = qHSflow.Value("") + HNumVap
                                End If
                            End If
                        Next
                        qHSflow.Uom = eArr(2).Uom
                        eArr(1).Uom = eArr(2).Uom
                    End If


                    ' When TempCS had entries on entry, FlRaCS is rebuilt from the vapour and
                    ' liquid inlet flows only, in the liquid flow's unit. TempInCS takes the first
                    ' TempCS point, and no cold-side counterpart of TempNCHS is set.
                    qOp = .Scalars("VapCurOpt")
                    If qOp.szValue = "1" Then
                        qHSflow = .Scalars("FlRaCS")
                        qHSflow.szValue = ""
                        If (.Scalars("FlRaVapInCS").IsEmpty = False) Then
                            qHSflow.Value("") = .Scalars("FlRaVapInCS").Value("")
                        End If
                        If (.Scalars("FlRaLiqInCS").IsEmpty = False) Then
                            qHSflow.Value("") = qHSflow.Value("") + .Scalars("FlRaLiqInCS").Value("")
                        End If

                        qHSflow.Uom = .Scalars("FlRaLiqInCS").Uom

                        qOpEnd = .Scalars("TempInCS")
                        eArr(2) = .Arrays("TempCS")
                        qOpEnd.szValue = eArr(2).szValues(1)
                        qOpEnd.Uom = eArr(2).Uom
                    End If

            End Select


        End With
    End Sub

    ''' <summary>
    ''' EquipType decides whether ApplTypeTS is passed to the shared mapping as the hot-side or the
    ''' cold-side type. After that, tube length, the OT arrays and the flange rating are copied, and
    ''' the flow tables of the matching side are recalculated.
    ''' </summary>
    Public Sub Aerotran_AssignFromBjiFile(ByVal mApp As ATVApp)
        Dim iTSType As Short
        Dim iBTSType As Short
        Dim qtube As ATVScalar
        Dim lnoz As ATVScalar
        Dim ltube As ATVScalar
        Dim eArr(3) As ATVArray
        Dim L As Short

        With mApp

            ' EquipType 1 or 4 passes ApplTypeTS as the hot-side type with 0 for the cold side,
            ' and 2 or 3 does the reverse. Any other value skips Common_AssignFromBjiFile,
            ' including the CondCurOpt setting and flag resets that it does first.
            Select Case CShort(.GetScalar("EquipType", 0).Value(""))
                Case 1, 4
                    iTSType = .GetScalar("ApplTypeTS", 0).Value("")
                    Common_AssignFromBjiFile(mApp, iTSType, 0)
                Case 2, 3
                    iBTSType = .GetScalar("ApplTypeTS", 0).Value("")
                    Common_AssignFromBjiFile(mApp, 0, iBTSType)
            End Select

            ' Unlike in Hetran_AssignFromBjiFile, TubeLng is overwritten whenever the temp scalar
            ' has a value, read in TubeLng's unit.
            qtube = .TempScalars("HET_TEMP_XLTUXXAE")
            ltube = .Scalars("TubeLng")
            If (qtube.IsEmpty = False) Then
                ltube.SetField(qtube.Value(ltube.Uom))
            End If

            ' The five OT arrays are replaced from the *OTXX temp arrays; a missing source or
            ' target leaves that array unchanged.
            Hetran_MapBjiProp(mApp, "TempOT", "TEREOTXX")
            Hetran_MapBjiProp(mApp, "DensVapOT", "DEFLOTXX")
            Hetran_MapBjiProp(mApp, "ViscVapOT", "VIFLOTXX")
            Hetran_MapBjiProp(mApp, "ThCoVapOT", "TCFLOTXX")
            Hetran_MapBjiProp(mApp, "SpHtVapOT", "SHFLOTXX")

            'change the dropdown test from blank to 150#  etc
            lnoz = .Scalars("NozFlgRat")
            ' The same rating-to-position table as the two Hetran flange scalars, applied here to
            ' the single NozFlgRat.
            If lnoz.Value("") = 150 Then
                lnoz.szValue = 1
            ElseIf (lnoz.Value("") = 300) Then
                lnoz.szValue = 2
            ElseIf (lnoz.Value("") = 400) Then
                lnoz.szValue = 3
            ElseIf (lnoz.Value("") = 600) Then
                lnoz.szValue = 4
            ElseIf (lnoz.Value("") = 900) Then
                lnoz.szValue = 5
            ElseIf (lnoz.Value("") = 1500) Then
                lnoz.szValue = 6
            ElseIf (lnoz.Value("") = 2500) Then
                lnoz.szValue = 7
            ElseIf (lnoz.Value("") = 10) Then
                lnoz.szValue = 8
            ElseIf (lnoz.Value("") = 16) Then
                lnoz.szValue = 9
            ElseIf (lnoz.Value("") = 20) Then
                lnoz.szValue = 10
            ElseIf (lnoz.Value("") = 25) Then
                lnoz.szValue = 11
            ElseIf (lnoz.Value("") = 40) Then
                lnoz.szValue = 12
            ElseIf (lnoz.Value("") = 50) Then
                lnoz.szValue = 13
            ElseIf (lnoz.Value("") = 100) Then
                lnoz.szValue = 14
            ElseIf (lnoz.Value("") = 63) Then
                lnoz.szValue = 19
            ElseIf (lnoz.Value("") = 160) Then
                lnoz.szValue = 21
            ElseIf (lnoz.Value("") = 250) Then
                lnoz.szValue = 22
            ElseIf (lnoz.Value("") = 320) Then
                lnoz.szValue = 23
            End If

            'Make sure that we also do it for cond in the bottom
            Select Case .Scalars("EquipType").Value("")
                ' EquipType 2 or 3 recalculates the cold side, matching the side chosen above.
                ' Every other value, including those that skipped the shared mapping, goes to the
                ' hot-side branch.
                Case 2, 3
                    Select Case .Scalars("ApplTypeTS").Value("")
                        Case 4
                            'Flowrate reset
                            eArr(1) = .Arrays("FlRaLiqCS")
                            eArr(2) = .Arrays("TempCS")
                            eArr(3) = .Arrays("VapFrcCS")
                            If (eArr(1).GetNonEmptySize() = 0) Then
                                If (eArr(3).GetNonEmptySize() > 0) Then
                                    'computing phase traffic from vapor fraction and flowrate
                                    mApp.FlowrateCalc(3, "CS")
                                End If
                            End If
                            ' As in Hetran, points 1 to 13 that have a temperature but no liquid
                            ' flow get "0" before the calculations.
                            For L = 1 To 13
                                If eArr(2).szValues(L) <> "" Then
                                    If (eArr(1).szValues(L) = "") Then
                                        eArr(1).szValues(L) = "0"
                                    End If
                                End If
                            Next
                            ' The cold-side order matches Hetran_AssignFromBjiFile: FlowrateCalc
                            ' with 2, FlowSpecCS set to 3, then HeatLoadCalc.
                            mApp.FlowrateCalc(2, "CS")
                            .Scalars("FlowSpecCS").Value("") = 3
                            mApp.HeatLoadCalc(1, "CS")

                        ' Type 3 here blanks FlRaVapOutCS, whereas the Hetran cold side blanks
                        ' FlRaLiqOutCS.
                        Case 3
                            'Flowrate reset
                            .Scalars("FlRaVapOutCS").szValue = ""

                    End Select
                Case Else
                    Select Case .Scalars("ApplTypeTS").Value("")
                        Case 4
                            'Flowrate reset
                            eArr(1) = .Arrays("FlRaVapHS")
                            eArr(2) = .Arrays("TempHS")
                            eArr(3) = .Arrays("VapFrcHS")
                            If (eArr(1).GetNonEmptySize() = 0) Then
                                If (eArr(3).GetNonEmptySize() > 0) Then
                                    'computing phase traffic from vapor fraction and flowrate
                                    mApp.FlowrateCalc(3, "HS")
                                End If
                            End If
                            For L = 1 To 13
                                If eArr(2).szValues(L) <> "" Then
                                    If (eArr(1).szValues(L) = "") Then
                                        eArr(1).szValues(L) = "0"
                                    End If
                                End If
                            Next
                            ' The hot-side branch calls FlowrateCalc with 2, where
                            ' Hetran_AssignFromBjiFile uses 1 for the hot side.
                            mApp.FlowrateCalc(2, "HS")
                            .Scalars("FlowSpecHS").Value("") = 3
                            mApp.HeatLoadCalc(1, "HS")

                        ' Type 3 here blanks FlRaLiqOutHS, whereas the Hetran hot side blanks
                        ' FlRaVapOutHS.
                        Case 3
                            'Flowrate reset
                            .Scalars("FlRaLiqOutHS").szValue = ""

                    End Select
            End Select

        End With

    End Sub

End Module
