''' <summary>
''' Moves input data from one application object, sapp, into another, pApp, for several source and
''' target pairs named in the function names. Each function reads sapp's Scalars, Arrays and
''' ResultScalars and writes pApp's, either directly through Value, szValue and Uom or through the
''' gService copy helpers. On the way it maps names, remaps codes between enums, derives values such
''' as vapor fractions and, in some functions, repacks 23-point curves into 24-slot blocks. Later
''' steps often read values that an earlier step wrote into pApp, so statement order carries
''' meaning. Unsupported options go through OutputMessageLog: a message box when DoCheck is True,
''' otherwise a log file whose number the caller holds in a local that starts at -1. Most transfer
''' functions end with pApp.CheckData(False) when DoCheck is True.
''' </summary>
Module modTransfer
    ''' <summary>
    ''' Picks one target stream set in pApp from a single temperature test. It then copies every
    ''' listed TS scalar of sapp into that set with gService.CopyScalar and adds the thermo object,
    ''' leaving the other set untouched. For example, TempInTS 20 with TempOutTS 80 goes to the CS
    ''' names, and 90 with 40 goes to the HS names. Both scalar names in each call are plain
    ''' strings, so the compiler never checks a misspelt name on either side.
    ''' </summary>
    Function TransferAcolToTasc(ByRef gService As ATVService, ByRef pApp As ATVApp, ByRef sapp As ATVApp, Optional ByRef DoCheck As Boolean = True) As Integer
        ' A tube-side stream that is heated (inlet below outlet) becomes the cold stream;
        ' otherwise, including equal temperatures, it becomes the hot stream.
        If (sapp.Scalars("TempInTS").Value("") < sapp.Scalars("TempOutTS").Value("")) Then
            ' Most target names only swap the TS suffix for CS, but some do not: FluidNameTS goes
            ' to FluidNamCS and HtcSpec2PTS goes to HtcSpec2PhCS. Renaming a scalar on either side
            ' means editing these exact strings.
            gService.CopyScalar(sapp.Scalars("ApplTypeTS"), pApp.Scalars("ApplTypeCS"))
            gService.CopyScalar(sapp.Scalars("CorrTS"), pApp.Scalars("CorrCS"))
            gService.CopyScalar(sapp.Scalars("DBToBeUsedTS"), pApp.Scalars("DBToBeUsedCS"))
            gService.CopyScalar(sapp.Scalars("EstPrDrTS"), pApp.Scalars("EstPrDrCS"))
            gService.CopyScalar(sapp.Scalars("FlRaTS"), pApp.Scalars("FlRaCS"))
            gService.CopyScalar(sapp.Scalars("FluidNameTS"), pApp.Scalars("FluidNamCS"))
            gService.CopyScalar(sapp.Scalars("FoulResTS"), pApp.Scalars("FoulResCS"))
            gService.CopyScalar(sapp.Scalars("NumCurvTS"), pApp.Scalars("NumCurvCS"))
            gService.CopyScalar(sapp.Scalars("NumPtsOnCrvTS"), pApp.Scalars("NumPtsOnCrvCS"))
            gService.CopyScalar(sapp.Scalars("PrDrAlloTS"), pApp.Scalars("PrDrAlloCS"))
            gService.CopyScalar(sapp.Scalars("PresDsgnTS"), pApp.Scalars("PresDsgnCS"))
            gService.CopyScalar(sapp.Scalars("PresOperInTS"), pApp.Scalars("PresOperInCS"))
            gService.CopyScalar(sapp.Scalars("PresOperOutTS"), pApp.Scalars("PresOperOutCS"))
            gService.CopyScalar(sapp.Scalars("PresTestTS"), pApp.Scalars("PresTestCS"))
            gService.CopyScalar(sapp.Scalars("PresVacDsgnTS"), pApp.Scalars("PresVacDsgnCS"))
            gService.CopyScalar(sapp.Scalars("TempDsgnTS"), pApp.Scalars("TempDsgnCS"))
            gService.CopyScalar(sapp.Scalars("TempHighTS"), pApp.Scalars("TempHighCS"))
            ' TempInTS and TempOutTS, which chose this branch, are themselves copied here. The
            ' target's CS inlet and outlet temperatures therefore come from the same source
            ' scalars that were compared.
            gService.CopyScalar(sapp.Scalars("TempInTS"), pApp.Scalars("TempInCS"))
            gService.CopyScalar(sapp.Scalars("TempLowTS"), pApp.Scalars("TempLowCS"))
            gService.CopyScalar(sapp.Scalars("TempOutTS"), pApp.Scalars("TempOutCS"))
            gService.CopyScalar(sapp.Scalars("TempRangeOptTS"), pApp.Scalars("TempRangeOptCS"))
            gService.CopyScalar(sapp.Scalars("VapFrcInTS"), pApp.Scalars("VapFrcInCS"))
            gService.CopyScalar(sapp.Scalars("VapFrcOutTS"), pApp.Scalars("VapFrcOutCS"))
            gService.CopyScalar(sapp.Scalars("HtcSpec2PTS"), pApp.Scalars("HtcSpec2PhCS"))
            gService.CopyScalar(sapp.Scalars("HtcSpecLiqTS"), pApp.Scalars("HtcSpecLiqCS"))
            gService.CopyScalar(sapp.Scalars("HtcSpecVapTS"), pApp.Scalars("HtcSpecVapCS"))
            ' The thermo object is passed as an XML string. The copy happens only when both
            ' objects exist.
            If Not pApp.Objects("COMThermoInfoCS") Is Nothing AndAlso Not sapp.Objects("COMThermoInfoTS") Is Nothing Then
                ' SaveToXMLString serialises the source object and LoadFromXMLString fills the
                ' existing target object. pApp keeps its own COMThermoInfoCS instance and only its
                ' content changes. Both CType casts assume the entries convert to ATVObject; an
                ' entry that does not would fail with an InvalidCastException.
                CType(pApp.Objects("COMThermoInfoCS"), ATVObject).LoadFromXMLString(CType(sapp.Objects("COMThermoInfoTS"), ATVObject).SaveToXMLString())
            End If
        Else
            ' This is the same copy list as the heated case, aimed at the HS names, with the same
            ' irregular targets such as HtcSpec2PhHS for HtcSpec2PTS.
            gService.CopyScalar(sapp.Scalars("ApplTypeTS"), pApp.Scalars("ApplTypeHS"))
            gService.CopyScalar(sapp.Scalars("CorrTS"), pApp.Scalars("CorrHS"))
            gService.CopyScalar(sapp.Scalars("DBToBeUsedTS"), pApp.Scalars("DBToBeUsedHS"))
            gService.CopyScalar(sapp.Scalars("EstPrDrTS"), pApp.Scalars("EstPrDrHS"))
            gService.CopyScalar(sapp.Scalars("FlRaTS"), pApp.Scalars("FlRaHS"))
            gService.CopyScalar(sapp.Scalars("FoulResTS"), pApp.Scalars("FoulResHS"))
            gService.CopyScalar(sapp.Scalars("NumCurvTS"), pApp.Scalars("NumCurvHS"))
            gService.CopyScalar(sapp.Scalars("NumPtsOnCrvTS"), pApp.Scalars("NumPtsOnCrvHS"))
            gService.CopyScalar(sapp.Scalars("PrDrAlloTS"), pApp.Scalars("PrDrAlloHS"))
            gService.CopyScalar(sapp.Scalars("PresDsgnTS"), pApp.Scalars("PresDsgnHS"))
            gService.CopyScalar(sapp.Scalars("PresOperInTS"), pApp.Scalars("PresOperInHS"))
            gService.CopyScalar(sapp.Scalars("PresOperOutTS"), pApp.Scalars("PresOperOutHS"))
            gService.CopyScalar(sapp.Scalars("PresTestTS"), pApp.Scalars("PresTestHS"))
            gService.CopyScalar(sapp.Scalars("PresVacDsgnTS"), pApp.Scalars("PresVacDsgnHS"))
            gService.CopyScalar(sapp.Scalars("TempDsgnTS"), pApp.Scalars("TempDsgnHS"))
            gService.CopyScalar(sapp.Scalars("TempHighTS"), pApp.Scalars("TempHighHS"))
            gService.CopyScalar(sapp.Scalars("TempInTS"), pApp.Scalars("TempInHS"))
            gService.CopyScalar(sapp.Scalars("TempLowTS"), pApp.Scalars("TempLowHS"))
            gService.CopyScalar(sapp.Scalars("TempOutTS"), pApp.Scalars("TempOutHS"))
            gService.CopyScalar(sapp.Scalars("TempRangeOptTS"), pApp.Scalars("TempRangeOptHS"))
            gService.CopyScalar(sapp.Scalars("VapFrcInTS"), pApp.Scalars("VapFrcInHS"))
            gService.CopyScalar(sapp.Scalars("VapFrcOutTS"), pApp.Scalars("VapFrcOutHS"))
            gService.CopyScalar(sapp.Scalars("HtcSpec2PTS"), pApp.Scalars("HtcSpec2PhHS"))
            gService.CopyScalar(sapp.Scalars("HtcSpecLiqTS"), pApp.Scalars("HtcSpecLiqHS"))
            gService.CopyScalar(sapp.Scalars("HtcSpecVapTS"), pApp.Scalars("HtcSpecVapHS"))
            ' The thermo object goes to COMThermoInfoHS under the same rule as the CS case. If the
            ' object is missing on either side, the copy is skipped and no message is produced.
            If Not pApp.Objects("COMThermoInfoHS") Is Nothing AndAlso Not sapp.Objects("COMThermoInfoTS") Is Nothing Then
                CType(pApp.Objects("COMThermoInfoHS"), ATVObject).LoadFromXMLString(CType(sapp.Objects("COMThermoInfoTS"), ATVObject).SaveToXMLString())
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes DB choices into two slots of pApp's DBToBeUsed array. The TS choice goes to slot 2
    ''' when the tube stream heats up and to slot 1 otherwise. When ApplTypeOT is 3, the OT choice
    ''' fills the remaining slot. For example, TempInTS 30 and TempOutTS 70 put DBToBeUsedTS in slot
    ''' 2 and, with ApplTypeOT 3, DBToBeUsedOT in slot 1. With any other ApplTypeOT, that other slot
    ''' keeps whatever value pApp already held.
    ''' </summary>
    Function TransferAcolToPlate(ByRef gService As ATVService, ByRef pApp As ATVApp, ByRef sapp As ATVApp, Optional ByRef DoCheck As Boolean = True) As Integer
        Dim i As Integer
        Dim imax As Integer
        If (sapp.Scalars("TempInTS").Value("") < sapp.Scalars("TempOutTS").Value("")) Then
            ' imax is the slot index passed as the third argument of CopyScalarToArray. The heated
            ' case uses 2, which leaves slot 1 for the OT value.
            imax = 2
            gService.CopyScalarToArray(sapp.Scalars("DBToBeUsedTS"), pApp.Arrays("DBToBeUsed"), imax)
            ' The outside stream's DB choice fills the other slot only when ApplTypeOT is 3;
            ' otherwise that slot keeps its value.
            If sapp.Scalars("ApplTypeOT").Value("") = 3 Then
                gService.CopyScalarToArray(sapp.Scalars("DBToBeUsedOT"), pApp.Arrays("DBToBeUsed"), 1)
            End If
        Else
            ' Equal or falling temperatures put the TS choice in slot 1, so a stream with TempInTS
            ' 50 and TempOutTS 50 lands here and the OT choice, if any, goes to slot 2.
            imax = 1
            gService.CopyScalarToArray(sapp.Scalars("DBToBeUsedTS"), pApp.Arrays("DBToBeUsed"), imax)
            If sapp.Scalars("ApplTypeOT").Value("") = 3 Then
                gService.CopyScalarToArray(sapp.Scalars("DBToBeUsedOT"), pApp.Arrays("DBToBeUsed"), 2)
            End If
        End If

    End Function
    ''' <summary>
    ''' Converts one set of inputs into pApp in a fixed order. The order is: units and program mode,
    ''' option code remaps, curve counts and reference pressures, tube and baffle geometry, shell
    ''' type, coefficient spreading, DB and composition choice, application type with vapor
    ''' fractions, property-curve repacking, nozzle slots and, last, default-source flags. Several
    ''' steps read pApp values that an earlier step wrote. NumCurvHS and NumCurvCS gate the curve
    ''' loops, DBToBeUsedHS and DBToBeUsedCS choose the composition copies, and ApplCase triggers
    ''' the curve exchange, so those earlier steps must stay first. Any pApp value not written here
    ''' keeps what it held before the call.
    ''' </summary>
    Function TransferHetranToTasc(ByRef gService As ATVService, ByRef pApp As ATVApp, ByRef sapp As ATVApp, Optional ByRef DoCheck As Boolean = True) As Integer
        Dim i As Short, j As Short
        Dim k As Short, kmax As Short
        Dim ApplCase As Short
        ' Dflv, Dfrv and Dflo hold the total, vapor and liquid flows read while vapor fractions
        ' are derived. The outlet step reuses the same variables, which is why the outlet
        ' fractions can depend on the total found for the inlet.
        Dim Dflv As Double
        Dim Dfrv As Double
        Dim Dflo As Double
        ' ApplFlag is the +1 or -1 multiplier applied to every enthalpy value copied into a
        ' heat-load table.
        Dim ApplFlag As Double
        Dim ApplCases() As Short
        ' PresTemp holds one pressure during the exchange of reference pressures 2 and 3.
        ' swapValue holds one text entry while two curve slots are exchanged, so blanks and text
        ' move unchanged.
        Dim PresTemp As Double
        Dim swapValue As String
        Dim LogFile As Integer
        ' -1 marks that no log file is open yet. OutputMessageLog takes LogFile ByRef, opens a
        ' file on the first logged message and stores its number here. The test at the end uses
        ' this sentinel to decide whether FileClose is needed.
        LogFile = -1
        ' Only the metric and English unit sets map to a design dimension unit. Any other UomSet
        ' leaves DesignDimUnits as pApp had it.
        If sapp.UomSet = enumUomSet.usMetric Then pApp.Scalars("DesignDimUnits").Value("") = enumDimUnits.dimmm
        If sapp.UomSet = enumUomSet.usEng Then pApp.Scalars("DesignDimUnits").Value("") = enumDimUnits.dimin
        If sapp.UomSet = enumUomSet.usEng Then pApp.Scalars("DesignDimUnits").Value("") = enumDimUnits.dimin
        ' TascProgMode starts as a plain copy of HetrProgMode. The standards-mode check further
        ' down overwrites it, so that check must stay after this line.
        pApp.Scalars("TascProgMode").Value("") = sapp.Scalars("HetrProgMode").Value("") 'get data from scalar
        ' TubeLayoutOption and OptPathOffset are set to 0 and TubeLayoutFullPartial to full
        ' whatever sapp holds. The default-flag block at the end can also mark TubeLayoutOption as
        ' a default.
        pApp.Scalars("TubeLayoutOption").Value("") = 0
        pApp.Scalars("OptPathOffset").Value("") = 0
        pApp.Scalars("TubeLayoutFullPartial").Value("") = enumTubeLayoutFullPartial.tlfpFull

        ' This reads and resets the target, so it acts on whatever value pApp already holds before
        ' this function runs.
        If pApp.Scalars("TypeHtLdAdjustHS").Value("") = 3 Then
            pApp.Scalars("TypeHtLdAdjustHS").Value("") = 0
        End If
        If pApp.Scalars("TypeHtLdAdjustCS").Value("") = 3 Then
            pApp.Scalars("TypeHtLdAdjustCS").Value("") = 0
        End If

        ' Each test reads the source, so renumbering 1 to 3 does not trigger the next line's test
        ' for 3. The mapping is 1→3, 2→4, 3→6, and other values pass through unchanged.
        If sapp.Scalars("FlashOptionHS").Value("") = 1 Then pApp.Scalars("FlashOptionHS").Value("") = 3
        If sapp.Scalars("FlashOptionHS").Value("") = 2 Then pApp.Scalars("FlashOptionHS").Value("") = 4
        If sapp.Scalars("FlashOptionHS").Value("") = 3 Then pApp.Scalars("FlashOptionHS").Value("") = 6
        ' The CS mapping matches the HS one. A source value outside 1 to 3 is not copied at all,
        ' so pApp keeps the FlashOptionCS it already held.
        If sapp.Scalars("FlashOptionCS").Value("") = 1 Then pApp.Scalars("FlashOptionCS").Value("") = 3
        If sapp.Scalars("FlashOptionCS").Value("") = 2 Then pApp.Scalars("FlashOptionCS").Value("") = 4
        If sapp.Scalars("FlashOptionCS").Value("") = 3 Then pApp.Scalars("FlashOptionCS").Value("") = 6
        ' A negative vacuum design pressure is stored as its magnitude, for example -0.5 becomes
        ' 0.5. Zero or positive values leave the target as it is.
        If sapp.Scalars("PresVacDsgnCS").Value("") < 0 Then _
            pApp.Scalars("PresVacDsgnCS").Value("") = -sapp.Scalars("PresVacDsgnCS").Value("")
        If sapp.Scalars("PresVacDsgnHS").Value("") < 0 Then _
            pApp.Scalars("PresVacDsgnHS").Value("") = -sapp.Scalars("PresVacDsgnHS").Value("")

        If sapp.Scalars("TwstTapeWd").Value("") > 0 Then
            If sapp.Scalars("TwstTapeWd").Value("") > 0 Then
                ' The pitch for a full 360° turn is twice the twist ratio times the tape width,
                ' for example ratio 3 and width 20 give 120 in the width's unit.
                pApp.Scalars("TwstTape360DegPitch").Value("") = 2 * sapp.Scalars("TwstTapeRatio").Value("") * sapp.Scalars("TwstTapeWd").Value("")
                pApp.Scalars("TubeInsertType").Value("") = enumTubeInsertType.titInternalFins
            End If
        End If

        ' Entry and exit constraint codes go to slots 1 and 2 of NozBundleConstrSS. Only codes 2
        ' and 5 are translated; for example, ShlEntrCons 5 puts cnsUserFixed in slot 1. Any other
        ' code leaves its slot unchanged.
        If sapp.Scalars("ShlEntrCons").Value("") = 2 Then pApp.Arrays("NozBundleConstrSS").Values(1, "") = enumCylinderConstraintStatus.cnsTASCcalcIndDia
        If sapp.Scalars("ShlEntrCons").Value("") = 5 Then pApp.Arrays("NozBundleConstrSS").Values(1, "") = enumCylinderConstraintStatus.cnsUserFixed
        If sapp.Scalars("ShlExitCons").Value("") = 2 Then pApp.Arrays("NozBundleConstrSS").Values(2, "") = enumCylinderConstraintStatus.cnsTASCcalcIndDia
        If sapp.Scalars("ShlExitCons").Value("") = 5 Then pApp.Arrays("NozBundleConstrSS").Values(2, "") = enumCylinderConstraintStatus.cnsUserFixed
        ' A zero ShlDiaRef becomes the inside-diameter reference. The default-flag block at the
        ' end sees the same zero and also marks ShlDiaRef as a default, so the target gets both
        ' the value and the default source.
        If sapp.Scalars("ShlDiaRef").Value("") = 0 Then pApp.Scalars("ShlDiaRef").Value("") = enumShlDiaRef.srShlInsideDiameter

        ' Standards mode has no counterpart, so production mode is used and the user is told.
        If sapp.Scalars("HetrProgMode").Value("") = enumHetrProgMode.hpmStandards Then
            pApp.Scalars("TascProgMode").Value("") = enumHetrProgMode.hpmProduction
            ' With DoCheck True the message appears in a box; otherwise it is appended to the log
            ' reached through LogFile.
            OutputMessageLog(gService, LogFile, "Heat exchanger standards design not supported - Design mode selected", DoCheck)
        End If

        ' Only one condensation correlation is remapped here. Other CondCorrel values are not
        ' copied by this function, and a zero source value is flagged as a default near the end.
        If sapp.Scalars("CondCorrel").Value("") = enumCondMethod.cmwellHorKern Then pApp.Scalars("CondCorrel").Value("") = enumCondMethod.cmwellHorWills
        ' ApplCase becomes 1 only when the PresRefHS swap below runs. The curve repacking later
        ' reads it and exchanges target curve blocks 2 and 3 of every HS property array, so they
        ' follow the reordered pressures.
        ApplCase = 0
        ' Any application type other than 4 forces a single curve. Type 4 with CondCurOpt other
        ' than 1 writes nothing here, so NumCurvHS then keeps the value pApp already held.
        If sapp.Scalars("ApplTypeHS").Value("") <> 4 Then pApp.Scalars("NumCurvHS").Value("") = 1
        If sapp.Scalars("ApplTypeHS").Value("") = 4 Then
            If sapp.Scalars("CondCurOpt").Value("") = 1 Then
                ' PresRefHS is copied before the curve count is found. The loop reads the source
                ' array, while the swap below edits only the target copy.
                gService.CopyArray(sapp.Arrays("PresRefHS"), pApp.Arrays("PresRefHS"))
                ' NumCurvHS ends up as the highest index 1..3 with a positive reference pressure,
                ' not the count of positive entries. For example, pressures 2, 0, 1.5 give 3. If
                ' none is positive, NumCurvHS keeps the value already in the target.
                For j = 1 To 3
                    If sapp.Arrays("PresRefHS").Values(j, "") > 0 Then
                        pApp.Scalars("NumCurvHS").Value("") = j
                    End If
                Next j
                ' Only curves 2 and 3 are compared. If the third pressure exceeds the second they
                ' are exchanged, so that pair ends up in descending order; curve 1 is never moved.
                If pApp.Scalars("NumCurvHS").Value("") = 3 Then
                    If (pApp.Arrays("PresRefHS").Values(3, "") > pApp.Arrays("PresRefHS").Values(2, "")) Then
                        ApplCase = 1
                        ' The third pressure is parked in PresTemp so the second can move into
                        ' slot 3 before PresTemp goes into slot 2.
                        PresTemp = pApp.Arrays("PresRefHS").Values(3, "")
                        pApp.Arrays("PresRefHS").Values(3, "") = pApp.Arrays("PresRefHS").Values(2, "")
                        pApp.Arrays("PresRefHS").Values(2, "") = PresTemp
                    End If
                End If
            End If
        End If
        ' The CS side repeats the HS curve logic with VapCurOpt in place of CondCurOpt and keeps
        ' its own flag. For example, PresRefCS 5, 3, 4 gives NumCurvCS 3. Since 4 exceeds 3, the
        ' target becomes 5, 4, 3 and ApplCaseCS becomes 1.
        Dim ApplCaseCS As Short = 0
        If sapp.Scalars("ApplTypeCS").Value("") <> 4 Then pApp.Scalars("NumCurvCS").Value("") = 1
        If sapp.Scalars("ApplTypeCS").Value("") = 4 Then
            If sapp.Scalars("VapCurOpt").Value("") = 1 Then
                gService.CopyArray(sapp.Arrays("PresRefCS"), pApp.Arrays("PresRefCS"))
                For j = 1 To 3
                    ' As on the HS side, the loop reads sapp and keeps overwriting. NumCurvCS ends
                    ' as the highest index holding a positive pressure.
                    If sapp.Arrays("PresRefCS").Values(j, "") > 0 Then pApp.Scalars("NumCurvCS").Value("") = j
                Next j
                If pApp.Scalars("NumCurvCS").Value("") = 3 Then
                    If pApp.Arrays("PresRefCS").Values(3, "") > pApp.Arrays("PresRefCS").Values(2, "") Then
                        ApplCaseCS = 1
                        PresTemp = pApp.Arrays("PresRefCS").Values(3, "")
                        pApp.Arrays("PresRefCS").Values(3, "") = pApp.Arrays("PresRefCS").Values(2, "")
                        pApp.Arrays("PresRefCS").Values(2, "") = PresTemp
                    End If
                End If
            End If
        End If

        ' Only codes 51..59 are shifted by 30, for example 55 becomes 85. Strict bounds leave 50
        ' and 60 unchanged.
        If sapp.Scalars("GaskMtlHS").Value("") > 50 And sapp.Scalars("GaskMtlHS").Value("") < 60 Then pApp.Scalars("GaskMtlHS").Value("") = sapp.Scalars("GaskMtlHS").Value("") + 30
        ' The same 51 to 59 shift applies on the CS side. Values outside that range are not
        ' written here, and a zero is flagged as a default near the end.
        If sapp.Scalars("GaskMtlCS").Value("") > 50 And sapp.Scalars("GaskMtlCS").Value("") < 60 _
            Then pApp.Scalars("GaskMtlCS").Value("") = sapp.Scalars("GaskMtlCS").Value("") + 30
        If sapp.Scalars("TubeType").Value("") > 2 Then
            ' Codes 3..10 map to one enhanced tube type and codes 11..18 to another. Codes above
            ' 18 change nothing here.
            If sapp.Scalars("TubeType").Value("") > 2 And sapp.Scalars("TubeType").Value("") < 11 Then  ' xhf
                ' TubeType is written through szValuePureSI, the same setter used for the fin
                ' densities below, not through Value("").
                pApp.Scalars("TubeType").szValuePureSI = enumTHTubeType.HFEnhanced
            End If
            If sapp.Scalars("TubeType").Value("") > 10 And sapp.Scalars("TubeType").Value("") < 19 Then  ' xhi
                pApp.Scalars("TubeType").szValuePureSI = enumTHTubeType.HIExtFin
            End If

            ' Each code 3..10 sets a fixed fin density directly in pure SI units, which bypasses
            ' unit conversion.
            If sapp.Scalars("TubeType").Value("") = 3 Then
                pApp.Scalars("TubeFinDen").szValuePureSI = 1023.0
            End If
            If sapp.Scalars("TubeType").Value("") = 4 Then
                pApp.Scalars("TubeFinDen").szValuePureSI = 1102.0
            End If
            If sapp.Scalars("TubeType").Value("") = 5 Then
                pApp.Scalars("TubeFinDen").szValuePureSI = 1181.0
            End If
            If sapp.Scalars("TubeType").Value("") = 6 Then
                pApp.Scalars("TubeFinDen").szValuePureSI = 1417.0
            End If
            If sapp.Scalars("TubeType").Value("") = 7 Then
                pApp.Scalars("TubeFinDen").szValuePureSI = 1692.0
            End If
            If sapp.Scalars("TubeType").Value("") = 8 Then
                pApp.Scalars("TubeFinDen").szValuePureSI = 748.0
            End If
            If sapp.Scalars("TubeType").Value("") = 9 Then
                pApp.Scalars("TubeFinDen").szValuePureSI = 1023.0
            End If
            If sapp.Scalars("TubeType").Value("") = 10 Then
                pApp.Scalars("TubeFinDen").szValuePureSI = 1575.0
            End If
            ' Codes 11..18 only get a message. No enhancement data is transferred, so it must be
            ' entered by hand.
            If sapp.Scalars("TubeType").Value("") > 10 And sapp.Scalars("TubeType").Value("") < 17 Then
                ' Codes 11 to 16 and codes 17 to 18 choose between two message texts. In both
                ' cases the only action here is a message, and no fin density is set for these
                ' codes.
                OutputMessageLog(gService, LogFile, "Wolverine Turbo tubes not supported by Shell&Tube program. You must specify enhancement data under Methods/Correlation input.", DoCheck)
            End If
            If sapp.Scalars("TubeType").Value("") > 16 And sapp.Scalars("TubeType").Value("") < 19 Then
                OutputMessageLog(gService, LogFile, "Wolverine Korodense tubes not supported by Shell&Tube program. You must specify enhancement data under Methods/Correlation input.", DoCheck)
            End If
        End If
        ' A rotated cut is replaced by a horizontal cut and reported. The multi-segment and
        ' triple-segment branches below test sapp's BafOrie, not this target value.
        If sapp.Scalars("BafOrie").Value("") = enumBaffleOrientation.boRotCut Then
            pApp.Scalars("BafOrie").Value("") = enumBaffleOrientation.boHorCut
            OutputMessageLog(gService, LogFile, "Rotated baffle cut not supported - horizontal cut selected", DoCheck)
        End If

        ' These three cut branches test pApp's BafType. The strip, ring-disk and NTIW remaps
        ' further down have not run yet, so the branches act on the target's type as it stood
        ' before those remaps. Moving the remaps above them would change which branch runs.
        If pApp.Scalars("BafType").Value("") = enumBaffleType.btSegmental Then
            ' A zero or negative source cut leaves pApp's BafCutPerc unchanged.
            If sapp.Scalars("BafCutPerc").Value("") > 0 Then pApp.Scalars("BafCutPerc").Value("") = sapp.Scalars("BafCutPerc").Value("")

        End If
        If pApp.Scalars("BafType").Value("") = enumBaffleType.btMultSegment Then
            ' Any source orientation other than horizontal becomes vertical for this baffle type.
            If sapp.Scalars("BafOrie").Value("") <> enumBaffleOrientation.boHorCut Then _
                pApp.Scalars("BafOrie").Value("") = enumBaffleOrientation.boVertCut
            ' The first double-segment cut is halved for the inner cut, for example 40 becomes 20.
            If sapp.Scalars("BafCut1DblSeg").Value("") > 0 Then pApp.Scalars("BafCutPercInner").Value("") = sapp.Scalars("BafCut1DblSeg").Value("") / 2
            ' The second double-segment cut becomes the outer BafCutPerc without halving. For
            ' example, cuts 40 and 25 give BafCutPercInner 20 and BafCutPerc 25.
            If sapp.Scalars("BafCut2DblSeg").Value("") > 0 Then pApp.Scalars("BafCutPerc").Value("") = sapp.Scalars("BafCut2DblSeg").Value("")
            ' Falls back to half of the source BafCutPerc only when no inner cut was set above.
            ' Both single-line Ifs must hold.
            If pApp.Scalars("BafCutPercInner").Value("") = 0 Then If sapp.Scalars("BafCutPerc").Value("") > 0 Then _
                pApp.Scalars("BafCutPercInner").Value("") = sapp.Scalars("BafCutPerc").Value("") / 2
        End If
        If pApp.Scalars("BafType").Value("") = enumBaffleType.btTriplesegment Then
            ' Triple-segment baffles follow the double-segment pattern with a third, intermediate
            ' cut. For example, cuts 30, 20 and 25 give inner 15, intermediate 20 and outer 25.
            ' Each non-positive cut leaves its target field as it was.
            If sapp.Scalars("BafOrie").Value("") <> enumBaffleOrientation.boHorCut Then _
                pApp.Scalars("BafOrie").Value("") = enumBaffleOrientation.boVertCut
            If sapp.Scalars("BafCut1TriSeg").Value("") > 0 Then pApp.Scalars("BafCutPercInner").Value("") = sapp.Scalars("BafCut1TriSeg").Value("") / 2
            If sapp.Scalars("BafCut2TriSeg").Value("") > 0 Then pApp.Scalars("BafCutPercInterm").Value("") = sapp.Scalars("BafCut2TriSeg").Value("")
            If sapp.Scalars("BafCut3TriSeg").Value("") > 0 Then pApp.Scalars("BafCutPerc").Value("") = sapp.Scalars("BafCut3TriSeg").Value("")
            If pApp.Scalars("BafCutPercInner").Value("") = 0 Then If sapp.Scalars("BafCutPerc").Value("") > 0 Then _
                pApp.Scalars("BafCutPercInner").Value("") = sapp.Scalars("BafCutPerc").Value("") / 2
        End If
        If sapp.Scalars("BafType").Value("") = enumBaffleType.btStrip Then
            ' Strip baffles become btMissRod, and a message asks the user to choose another type.
            pApp.Scalars("BafType").Value("") = BaffleType.btMissRod
            OutputMessageLog(gService, LogFile, "Strip baffles not supported - please specify alternative", DoCheck)
        End If
        ' Ring-disk baffles become double-segment baffles with the lean tubes-in-window setting.
        If sapp.Scalars("BafType").Value("") = enumBaffleType.btRingDisk Then
            pApp.Scalars("BafType").Value("") = enumBaffleType.btDoubleSegment
            pApp.Scalars("TubesInBafWindow").Value("") = enumTubesInBaffleWin.tbwLean
        End If
        ' NTIW baffles become btBlank with no message.
        If sapp.Scalars("BafType").Value("") = enumBaffleType.btNTIW Then pApp.Scalars("BafType").Value("") = enumBaffleType.btBlank ' not supported
        ' A V shell becomes a J shell with a message, while the stDIVSCHmg type on the next line
        ' becomes a G shell with no message.
        If sapp.Scalars("ShlType").Value("") = enumShlType.stTypeV Then
            pApp.Scalars("ShlType").Value("") = enumShlType.stTypeJ
            OutputMessageLog(gService, LogFile, "V type shell not supported - J shell selected", DoCheck)
        End If
        If sapp.Scalars("ShlType").Value("") = enumShlType.stDIVSCHmg Then pApp.Scalars("ShlType").Value("") = enumShlType.stTypeG

        ' A positive clearance value is copied, unit included, into both the horizontal and the
        ' vertical pass-partition widths. Zero or negative leaves both as they were.
        If sapp.Scalars("ClrPasParLn").Value("") > 0 Then
            gService.CopyScalar(sapp.Scalars("ClrPasParLn"), pApp.Scalars("PassPartWidthHor"))
            gService.CopyScalar(sapp.Scalars("ClrPasParLn"), pApp.Scalars("PassPartWidthVer"))
        End If
        ' A result value from the source becomes an input in the target. It is copied only when
        ' positive.
        If sapp.ResultScalars("TubePassLayout").Value("") > 0 Then _
            pApp.Scalars("TubePassLayout").Value("") = sapp.ResultScalars("TubePassLayout").Value("") 'generating a gray result value from red, different dimension
        ' Only this head type sets UBendOrie. Any other HdReType leaves the U-bend orientation as
        ' pApp held it.
        If sapp.Scalars("HdReType").Value("") = enumHTReType.hrtULevelTube Then pApp.Scalars("UBendOrie").Value("") = enumUbendOrier.ubrVertical

        ' One source multiplier is spread to the liquid, vapor and two-phase multipliers. Zero or
        ' negative leaves all three untouched.
        If sapp.Scalars("HTCMultHS").Value("") > 0 Then
            pApp.Scalars("HTCMultLiqHS").Value("") = sapp.Scalars("HTCMultHS").Value("")
            pApp.Scalars("HTCMultVapHS").Value("") = sapp.Scalars("HTCMultHS").Value("")
            pApp.Scalars("HTCMult2PhHS").Value("") = sapp.Scalars("HTCMultHS").Value("")
        End If
        If sapp.Scalars("HTCMultCS").Value("") > 0 Then
            pApp.Scalars("HTCMultLiqCS").Value("") = sapp.Scalars("HTCMultCS").Value("")
            pApp.Scalars("HTCMultVapCS").Value("") = sapp.Scalars("HTCMultCS").Value("")
            pApp.Scalars("HTCMult2PhCS").Value("") = sapp.Scalars("HTCMultCS").Value("")
        End If
        ' Same spreading for the specified coefficient, done through CopyScalar so the unit
        ' travels with the value.
        If sapp.Scalars("HTCSpecHS").Value("") > 0 Then
            gService.CopyScalar(sapp.Scalars("HTCSpecHS"), pApp.Scalars("HTCSpecLiqHS"))
            gService.CopyScalar(sapp.Scalars("HTCSpecHS"), pApp.Scalars("HTCSpecVapHS"))
            gService.CopyScalar(sapp.Scalars("HTCSpecHS"), pApp.Scalars("HTCSpec2PhHS"))
        End If
        If sapp.Scalars("HTCSpecCS").Value("") > 0 Then
            gService.CopyScalar(sapp.Scalars("HTCSpecCS"), pApp.Scalars("HTCSpecLiqCS"))
            gService.CopyScalar(sapp.Scalars("HTCSpecCS"), pApp.Scalars("HTCSpecVapCS"))
            gService.CopyScalar(sapp.Scalars("HTCSpecCS"), pApp.Scalars("HTCSpec2PhCS"))
        End If
        ' An empty hot-side component list replaces the DB choice: alternate DB when ApplTypeHS is
        ' 5, otherwise code 4.
        If sapp.Arrays("BJACDBSymbHS").IsEmpty Then
            If sapp.Scalars("ApplTypeHS").Value("") = 5 Then
                pApp.Scalars("DBToBeUsedHS").Value("") = enumDBToBeUsed.dbToBeUsedAlternateDB
            Else
                pApp.Scalars("DBToBeUsedHS").Value("") = 4
            End If
        End If
        If sapp.Arrays("BJACDBSymbCS").IsEmpty Then
            pApp.Scalars("DBToBeUsedCS").Value("") = 4
        End If
        ' This test reads pApp's DBToBeUsedHS, so it sees either the code written just above for
        ' an empty list or the value pApp already held. Code 4 matches neither branch, so no
        ' symbols or composition are copied in that case. ataHLiqCond and ataHSensibleCool take
        ' the liquid inlet composition; ataHVapLiqCond, ataHWetVapCond and ataHDryVapCond take the
        ' vapor inlet.
        If pApp.Scalars("DBToBeUsedHS").Value("") = 1 Then
            ' The symbol list is copied before any composition, so even an application type with
            ' no matching case still gets its symbols.
            gService.CopyArray(sapp.Arrays("BJACDBSymbHS"), pApp.Arrays("BJACDBSymbHS"))
            If sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
                gService.CopyArray(sapp.Arrays("BJACDBHSLiqIn"), pApp.Arrays("BJACDBHSComposition"))
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
                gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("BJACDBHSComposition"))
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
                gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("BJACDBHSComposition"))
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
                gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("BJACDBHSComposition"))
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHSteamCond Then
                ' Steam gets a fixed component name in the first symbol entry and fixed inlet and
                ' outlet vapor fractions of 1 and 0, instead of copying a composition.
                pApp.Arrays("BJACDBSymbHS").szValues2(1, 0) = "Steam"
                pApp.Scalars("VapFrcInHS").Value("") = 1
                pApp.Scalars("VapFrcOutHS").Value("") = 0
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHSensibleCool Then
                gService.CopyArray(sapp.Arrays("BJACDBHSLiqIn"), pApp.Arrays("BJACDBHSComposition"))
            End If

        ElseIf pApp.Scalars("DBToBeUsedHS").Value("") = enumDBToBeUsed.dbToBeUsedAspen Then
            pApp.Scalars("AspenFilenameHS").Value("") = sapp.Scalars("AspenFilename").Value("")
            gService.CopyArray(sapp.Arrays("BJACDBSymbHS"), pApp.Arrays("ASPENDBSymbHS"))
            If sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
                gService.CopyArray(sapp.Arrays("BJACDBHSLiqIn"), pApp.Arrays("ASPENDBHSComposition"))
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
                gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("ASPENDBHSComposition"))
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
                gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("ASPENDBHSComposition"))
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
                gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("ASPENDBHSComposition"))
            ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHSensibleCool Then
                gService.CopyArray(sapp.Arrays("BJACDBHSLiqIn"), pApp.Arrays("ASPENDBHSComposition"))
            End If
        End If
        ' On the cold side, wet and dry vapor types take the liquid inlet composition, while
        ' VapLiqCond takes the vapor inlet.
        If pApp.Scalars("DBToBeUsedCS").Value("") = 1 Then
            gService.CopyArray(sapp.Arrays("BJACDBSymbCS"), pApp.Arrays("BJACDBSymbCS"))
            If sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
                gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("BJACDBCSComposition"))
            ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
                gService.CopyArray(sapp.Arrays("BJACDBCSVapIn"), pApp.Arrays("BJACDBCSComposition"))
            ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
                gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("BJACDBCSComposition"))
            ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
                gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("BJACDBCSComposition"))
            End If
        ElseIf pApp.Scalars("DBToBeUsedCS").Value("") = enumDBToBeUsed.dbToBeUsedAspen Then
            pApp.Scalars("AspenFilenameCS").Value("") = sapp.Scalars("AspenFilename").Value("")
            gService.CopyArray(sapp.Arrays("BJACDBSymbCS"), pApp.Arrays("ASPENDBSymbCS"))
            If sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
                gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("ASPENDBCSComposition"))
            ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
                gService.CopyArray(sapp.Arrays("BJACDBCSVapIn"), pApp.Arrays("ASPENDBCSComposition"))
            ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
                gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("ASPENDBCSComposition"))
            ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
                gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("ASPENDBCSComposition"))
            End If
        End If

        ' ApplTypeHS is rewritten only for some types: ataHWetVapCond, ataHDryVapCond and
        ' ataHSteamCond become 3, ataHSensibleCool becomes ataHLiqCond, and ataHLiqCond and
        ' ataHVapLiqCond keep pApp's existing value. This runs after the composition copies, which
        ' test sapp's ApplTypeHS, so the rewrite cannot change which composition was chosen.
        If sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
        ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
        ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
            pApp.Scalars("ApplTypeHS").Value("") = 3
            ' The vapor fraction is derived from whichever flows are positive. Total 10 with vapor
            ' 4 gives 0.4. Total 10 with liquid 6 gives 1 - 0.6 = 0.4. No total but vapor 4 and
            ' liquid 6 gives total 10, which is written to FlRaHS, and 0.4. A total alone gives 1,
            ' and nothing positive leaves the target unchanged.
            Dflv = sapp.Scalars("FlRaHS").Value("")
            Dfrv = sapp.Scalars("FlRaVapInHS").Value("")
            Dflo = sapp.Scalars("FlRaLiqInHS").Value("")
            If Dflv > 0 And Dfrv > 0 Then
                pApp.Scalars("VapFrcInHS").Value("") = Dfrv / Dflv
            ElseIf Dflv > 0 And Dflo > 0 Then
                pApp.Scalars("VapFrcInHS").Value("") = 1 - Dflo / Dflv
            ElseIf Dfrv > 0 Then
                ' The flow unit is copied before the derived total so the sum is stored in the
                ' unit the source flows were read in.
                Dflv = Dfrv + Dflo
                pApp.Scalars("VapFrcInHS").Value("") = Dfrv / Dflv
                pApp.Scalars("FlRaHS").Uom = sapp.Scalars("FlRaHS").Uom
                pApp.Scalars("FlRaHS").szValue = Dflv
            ElseIf Dflv > 0 Then
                pApp.Scalars("VapFrcInHS").Value("") = 1
            End If
            ' The outlet fractions divide by Dflv as the inlet step left it, so a total derived
            ' there is reused. For example, with no total, inlet vapor 4 and liquid 6 give Dflv
            ' 10, and outlet vapor 1 then gives VapFrcOutHS 0.1.
            Dfrv = sapp.Scalars("FlRaVapOutHS").Value("")
            Dflo = sapp.Scalars("FlRaLiqOutHS").Value("")
            If Dflv > 0 And Dfrv > 0 Then
                pApp.Scalars("VapFrcOutHS").Value("") = Dfrv / Dflv
            ElseIf Dflv > 0 And Dflo > 0 Then
                pApp.Scalars("VapFrcOutHS").Value("") = 1 - Dflo / Dflv
            ElseIf Dfrv > 0 Then
                Dflv = Dfrv + Dflo
                pApp.Scalars("VapFrcOutHS").Value("") = Dfrv / Dflv
                pApp.Scalars("FlRaHS").Uom = sapp.Scalars("FlRaHS").Uom
                pApp.Scalars("FlRaHS").szValue = Dflv
            ElseIf Dflv > 0 Then
                pApp.Scalars("VapFrcOutHS").Value("") = 1
            End If
        ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
            ' Dry vapor and steam only change the type code; no vapor fractions are derived for
            ' them here.
            pApp.Scalars("ApplTypeHS").Value("") = 3
        ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHSteamCond Then
            pApp.Scalars("ApplTypeHS").Value("") = 3
        ElseIf sapp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHSensibleCool Then
            pApp.Scalars("ApplTypeHS").Value("") = enumApplTypeChoiceHT.ataHLiqCond
        End If

        ' GetSize > 1 guarantees that a second entry exists before Values(2) is read for the sign
        ' test. A table with one point or none is not copied at all.
        If sapp.Arrays("HtldEnthHS").GetSize > 1 Then
            ApplFlag = 1
            ' Sets the sign for the whole hot-side enthalpy table from the first two points only.
            ' If the second value is above the first, every copied value is negated; for example
            ' 100 then 120 turns into -100 then -120.
            If (sapp.Arrays("HtldEnthHS").Values(2, "") > sapp.Arrays("HtldEnthHS").Values(1, "")) Then ApplFlag = -1
            ' The three copy loops are gated by pApp's NumCurvHS as set earlier. A curve count of
            ' 1 copies only source slots 1 to 23, even if the source holds more.
            If pApp.Scalars("NumCurvHS").Value("") > 0 Then
                For i = 1 To 23
                    ' A blank source entry is skipped rather than copied, so the target keeps its
                    ' existing value at that point. Each non-blank text value is converted to a
                    ' number and multiplied by ApplFlag.
                    If sapp.Arrays("HtldEnthHS").szValues(i) <> "" Then
                        pApp.Arrays("HtldEnthHS").szValues(i) = ApplFlag * sapp.Arrays("HtldEnthHS").szValues(i)
                    End If
                Next i
            End If
            If pApp.Scalars("NumCurvHS").Value("") > 1 Then
                ' Curve 2 of the source sits in slots 24..46, 23 points per curve. The target
                ' reserves 24 slots per curve, so each point moves up by one: source 24 lands in
                ' target 25 and source 46 in target 47. Target slot 24 is never written here, so
                ' whatever it already holds stays.
                For i = 24 To 46
                    If sapp.Arrays("HtldEnthHS").szValues(i) <> "" Then
                        pApp.Arrays("HtldEnthHS").szValues(i + 1) = ApplFlag * sapp.Arrays("HtldEnthHS").szValues(i)
                    End If
                Next i
            End If

            If pApp.Scalars("NumCurvHS").Value("") > 2 Then
                ' Curve 3 moves up by two. Source 47 lands in target 49 and source 69 in target
                ' 71, which keeps target slots 24 and 48 as gaps between the 24-slot curve blocks.
                For i = 47 To 69
                    If sapp.Arrays("HtldEnthHS").szValues(i) <> "" Then
                        pApp.Arrays("HtldEnthHS").szValues(i + 2) = ApplFlag * sapp.Arrays("HtldEnthHS").szValues(i)
                    End If
                Next i
            End If
            If ApplCase = 1 Then
                ' For i = 1..24 this exchanges target slots 25..48 with 49..72 in every listed
                ' array. It works on the already remapped target layout, not on the 23-point
                ' source layout.
                For i = 1 To 24
                    swapValue = pApp.Arrays("HtldEnthHS").szValues(i + 24)
                    pApp.Arrays("HtldEnthHS").szValues(i + 24) = pApp.Arrays("HtldEnthHS").szValues(i + 48)
                    pApp.Arrays("HtldEnthHS").szValues(i + 48) = swapValue
                    ' The same block exchange is applied to each property array so that all of
                    ' them keep the curve order of HtldEnthHS. Apart from HtldEnthHS, none of
                    ' these arrays is written elsewhere in this function, so their existing pApp
                    ' contents are what move.
                    swapValue = pApp.Arrays("ViscLiqHS").szValues(i + 24)
                    pApp.Arrays("ViscLiqHS").szValues(i + 24) = pApp.Arrays("ViscLiqHS").szValues(i + 48)
                    pApp.Arrays("ViscLiqHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("ViscVapHS").szValues(i + 24)
                    pApp.Arrays("ViscVapHS").szValues(i + 24) = pApp.Arrays("ViscVapHS").szValues(i + 48)
                    pApp.Arrays("ViscVapHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("ThCoLiqHS").szValues(i + 24)
                    pApp.Arrays("ThCoLiqHS").szValues(i + 24) = pApp.Arrays("ThCoLiqHS").szValues(i + 48)
                    pApp.Arrays("ThCoLiqHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("ThCoVapHS").szValues(i + 24)
                    pApp.Arrays("ThCoVapHS").szValues(i + 24) = pApp.Arrays("ThCoVapHS").szValues(i + 48)
                    pApp.Arrays("ThCoVapHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("DensLiqHS").szValues(i + 24)
                    pApp.Arrays("DensLiqHS").szValues(i + 24) = pApp.Arrays("DensLiqHS").szValues(i + 48)
                    pApp.Arrays("DensLiqHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("DensVapHS").szValues(i + 24)
                    pApp.Arrays("DensVapHS").szValues(i + 24) = pApp.Arrays("DensVapHS").szValues(i + 48)
                    pApp.Arrays("DensVapHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("SpHtLiqHS").szValues(i + 24)
                    pApp.Arrays("SpHtLiqHS").szValues(i + 24) = pApp.Arrays("SpHtLiqHS").szValues(i + 48)
                    pApp.Arrays("SpHtLiqHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("SpHtVapHS").szValues(i + 24)
                    pApp.Arrays("SpHtVapHS").szValues(i + 24) = pApp.Arrays("SpHtVapHS").szValues(i + 48)
                    pApp.Arrays("SpHtVapHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("TempHS").szValues(i + 24)
                    pApp.Arrays("TempHS").szValues(i + 24) = pApp.Arrays("TempHS").szValues(i + 48)
                    pApp.Arrays("TempHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("VapFrcHS").szValues(i + 24)
                    pApp.Arrays("VapFrcHS").szValues(i + 24) = pApp.Arrays("VapFrcHS").szValues(i + 48)
                    pApp.Arrays("VapFrcHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("MolWtVapHS").szValues(i + 24)
                    pApp.Arrays("MolWtVapHS").szValues(i + 24) = pApp.Arrays("MolWtVapHS").szValues(i + 48)
                    pApp.Arrays("MolWtVapHS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("SuTeLiqHS").szValues(i + 24)
                    pApp.Arrays("SuTeLiqHS").szValues(i + 24) = pApp.Arrays("SuTeLiqHS").szValues(i + 48)
                    pApp.Arrays("SuTeLiqHS").szValues(i + 48) = swapValue
                Next i
            End If
        End If

        ' The CS rewrite mirrors the HS one but uses a different fallback for vapor fractions.
        ' When no total is given, a positive liquid flow starts the derived total, and a total
        ' alone gives a fraction of 0 rather than 1.
        If sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
        ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
        ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
            pApp.Scalars("ApplTypeCS").Value("") = 3
            ' For example, total 10 with vapor 2 gives VapFrcInCS 0.2. With no total, vapor 0 and
            ' liquid 8 give a derived total of 8, which is written to FlRaCS, and a fraction of 0.
            Dflv = sapp.Scalars("FlRaCS").Value("")
            Dfrv = sapp.Scalars("FlRaVapInCS").Value("")
            Dflo = sapp.Scalars("FlRaLiqInCS").Value("")
            If Dflv > 0 And Dfrv > 0 Then
                pApp.Scalars("VapFrcInCS").Value("") = Dfrv / Dflv
            ElseIf Dflv > 0 And Dflo > 0 Then
                pApp.Scalars("VapFrcInCS").Value("") = 1 - Dflo / Dflv
            ElseIf Dflo > 0 Then
                Dflv = Dfrv + Dflo
                pApp.Scalars("VapFrcInCS").Value("") = Dfrv / Dflv
                pApp.Scalars("FlRaCS").Uom = sapp.Scalars("FlRaCS").Uom
                pApp.Scalars("FlRaCS").szValue = Dflv
            ElseIf Dflv > 0 Then
                pApp.Scalars("VapFrcInCS").Value("") = 0 '#may sometimes want to assign vaporizer type here
            End If
            ' As on the hot side, the outlet fraction reuses the inlet total held in Dflv.
            Dfrv = sapp.Scalars("FlRaVapOutCS").Value("")
            Dflo = sapp.Scalars("FlRaLiqOutCS").Value("")
            If Dflv > 0 And Dfrv > 0 Then
                pApp.Scalars("VapFrcOutCS").Value("") = Dfrv / Dflv
            ElseIf Dflv > 0 And Dflo > 0 Then
                pApp.Scalars("VapFrcOutCS").Value("") = 1 - Dflo / Dflv
            ElseIf Dflo > 0 Then
                Dflv = Dfrv + Dflo
                pApp.Scalars("VapFrcOutCS").Value("") = Dfrv / Dflv
                pApp.Scalars("FlRaCS").Uom = sapp.Scalars("FlRaCS").Uom
                pApp.Scalars("FlRaCS").szValue = Dflv
            ElseIf Dflv > 0 Then
                pApp.Scalars("VapFrcOutCS").Value("") = 0 'may sometimes want to assign vaporizer type here
            End If
            ' Pressure specified at the liquid surface at the inlet is transferred as is
            If sapp.Scalars("VaporizerType").Value("") = enumThVapType.tvtKettle Then
                ' A nonzero inlet pressure is used. When it reads 0, the outlet pressure is copied
                ' into PresOperAtLiqSurfCS instead; for example, inlet 0 and outlet 2 give 2.
                If sapp.Scalars("PresOperInCS").Value("") <> 0 Then
                    gService.CopyScalar(sapp.Scalars("PresOperInCS"), pApp.Scalars("PresOperAtLiqSurfCS"))
                Else
                    gService.CopyScalar(sapp.Scalars("PresOperOutCS"), pApp.Scalars("PresOperAtLiqSurfCS"))
                End If
            End If

        ElseIf sapp.Scalars("ApplTypeCS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then

            ' Dry vapor gets the same type code and the same kettle pressure rule as wet vapor,
            ' but no vapor fractions.
            pApp.Scalars("ApplTypeCS").Value("") = 3
            If sapp.Scalars("VaporizerType").Value("") = enumThVapType.tvtKettle Then
                If sapp.Scalars("PresOperInCS").Value("") <> 0 Then
                    gService.CopyScalar(sapp.Scalars("PresOperInCS"), pApp.Scalars("PresOperAtLiqSurfCS"))
                Else
                    gService.CopyScalar(sapp.Scalars("PresOperOutCS"), pApp.Scalars("PresOperAtLiqSurfCS"))
                End If
            End If

        End If
        ' Only the exact text "0" is cleared so the target treats the value as unset; text such as
        ' "0.0" is left alone.
        If pApp.Scalars("PresOperInCS").szValue = "0" Then pApp.Scalars("PresOperInCS").szValue = ""
        If pApp.Scalars("PresOperOutCS").szValue = "0" Then pApp.Scalars("PresOperOutCS").szValue = ""
        If pApp.Scalars("PresOperInHS").szValue = "0" Then pApp.Scalars("PresOperInHS").szValue = ""
        If pApp.Scalars("PresOperOutHS").szValue = "0" Then pApp.Scalars("PresOperOutHS").szValue = ""
        ' The multipliers get the same treatment. These tests read pApp after every earlier write,
        ' so a "0" stored by any step above, or before the call, is cleared too.
        If pApp.Scalars("PrDrMultHS").szValue = "0" Then pApp.Scalars("PrDrMultHS").szValue = ""
        If pApp.Scalars("PrDrMultCS").szValue = "0" Then pApp.Scalars("PrDrMultCS").szValue = ""
        ' The CS enthalpy sign rule is the reverse of the HS one: the table is negated when the
        ' second value is below the first. For example, 100 then 80 becomes -100 then -80. The
        ' repacking from 23 points into 24-slot blocks is the same as for HS.
        If sapp.Arrays("HtldEnthCS").GetSize > 1 Then
            ApplFlag = 1
            If (sapp.Arrays("HtldEnthCS").Values(2, "") < sapp.Arrays("HtldEnthCS").Values(1, "")) Then ApplFlag = -1
            If pApp.Scalars("NumCurvCS").Value("") > 0 Then
                For i = 1 To 23
                    If sapp.Arrays("HtldEnthCS").szValues(i) <> "" Then
                        pApp.Arrays("HtldEnthCS").szValues(i) = ApplFlag * sapp.Arrays("HtldEnthCS").szValues(i)
                    End If
                Next i
            End If
            If pApp.Scalars("NumCurvCS").Value("") > 1 Then
                For i = 24 To 46
                    If sapp.Arrays("HtldEnthCS").szValues(i) <> "" Then
                        pApp.Arrays("HtldEnthCS").szValues(i + 1) = ApplFlag * sapp.Arrays("HtldEnthCS").szValues(i)
                    End If
                Next i
            End If

            If pApp.Scalars("NumCurvCS").Value("") > 2 Then
                For i = 47 To 69
                    If sapp.Arrays("HtldEnthCS").szValues(i) <> "" Then
                        pApp.Arrays("HtldEnthCS").szValues(i + 2) = ApplFlag * sapp.Arrays("HtldEnthCS").szValues(i)
                    End If
                Next i
            End If
            ' ApplCaseCS is set only by the PresRefCS swap. The exchange of target slots 25 to 48
            ' with 49 to 72 covers the same property list as the HS side.
            If ApplCaseCS = 1 Then
                For i = 1 To 24
                    swapValue = pApp.Arrays("HtldEnthCS").szValues(i + 24)
                    pApp.Arrays("HtldEnthCS").szValues(i + 24) = pApp.Arrays("HtldEnthCS").szValues(i + 48)
                    pApp.Arrays("HtldEnthCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("ViscLiqCS").szValues(i + 24)
                    pApp.Arrays("ViscLiqCS").szValues(i + 24) = pApp.Arrays("ViscLiqCS").szValues(i + 48)
                    pApp.Arrays("ViscLiqCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("ViscVapCS").szValues(i + 24)
                    pApp.Arrays("ViscVapCS").szValues(i + 24) = pApp.Arrays("ViscVapCS").szValues(i + 48)
                    pApp.Arrays("ViscVapCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("ThCoLiqCS").szValues(i + 24)
                    pApp.Arrays("ThCoLiqCS").szValues(i + 24) = pApp.Arrays("ThCoLiqCS").szValues(i + 48)
                    pApp.Arrays("ThCoLiqCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("ThCoVapCS").szValues(i + 24)
                    pApp.Arrays("ThCoVapCS").szValues(i + 24) = pApp.Arrays("ThCoVapCS").szValues(i + 48)
                    pApp.Arrays("ThCoVapCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("DensLiqCS").szValues(i + 24)
                    pApp.Arrays("DensLiqCS").szValues(i + 24) = pApp.Arrays("DensLiqCS").szValues(i + 48)
                    pApp.Arrays("DensLiqCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("DensVapCS").szValues(i + 24)
                    pApp.Arrays("DensVapCS").szValues(i + 24) = pApp.Arrays("DensVapCS").szValues(i + 48)
                    pApp.Arrays("DensVapCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("SpHtLiqCS").szValues(i + 24)
                    pApp.Arrays("SpHtLiqCS").szValues(i + 24) = pApp.Arrays("SpHtLiqCS").szValues(i + 48)
                    pApp.Arrays("SpHtLiqCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("SpHtVapCS").szValues(i + 24)
                    pApp.Arrays("SpHtVapCS").szValues(i + 24) = pApp.Arrays("SpHtVapCS").szValues(i + 48)
                    pApp.Arrays("SpHtVapCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("TempCS").szValues(i + 24)
                    pApp.Arrays("TempCS").szValues(i + 24) = pApp.Arrays("TempCS").szValues(i + 48)
                    pApp.Arrays("TempCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("VapFrcCS").szValues(i + 24)
                    pApp.Arrays("VapFrcCS").szValues(i + 24) = pApp.Arrays("VapFrcCS").szValues(i + 48)
                    pApp.Arrays("VapFrcCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("MolWtVapCS").szValues(i + 24)
                    pApp.Arrays("MolWtVapCS").szValues(i + 24) = pApp.Arrays("MolWtVapCS").szValues(i + 48)
                    pApp.Arrays("MolWtVapCS").szValues(i + 48) = swapValue
                    swapValue = pApp.Arrays("SuTeLiqCS").szValues(i + 24)
                    pApp.Arrays("SuTeLiqCS").szValues(i + 24) = pApp.Arrays("SuTeLiqCS").szValues(i + 48)
                    pApp.Arrays("SuTeLiqCS").szValues(i + 48) = swapValue
                Next i
            End If
        End If

        ' A zero tube pitch is cleared so it reads as unset rather than as a real pitch of 0.
        If pApp.Scalars("TubePitch").Value("") = 0 Then pApp.Scalars("TubePitch").szValue = ""

        ' Source codes come from enumHTImpProtType and target codes from enumHTSkid, so the same
        ' scalar name carries values of a different enum on each side. The literal 6 maps to sdSQ,
        ' and any code not listed leaves pApp's ImpProtType as it was.
        If sapp.Scalars("ImpProtType").Value("") = enumHTImpProtType.iptNone Then
            pApp.Scalars("ImpProtType").Value("") = enumHTSkid.sdNone
        ElseIf sapp.Scalars("ImpProtType").Value("") = enumHTImpProtType.iptOrificeShoulder Then
            pApp.Scalars("ImpProtType").Value("") = enumHTSkid.sdOrificeShoulder
        ElseIf sapp.Scalars("ImpProtType").Value("") = enumHTImpProtType.iptSpringShoulder Then
            pApp.Scalars("ImpProtType").Value("") = enumHTSkid.sdSpringShoulder
        ElseIf sapp.Scalars("ImpProtType").Value("") = enumHTImpProtType.iptSpringCoil Then
            ' Coil springs have no separate target code and share the spring-shoulder mapping.
            pApp.Scalars("ImpProtType").Value("") = enumHTSkid.sdSpringShoulder
        ElseIf sapp.Scalars("ImpProtType").Value("") = enumHTImpProtType.iptOldOrifice Then
            pApp.Scalars("ImpProtType").Value("") = enumHTSkid.sdRing 'ORICE
        ElseIf sapp.Scalars("ImpProtType").Value("") = enumHTImpProtType.iptOldSpring Then
            pApp.Scalars("ImpProtType").Value("") = enumHTSkid.sdSprShoulder 'sdSPRING
        ElseIf sapp.Scalars("ImpProtType").Value("") = 6 Then
            pApp.Scalars("ImpProtType").Value("") = enumHTSkid.sdSQ 'PLUG
        End If

        ' Nozzle data goes by position: source slots 1 to 3 follow ApplTypeHS and slots 4 to 5
        ' follow ApplTypeCS. With LocFluidHS equal to lfTube, the first group fills the SS arrays
        ' and the second the TS arrays. The lfShell case below reverses the targets, and any other
        ' LocFluidHS copies no nozzle data.
        If sapp.Scalars("LocFluidHS").Value("") = enumLocFluid.lfTube Then
            Select Case sapp.Scalars("ApplTypeHS").Value("")
                ' These three types copy exactly two nozzles, slots 1 and 2, one to one, and never
                ' look at slot 3.
                Case enumApplTypeChoiceHT.ataHLiqCond, enumApplTypeChoiceHT.ataHVapLiqCond, enumApplTypeChoiceHT.ataHSensibleCool
                    For k = 1 To 2
                        ' The unit is set before each value so that the text copied next is read
                        ' in the source's unit.
                        pApp.Arrays("NozDomDiamSS").Uom = sapp.Arrays("NozDomDiam").Uom
                        pApp.Arrays("NozDomDiamSS").szValues(k) = sapp.Arrays("NozDomDiam").szValues(k)
                        ' The nozzle count is copied as text with no unit step, unlike the
                        ' diameter and orientation arrays, which take the source unit first.
                        pApp.Arrays("NozNumSS").szValues(k) = sapp.Arrays("NozNum").szValues(k)
                        ' NozDiamSpec picks which target array receives the diameter: 1 nominal, 2
                        ' actual outside, 3 actual inside. Any other value copies no diameter at
                        ' all.
                        If sapp.Scalars("NozDiamSpec").Value("") = 1 Then
                            pApp.Arrays("NozNomDiamSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozNomDiamSS").szValues(k) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 2 Then
                            pApp.Arrays("NozActualODSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualODSS").szValues(k) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 3 Then
                            pApp.Arrays("NozActualIDSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualIDSS").szValues(k) = sapp.Arrays("NozDiam").szValues(k)
                        End If
                        pApp.Arrays("NozOrientationSS").Uom = sapp.Arrays("NozOrie").Uom
                        pApp.Arrays("NozOrientationSS").szValues(k) = sapp.Arrays("NozOrie").szValues(k)
                    Next k
                Case Else
                    ' A third shell nozzle is detected only by a non-blank diameter text. A stored
                    ' "0" counts as present and takes the three-nozzle path.
                    If (sapp.Arrays("NozDiam").szValues(3) = "") Then   'one shell inlet noz if 0 rather than "", and HT enum = 0 as well.
                        kmax = 2
                    Else
                        kmax = 3
                        ' Setting NozSepLVOutHS to 1 goes with the three-nozzle layout chosen
                        ' here.
                        pApp.Scalars("NozSepLVOutHS").Value("") = 1
                    End If
                    ' With three source shell nozzles the order changes: source slot 1 goes to
                    ' target 1, source 2 to target 3, and source 3 to target 2. With two nozzles
                    ' slots map one to one.
                    For k = 1 To kmax
                        If k = 1 Then j = 1
                        ' The Else binds to the inner If. With two source nozzles k = 2 maps to
                        ' slot 2; with three it maps to slot 3.
                        If k = 2 Then If kmax = 2 Then j = 2 Else j = 3
                        If k = 3 Then j = 2
                        pApp.Arrays("NozDomDiamSS").Uom = sapp.Arrays("NozDomDiam").Uom
                        pApp.Arrays("NozDomDiamSS").szValues(j) = sapp.Arrays("NozDomDiam").szValues(k)
                        pApp.Arrays("NozNumSS").szValues(j) = sapp.Arrays("NozNum").szValues(k)
                        If sapp.Scalars("NozDiamSpec").Value("") = 1 Then
                            pApp.Arrays("NozNomDiamSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozNomDiamSS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 2 Then
                            pApp.Arrays("NozActualODSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualODSS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 3 Then
                            pApp.Arrays("NozActualIDSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualIDSS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        End If
                        pApp.Arrays("NozOrientationSS").Uom = sapp.Arrays("NozOrie").Uom
                        pApp.Arrays("NozOrientationSS").szValues(j) = sapp.Arrays("NozOrie").szValues(k)
                    Next k
            End Select
            Select Case sapp.Scalars("ApplTypeCS").Value("")
                ' Source nozzle slots 4 and 5 are the tube nozzles; k + 3 maps them to target
                ' slots 1 and 2.
                Case enumApplTypeChoiceHT.ataHLiqCond, enumApplTypeChoiceHT.ataHVapLiqCond  'only one tow stream nozzle for this option - put in tow in 1 and 2.
                    For k = 1 To 2
                        If sapp.Scalars("NozDiamSpec").Value("") = 1 Then
                            pApp.Arrays("NozNomDiamTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozNomDiamTS").szValues(k) = sapp.Arrays("NozDiam").szValues(k + 3)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 2 Then
                            pApp.Arrays("NozActualODTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualODTS").szValues(k) = sapp.Arrays("NozDiam").szValues(k + 3)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 3 Then
                            pApp.Arrays("NozActualIDTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualIDTS").szValues(k) = sapp.Arrays("NozDiam").szValues(k + 3)
                        End If
                        pApp.Arrays("NozOrientationTS").Uom = sapp.Arrays("NozOrie").Uom
                        pApp.Arrays("NozOrientationTS").szValues(k) = sapp.Arrays("NozOrie").szValues(k + 3)
                    Next k
                    ' Only the nominal diameter and orientation of slot 3 are cleared. The actual
                    ' OD and ID arrays keep any slot 3 value.
                    pApp.Arrays("NozNomDiamTS").szValues(3) = ""
                    pApp.Arrays("NozOrientationTS").szValues(3) = ""
                Case Else
                    ' Source slots 4 and 5 map to target tube nozzles 1 and 2.
                    For k = 4 To 5
                        If k = 4 Then j = 1
                        If k = 5 Then j = 2
                        pApp.Arrays("NozNumTS").szValues(j) = sapp.Arrays("NozNum").szValues(k)
                        If sapp.Scalars("NozDiamSpec").Value("") = 1 Then
                            pApp.Arrays("NozNomDiamTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozNomDiamTS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 2 Then
                            pApp.Arrays("NozActualODTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualODTS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 3 Then
                            pApp.Arrays("NozActualIDTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualIDTS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        End If
                        pApp.Arrays("NozOrientationTS").Uom = sapp.Arrays("NozOrie").Uom
                        pApp.Arrays("NozOrientationTS").szValues(j) = sapp.Arrays("NozOrie").szValues(k)
                    Next k
            End Select
            ' Flange rating and type follow the same pairing: SS gets the HS values and TS gets
            ' the CS values. The shell case swaps them.
            pApp.Scalars("NozFlgRatSS").Value("") = sapp.Scalars("NozFlgRatHS").Value("")
            pApp.Scalars("NozFlgRatTS").Value("") = sapp.Scalars("NozFlgRatCS").Value("")
            pApp.Scalars("NozFlgTypeSS").Value("") = sapp.Scalars("NozFlgTypeHS").Value("")
            pApp.Scalars("NozFlgTypeTS").Value("") = sapp.Scalars("NozFlgTypeCS").Value("")
        End If

        ' With the HS fluid in the shell, HS nozzle slots fill the TS arrays and slots 4 to 5 fill
        ' the SS arrays. Here the TS arrays receive only diameters and orientations, not nozzle
        ' counts or NozDomDiam.
        If sapp.Scalars("LocFluidHS").Value("") = enumLocFluid.lfShell Then
            Select Case sapp.Scalars("ApplTypeHS").Value("")
                Case enumApplTypeChoiceHT.ataHLiqCond, enumApplTypeChoiceHT.ataHVapLiqCond, enumApplTypeChoiceHT.ataHSensibleCool
                    For k = 1 To 2
                        If sapp.Scalars("NozDiamSpec").Value("") = 1 Then
                            pApp.Arrays("NozNomDiamTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozNomDiamTS").szValues(k) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 2 Then
                            pApp.Arrays("NozActualODTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualODTS").szValues(k) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 3 Then
                            pApp.Arrays("NozActualIDTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualIDTS").szValues(k) = sapp.Arrays("NozDiam").szValues(k)
                        End If
                        pApp.Arrays("NozOrientationTS").Uom = sapp.Arrays("NozOrie").Uom
                        pApp.Arrays("NozOrientationTS").szValues(k) = sapp.Arrays("NozOrie").szValues(k)
                    Next k
                Case Else
                    ' Uses the same three-nozzle test and slot reordering as the tube case,
                    ' writing into the TS arrays instead.
                    If (sapp.Arrays("NozDiam").szValues(3) = "") Then   'one shell inlet noz if 0 rather than "", and HT enum = 0 as well.
                        kmax = 2
                    Else
                        kmax = 3
                        pApp.Scalars("NozSepLVOutHS").Value("") = 1
                    End If
                    For k = 1 To kmax
                        If k = 1 Then j = 1
                        If k = 2 Then If kmax = 2 Then j = 2 Else j = 3
                        If k = 3 Then j = 2
                        If sapp.Scalars("NozDiamSpec").Value("") = 1 Then
                            pApp.Arrays("NozNomDiamTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozNomDiamTS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 2 Then
                            pApp.Arrays("NozActualODTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualODTS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 3 Then
                            pApp.Arrays("NozActualIDTS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualIDTS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        End If
                        pApp.Arrays("NozOrientationTS").Uom = sapp.Arrays("NozOrie").Uom
                        pApp.Arrays("NozOrientationTS").szValues(j) = sapp.Arrays("NozOrie").szValues(k)
                    Next k
            End Select
            Select Case sapp.Scalars("ApplTypeCS").Value("")
                ' Source slots 4 and 5 feed shell slots 1 and 2. Afterwards slot 3 of the number,
                ' domain diameter, nominal diameter and orientation arrays is cleared.
                Case enumApplTypeChoiceHT.ataHLiqCond, enumApplTypeChoiceHT.ataHVapLiqCond  'just one shell outlet nozzle
                    For k = 1 To 2
                        pApp.Arrays("NozDomDiamSS").Uom = sapp.Arrays("NozDomDiam").Uom
                        pApp.Arrays("NozDomDiamSS").szValues(k) = sapp.Arrays("NozDomDiam").szValues(k + 3)
                        pApp.Arrays("NozNumSS").szValues(k) = sapp.Arrays("NozNum").szValues(k + 3)
                        If sapp.Scalars("NozDiamSpec").Value("") = 1 Then
                            pApp.Arrays("NozNomDiamSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozNomDiamSS").szValues(k) = sapp.Arrays("NozDiam").szValues(k + 3)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 2 Then
                            pApp.Arrays("NozActualODSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualODSS").szValues(k) = sapp.Arrays("NozDiam").szValues(k + 3)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 3 Then
                            pApp.Arrays("NozActualIDSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualIDSS").szValues(k) = sapp.Arrays("NozDiam").szValues(k + 3)
                        End If
                        pApp.Arrays("NozOrientationSS").Uom = sapp.Arrays("NozOrie").Uom
                        pApp.Arrays("NozOrientationSS").szValues(k) = sapp.Arrays("NozOrie").szValues(k + 3)
                    Next k
                    pApp.Arrays("NozDomDiamSS").szValues(3) = ""
                    pApp.Arrays("NozNumSS").szValues(3) = ""
                    pApp.Arrays("NozNomDiamSS").szValues(3) = ""
                    pApp.Arrays("NozOrientationSS").szValues(3) = ""
                Case Else
                    ' Source slots 4 and 5 map to target shell nozzles 1 and 2.
                    For k = 4 To 5
                        If k = 4 Then j = 1
                        If k = 5 Then j = 2
                        pApp.Arrays("NozDomDiamSS").Uom = sapp.Arrays("NozDomDiam").Uom
                        pApp.Arrays("NozDomDiamSS").szValues(j) = sapp.Arrays("NozDomDiam").szValues(k)
                        pApp.Arrays("NozNumSS").szValues(j) = sapp.Arrays("NozNum").szValues(k)
                        If sapp.Scalars("NozDiamSpec").Value("") = 1 Then
                            pApp.Arrays("NozNomDiamSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozNomDiamSS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 2 Then
                            pApp.Arrays("NozActualODSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualODSS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        ElseIf sapp.Scalars("NozDiamSpec").Value("") = 3 Then
                            pApp.Arrays("NozActualIDSS").Uom = sapp.Arrays("NozDiam").Uom
                            pApp.Arrays("NozActualIDSS").szValues(j) = sapp.Arrays("NozDiam").szValues(k)
                        End If
                        pApp.Arrays("NozOrientationSS").Uom = sapp.Arrays("NozOrie").Uom
                        pApp.Arrays("NozOrientationSS").szValues(j) = sapp.Arrays("NozOrie").szValues(k)
                    Next k
            End Select
            ' The pairing is reversed relative to the tube case: SS flange data comes from CS and
            ' TS flange data from HS.
            pApp.Scalars("NozFlgRatSS").Value("") = sapp.Scalars("NozFlgRatCS").Value("")
            pApp.Scalars("NozFlgRatTS").Value("") = sapp.Scalars("NozFlgRatHS").Value("")
            pApp.Scalars("NozFlgTypeSS").Value("") = sapp.Scalars("NozFlgTypeCS").Value("")
            pApp.Scalars("NozFlgTypeTS").Value("") = sapp.Scalars("NozFlgTypeHS").Value("")
        End If

        ' A zero source code marks the target field as a default rather than user input, so the
        ' target program may choose its own value.
        If sapp.Scalars("TshType").Value("") = 0 Then pApp.Scalars("TshType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        ' These flags change only Source. The target value itself stays as the earlier steps left
        ' it, and each test reads sapp, so a remap above does not affect whether the flag is set.
        If sapp.Scalars("TubeType").Value("") = 0 Then pApp.Scalars("TubeType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("BafCutType").Value("") = 0 Then pApp.Scalars("BafCutType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("CylMtlCS").Value("") = 0 Then pApp.Scalars("CylMtlCS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("CylMtlHS").Value("") = 0 Then pApp.Scalars("CylMtlHS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("BafArrgAllo").Value("") = 0 Then pApp.Scalars("BafArrgAllo").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TubeWallSpec").Value("") = 0 Then pApp.Scalars("TubeWallSpec").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("HeatTransSubcMeth").Value("") = 0 Then pApp.Scalars("HeatTransSubcMeth").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("HdReCylInd").Value("") = 0 Then pApp.Scalars("HdReCylInd").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("HdReType").Value("") = 0 Then pApp.Scalars("HdReType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TubePassInc").Value("") = 0 Then pApp.Scalars("TubePassInc").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("BafType").Value("") = 0 Then pApp.Scalars("BafType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TubeSurface").Value("") = 0 Then pApp.Scalars("TubeSurface").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TshCldMtlHS").Value("") = 0 Then pApp.Scalars("TshCldMtlHS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("ExchPosi").Value("") = 0 Then pApp.Scalars("ExchPosi").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("BafMtl").Value("") = 0 Then pApp.Scalars("BafMtl").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TubePassLayout").Value("") = 0 Then pApp.Scalars("TubePassLayout").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TubePattern").Value("") = 0 Then pApp.Scalars("TubePattern").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("BafOrie").Value("") = 0 Then pApp.Scalars("BafOrie").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        ' The target scalar name differs in case from the source name here.
        If sapp.Scalars("HdReCovType").Value("") = 0 Then pApp.Scalars("HDReCovType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("UbendNozLoc").Value("") = 0 Then pApp.Scalars("UbendNozLoc").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TshDblMtl").Value("") = 0 Then pApp.Scalars("TshDblMtl").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("HdFrType").Value("") = 0 Then pApp.Scalars("HdFrType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("HdFrCovType").Value("") = 0 Then pApp.Scalars("HdFrCovType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("HdFrCylInd").Value("") = 0 Then pApp.Scalars("HdFrCylInd").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        ' The source name TubeTshJntType maps to the target name TubeToTshJntType.
        If sapp.Scalars("TubeTshJntType").Value("") = 0 Then pApp.Scalars("TubeToTshJntType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("ShlType").Value("") = 0 Then pApp.Scalars("ShlType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("FlgTypeCS").Value("") = 0 Then pApp.Scalars("FlgTypeCS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TshCldMtlCS").Value("") = 0 Then pApp.Scalars("TshCldMtlCS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("GaskMtlCS").Value("") = 0 Then pApp.Scalars("GaskMtlCS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("GaskMtlHS").Value("") = 0 Then pApp.Scalars("GaskMtlHS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("ShlDiaRef").Value("") = 0 Then pApp.Scalars("ShlDiaRef").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("ShlDisEngType").Value("") = 0 Then pApp.Scalars("ShlDisEngType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("ServClass").Value("") = 0 Then pApp.Scalars("ServClass").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("ShlCovType").Value("") = 0 Then pApp.Scalars("ShlCovType").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("StdDims").Value("") = 0 Then pApp.Scalars("StdDims").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        ' Only this entry checks first whether the source has the scalar; every other line assumes
        ' it exists.
        If sapp.Scalars.Contains("Div2CodeCase") AndAlso sapp.Scalars("Div2CodeCase").Value("") = 0 Then pApp.Scalars("Div2CodeCase").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("FlgTypeHS").Value("") = 0 Then pApp.Scalars("FlgTypeHS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        ' TubeLayoutOption was set to 0 at the start of this function. This flag additionally
        ' marks it as a default when the source also holds 0.
        If sapp.Scalars("TubeLayoutOption").Value("") = 0 Then pApp.Scalars("TubeLayoutOption").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("ExJnt").Value("") = 0 Then pApp.Scalars("ExJnt").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("ShlMtlSmlShl").Value("") = 0 Then pApp.Scalars("ShlMtlSmlShl").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("StdMtls").Value("") = 0 Then pApp.Scalars("StdMtls").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TypeHtldAdjustCS").Value("") = 0 Then pApp.Scalars("TypeHtldAdjustCS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("FoulCalcOption").Value("") = 0 Then pApp.Scalars("FoulCalcOption").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("DryWalDesup").Value("") = 0 Then pApp.Scalars("DryWalDesup").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("CondCorrel").Value("") = 0 Then pApp.Scalars("CondCorrel").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TypeHtldAdjustHS").Value("") = 0 Then pApp.Scalars("TypeHtldAdjustHS").Source = ATVInterfacesVB.ATVDataSource.atvDefault
        If sapp.Scalars("TEMAClass").Value("") = 0 Then pApp.Scalars("TEMAClass").Source = ATVInterfacesVB.ATVDataSource.atvDefault

        ' CheckData runs only when DoCheck is True, and in that case messages are shown but not
        ' logged.
        If DoCheck Then pApp.CheckData(False)
        ' The log is open only if a message was written while DoCheck was False, which is exactly
        ' when LogFile was changed from -1.
        If DoCheck = False And Not LogFile = -1 Then FileClose(LogFile)
    End Function
    ''' <summary>
    ''' Builds pApp's TS stream from either the HS or the CS side of sapp, chosen by EquipType.
    ''' Condensers and coolers use HS data, kettle and rising-film reboilers use CS data, and other
    ''' types copy no stream arrays. Around that it sets the OT stream type and DB, the bundle type
    ''' from tube pattern and counts, nozzle counts, fin and tube dimensions, specified coefficients
    ''' and rows per pass. ApplCase and Dflv carry values from one step to a later one, so the curve
    ''' exchange and the FlRaTS copy depend on what the earlier branch left in them.
    ''' </summary>
    Function TransferAerotranToAcol(ByRef gService As ATVService, ByRef pApp As ATVApp, ByRef sapp As ATVApp, Optional ByRef DoCheck As Boolean = True) As Integer
        Dim i As Short
        ' Dflv starts at 0 and stays 0 unless the wet-vapor step below assigns it. The later
        ' FlRaTS copy tests it to tell whether a total was derived.
        Dim Dflv As Double
        Dim Dfrv As Double
        Dim Dflo As Double
        Dim Applflag As Double
        Dim ApplCase As Short
        Dim PresTemp As Double
        Dim swapValue As String
        Dim LogFile As Integer
        ' This is the same -1 sentinel as in TransferHetranToTasc; OutputMessageLog updates it
        ' when a log file is opened.
        LogFile = -1
        pApp.Scalars("OptPathOffset").Value("") = 0


        ' The equipment type decides the outside stream type. A condenser is liquid unless more
        ' than one component symbol is present.
        Select Case sapp.Scalars("EquipType").Value("")
            Case enumEquipType.eqtCondenser
                pApp.Scalars("ApplTypeOT").Value("") = enumApplTypeChoiceHT.ataHLiqCond
                If sapp.Arrays("BJACDBSymbHS").GetSize > 1 Then pApp.Scalars("ApplTypeOT").Value("") = enumApplTypeChoiceHT.ataHWetVapCond

            ' Kettle and rising-film reboilers and coolers all map to wet vapor. An EquipType
            ' outside the four listed cases leaves ApplTypeOT as pApp held it.
            Case enumEquipType.eqkettleReboiler
                pApp.Scalars("ApplTypeOT").Value("") = enumApplTypeChoiceHT.ataHWetVapCond
            Case enumEquipType.eqRisingFilmReboiler
                pApp.Scalars("ApplTypeOT").Value("") = enumApplTypeChoiceHT.ataHWetVapCond
            Case enumEquipType.eqCooler
                pApp.Scalars("ApplTypeOT").Value("") = enumApplTypeChoiceHT.ataHWetVapCond
        End Select

        ' Dry vapor has no separate counterpart here and is stored as wet vapor.
        Select Case sapp.Scalars("ApplTypeTS").Value("")
            Case enumApplTypeChoiceHT.ataHLiqCond
                pApp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHLiqCond

            Case enumApplTypeChoiceHT.ataHVapLiqCond
                pApp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond

            Case enumApplTypeChoiceHT.ataHWetVapCond
                pApp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond
                ' Condensers and coolers take flows from the HS scalars. FlRaTS first receives the
                ' source total, even when it is 0, and the derivation below may overwrite it with
                ' vapor plus liquid.
                If sapp.Scalars("EquipType").Value("") = enumEquipType.eqtCondenser Or sapp.Scalars("EquipType").Value("") = enumEquipType.eqCooler Then
                    Dflv = sapp.Scalars("FlRaHS").Value("")
                    pApp.Scalars("FlRaTS").Uom = sapp.Scalars("FlRaHS").Uom
                    pApp.Scalars("FlRaTS").szValue = Dflv
                    Dfrv = sapp.Scalars("FlRaVapInHS").Value("") 'homogeneous condensation from aerotran to Acol only handles flow (vap removal), no enthalpy method
                    Dflo = sapp.Scalars("FlRaLiqInHS").Value("")
                    ' For example, total 20 with vapor 5 gives VapFrcInTS 0.25. With no total,
                    ' vapor 5 and liquid 15 give a derived total of 20 and the same 0.25, and a
                    ' total alone gives 1.
                    If Dflv > 0 And Dfrv > 0 Then
                        pApp.Scalars("VapFrcInTS").Value("") = Dfrv / Dflv
                    ElseIf Dflv > 0 And Dflo > 0 Then
                        pApp.Scalars("VapFrcInTS").Value("") = 1 - Dflo / Dflv
                    ElseIf Dfrv > 0 Then
                        Dflv = Dfrv + Dflo
                        pApp.Scalars("VapFrcInTS").Value("") = Dfrv / Dflv
                        pApp.Scalars("FlRaTS").Uom = sapp.Scalars("FlRaHS").Uom
                        pApp.Scalars("FlRaTS").szValue = Dflv
                    ElseIf Dflv > 0 Then
                        pApp.Scalars("VapFrcInTS").Value("") = 1 '#may sometimes want to assign vaporizer type here
                    End If
                    ' Reuses Dflv from the inlet step, so inlet and outlet fractions share one
                    ' total.
                    Dfrv = sapp.Scalars("FlRaVapOutHS").Value("")
                    Dflo = sapp.Scalars("FlRaLiqOutHS").Value("")
                    If Dflv > 0 And Dfrv > 0 Then
                        pApp.Scalars("VapFrcOutTS").Value("") = Dfrv / Dflv
                    ElseIf Dflv > 0 And Dflo > 0 Then
                        pApp.Scalars("VapFrcOutTS").Value("") = 1 - Dflo / Dflv
                    ElseIf Dfrv > 0 Then
                        Dflv = Dfrv + Dflo
                        pApp.Scalars("VapFrcOutTS").Value("") = Dfrv / Dflv
                        pApp.Scalars("FlRaTS").Uom = sapp.Scalars("FlRaHS").Uom
                        pApp.Scalars("FlRaTS").szValue = Dflv
                    ElseIf Dflv > 0 Then
                        pApp.Scalars("VapFrcOutTS").Value("") = 1 'may sometimes want to assign vaporizer type here
                    End If
                Else
                    ' All other equipment types take flows from the cold side, with the same
                    ' derivation.
                    Dflv = sapp.Scalars("FlRaCS").Value("")
                    ' This cold-side derivation follows the HS rules: a positive vapor flow starts
                    ' a derived total, and a total alone gives 1. A liquid flow alone leaves the
                    ' fraction unwritten.
                    pApp.Scalars("FlRaTS").Uom = sapp.Scalars("FlRaCS").Uom
                    pApp.Scalars("FlRaTS").szValue = Dflv
                    Dfrv = sapp.Scalars("FlRaVapInCS").Value("") 'homogeneous condensation from aerotran to Acol only handles flow (vap removal), no enthalpy method
                    Dflo = sapp.Scalars("FlRaLiqInCS").Value("")
                    If Dflv > 0 And Dfrv > 0 Then
                        pApp.Scalars("VapFrcInTS").Value("") = Dfrv / Dflv
                    ElseIf Dflv > 0 And Dflo > 0 Then
                        pApp.Scalars("VapFrcInTS").Value("") = 1 - Dflo / Dflv
                    ElseIf Dfrv > 0 Then
                        Dflv = Dfrv + Dflo
                        pApp.Scalars("VapFrcInTS").Value("") = Dfrv / Dflv
                        pApp.Scalars("FlRaTS").Uom = sapp.Scalars("FlRaCS").Uom
                        pApp.Scalars("FlRaTS").szValue = Dflv
                    ElseIf Dflv > 0 Then
                        pApp.Scalars("VapFrcInTS").Value("") = 1 '#may sometimes want to assign vaporizer type here
                    End If
                    Dfrv = sapp.Scalars("FlRaVapOutCS").Value("")
                    Dflo = sapp.Scalars("FlRaLiqOutCS").Value("")
                    If Dflv > 0 And Dfrv > 0 Then
                        pApp.Scalars("VapFrcOutTS").Value("") = Dfrv / Dflv
                    ElseIf Dflv > 0 And Dflo > 0 Then
                        pApp.Scalars("VapFrcOutTS").Value("") = 1 - Dflo / Dflv
                    ElseIf Dfrv > 0 Then
                        Dflv = Dfrv + Dflo
                        pApp.Scalars("VapFrcOutTS").Value("") = Dfrv / Dflv
                        pApp.Scalars("FlRaTS").Uom = sapp.Scalars("FlRaCS").Uom
                        pApp.Scalars("FlRaTS").szValue = Dflv
                    ElseIf Dflv > 0 Then
                        pApp.Scalars("VapFrcOutTS").Value("") = 1 'may sometimes want to assign vaporizer type here
                    End If
                End If
            Case enumApplTypeChoiceHT.ataHDryVapCond
                ' Dry vapor only changes the type code. No flows or fractions are derived, so Dflv
                ' keeps its initial 0 for the later FlRaTS test.
                pApp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond
        End Select
        ' NumCurvTS starts at 1 for any type other than 4. The condenser and reboiler branches
        ' below then overwrite it with the highest index of a positive reference pressure, when
        ' there is one.
        If Not sapp.Scalars("ApplTypeTS").Value("") = 4 Then pApp.Scalars("NumCurvTS").Value("") = 1
        ' Only AeroProgMode 3 sets SimOption; other modes leave it as pApp held it.
        If sapp.Scalars("AeroProgMode").Value("") = 3 Then pApp.Scalars("SimOption").Value("") = 1
        Select Case sapp.Scalars("EquipType").Value("")
            Case enumEquipType.eqtCondenser, enumEquipType.eqCooler
                ' The TS DB choice follows DBToBeUsedHS. Any other choice writes no DB code,
                ' symbols or composition for TS.
                Select Case sapp.Scalars("DBToBeUsedHS").Value("")
                    Case enumDBToBeUsed.dbToBeUsedAlternateDB
                        pApp.Scalars("DBTobeUsedTS").Value("") = enumDBToBeUsed.dbToBeUsedAlternateDB
                        ' Symbols are copied before the empty check, so an empty list is still
                        ' copied across before the DB code is switched to 4.
                        gService.CopyArray(sapp.Arrays("BJACDBSymbHS"), pApp.Arrays("BJACDBSymbTS"))
                        ' An empty symbol list overrides the alternate DB choice just set with
                        ' code 4.
                        If sapp.Arrays("BJACDBSymbHS").IsEmpty = True Then pApp.Scalars("DBToBeUsedTS").Value("") = 4
                        ' The composition source follows sapp's ApplTypeTS: the liquid inlet for
                        ' ataHLiqCond and the vapor inlet for the three vapor types.
                        If sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBHSLiqIn"), pApp.Arrays("BJACDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("BJACDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("BJACDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("BJACDBTSComposition"))

                            ' Equation parameters are copied only for dry vapor with CondCurOpt 2.
                            ' PURE_PLUS copies the same interaction arrays as EC_TP plus the NRTL
                            ' arrays.
                            If sapp.Scalars("CondCurOpt").Value("") = 2 Then
                                ' ccEC_P copies only the surface and volume parameter arrays; the
                                ' other two methods copy the interaction arrays.
                                If sapp.Scalars("CondCurCalcType").Value("") = enumCondCurMeth.ccEC_P Then
                                    gService.CopyArray(sapp.Arrays("EqSurParHS"), pApp.Arrays("EqSurParTS"))
                                    gService.CopyArray(sapp.Arrays("EqVolParHS"), pApp.Arrays("EqVolParTS"))
                                ElseIf sapp.Scalars("CondCurCalcType").Value("") = enumCondCurMeth.ccEC_TP Then
                                    gService.CopyArray(sapp.Arrays("EqInter01HS"), pApp.Arrays("EqInter01TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter02HS"), pApp.Arrays("EqInter02TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter03HS"), pApp.Arrays("EqInter03TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter04HS"), pApp.Arrays("EqInter04TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter05HS"), pApp.Arrays("EqInter05TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter06HS"), pApp.Arrays("EqInter06TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter07HS"), pApp.Arrays("EqInter07TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter08HS"), pApp.Arrays("EqInter08TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter09HS"), pApp.Arrays("EqInter09TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter10HS"), pApp.Arrays("EqInter10TS"))
                                ElseIf sapp.Scalars("CondCurCalcType").Value("") = enumCondCurMeth.ccPURE_PLUS Then
                                    gService.CopyArray(sapp.Arrays("EqInter01HS"), pApp.Arrays("EqInter01TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter02HS"), pApp.Arrays("EqInter02TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter03HS"), pApp.Arrays("EqInter03TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter04HS"), pApp.Arrays("EqInter04TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter05HS"), pApp.Arrays("EqInter05TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter06HS"), pApp.Arrays("EqInter06TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter07HS"), pApp.Arrays("EqInter07TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter08HS"), pApp.Arrays("EqInter08TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter09HS"), pApp.Arrays("EqInter09TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter10HS"), pApp.Arrays("EqInter10TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL01HS"), pApp.Arrays("EqNRTL01TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL02HS"), pApp.Arrays("EqNRTL02TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL03HS"), pApp.Arrays("EqNRTL03TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL04HS"), pApp.Arrays("EqNRTL04TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL05HS"), pApp.Arrays("EqNRTL05TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL06HS"), pApp.Arrays("EqNRTL06TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL07HS"), pApp.Arrays("EqNRTL07TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL08HS"), pApp.Arrays("EqNRTL08TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL09HS"), pApp.Arrays("EqNRTL09TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL10HS"), pApp.Arrays("EqNRTL10TS"))
                                End If
                            End If
                        End If
                    Case enumDBToBeUsed.dbToBeUsedAspen
                        pApp.Scalars("DBTobeUsedTS").Value("") = enumDBToBeUsed.dbToBeUsedAspen
                        ' The single source AspenFilename becomes AspenFilenameTS, and the HS
                        ' symbols fill ASPENDBSymbTS.
                        pApp.Scalars("AspenFilenameTS").Value("") = sapp.Scalars("AspenFilename").Value("")
                        gService.CopyArray(sapp.Arrays("BJACDBSymbHS"), pApp.Arrays("ASPENDBSymbTS"))
                        If sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBHSLiqIn"), pApp.Arrays("ASPENDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("ASPENDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("ASPENDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBHSVapIn"), pApp.Arrays("ASPENDBTSComposition"))
                        End If
                        ' The HS flash option is copied only in this branch; the alternate-DB
                        ' branch leaves FlashOptionTS untouched.
                        gService.CopyScalar(sapp.Scalars("FlashOptionHS"), pApp.Scalars("FlashOptionTS"))
                End Select

                ' Reference pressures, curve count and the exchange of pressures 2 and 3 follow
                ' the same rules as in TransferHetranToTasc, applied to PresRefTS. For example, 6,
                ' 2, 4 gives NumCurvTS 3, becomes 6, 4, 2 and sets ApplCase to 1.
                gService.CopyArray(sapp.Arrays("PresRefHS"), pApp.Arrays("PresRefTS"))
                ApplCase = 0
                For i = 1 To 3
                    If sapp.Arrays("PresRefHS").Values(i, "") > 0 Then pApp.Scalars("NumCurvTS").Value("") = i

                Next i
                If pApp.Scalars("NumCurvTS").Value("") = 3 Then
                    If pApp.Arrays("PresRefTS").Values(3, "") > pApp.Arrays("PresRefTS").Values(2, "") Then
                        ApplCase = 1
                        PresTemp = pApp.Arrays("PresRefTS").Values(3, "")
                        pApp.Arrays("PresRefTS").Values(3, "") = pApp.Arrays("PresRefTS").Values(2, "")
                        pApp.Arrays("PresRefTS").Values(2, "") = PresTemp
                    End If
                End If

                ' The property arrays are copied with CopyArray before the enthalpy loops, which
                ' are the only steps here that repack points into 24-slot blocks.
                gService.CopyArray(sapp.Arrays("TempHS"), pApp.Arrays("TempTS"))
                gService.CopyArray(sapp.Arrays("VapFrcHS"), pApp.Arrays("VapFrcTS"))
                gService.CopyArray(sapp.Arrays("SpHtLiqHS"), pApp.Arrays("SpHtLiqTS"))
                gService.CopyArray(sapp.Arrays("ThCoLiqHS"), pApp.Arrays("ThCoLiqTS"))
                gService.CopyArray(sapp.Arrays("ViscLiqHS"), pApp.Arrays("ViscLiqTS"))
                gService.CopyArray(sapp.Arrays("DensLiqHS"), pApp.Arrays("DensLiqTS"))
                gService.CopyArray(sapp.Arrays("SuTeLiqHS"), pApp.Arrays("SuTeLiqTS"))
                gService.CopyArray(sapp.Arrays("SpHtVapHS"), pApp.Arrays("SpHtVapTS"))
                gService.CopyArray(sapp.Arrays("ThCoVapHS"), pApp.Arrays("ThCoVapTS"))
                gService.CopyArray(sapp.Arrays("ViscVapHS"), pApp.Arrays("ViscVapTS"))
                gService.CopyArray(sapp.Arrays("DensVapHS"), pApp.Arrays("DensVapTS"))
                gService.CopyArray(sapp.Arrays("MolWtVapHS"), pApp.Arrays("MolWtVapTS"))
                ' Temperatures, flow, pressures, fouling and design data follow as CopyScalar
                ' calls, so each value travels with its unit.
                gService.CopyScalar(sapp.Scalars("TempInHS"), pApp.Scalars("TempInTS"))
                gService.CopyScalar(sapp.Scalars("TempOutHS"), pApp.Scalars("TempOutTS"))
                ' This runs after the vapor fraction step and writes FlRaTS from the hot-side
                ' scalar again, unless that step derived a total because the source total was blank.
                If Dflv <= 0 Or sapp.Scalars("FlRaHS").Value("") > 0 Then gService.CopyScalar(sapp.Scalars("FlRaHS"), pApp.Scalars("FlRaTS"))
                gService.CopyScalar(sapp.Scalars("PresOperInHS"), pApp.Scalars("PresOperInTS"))
                gService.CopyScalar(sapp.Scalars("PrDrAlloHS"), pApp.Scalars("PrDrAlloTS"))
                gService.CopyScalar(sapp.Scalars("FoulResHS"), pApp.Scalars("FoulResTS"))
                gService.CopyScalar(sapp.Scalars("EstPrDrHS"), pApp.Scalars("EstPrDrTS"))
                gService.CopyScalar(sapp.Scalars("PresDsgnHS"), pApp.Scalars("PresDsgnTS"))
                gService.CopyScalar(sapp.Scalars("PresVacDsgnHS"), pApp.Scalars("PresVacDsgnTS"))
                gService.CopyScalar(sapp.Scalars("PresTestHS"), pApp.Scalars("PresTestTS"))
                gService.CopyScalar(sapp.Scalars("TempDsgnHS"), pApp.Scalars("TempDsgnTS"))
                gService.CopyScalar(sapp.Scalars("CorrHS"), pApp.Scalars("CorrTS"))

                ' HtldEnthHS is repacked into HtldEnthTS with the HS sign rule, where a rising
                ' second value negates the table. Blank source entries are skipped, and each loop
                ' is gated by NumCurvTS.
                If sapp.Arrays("HtldEnthHS").GetSize > 1 Then
                    Applflag = 1
                    If (sapp.Arrays("HtldEnthHS").Values(2, "") > sapp.Arrays("HtldEnthHS").Values(1, "")) Then Applflag = -1
                    If pApp.Scalars("NumCurvTS").Value("") > 0 Then
                        For i = 1 To 23
                            If sapp.Arrays("HtldEnthHS").szValues(i) <> "" Then
                                pApp.Arrays("HtldEnthTS").szValues(i) = Applflag * sapp.Arrays("HtldEnthHS").szValues(i)
                            End If
                        Next i
                    End If
                    If pApp.Scalars("NumCurvTS").Value("") > 1 Then
                        For i = 24 To 46
                            If sapp.Arrays("HtldEnthHS").szValues(i) <> "" Then
                                pApp.Arrays("HtldEnthTS").szValues(i + 1) = Applflag * sapp.Arrays("HtldEnthHS").szValues(i)
                            End If
                        Next i
                    End If

                    If pApp.Scalars("NumCurvTS").Value("") > 2 Then
                        For i = 47 To 69
                            If sapp.Arrays("HtldEnthHS").szValues(i) <> "" Then
                                pApp.Arrays("HtldEnthTS").szValues(i + 2) = Applflag * sapp.Arrays("HtldEnthHS").szValues(i)
                            End If
                        Next i
                    End If
                End If
            ' Reboilers take everything from the CS side. ataHWetVapCond and ataHDryVapCond copy
            ' the liquid inlet composition here, while ataHVapLiqCond takes the vapor inlet.
            Case enumEquipType.eqkettleReboiler, enumEquipType.eqRisingFilmReboiler
                Select Case sapp.Scalars("DBToBeUsedCS").Value("")
                    Case enumDBToBeUsed.dbToBeUsedAlternateDB
                        pApp.Scalars("DBTobeUsedTS").Value("") = enumDBToBeUsed.dbToBeUsedAlternateDB
                        ' The symbols come from BJACDBSymbCS and go to BJACDBSymbTS before the
                        ' composition is chosen.
                        gService.CopyArray(sapp.Arrays("BJACDBSymbCS"), pApp.Arrays("BJACDBSymbTS"))
                        If sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("BJACDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBCSVapIn"), pApp.Arrays("BJACDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("BJACDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("BJACDBTSComposition"))

                            ' Equation parameters come across only for dry vapor with VapCurOpt 2.
                            ' They are keyed by VapCurCalcType with the same three methods as the
                            ' condenser branch.
                            If sapp.Scalars("VapCurOpt").Value("") = 2 Then
                                If sapp.Scalars("VapCurCalcType").Value("") = enumCondCurMeth.ccEC_P Then
                                    gService.CopyArray(sapp.Arrays("EqSurParCS"), pApp.Arrays("EqSurParTS"))
                                    gService.CopyArray(sapp.Arrays("EqVolParCS"), pApp.Arrays("EqVolParTS"))
                                ElseIf sapp.Scalars("VapCurCalcType").Value("") = enumCondCurMeth.ccEC_TP Then
                                    gService.CopyArray(sapp.Arrays("EqInter01CS"), pApp.Arrays("EqInter01TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter02CS"), pApp.Arrays("EqInter02TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter03CS"), pApp.Arrays("EqInter03TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter04CS"), pApp.Arrays("EqInter04TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter05CS"), pApp.Arrays("EqInter05TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter06CS"), pApp.Arrays("EqInter06TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter07CS"), pApp.Arrays("EqInter07TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter08CS"), pApp.Arrays("EqInter08TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter09CS"), pApp.Arrays("EqInter09TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter10CS"), pApp.Arrays("EqInter10TS"))
                                ElseIf sapp.Scalars("VapCurCalcType").Value("") = enumCondCurMeth.ccPURE_PLUS Then
                                    gService.CopyArray(sapp.Arrays("EqInter01CS"), pApp.Arrays("EqInter01TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter02CS"), pApp.Arrays("EqInter02TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter03CS"), pApp.Arrays("EqInter03TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter04CS"), pApp.Arrays("EqInter04TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter05CS"), pApp.Arrays("EqInter05TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter06CS"), pApp.Arrays("EqInter06TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter07CS"), pApp.Arrays("EqInter07TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter08CS"), pApp.Arrays("EqInter08TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter09CS"), pApp.Arrays("EqInter09TS"))
                                    gService.CopyArray(sapp.Arrays("EqInter10CS"), pApp.Arrays("EqInter10TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL01CS"), pApp.Arrays("EqNRTL01TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL02CS"), pApp.Arrays("EqNRTL02TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL03CS"), pApp.Arrays("EqNRTL03TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL04CS"), pApp.Arrays("EqNRTL04TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL05CS"), pApp.Arrays("EqNRTL05TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL06CS"), pApp.Arrays("EqNRTL06TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL07CS"), pApp.Arrays("EqNRTL07TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL08CS"), pApp.Arrays("EqNRTL08TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL09CS"), pApp.Arrays("EqNRTL09TS"))
                                    gService.CopyArray(sapp.Arrays("EqNRTL10CS"), pApp.Arrays("EqNRTL10TS"))
                                End If
                            End If
                        End If
                    Case enumDBToBeUsed.dbToBeUsedAspen
                        pApp.Scalars("DBTobeUsedTS").Value("") = enumDBToBeUsed.dbToBeUsedAspen
                        pApp.Scalars("AspenFilenameTS").Value("") = sapp.Scalars("AspenFilename").Value("")
                        gService.CopyArray(sapp.Arrays("BJACDBSymbCS"), pApp.Arrays("ASPENDBSymbTS"))
                        If sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHLiqCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("ASPENDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHVapLiqCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBCSVapIn"), pApp.Arrays("ASPENDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHWetVapCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("ASPENDBTSComposition"))
                        ElseIf sapp.Scalars("ApplTypeTS").Value("") = enumApplTypeChoiceHT.ataHDryVapCond Then
                            gService.CopyArray(sapp.Arrays("BJACDBCSLiqIn"), pApp.Arrays("ASPENDBTSComposition"))
                        End If
                        gService.CopyScalar(sapp.Scalars("FlashOptionCS"), pApp.Scalars("FlashOptionTS"))
                End Select

                ' PresRefCS feeds PresRefTS with the same curve count and exchange rule as the
                ' condenser branch. ApplCase is reset to 0 first, so only this branch's swap
                ' counts.
                gService.CopyArray(sapp.Arrays("PresRefCS"), pApp.Arrays("PresRefTS"))
                ApplCase = 0
                For i = 1 To 3
                    If sapp.Arrays("PresRefCS").Values(i, "") > 0 Then pApp.Scalars("NumCurvTS").Value("") = i

                Next i
                If pApp.Scalars("NumCurvTS").Value("") = 3 Then
                    If pApp.Arrays("PresRefTS").Values(3, "") > pApp.Arrays("PresRefTS").Values(2, "") Then
                        ApplCase = 1
                        PresTemp = pApp.Arrays("PresRefTS").Values(3, "")
                        pApp.Arrays("PresRefTS").Values(3, "") = pApp.Arrays("PresRefTS").Values(2, "")
                        pApp.Arrays("PresRefTS").Values(2, "") = PresTemp
                    End If
                End If

                ' The property arrays come from the CS side with CopyArray, in the same order as
                ' the condenser branch.
                gService.CopyArray(sapp.Arrays("TempCS"), pApp.Arrays("TempTS"))
                gService.CopyArray(sapp.Arrays("VapFrcCS"), pApp.Arrays("VapFrcTS"))
                gService.CopyArray(sapp.Arrays("SpHtLiqCS"), pApp.Arrays("SpHtLiqTS"))
                gService.CopyArray(sapp.Arrays("ThCoLiqCS"), pApp.Arrays("ThCoLiqTS"))
                gService.CopyArray(sapp.Arrays("ViscLiqCS"), pApp.Arrays("ViscLiqTS"))
                gService.CopyArray(sapp.Arrays("DensLiqCS"), pApp.Arrays("DensLiqTS"))
                gService.CopyArray(sapp.Arrays("SuTeLiqCS"), pApp.Arrays("SuTeLiqTS"))
                gService.CopyArray(sapp.Arrays("SpHtVapCS"), pApp.Arrays("SpHtVapTS"))
                gService.CopyArray(sapp.Arrays("ThCoVapCS"), pApp.Arrays("ThCoVapTS"))
                gService.CopyArray(sapp.Arrays("ViscVapCS"), pApp.Arrays("ViscVapTS"))
                gService.CopyArray(sapp.Arrays("DensVapCS"), pApp.Arrays("DensVapTS"))
                gService.CopyArray(sapp.Arrays("MolWtVapCS"), pApp.Arrays("MolWtVapTS"))
                gService.CopyScalar(sapp.Scalars("TempInCS"), pApp.Scalars("TempInTS"))
                gService.CopyScalar(sapp.Scalars("TempOutCS"), pApp.Scalars("TempOutTS"))
                ' As on the HS side, FlRaCS is copied unless the vapor fraction step derived a
                ' total from a blank source total.
                If Dflv <= 0 Or sapp.Scalars("FlRaCS").Value("") > 0 Then gService.CopyScalar(sapp.Scalars("FlRaCS"), pApp.Scalars("FlRaTS"))
                gService.CopyScalar(sapp.Scalars("PresOperInCS"), pApp.Scalars("PresOperInTS"))
                gService.CopyScalar(sapp.Scalars("PrDrAlloCS"), pApp.Scalars("PrDrAlloTS"))
                gService.CopyScalar(sapp.Scalars("FoulResCS"), pApp.Scalars("FoulResTS"))
                gService.CopyScalar(sapp.Scalars("EstPrDrCS"), pApp.Scalars("EstPrDrTS"))
                gService.CopyScalar(sapp.Scalars("PresDsgnCS"), pApp.Scalars("PresDsgnTS"))
                gService.CopyScalar(sapp.Scalars("PresVacDsgnCS"), pApp.Scalars("PresVacDsgnTS"))
                gService.CopyScalar(sapp.Scalars("PresTestCS"), pApp.Scalars("PresTestTS"))
                gService.CopyScalar(sapp.Scalars("TempDsgnCS"), pApp.Scalars("TempDsgnTS"))
                gService.CopyScalar(sapp.Scalars("CorrCS"), pApp.Scalars("CorrTS"))
                ' The CS sign rule is reversed: a falling second value negates the table. For
                ' example, 50 then 30 becomes -50 then -30.
                If sapp.Arrays("HtldEnthCS").GetSize > 1 Then
                    Applflag = 1
                    If (sapp.Arrays("HtldEnthCS").Values(2, "") < sapp.Arrays("HtldEnthCS").Values(1, "")) Then Applflag = -1
                    If pApp.Scalars("NumCurvTS").Value("") > 0 Then
                        For i = 1 To 23
                            If sapp.Arrays("HtldEnthCS").szValues(i) <> "" Then
                                pApp.Arrays("HtldEnthTS").szValues(i) = Applflag * sapp.Arrays("HtldEnthCS").szValues(i)
                            End If
                        Next i
                    End If
                    If pApp.Scalars("NumCurvTS").Value("") > 1 Then
                        For i = 24 To 46
                            If sapp.Arrays("HtldEnthCS").szValues(i) <> "" Then
                                pApp.Arrays("HtldEnthTS").szValues(i + 1) = Applflag * sapp.Arrays("HtldEnthCS").szValues(i)
                            End If
                        Next i
                    End If

                    If pApp.Scalars("NumCurvTS").Value("") > 2 Then
                        For i = 47 To 69
                            If sapp.Arrays("HtldEnthCS").szValues(i) <> "" Then
                                pApp.Arrays("HtldEnthTS").szValues(i + 2) = Applflag * sapp.Arrays("HtldEnthCS").szValues(i)
                            End If
                        Next i
                    End If
                End If
        End Select


        ' ApplCase is reset inside whichever equipment branch ran. The exchange therefore applies
        ' to the TS curves filled from the hot or the cold side. For equipment types with neither
        ' branch it keeps its initial 0.
        If ApplCase = 1 Then
            For i = 1 To 24
                swapValue = pApp.Arrays("HtldEnthTS").szValues(i + 24)
                pApp.Arrays("HtldEnthTS").szValues(i + 24) = pApp.Arrays("HtldEnthTS").szValues(i + 48)
                pApp.Arrays("HtldEnthTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("ViscLiqTS").szValues(i + 24)
                pApp.Arrays("ViscLiqTS").szValues(i + 24) = pApp.Arrays("ViscLiqTS").szValues(i + 48)
                pApp.Arrays("ViscLiqTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("ViscVapTS").szValues(i + 24)
                pApp.Arrays("ViscVapTS").szValues(i + 24) = pApp.Arrays("ViscVapTS").szValues(i + 48)
                pApp.Arrays("ViscVapTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("ThCoLiqTS").szValues(i + 24)
                pApp.Arrays("ThCoLiqTS").szValues(i + 24) = pApp.Arrays("ThCoLiqTS").szValues(i + 48)
                pApp.Arrays("ThCoLiqTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("ThCoVapTS").szValues(i + 24)
                pApp.Arrays("ThCoVapTS").szValues(i + 24) = pApp.Arrays("ThCoVapTS").szValues(i + 48)
                pApp.Arrays("ThCoVapTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("DensLiqTS").szValues(i + 24)
                pApp.Arrays("DensLiqTS").szValues(i + 24) = pApp.Arrays("DensLiqTS").szValues(i + 48)
                pApp.Arrays("DensLiqTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("DensVapTS").szValues(i + 24)
                pApp.Arrays("DensVapTS").szValues(i + 24) = pApp.Arrays("DensVapTS").szValues(i + 48)
                pApp.Arrays("DensVapTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("SpHtLiqTS").szValues(i + 24)
                pApp.Arrays("SpHtLiqTS").szValues(i + 24) = pApp.Arrays("SpHtLiqTS").szValues(i + 48)
                pApp.Arrays("SpHtLiqTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("SpHtVapTS").szValues(i + 24)
                pApp.Arrays("SpHtVapTS").szValues(i + 24) = pApp.Arrays("SpHtVapTS").szValues(i + 48)
                pApp.Arrays("SpHtVapTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("TempTS").szValues(i + 24)
                pApp.Arrays("TempTS").szValues(i + 24) = pApp.Arrays("TempTS").szValues(i + 48)
                pApp.Arrays("TempTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("VapFrcTS").szValues(i + 24)
                pApp.Arrays("VapFrcTS").szValues(i + 24) = pApp.Arrays("VapFrcTS").szValues(i + 48)
                pApp.Arrays("VapFrcTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("MolWtVapTS").szValues(i + 24)
                pApp.Arrays("MolWtVapTS").szValues(i + 24) = pApp.Arrays("MolWtVapTS").szValues(i + 48)
                pApp.Arrays("MolWtVapTS").szValues(i + 48) = swapValue

                swapValue = pApp.Arrays("SuTeLiqTS").szValues(i + 24)
                pApp.Arrays("SuTeLiqTS").szValues(i + 24) = pApp.Arrays("SuTeLiqTS").szValues(i + 48)
                pApp.Arrays("SuTeLiqTS").szValues(i + 48) = swapValue

            Next i
        End If
        ' The OT DB choice copies symbols and the vapor inlet composition in both listed cases.
        ' Any other source choice writes nothing for OT.
        Select Case sapp.Scalars("DBToBeUsedOT").Value("")
            Case enumDBToBeUsed.dbToBeUsedAlternateDB
                pApp.Scalars("DBToBeUsedOT").Value("") = enumDBToBeUsed.dbToBeUsedAlternateDB
                ' An empty outside component list switches to code 4 and a single curve. The
                ' arrays below are still copied.
                If sapp.Arrays("BJACDBSymbOT").IsEmpty Then
                    pApp.Scalars("DBToBeUsedOT").Value("") = 4
                    pApp.Scalars("NumCurvOT").Value("") = 1
                End If
                gService.CopyArray(sapp.Arrays("BJACDBSymbOT"), pApp.Arrays("BJACDBSymbOT"))
                gService.CopyArray(sapp.Arrays("BJACDBOTVapIn"), pApp.Arrays("BJACDBOTComposition"))
            Case enumDBToBeUsed.dbToBeUsedAspen
                pApp.Scalars("DBTobeUsedOT").Value("") = enumDBToBeUsed.dbToBeUsedAspen
                ' The same single source AspenFilename that may feed AspenFilenameTS also feeds
                ' AspenFilenameOT.
                pApp.Scalars("AspenFilenameOT").Value("") = sapp.Scalars("AspenFilename").Value("")
                gService.CopyArray(sapp.Arrays("BJACDBSymbOT"), pApp.Arrays("ASPENDBSymbOT"))
                gService.CopyArray(sapp.Arrays("BJACDBOTVapIn"), pApp.Arrays("ASPENDBOTComposition"))
        End Select

        ' TubePatType 0 and 1 lead to a staggered bundle and 2 to an in-line bundle. Any other
        ' value leaves TypeBundle as pApp held it.
        Select Case sapp.Scalars("TubePatType").Value("")
            Case 1, 0

                ' Staggered pitch is the starting value; the ratio test below may replace it with
                ' the even or odd variant.
                pApp.Scalars("TypeBundle").Value("") = enumThTubeBund.tbnStaPitch

                ' The fractional part of tubes per bundle divided by rows deep picks the stagger.
                ' 46/4 = 11.5 and 47/4 = 11.75 give even, 45/4 = 11.25 gives odd, and 44/4 = 11
                ' keeps the plain staggered pitch set above.
                If sapp.Scalars("TubeperBund").Value("") > 0 And sapp.Scalars("TubeRowDeep").Value("") > 0 Then
                    PresTemp = sapp.Scalars("TubeperBund").Value("") / sapp.Scalars("TubeRowDeep").Value("")
                    ' Int floors the positive ratio, so Dflv becomes its fractional part. Dflv and
                    ' PresTemp are reused as scratch here and no longer hold a flow or a pressure.
                    Dflv = PresTemp - Int(PresTemp)
                    If (Dflv = 0.5) Then
                        pApp.Scalars("TypeBundle").Value("") = enumThTubeBund.tbnStaggeredEven
                    ElseIf (Dflv > 0.5) Then
                        pApp.Scalars("TypeBundle").Value("") = enumThTubeBund.tbnStaggeredEven
                    ElseIf (Dflv < 0.5 And Dflv > 0) Then
                        pApp.Scalars("TypeBundle").Value("") = enumThTubeBund.tbnStaggeredOdd
                    End If
                End If

            Case 2
                ' The in-line pattern needs no ratio test.
                pApp.Scalars("TypeBundle").Value("") = enumThTubeBund.tbnInLine
        End Select
        ' The scalar object itself is assigned here, not its Value.
        If sapp.Scalars("NozNumIn").Value("") > 0 Then pApp.Arrays("NozNumTS").Values(1, "") = sapp.Scalars("NozNumIn").Value("") 'consider number of inlets with additonal boolean
        ' NozNumOut fills slot 2 in the same way as the inlet count fills slot 1. A zero or
        ' negative count leaves its slot unchanged.
        If sapp.Scalars("NozNumOut").Value("") > 0 Then pApp.Arrays("NozNumTS").Values(2, "") = sapp.Scalars("NozNumOut").Value("")

        ' The fin material text is copied into slot 1 with no test, so a blank source material
        ' also blanks the target slot.
        With sapp.Scalars("TubeFinMtl")
            pApp.Arrays("arTubeFinMtl").szValues(1) = .szValue
        End With
        ' Fin conductivity is copied, unit first, only when positive.
        With sapp.Scalars("TubeFinThCo")
            If .Value("") > 0 Then
                pApp.Arrays("arTubeFinThCo").Uom = .Uom
                pApp.Arrays("arTubeFinThCo").szValues(1) = .szValue
            End If
        End With

        ' Only codes 1, 2, 3, 8, 9 and 11 map to a fin type; any other code leaves both fin type
        ' fields untouched.
        With sapp.Scalars("TubeFinType")
            Select Case .Value("")
                Case 1
                    ' Each case writes the same code to slot 1 of arFinType and to the FinType
                    ' scalar, keeping the two in step.
                    pApp.Arrays("arFinType").szValues(1) = enumExtFinType.eftAnnular
                    pApp.Scalars("FinType").szValue = enumExtFinType.eftAnnular
                Case 2
                    pApp.Arrays("arFinType").szValues(1) = enumExtFinType.eftEmbedded
                    pApp.Scalars("FinType").szValue = enumExtFinType.eftEmbedded
                Case 3
                    pApp.Arrays("arFinType").szValues(1) = enumExtFinType.eftKnurled
                    pApp.Scalars("FinType").szValue = enumExtFinType.eftKnurled
                Case 8
                    pApp.Arrays("arFinType").szValues(1) = enumExtFinType.eftHigh
                    pApp.Scalars("FinType").szValue = enumExtFinType.eftHigh
                Case 9
                    pApp.Arrays("arFinType").szValues(1) = enumExtFinType.eftkorodense
                    pApp.Scalars("FinType").szValue = enumExtFinType.eftkorodense
                Case 11
                    pApp.Arrays("arFinType").szValues(1) = enumExtFinType.eftExtruded
                    pApp.Scalars("FinType").szValue = enumExtFinType.eftExtruded
            End Select
        End With

        ' Each fin dimension sets its unit before its value, and only positive values are copied.
        With sapp.Scalars("FinOD")
            If .Value("") > 0 Then
                pApp.Arrays("arFinTipDia").Uom = .Uom
                pApp.Scalars("FinTipDia").Uom = .Uom
                pApp.Arrays("arFinTipDia").szValues(1) = .szValue
                pApp.Scalars("FinTipDia").szValue = .szValue
            End If
        End With
        ' Fin density becomes fin frequency in both the scalar and array slot 1, with the source
        ' unit.
        With sapp.Scalars("TubeFinDen")
            If .Value("") > 0 Then
                pApp.Arrays("arFinFrequency").Uom = .Uom
                pApp.Scalars("FinFrequency").Uom = .Uom
                pApp.Arrays("arFinFrequency").szValues(1) = .szValue
                pApp.Scalars("FinFrequency").szValue = .szValue
            End If
        End With
        ' Fin thickness goes to FinThk and to arFinThk slot 1 in the same way.
        With sapp.Scalars("TubeFinThk")
            If .Value("") > 0 Then
                pApp.Arrays("arFinThk").Uom = .Uom
                pApp.Scalars("FinThk").Uom = .Uom
                pApp.Arrays("arFinThk").szValues(1) = .szValue
                pApp.Scalars("FinThk").szValue = .szValue
            End If
        End With

        With sapp.Scalars("TubeThk")
            ' A missing or non-positive wall thickness falls back to a fixed value for the inside
            ' diameter only.
            Dfrv = .Value("")
            If Dfrv <= 0 Then Dfrv = 0.065
            With sapp.Scalars("TubeOD")
                If .Value("") > 0 Then
                    ' The inside diameter is the outside diameter minus two walls, for example 25
                    ' - 2 × 2 = 21. The wall thickness fields below still receive the source text,
                    ' not the fallback.
                    pApp.Scalars("TubeID").szValue = .szValue - 2 * Dfrv
                    ' TubeOD, arTubeOD and arTubeID take TubeOD's unit, and the wall thickness
                    ' fields take TubeThk's unit, before their text values are written.
                    pApp.Arrays("arTubeID").Uom = .Uom
                    pApp.Scalars("TubeOD").Uom = .Uom
                    pApp.Arrays("arTubeOD").Uom = .Uom
                    pApp.Scalars("TubeWallThk").Uom = sapp.Scalars("TubeThk").Uom
                    pApp.Arrays("arTubeWallThk").Uom = sapp.Scalars("TubeThk").Uom
                    ' arTubeID slot 1 takes the text just computed for TubeID, so the scalar and
                    ' the array hold the same inside diameter.
                    pApp.Arrays("arTubeID").szValues(1) = pApp.Scalars("TubeID").szValue
                    pApp.Scalars("TubeOD").szValue = .szValue
                    pApp.Arrays("arTubeOD").szValues(1) = .szValue
                    pApp.Scalars("TubeWallThk").szValue = sapp.Scalars("TubeThk").szValue
                    pApp.Arrays("arTubeWallThk").szValues(1) = sapp.Scalars("TubeThk").szValue
                End If

            End With
        End With
        ' A positive specified TS coefficient is spread to the liquid, vapor and two-phase fields
        ' with its unit. Zero or negative leaves all three.
        If sapp.Scalars("HTCSpecTS").Value("") > 0 Then
            gService.CopyScalar(sapp.Scalars("HTCSpecTS"), pApp.Scalars("HTCSpecLiqTS"))
            gService.CopyScalar(sapp.Scalars("HTCSpecTS"), pApp.Scalars("HTCSpecVapTS"))
            gService.CopyScalar(sapp.Scalars("HTCSpecTS"), pApp.Scalars("HTCSpec2PhTS"))
        End If
        If sapp.Scalars("HTCSpecOT").Value("") > 0 Then
            ' A specified outside coefficient transfers only for TubeFinType 1; any other fin type
            ' gets a message instead.
            If sapp.Scalars("TubeFinType").Value("") <> 1 Then
                OutputMessageLog(gService, LogFile, "Outside flow specified heat transfer coefficient could not be tranferred to Acol+. It must be specified based on bare tube surface area ", DoCheck)
            Else
                pApp.Scalars("HTCSpecOT").szValue = sapp.Scalars("HTCSpecOT").szValue
                pApp.Scalars("HTCSpecOT").Uom = sapp.Scalars("HTCSpecOT").Uom
            End If
        End If

        ' The layout is left unset so the target program chooses it.
        pApp.Scalars("TypeTubeLayout").Value("") = enumTubeLayout.tlNotSet 'SetNotSet here, we want TASC to decide between 220 and 230, because we don't know.
        If sapp.Scalars("TubeRowDeep").Value("") > 0 And sapp.Scalars("TubePassPerBund").Value("") > 0 Then
            If sapp.Scalars("TubePassArrg").Value("") <= 1 Then
                ' Rows deep are split evenly over the passes with at least one row per pass: 6
                ' rows and 3 passes give 2, and 2 rows and 4 passes give 0.5, raised to 1. With
                ' TubePassArrg above 1, every pass gets all rows.
                pApp.Scalars("RowsPerPass").Value("") = sapp.Scalars("TubeRowDeep").Value("") / sapp.Scalars("TubePassPerBund").Value("")
                If (pApp.Scalars("RowsPerpass").Value("") < 1) Then pApp.Scalars("RowsPerPass").Value("") = 1
            Else
                pApp.Scalars("RowsPerPass").Value("") = sapp.Scalars("TubeRowDeep").Value("")
            End If
        End If

        ' CheckData runs only with DoCheck True. The log file, if one was opened, is closed only
        ' when DoCheck is False.
        If DoCheck Then pApp.CheckData(False)
        If DoCheck = False And Not LogFile = -1 Then FileClose(LogFile)
    End Function
    ''' <summary>
    ''' Copies the two DB choices from sapp's DBToBeUsed array into pApp's HS and CS scalars and may
    ''' switch the program mode. It produces no messages, so it keeps no log file.
    ''' </summary>
    Function TransferPlateToTasc(ByRef gService As ATVService, ByRef pApp As ATVApp, ByRef sapp As ATVApp, Optional ByRef DoCheck As Boolean = True) As Integer
        ' Only PlateProgMode 4 changes the mode; other values leave TascProgMode as it is.
        If sapp.Scalars("PlateProgMode").szValue = 4 Then pApp.Scalars("TascProgMode").szValue = 1
        ' Slot 1 of the plate DB array maps to the hot side and slot 2 to the cold side, matching
        ' the slots written in TransferAcolToPlate.
        pApp.Scalars("DBToBeUsedHS").szValue = sapp.Arrays("DBToBeUsed").szValues(1)
        ' Both assignments copy a slot's text as it stands, including a blank slot.
        pApp.Scalars("DBToBeUsedCS").szValue = sapp.Arrays("DBToBeUsed").szValues(2)
        ' CheckData(False) runs only when DoCheck is True, as in the other transfer functions.
        If DoCheck Then pApp.CheckData(False)
    End Function
    ''' <summary>
    ''' Parameters here are ByVal, unlike the other transfer functions.
    ''' </summary>
    Function TransferPlateToAcol(ByVal gService As ATVService, ByVal pApp As ATVApp, ByVal sapp As ATVApp, Optional ByVal DoCheck As Boolean = True) As Long
        ' Only slot 1 of the DB array is read, and its text is written to DBToBeUsedTS as it
        ' stands.
        pApp.Scalars("DBToBeUsedTS").szValue = sapp.Arrays("DBToBeUsed").szValues(1)
        If DoCheck Then pApp.CheckData(False)
    End Function
    ''' <summary>
    ''' Messages appear in a box when DoCheck is True and are written to a log when it is False.
    ''' logFile is ByRef, so the file number opened on the first message returns to the caller and
    ''' later messages reuse it.
    ''' </summary>
    Private Function OutputMessageLog(ByRef gService As ATVService, ByRef logFile As Integer, ByRef Msg As String, ByRef DoCheck As Boolean)
        ' With DoCheck False the message is logged. The file is opened on the first message and
        ' stays open for the caller to close.
        If DoCheck = False Then
            If logFile = -1 Then
                ' FreeFile returns an unused file number. Writing it into the ByRef logFile
                ' changes the caller's -1 sentinel, which is how the caller later knows a
                ' FileClose is due.
                logFile = FreeFile()
                ' Replaces the last three characters of the case file name with "log", for example
                ' "case.abc" becomes "case.log". This assumes a three-character extension. Without a
                ' case file name the log is "Transfer.log" in the temp folder.
                Dim fileLogName As String = If(gService.Filename = "", gService.GetTempPath() & "Transfer.", Left(gService.Filename, Len(gService.Filename) - 3)) & "log"
                ' OpenMode.Output truncates any existing log, so only this run's messages remain.
                FileOpen(logFile, fileLogName, OpenMode.Output)
            End If
            ' PrintLine writes Msg followed by a line break, so each message takes one line in the
            ' log, in the order it was raised.
            PrintLine(logFile, Msg)
        Else
            ' MsgBox is modal, so each reported option pauses the transfer until the user closes
            ' the box, and several messages appear one after another.
            MsgBox(Msg, , "EDR")
        End If

    End Function

End Module
