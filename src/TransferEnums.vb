' Input-code enumerations that the Transfer routines of modTransfer compare with program input variables and assign to them.

' Unit set of an application (ATVApp.UomSet). 1 = English (ATVService.DefaultValues.vb:188, modTeamsMapBJI.vb:40); metric = 2 is inferred.
Public Enum enumUomSet
    usEng = 1
    usMetric = 2
End Enum

' DesignDimUnits: 2 = inches for English units, 1 = mm otherwise (ATVService.NewApp.vb:537-543).
Public Enum enumDimUnits
    dimmm = 1
    dimin = 2
End Enum

' TubeLayoutFullPartial (guess).
Public Enum enumTubeLayoutFullPartial
    tlfpFull = 1
End Enum

' TubeInsertType (guess).
Public Enum enumTubeInsertType
    titInternalFins = 1
End Enum

' NozBundleConstrSS status codes (guess; they replace source codes 2 and 5).
Public Enum enumCylinderConstraintStatus
    cnsTASCcalcIndDia = 1
    cnsUserFixed = 2
End Enum

' ShlDiaRef (guess; source 0 means not set).
Public Enum enumShlDiaRef
    srShlInsideDiameter = 1
End Enum

' HetrProgMode / TascProgMode. 1 = design (ATVService.UpdateApp.vb:33-43 sets 2 after a run); standards = 4 is a guess.
Public Enum enumHetrProgMode
    hpmProduction = 1
    hpmStandards = 4
End Enum

' CondCorrel (guess; 0 means default).
Public Enum enumCondMethod
    cmwellHorKern = 1
    cmwellHorWills = 2
End Enum

' TubeType codes of the target program (guess).
Public Enum enumTHTubeType
    HFEnhanced = 2
    HIExtFin = 3
End Enum

' BafOrie (guess; 0 means default).
Public Enum enumBaffleOrientation
    boHorCut = 1
    boVertCut = 2
    boRotCut = 3
End Enum

' BafType. btMultSegment and btDoubleSegment are the same double-segmental code.
' 1..3 follow the single/double/triple cut inputs; the rest are guesses.
Public Enum enumBaffleType
    btBlank = 0
    btSegmental = 1
    btMultSegment = 2
    btDoubleSegment = 2
    btTriplesegment = 3
    btStrip = 4
    btRingDisk = 5
    btNTIW = 6
End Enum

' Target BafType for rod baffles: code 5 keeps the baffle count but clears the orientation (ATVService.UpdateApp.vb:45-54).
Public Enum BaffleType
    btMissRod = 5
End Enum

' TubesInBafWindow (guess).
Public Enum enumTubesInBaffleWin
    tbwLean = 1
End Enum

' ShlType in TEMA order E=1, F=2, G=3, H=4, J=5 (J = 5 from modMapBJIFile.vb:147-158); V and divided shell are guesses.
Public Enum enumShlType
    stTypeG = 3
    stTypeJ = 5
    stTypeV = 8
    stDIVSCHmg = 10
End Enum

' HdReType: 7 = U-tube, no rear tubesheet (ATVService.UpdateApp.vb:60-66).
Public Enum enumHTReType
    hrtULevelTube = 7
End Enum

' UBendOrie (guess).
Public Enum enumUbendOrier
    ubrVertical = 1
End Enum

' DBToBeUsed: 1 = built-in databank, 2 = properties-package file (ATVService.LoadApp.vb:334, ATVService.StreamProperties.vb:415); 4 = user properties.
Public Enum enumDBToBeUsed
    dbToBeUsedAlternateDB = 1
    dbToBeUsedAspen = 2
End Enum

' ApplTypeHS/CS/TS/OT (modMapBJIFile.vb:497-760); ataHSensibleCool = 6 is a guess.
Public Enum enumApplTypeChoiceHT
    ataHLiqCond = 1
    ataHVapLiqCond = 2
    ataHWetVapCond = 3
    ataHDryVapCond = 4
    ataHSteamCond = 5
    ataHSensibleCool = 6
End Enum

' VaporizerType (guess).
Public Enum enumThVapType
    tvtKettle = 1
End Enum

' ImpProtType of the source program: 0..5 in ElseIf order, followed by literal 6 (modTransfer.vb:670-685).
Public Enum enumHTImpProtType
    iptNone = 0
    iptOrificeShoulder = 1
    iptSpringShoulder = 2
    iptSpringCoil = 3
    iptOldOrifice = 4
    iptOldSpring = 5
End Enum

' ImpProtType of the target program (guess). sdSprShoulder and sdSpringShoulder are the same code.
Public Enum enumHTSkid
    sdNone = 0
    sdOrificeShoulder = 1
    sdSpringShoulder = 2
    sdSprShoulder = 2
    sdRing = 3
    sdSQ = 4
End Enum

' LocFluidHS: 1 = hot-side nozzles (slots 1-3) are the shell nozzles (modMapBJIFile.vb:145-158).
' modTransfer.vb:687-795 sends the hot-side nozzles to the shell side under lfTube, so lfTube = 1.
Public Enum enumLocFluid
    lfTube = 1
    lfShell = 2
End Enum

' EquipType: 1 and 4 have a hot tube side, 2 and 3 a cold one (modMapBJIFile.vb:970-990).
Public Enum enumEquipType
    eqtCondenser = 1
    eqkettleReboiler = 2
    eqRisingFilmReboiler = 3
    eqCooler = 4
End Enum

' CondCurCalcType / VapCurCalcType (guess).
Public Enum enumCondCurMeth
    ccEC_P = 1
    ccEC_TP = 2
    ccPURE_PLUS = 3
End Enum

' TypeBundle (guess).
Public Enum enumThTubeBund
    tbnStaPitch = 1
    tbnStaggeredEven = 2
    tbnStaggeredOdd = 3
    tbnInLine = 4
End Enum

' FinType of the target program (guess; source TubeFinType codes are 1, 2, 3, 8, 9, 11).
Public Enum enumExtFinType
    eftAnnular = 1
    eftEmbedded = 2
    eftKnurled = 3
    eftHigh = 4
    eftkorodense = 5
    eftExtruded = 6
End Enum

' TypeTubeLayout: not set, so the target program chooses (guess).
Public Enum enumTubeLayout
    tlNotSet = 0
End Enum
