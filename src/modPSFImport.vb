''' <summary>
''' Imports process and property data from a PSF file into the active ATVApp. UsePSF serves the
''' two-sided "Tasc" and "Acol" apps and writes into suffixed scalars. UsePSFMultiStream serves
''' "Aple", "Fire", "PlateFin" and "CoilWound" and writes into per-stream arrays. Both build a
''' tab-separated stream list, call PSFImporter.QueryPSF, and for each side find the scanner stream
''' whose ImportAs matches with FindStreamNumberProcessData or FindStreamNumberPropertyData.
''' Property curves go through GetPSFPropertyDataMultiStream, and process values are copied straight
''' across with their Source set to ADSUser. DoCheck stays off during the import and is turned back
''' on before CheckData(False) runs.
''' </summary>
Module modPSFImport

	''' <summary>
	''' Handles only the names "Tasc" and "Acol". Scanner side 0 fills the HS/TS scalars and side 1
	''' fills the CS/OT or air-side scalars. The heat load is gathered from both sides into hl and
	''' written to HtLdTotal once at the end. If QueryPSF returns Nothing, the sub leaves early with
	''' no values written.
	''' </summary>
	Public Sub UsePSF(ByRef IsVisible As Boolean, ByRef sFileName As String, ByRef nsets As Short, ByRef mApp As ATVApp)
		'This Sub calls the PSF Importer and will automatically put values
		' into various array slots for the active application

		Dim istrm() As Short, Stream() As Short
		Dim fVal As Single 'Incoming Scanner value
		Dim hl As Double
		Dim cqPropertyName() As String
		Dim DoMass As Boolean
		Dim PropXrefName As String
		Dim numProps As Short
		Dim ihxLoopFinal As Short

		' Both flags are cleared before anything is written. DoCheck is set back to True on both
		' ways out: the early exit when the query fails and the normal end.
		mApp.DoCheck = False
		mApp.IsDirty = False

		Dim myPSFImporter As New ATVPropertyImport.PSFImporter(mApp.ATVService)
		myPSFImporter.PSFFileName = sFileName
		' preStreamName(1) and (2) hold the scalar that should receive the PSF stream title, or ""
		' when the user already named that fluid. Only indexes 1 and 2 are used here.
		Dim sStreamList As String, preStreamName(2) As String
		Dim sFluidNameHS As String, sFluidNameCS As String, sFluidNameTS As String, sFluidNameOT As String

		' The list passed to QueryPSF is "[Ignore]" followed by one tab-separated name per side.
		' For example, Tasc with both names blank gives "[Ignore]", tab, "Hot Side", tab, "Cold
		' Side".
		Select Case mApp.Name
			Case "Tasc"
				' A fluid name that is already set is kept, and preStreamName is emptied so the
				' PSF title will not overwrite it. A blank name gets a placeholder for the list,
				' and the scalar is remembered for the title.
				If (mApp.Scalars("FluidNamHS").Value("") <> "") Then
					sFluidNameHS = CStr(mApp.Scalars("FluidNamHS").Value(""))
					preStreamName(1) = ""
				Else
					sFluidNameHS = "Hot Side"
					preStreamName(1) = "FluidNamHS"
				End If

				If (mApp.Scalars("FluidNamCS").Value("") <> "") Then
					sFluidNameCS = CStr(mApp.Scalars("FluidNamCS").Value(""))
					preStreamName(2) = ""
				Else
					sFluidNameCS = "Cold Side"
					preStreamName(2) = "FluidNamCS"
				End If

				sStreamList = "[Ignore]" & vbTab & sFluidNameHS & vbTab & sFluidNameCS

			Case "Acol"
				If (mApp.Scalars("FluidNameTS").Value("") <> "") Then
					sFluidNameTS = CStr(mApp.Scalars("FluidNameTS").Value(""))
					preStreamName(1) = ""
				Else
					sFluidNameTS = "Tube Side"
					preStreamName(1) = "FluidNameTS"
				End If

				If (mApp.Scalars("FluidNameOT").Value("") <> "") Then
					sFluidNameOT = CStr(mApp.Scalars("FluidNameOT").Value(""))
					preStreamName(2) = ""
				Else
					sFluidNameOT = "Out Side"
					preStreamName(2) = "FluidNameOT"
				End If

				' When ApplTypeOT is below 3, "[ProcessOnly]" is appended to the out-side name
				' with no tab before it. The same test later sets DoMass to False, so no property
				' data is read for that side.
				If (mApp.Scalars("ApplTypeOT").Value("") < 3) Then
					sStreamList = "[Ignore]" & vbTab & sFluidNameTS & vbTab & sFluidNameOT & "[ProcessOnly]"
				Else
					sStreamList = "[Ignore]" & vbTab & sFluidNameTS & vbTab & sFluidNameOT
				End If
		End Select
		' Element (1) of Stream and istrm holds the process-data stream index and element (2) the
		' property-data index. A value of -1 means no scanner stream matched. cqPropertyName holds
		' the four side-1 suffixes set further down.
		ReDim Stream(2)
		ReDim istrm(2)
		ReDim cqPropertyName(3)

		With mApp

			Dim myPsfScanner As Object

			' When the result is Nothing, the sub ends with only DoCheck and IsDirty changed.
			myPsfScanner = myPSFImporter.QueryPSF(sStreamList, IsVisible, "")

			If myPsfScanner Is Nothing Then
				mApp.DoCheck = True
				Exit Sub
			End If
			' This value is handed on as the last argument of GetPSFPropertyDataMultiStream for
			' both sides.
			ihxLoopFinal = 24
			hl = 0
			'***** First Get hot side data
			Stream(1) = FindStreamNumberProcessData(0, myPsfScanner)
			Stream(2) = FindStreamNumberPropertyData(0, myPsfScanner)

			If mApp.Name = "Tasc" Then
				PropXrefName = "HS"
			ElseIf mApp.Name = "Acol" Then
				PropXrefName = "TS"
			End If
			'If psFWasImported and has prop data then
			If Stream(2) <> -1 And myPsfScanner.Streams(Stream(2)) IsNot Nothing Then
				' Because the stream count may change we need to recheck in case the Stream value
				' changed when the streamcount changed
				numProps = myPsfScanner.Streams(Stream(2)).PropertyImportCount
				' DBToBeUsed and NumCurv are written before the property import. numProps is
				' passed ByRef and is reset and recounted inside the call, so after it returns
				' numProps holds the number of sets actually imported. NumCurv keeps the
				' PropertyImportCount read earlier. Property data goes into stream slot 1 of the
				' arrays.
				If myPsfScanner.Streams(Stream(2)).HasPropertyData() Then
					'Dim value (dbtobeused) with ascii 4, to capture if stream is process (0)
					.Scalars("DBToBeUsed" & PropXrefName).Value("") = 4

					.Scalars("NumCurv" & PropXrefName).Value("") = numProps
					GetPSFPropertyDataMultiStream(mApp, 1, myPsfScanner, Stream(2), numProps, nsets, ihxLoopFinal)
				End If
			End If

			If Stream(1) <> -1 And myPsfScanner.Streams(Stream(1)) IsNot Nothing Then
				If myPsfScanner.Streams(Stream(1)).HasProcessData() Then
					'Set stream name
					If Len(preStreamName(1)) > 0 Then
						' The title is written only when the fluid name was blank at the start.
						.Scalars(preStreamName(1)).szValue = myPsfScanner.Streams(Stream(1)).Title
					End If

					' DoCheck is on only while the process scalars are written, and it is turned
					' off again once this side's values are in.
					.DoCheck = True
					'Pick up other temps that  shouldn't be prefixed
					'In the PSF the temps will be named hot and cold inlet and outlet
					.Scalars("TempIn" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).tInlet))
					.Scalars("TempIn" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					.Scalars("TempOut" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).tOutlet))
					.Scalars("TempOut" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					.Scalars("FlRa" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(202, 1)))
					.Scalars("FlRa" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					.Scalars("VapFrcIn" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(202, 2)))
					.Scalars("VapFrcIn" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					.Scalars("VapFrcOut" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(202, 3)))
					.Scalars("VapFrcOut" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					' The emptiness test uses HandleEmpty, but the stored value is the raw reading
					' times 1000. For example, 1.5 is stored as "1500"; a reading in the empty
					' band clears the scalar to "".
					fVal = myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(204, 2)
					If CStr(HandleEmpty(fVal)) <> "" Then
						.Scalars("PresOperIn" & PropXrefName).szValuePureSI = CStr(fVal * 1000)
					Else
						.Scalars("PresOperIn" & PropXrefName).szValuePureSI = ""
					End If

					.Scalars("PresOperIn" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser


					fVal = myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(204, 3)
					If CStr(HandleEmpty(fVal)) <> "" Then
						.Scalars("EstPrDr" & PropXrefName).szValuePureSI = CStr(fVal * 1000)
					Else
						.Scalars("EstPrDr" & PropXrefName).szValuePureSI = ""
					End If

					.Scalars("EstPrDr" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					' hl keeps the magnitude of side 0's heat-load value, or 0 when it is empty,
					' so that it can be combined with side 1 below.
					hl = myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(205, 0)
					If CStr(HandleEmpty(hl)) <> "" Then
						hl = Math.Abs(hl)
					Else
						hl = 0
					End If

					.DoCheck = False
				End If
			End If
			'***** Now Get cold or air side data
			istrm(1) = FindStreamNumberProcessData(1, myPsfScanner)
			istrm(2) = FindStreamNumberPropertyData(1, myPsfScanner)

			' Suffix (0) serves DBToBeUsed, NumCurv, vapour fractions and pressures; (1) and (2)
			' serve the inlet and outlet temperature names; (3) serves the flow rate. For example,
			' Acol writes TempAirInlet, TempAirOutlet and FlRaAirSide, but VapFrcInOT.
			If mApp.Name = "Tasc" Then
				cqPropertyName(0) = "CS"
				cqPropertyName(1) = "InCS"
				cqPropertyName(2) = "OutCS"
				cqPropertyName(3) = "CS"
			ElseIf mApp.Name = "Acol" Then
				cqPropertyName(0) = "OT"
				cqPropertyName(1) = "AirInlet"
				cqPropertyName(2) = "AirOutlet"
				cqPropertyName(3) = "AirSide"

			End If
			' For APL if process only air then don't look for property data
			DoMass = True
			If .Name = "Acol" Then
				' This matches the "[ProcessOnly]" tag added to the stream list, so only process
				' values are taken for side 1.
				If mApp.Scalars("ApplTypeOT").Value("") < 3 Then DoMass = False
			End If
			If DoMass = True Then
				'If psFWasImported and has prop data then
				If istrm(2) <> -1 And myPsfScanner.Streams(istrm(2)) IsNot Nothing Then
					' Because the stream count may change we need to recheck in case the Stream value
					' changed when the streamcount changed
					numProps = myPsfScanner.Streams(istrm(2)).PropertyImportCount
					' PropXrefName is switched to the side-1 suffix here. It still held the side-0
					' suffix until this point.
					PropXrefName = cqPropertyName(0)
					If myPsfScanner.Streams(istrm(2)).HasPropertyData() Then
						.Scalars("DBToBeUsed" & PropXrefName).Value("") = 4
						.Scalars("NumCurv" & PropXrefName).Value("") = numProps
						' Side-1 property data goes into stream slot 2 of the property arrays.
						GetPSFPropertyDataMultiStream(mApp, 2, myPsfScanner, istrm(2), numProps, nsets, ihxLoopFinal)
					End If
				End If
			End If

			If istrm(1) <> -1 And myPsfScanner.Streams(istrm(1)) IsNot Nothing Then
				If myPsfScanner.Streams(istrm(1)).HasProcessData() Then
					'Pick up other temps that  shouldn't be prefixed
					'In the PSF the temps will be named hot and cold inlet and outlet
					If Len(preStreamName(2)) > 0 Then
						.Scalars(preStreamName(2)).szValue = myPsfScanner.Streams(istrm(1)).Title
					End If
					' The same on/off handling of DoCheck as for side 0, around the side-1 writes.
					.DoCheck = True
					PropXrefName = cqPropertyName(1)
					.Scalars("Temp" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(istrm(1)).tInlet))
					.Scalars("Temp" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					PropXrefName = cqPropertyName(2)
					.Scalars("Temp" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(istrm(1)).tOutlet))
					.Scalars("Temp" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					PropXrefName = cqPropertyName(3)
					' Flow uses suffix (3), while the vapour fractions and pressures below switch
					' back to suffix (0).
					.Scalars("FlRa" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(istrm(1)).FileData.fn_fGetNumberedValue(202, 1)))
					.Scalars("FlRa" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					PropXrefName = cqPropertyName(0)
					.Scalars("VapFrcIn" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(istrm(1)).FileData.fn_fGetNumberedValue(202, 2)))
					.Scalars("VapFrcIn" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					.Scalars("VapFrcOut" & PropXrefName).szValuePureSI = CStr(HandleEmpty(myPsfScanner.Streams(istrm(1)).FileData.fn_fGetNumberedValue(202, 3)))
					.Scalars("VapFrcOut" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					fVal = myPsfScanner.Streams(istrm(1)).FileData.fn_fGetNumberedValue(204, 2)
					If CStr(HandleEmpty(fVal)) <> "" Then
						.Scalars("PresOperIn" & PropXrefName).szValuePureSI = CStr(fVal * 1000)
					Else
						.Scalars("PresOperIn" & PropXrefName).szValuePureSI = ""
					End If
					.Scalars("PresOperIn" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					fVal = myPsfScanner.Streams(istrm(1)).FileData.fn_fGetNumberedValue(204, 3)
					If CStr(HandleEmpty(fVal)) <> "" Then
						.Scalars("EstPrDr" & PropXrefName).szValuePureSI = CStr(fVal * 1000)
					Else
						.Scalars("EstPrDr" & PropXrefName).szValuePureSI = ""
					End If
					.Scalars("EstPrDr" & PropXrefName).Source = ATVInterfacesVB.ATVDataSource.ADSUser

					' Heat-load combination: if side 0 gave nothing, side 1's magnitude is used;
					' otherwise the two magnitudes are averaged. For example, side 0 = -120 and
					' side 1 = 100 gives hl = 120, then (100 + 120) / 2 = 110. A zero or empty
					' side-1 value leaves hl unchanged.
					fVal = myPsfScanner.Streams(istrm(1)).FileData.fn_fGetNumberedValue(205, 0)
					If CStr(HandleEmpty(fVal)) = "" Then
						fVal = 0
					End If
					If fVal <> 0 Then
						If hl = 0 Then
							hl = Math.Abs(fVal)
						Else
							hl = (Math.Abs(fVal) + Math.Abs(hl)) / 2
						End If
					End If
				End If
			End If
			' HtLdTotal is written only for a positive result, so when neither side supplies a
			' heat load the existing value is left alone.
			If hl > 0 Then
				.Scalars("HtLdTotal").szValuePureSI = CStr(Math.Abs(hl))
				.Scalars("HtLdTotal").Source = ATVInterfacesVB.ATVDataSource.ADSUser
			End If
		End With
		' DoCheck must be on again before CheckData runs over the imported values.
		mApp.DoCheck = True
		mApp.CheckData(False)
		' When a PSF file generator exists and runs silently, Status is set to 1 after the import.
		If Not mApp.ATVService.psfFileGen Is Nothing Then
			If mApp.ATVService.psfFileGen.Silent Then mApp.Status = 1
		End If

	End Sub
	''' <summary>
	''' Stream i of the app (1-based) is filled from scanner side i-1. The target array names depend
	''' on the app, so one loop serves every supported name. Each stream gets its own heat load;
	''' nothing is averaged as in UsePSF.
	''' </summary>
	Public Sub UsePSFMultiStream(ByRef IsVisible As Boolean, ByRef sFileName As String, ByRef nsets As Short, ByRef mApp As ATVApp)
		'This Sub calls the PSF Importer and will automatically put values
		' into various array slots for the active application

		Dim i As Short
		Dim Stream() As Short
		Dim fVal As Single 'Incoming Scanner value
		Dim hl As Double
		Dim ihxLoopFinal As Short
		Dim iterations As Short
		Dim nStreams As Short
		Dim sStreamNameArray As String
		Dim sInletTemp As String, sOutletTemp As String, sFlowRate As String
		Dim sInletMassQuality As String, sOutletMassQuality As String
		Dim sInletPressure As String, sPressureDrop As String, sHeatLoad As String
		Dim bAddStreamName() As Boolean

		' These strings are the app array names used for each quantity. They are chosen once here
		' and indexed by stream number in the loop.
		Select Case mApp.Name
			Case "Aple"
				sStreamNameArray = "FluidName"

				sInletTemp = "InletTemperature"
				sOutletTemp = "OutletTemperature"
				sFlowRate = "FlowRate"
				sInletMassQuality = "InletMassQuality"
				sOutletMassQuality = "OutletMassQuality"
				sInletPressure = "InletPressure"
				sPressureDrop = "EstimatedPressureDrop"
				sHeatLoad = "HeatLoad"

			Case "Fire", "PlateFin", "CoilWound"
				sStreamNameArray = "Strm_Name"

				sInletTemp = "Strm_InletTemperature"
				sOutletTemp = "Strm_OutletTemperature"
				sFlowRate = "Strm_FlowRate"
				sInletMassQuality = "Strm_InletMassQuality"
				sOutletMassQuality = "Strm_OutletMassQuality"
				sInletPressure = "Strm_InletPressure"
				sPressureDrop = "Strm_PressureLoss"
				sHeatLoad = "Strm_HeatLoad"

		End Select

		mApp.DoCheck = False
		mApp.IsDirty = False

		Dim myPSFImporter As New ATVPropertyImport.PSFImporter(mApp.ATVService)
		myPSFImporter.PSFFileName = sFileName
		Dim sStreamList As String, sStreamName As String

		' Aple always uses 2 streams and Fire uses NumberOfStreams. PlateFin and CoilWound use -1
		' while Exch_NumStreams still has its default source, which means the PSF decides the
		' count after the query. For any other name nStreams stays 0, the list is just "[Ignore]",
		' and the loop imports nothing.
		If mApp.Name = "Aple" Then
			nStreams = 2
		End If

		If mApp.Name = "Fire" Then
			nStreams = mApp.NumberOfStreams
		End If

		If (mApp.Name = "PlateFin" Or mApp.Name = "CoilWound") Then
			If mApp.Scalars("Exch_NumStreams").Source = ATVInterfacesVB.ATVDataSource.ADSDefault Then
				nStreams = -1
			Else
				nStreams = mApp.NumberOfStreams
			End If
		End If

		' With nStreams = -1, no list is built, and sStreamList reaches QueryPSF as Nothing.
		If nStreams = -1 Then
		Else
			sStreamList = "[Ignore]"
			ReDim bAddStreamName(nStreams)
			' Streams without a name get "StreamN" in the list and are flagged so that the PSF
			' title can fill their name later. For example, names "A" and "" give "[Ignore]", tab,
			' "A", tab, "Stream2", with bAddStreamName(2) = True.
			For i = 1 To nStreams
				If mApp.Arrays(sStreamNameArray).szValues(i) <> "" Then
					sStreamName = mApp.Arrays(sStreamNameArray).szValues(i)
					bAddStreamName(i) = False
				Else
					sStreamName = "Stream" & CStr(i)
					bAddStreamName(i) = True
				End If
				sStreamList = sStreamList & vbTab & sStreamName
			Next i
		End If

		' Only elements 1 and 2 are used, and both are overwritten on every pass of the stream
		' loop.
		ReDim Stream(2)

		With mApp

			Dim myPsfScanner As Object

			myPsfScanner = myPSFImporter.QueryPSF(sStreamList, IsVisible, "")

			If myPsfScanner Is Nothing Then
				mApp.DoCheck = True
				Exit Sub
			End If
			' The stream count is taken from the scanner. When it differs from the app's, the app
			' is resized before any per-stream value is written, so index i stays inside the
			' arrays. DBToBeUsed gets its new size with "4" as the third argument. The name flags
			' are then rebuilt from the current names.
			If nStreams = -1 Then
				nStreams = myPsfScanner.StreamCount
				If nStreams <> mApp.NumberOfStreams Then
					mApp.Scalars("Exch_NumStreams").Value("") = nStreams
					mApp.NumberOfStreamsChanged(nStreams)
					mApp.Arrays("DBToBeUsed").SetSize(nStreams, "4", False)
					mApp.ATVService.ResizeArrays(mApp, "Exch_NumStreams")
				End If
				ReDim bAddStreamName(nStreams)
				For i = 1 To nStreams
					If mApp.Arrays(sStreamNameArray).szValues(i) <> "" Then
						bAddStreamName(i) = False
					Else
						bAddStreamName(i) = True
					End If
				Next i
			End If
			ihxLoopFinal = 24

			' The process and property streams are looked up separately each pass, so one side may
			' supply process data from one scanner stream and property data from another.
			For i = 1 To nStreams
				Stream(1) = FindStreamNumberProcessData(i - 1, myPsfScanner)
				Stream(2) = FindStreamNumberPropertyData(i - 1, myPsfScanner)


				If Stream(2) <> -1 And myPsfScanner.Streams(Stream(2)) IsNot Nothing Then
					' Because the stream count may change we need to recheck in case the Stream value
					' changed when the streamcount changed
					' Get number of iterations
					iterations = myPsfScanner.Streams(Stream(2)).PropertyImportCount
					' DBToBeUsed(i) and NumberOfCurves(i) are written before the import call.
					' iterations is reset and recounted by that call, but the array keeps the
					' earlier PropertyImportCount.
					If myPsfScanner.Streams(Stream(2)).HasPropertyData() Then
						' Set dbtobeused
						.Arrays("DBToBeUsed").Values(i, "") = 4
						.Arrays("NumberOfCurves").Values(i, "") = iterations
						GetPSFPropertyDataMultiStream(mApp, i, myPsfScanner, Stream(2), iterations, nsets, ihxLoopFinal)
					End If
				End If

				If Stream(1) <> -1 And myPsfScanner.Streams(Stream(1)) IsNot Nothing Then
					If myPsfScanner.Streams(Stream(1)).HasProcessData() Then
						If bAddStreamName(i) = True Then
							' The PSF title replaces only names that were blank when the flags
							' were built.
							.Arrays(sStreamNameArray).szValues(i) = myPsfScanner.Streams(Stream(1)).Title
						End If
						.DoCheck = True
						'Pick up other temps that  shouldn't be prefixed
						'In the PSF the temps will be named hot and cold inlet and outlet
						.Arrays(sInletTemp).szValuesPureSI(i) = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).tInlet))
						.Arrays(sInletTemp).Source(i) = ATVInterfacesVB.ATVDataSource.ADSUser

						.Arrays(sOutletTemp).szValuesPureSI(i) = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).tOutlet))
						.Arrays(sOutletTemp).Source(i) = ATVInterfacesVB.ATVDataSource.ADSUser


						.Arrays(sFlowRate).szValuesPureSI(i) = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(202, 1)))
						.Arrays(sFlowRate).Source(i) = ATVInterfacesVB.ATVDataSource.ADSUser


						.Arrays(sInletMassQuality).szValuesPureSI(i) = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(202, 2)))
						.Arrays(sInletMassQuality).Source(i) = ATVInterfacesVB.ATVDataSource.ADSUser

						.Arrays(sOutletMassQuality).szValuesPureSI(i) = CStr(HandleEmpty(myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(202, 3)))
						.Arrays(sOutletMassQuality).Source(i) = ATVInterfacesVB.ATVDataSource.ADSUser


						' The pressures follow the same rule as in UsePSF: times 1000 when not
						' empty, and "" otherwise.
						fVal = myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(204, 2)
						If CStr(HandleEmpty(fVal)) <> "" Then
							.Arrays(sInletPressure).szValuesPureSI(i) = CStr(fVal * 1000)
						Else
							.Arrays(sInletPressure).szValuesPureSI(i) = ""
						End If

						.Arrays(sInletPressure).Source(i) = ATVInterfacesVB.ATVDataSource.ADSUser


						fVal = myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(204, 3)
						If CStr(HandleEmpty(fVal)) <> "" Then
							.Arrays(sPressureDrop).szValuesPureSI(i) = CStr(fVal * 1000)
						Else
							.Arrays(sPressureDrop).szValuesPureSI(i) = ""
						End If

						.Arrays(sPressureDrop).Source(i) = ATVInterfacesVB.ATVDataSource.ADSUser

						' The heat load is written only when it is not empty, and then as its
						' magnitude. An empty value leaves both the array entry and its Source
						' unchanged.
						hl = myPsfScanner.Streams(Stream(1)).FileData.fn_fGetNumberedValue(205, 0)

						If CStr(HandleEmpty(hl)) <> "" Then
							.Arrays(sHeatLoad).szValuesPureSI(i) = CStr(Math.Abs(hl))
							.Arrays(sHeatLoad).Source(i) = ATVInterfacesVB.ATVDataSource.ADSUser
						End If

						.DoCheck = False
					End If
				End If

			Next i

		End With
		mApp.DoCheck = True
		mApp.CheckData(False)
		' Aple also gets a CCCheck pass from the browser form after CheckData, when a browser
		' exists.
		If mApp.Name = "Aple" And Not mApp.ATVBrowser Is Nothing Then
			mApp.ATVBrowser.AppForm.CCCheck(mApp)
		End If
	End Sub
	''' <summary>
	''' Copies every property set of scanner stream iStrm that Import() accepts into the property
	''' arrays for stream slot iStream. iPropCount is ByRef; it is reset to 0 and returns the number
	''' of sets written. Each set can fill up to nsets points, stopping early at the first point
	''' whose following temperature reads as 0. Liquid and vapour values are written only at points
	''' whose temperature matches the next unread table row.
	''' </summary>
	Private Sub GetPSFPropertyDataMultiStream(ByRef mApp As ATVApp, ByRef iStream As Short, ByRef psfScanner As Object, ByRef iStrm As Short, ByRef iPropCount As Short, ByRef nsets As Short, ByRef iMaxPoints As Short)
		' This sub will take the property data and convert it to arrays

		Dim ihxLoop As Short
		Dim ihxLoopFinal As Short
		' Only element 1 of each is filled. It holds the component mole-fraction arrays handed to
		' CheckForSwappedProperties.
		Dim tempArray(50), tempval(50) As Object
		Dim k As ATVPropertiesHelper.PropertiesHelper
		Dim Lastset As Short
		Dim JumpToCurveSet As Boolean
		Dim rowTempText As String
		Dim pointTempText As String

		Dim flatIndex As Short, liquid2Row As Short
		Dim vaporRow As Short
		Dim liquidRow As Short
		Dim fVal As Single
		Dim k1 As Short

		Dim arTemperature, arSpecificEnthalpy, arVaporMassFraction, arLiquidDensity, arVaporDensity, arLiquidThermalConductivity, arVaporThermalConductivity, arLiquidSurfaceTension, arLiquidMolecularWeight, arVaporViscosity, arLiquidViscosity As ATVArray
		Dim arLiquidSpecificHeat, arVaporSpecificHeat, arVaporMolecularWeight, arDiffusivity, arLiquid2Density, arLiquid2MassFraction, arLiquid2MolecularWeight, arLiquid2SpecificHeat, arLiquid2SurfaceTension, arLiquid2ThermalConductivity, arLiquid2Viscosity As ATVArray

		With mApp
			arTemperature = .Arrays("Temperature")
			arSpecificEnthalpy = .Arrays("SpecificEnthalpy")
			arVaporMassFraction = .Arrays("VaporMassFraction")
			arLiquidDensity = .Arrays("LiquidDensity")
			arVaporDensity = .Arrays("VaporDensity")
			arLiquidThermalConductivity = .Arrays("LiquidThermalConductivity")
			arVaporThermalConductivity = .Arrays("VaporThermalConductivity")
			arLiquidSurfaceTension = .Arrays("LiquidSurfaceTension")
			arVaporViscosity = .Arrays("VaporViscosity")
			arLiquidViscosity = .Arrays("LiquidViscosity")
			arLiquidSpecificHeat = .Arrays("LiquidSpecificHeat")
			arVaporSpecificHeat = .Arrays("VaporSpecificHeat")
			arLiquidMolecularWeight = .Arrays("LiquidMolecularWeight")
			arVaporMolecularWeight = .Arrays("VaporMolecularWeight")
			arDiffusivity = .Arrays("Diffusivity")
			arLiquid2Density = .Arrays("Liquid2Density")
			arLiquid2MassFraction = .Arrays("Liquid2MassFraction")
			arLiquid2MolecularWeight = .Arrays("Liquid2MolecularWeight")
			arLiquid2SpecificHeat = .Arrays("Liquid2SpecificHeat")
			arLiquid2SurfaceTension = .Arrays("Liquid2SurfaceTension")
			arLiquid2ThermalConductivity = .Arrays("Liquid2ThermalConductivity")
			arLiquid2Viscosity = .Arrays("Liquid2Viscosity")

			tempval(1) = .Arrays("Comp01LiqMoleFrc")
			tempArray(1) = .Arrays("Comp01Liq2MoleFrc")


			k = New ATVPropertiesHelper.PropertiesHelper

			' Every array is pointed at stream iStream, and ClearStream is called for it before
			' any set is written.
			arTemperature.CurrentStream = iStream
			arSpecificEnthalpy.CurrentStream = iStream
			arVaporMassFraction.CurrentStream = iStream
			arLiquidDensity.CurrentStream = iStream
			arVaporDensity.CurrentStream = iStream
			arLiquidThermalConductivity.CurrentStream = iStream
			arVaporThermalConductivity.CurrentStream = iStream
			arLiquidSurfaceTension.CurrentStream = iStream
			arVaporViscosity.CurrentStream = iStream
			arLiquidViscosity.CurrentStream = iStream
			arLiquidSpecificHeat.CurrentStream = iStream
			arVaporSpecificHeat.CurrentStream = iStream
			arLiquidMolecularWeight.CurrentStream = iStream
			arVaporMolecularWeight.CurrentStream = iStream
			arDiffusivity.CurrentStream = iStream
			arLiquid2Density.CurrentStream = iStream
			arLiquid2MassFraction.CurrentStream = iStream
			arLiquid2MolecularWeight.CurrentStream = iStream
			arLiquid2SpecificHeat.CurrentStream = iStream
			arLiquid2SurfaceTension.CurrentStream = iStream
			arLiquid2ThermalConductivity.CurrentStream = iStream
			arLiquid2Viscosity.CurrentStream = iStream
			arTemperature.ClearStream(iStream, False)
			arSpecificEnthalpy.ClearStream(iStream, False)
			arVaporMassFraction.ClearStream(iStream, False)
			arLiquidDensity.ClearStream(iStream, False)
			arVaporDensity.ClearStream(iStream, False)
			arLiquidThermalConductivity.ClearStream(iStream, False)
			arVaporThermalConductivity.ClearStream(iStream, False)
			arLiquidSurfaceTension.ClearStream(iStream, False)
			arVaporViscosity.ClearStream(iStream, False)
			arLiquidViscosity.ClearStream(iStream, False)
			arLiquidSpecificHeat.ClearStream(iStream, False)
			arVaporSpecificHeat.ClearStream(iStream, False)
			arLiquidMolecularWeight.ClearStream(iStream, False)
			arVaporMolecularWeight.ClearStream(iStream, False)
			arDiffusivity.ClearStream(iStream, False)
			arLiquid2Density.ClearStream(iStream, False)
			arLiquid2MassFraction.ClearStream(iStream, False)
			arLiquid2MolecularWeight.ClearStream(iStream, False)
			arLiquid2SpecificHeat.ClearStream(iStream, False)
			arLiquid2SurfaceTension.ClearStream(iStream, False)
			arLiquid2ThermalConductivity.ClearStream(iStream, False)
			arLiquid2Viscosity.ClearStream(iStream, False)

			' PressureReference is addressed by CurrentSet = iStream and holds one value per
			' imported set, at (set, 0), scaled by 1000.
			.Arrays("PressureReference").CurrentSet = iStream
			'Property sets always start counting at one
			iPropCount = 0
			' Sets are indexed from 0 in the scanner. A set whose Import() is False is skipped
			' without advancing iPropCount, so imported sets are numbered without gaps. For
			' example, scanner sets 0, 1 and 2 with set 1 rejected become sets 1 and 2.
			For ihxLoop = 1 To psfScanner.Streams(iStrm).PropertyCount
				' Lastset is reset for each property set because the point loop below can shorten
				' it.
				Lastset = nsets
				If psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).Import() Then
					iPropCount = CType(iPropCount + 1, Short)
					.Arrays("PressureReference").szValues2PureSI(CShort(iPropCount), CShort(0)) = (1000 * psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(303, 0))
					.Arrays("PressureReference").Source2(CShort(iPropCount), CShort(0)) = ATVInterfacesVB.ATVDataSource.ADSUser
					' Each counter is the next unread row of its own table (liquid, vapour, second
					' liquid). They restart at the first row for every set.
					liquidRow = 0
					vaporRow = 0
					liquid2Row = 0
					arTemperature.CurrentSet = iPropCount
					arSpecificEnthalpy.CurrentSet = iPropCount
					arVaporMassFraction.CurrentSet = iPropCount
					arLiquidDensity.CurrentSet = iPropCount
					arVaporDensity.CurrentSet = iPropCount
					arLiquidThermalConductivity.CurrentSet = iPropCount
					arVaporThermalConductivity.CurrentSet = iPropCount
					arLiquidSurfaceTension.CurrentSet = iPropCount
					arVaporViscosity.CurrentSet = iPropCount
					arLiquidViscosity.CurrentSet = iPropCount
					arLiquidSpecificHeat.CurrentSet = iPropCount
					arVaporSpecificHeat.CurrentSet = iPropCount
					arLiquidMolecularWeight.CurrentSet = iPropCount
					arVaporMolecularWeight.CurrentSet = iPropCount
					arDiffusivity.CurrentSet = iPropCount
					arLiquid2Density.CurrentSet = iPropCount
					arLiquid2MassFraction.CurrentSet = iPropCount
					arLiquid2MolecularWeight.CurrentSet = iPropCount
					arLiquid2SpecificHeat.CurrentSet = iPropCount
					arLiquid2SurfaceTension.CurrentSet = iPropCount
					arLiquid2ThermalConductivity.CurrentSet = iPropCount
					arLiquid2Viscosity.CurrentSet = iPropCount

					' VB evaluates the For limit only once, so lowering Lastset inside the loop
					' does not end it. The explicit Exit For at the bottom does.
					For ihxLoopFinal = 1 To Lastset
						flatIndex = ihxLoopFinal
						' flatIndex = (iStream-1)·SetsPerStream·SizePerSet +
						' (iPropCount-1)·SizePerSet + point. For example, stream 2, set 3, point
						' 4, with 5 sets of 24 points: 120 + 48 + 4 = 172. The Short conversion
						' throws if the sum exceeds 32767.
						flatIndex = CType((iStream - 1) * arTemperature.SetsPerStream * arTemperature.SizePerSet + (iPropCount - 1) * arTemperature.SizePerSet + flatIndex, Short)

						' The point temperature is trimmed to 4 by TrimNum and kept as text. That
						' text is the key compared with the liquid and vapour row temperatures
						' below.
						pointTempText = .ATVService.TrimNum(ATVInterfacesVB.CIntlSafeConversion.CIntlSafeDbl(psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(321, ihxLoopFinal - 1)), 4)
						' This looks one point ahead. If the next temperature is 0, Lastset
						' becomes the current point, and the loop stops after writing it. For
						' example, with nsets = 24 and a zero at the eleventh point, only 10
						' points are written.
						If ihxLoopFinal < Lastset Then
							rowTempText = .ATVService.TrimNum(ATVInterfacesVB.CIntlSafeConversion.CIntlSafeDbl(psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(321, ihxLoopFinal)), 4)
							If CDbl(rowTempText) = 0 Then
								JumpToCurveSet = False
								Lastset = ihxLoopFinal
							Else
								JumpToCurveSet = True
							End If
						Else
							JumpToCurveSet = False
						End If

						arTemperature.szValuesPureSI(flatIndex) = pointTempText
						' Enthalpy is scaled by 1000 when not empty. Vapour fraction and molecular
						' weights are stored as returned by HandleEmpty.
						fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(322, ihxLoopFinal - 1)
						If CStr(HandleEmpty(fVal)) <> "" Then
							arSpecificEnthalpy.szValuesPureSI(flatIndex) = CStr(1000 * fVal)
						Else
							arSpecificEnthalpy.szValuesPureSI(flatIndex) = ""
						End If
						fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(323, ihxLoopFinal - 1)
						arVaporMassFraction.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

						fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(327, ihxLoopFinal - 1)
						arLiquidMolecularWeight.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

						fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(328, ihxLoopFinal - 1)
						arVaporMolecularWeight.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

						fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(329, ihxLoopFinal - 1)
						arLiquid2MolecularWeight.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

						' A liquid row is used only when its trimmed temperature equals this
						' point's text. Only a match advances liquidRow, so rows must appear in
						' point order. A point with no matching row leaves its liquid values
						' unwritten, while later points can still match that row.
						rowTempText = .ATVService.TrimNum(ATVInterfacesVB.CIntlSafeConversion.CIntlSafeDbl(psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(311, liquidRow)), 4)
						If pointTempText = rowTempText And pointTempText <> "" Then
							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(312, liquidRow)
							arLiquidDensity.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(313, liquidRow)
							If CStr(HandleEmpty(fVal)) <> "" Then
								arLiquidSpecificHeat.szValuesPureSI(flatIndex) = CStr(1000 * HandleEmpty(fVal))
							Else
								arLiquidSpecificHeat.szValuesPureSI(flatIndex) = ""
							End If

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(315, liquidRow)
							If CStr(HandleEmpty(fVal)) <> "" Then
								arLiquidThermalConductivity.szValuesPureSI(flatIndex) = CStr(1000 * HandleEmpty(fVal))
							Else
								arLiquidThermalConductivity.szValuesPureSI(flatIndex) = ""
							End If

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(314, liquidRow)
							arLiquidViscosity.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(316, liquidRow)
							arLiquidSurfaceTension.szValuesPureSI(flatIndex) = HandleEmpty(fVal)
							liquidRow = CType(liquidRow + 1, Short)
						End If


						' Vapour rows follow the same matching rule, with vaporRow as their own
						' index.
						rowTempText = .ATVService.TrimNum(ATVInterfacesVB.CIntlSafeConversion.CIntlSafeDbl(psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(331, vaporRow)), 4)
						If pointTempText = rowTempText And pointTempText <> "" Then
							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(332, vaporRow)
							arVaporDensity.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

							' Specific heat and thermal conductivity are scaled by 1000 when not
							' empty. Density and viscosity are stored as read.
							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(333, vaporRow)
							If CStr(HandleEmpty(fVal)) <> "" Then
								arVaporSpecificHeat.szValuesPureSI(flatIndex) = CStr(1000 * HandleEmpty(fVal))
							Else
								arVaporSpecificHeat.szValuesPureSI(flatIndex) = ""
							End If

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(335, vaporRow)
							If CStr(HandleEmpty(fVal)) <> "" Then
								arVaporThermalConductivity.szValuesPureSI(flatIndex) = CStr(1000 * HandleEmpty(fVal))
							Else
								arVaporThermalConductivity.szValuesPureSI(flatIndex) = ""
							End If

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(334, vaporRow)
							arVaporViscosity.szValuesPureSI(flatIndex) = HandleEmpty(fVal)
							vaporRow = CType(vaporRow + 1, Short)
						End If

						' Unlike the liquid and vapour tables, the row temperature is not compared
						' with the point. Any non-empty row text takes the next second-liquid row
						' for this point.
						rowTempText = .ATVService.TrimNum(ATVInterfacesVB.CIntlSafeConversion.CIntlSafeDbl(psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(341, liquid2Row)), 4)
						If rowTempText <> "" Then
							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(330, liquid2Row)
							arLiquid2MassFraction.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(342, liquid2Row)
							arLiquid2Density.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(343, liquid2Row)
							If CStr(HandleEmpty(fVal)) <> "" Then
								arLiquid2SpecificHeat.szValuesPureSI(flatIndex) = CStr(1000 * HandleEmpty(fVal))
							Else
								arLiquid2SpecificHeat.szValuesPureSI(flatIndex) = ""
							End If

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(345, liquid2Row)
							If CStr(HandleEmpty(fVal)) <> "" Then
								arLiquid2ThermalConductivity.szValuesPureSI(flatIndex) = CStr(1000 * HandleEmpty(fVal))
							Else
								arLiquid2ThermalConductivity.szValuesPureSI(flatIndex) = ""
							End If

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(344, liquid2Row)
							arLiquid2Viscosity.szValuesPureSI(flatIndex) = HandleEmpty(fVal)

							fVal = psfScanner.Streams(iStrm).PropertySets(ihxLoop - 1).FileData.fn_fGetNumberedValue(346, liquid2Row)
							arLiquid2SurfaceTension.szValuesPureSI(flatIndex) = HandleEmpty(fVal)
							liquid2Row = CType(liquid2Row + 1, Short)
						End If
						' Source is set to ADSUser at every written point, including slots that no
						' table row matched.
						arTemperature.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquidDensity.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquidSpecificHeat.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquidThermalConductivity.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquidViscosity.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquidSurfaceTension.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquidMolecularWeight.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arSpecificEnthalpy.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arVaporMassFraction.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arVaporDensity.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arVaporSpecificHeat.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arVaporViscosity.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arVaporThermalConductivity.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arVaporMolecularWeight.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquid2Density.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquid2MassFraction.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquid2MolecularWeight.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquid2SpecificHeat.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquid2SurfaceTension.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquid2ThermalConductivity.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						arLiquid2Viscosity.Source(flatIndex) = ATVInterfacesVB.ATVDataSource.ADSUser

						' Ends the point loop once the point that shortened Lastset (or the last
						' of nsets) has been written.
						If ihxLoopFinal >= Lastset Then Exit For
					Next ihxLoopFinal

					'Now check for swapped properties
					k1 = 0
					'Check for a swapped condition
					k.CheckForSwappedProperties(Lastset, iStream, CInt(arTemperature.SetsPerStream), CInt(arTemperature.SizePerSet), iPropCount, k1, arLiquidDensity, arLiquidMolecularWeight, arLiquidSpecificHeat, arLiquidSurfaceTension, arLiquidThermalConductivity, arLiquidViscosity, arLiquid2MassFraction, arLiquid2Density, arLiquid2MolecularWeight, arLiquid2SpecificHeat, arLiquid2SurfaceTension, arLiquid2ThermalConductivity, arLiquid2Viscosity, arVaporMassFraction, tempval, tempArray)

					'Check for a swapped condition
					'Corrects swapped Bub and Dew properties
					k.CorrectBubDewProperties(Lastset, iStream, iPropCount, arTemperature, arVaporMassFraction, arLiquidDensity, arVaporDensity, arLiquidThermalConductivity, arVaporThermalConductivity, arLiquidSurfaceTension, arVaporViscosity, arLiquidViscosity, arLiquidSpecificHeat, arVaporSpecificHeat)
				End If
			Next ihxLoop

			' The bound control, if any, is refreshed once after all sets of this stream are in.
			If arTemperature.Control IsNot Nothing Then
				arTemperature.Control.SetData()
			End If
		End With
	End Sub
	''' <summary>
	''' Returns the 0-based index of the first scanner stream whose first property set has ImportAs
	''' equal to side, or -1. Only PropertySets(0) is tested, and empty stream slots are skipped.
	''' When several streams share a side, only the first is returned.
	''' </summary>
	Private Function FindStreamNumberPropertyData(ByRef side As Short, ByRef psfScanner As Object) As Short
		'Front End Streams and Back End Streams

		Dim cStream As Short

		For cStream = 0 To CShort(psfScanner.StreamCount - 1)
			If Not psfScanner.Streams(cStream) Is Nothing Then
				If psfScanner.Streams(cStream).PropertySets(0).ImportAs = side Then
					Return cStream
				End If
			End If
		Next
		Return -1
	End Function
	''' <summary>
	''' Same search as FindStreamNumberPropertyData, but tests the stream's own ImportAs. A stream's
	''' process role and property role can therefore point to different streams.
	''' </summary>
	Private Function FindStreamNumberProcessData(ByRef side As Short, ByRef psfScanner As Object) As Short
		'Front End Streams and Back End Streams

		Dim cStream As Short

		For cStream = 0 To CShort(psfScanner.StreamCount - 1)
			If Not psfScanner.Streams(cStream) Is Nothing Then
				If psfScanner.Streams(cStream).ImportAs = side Then
					Return cStream
				End If
			End If
		Next
		Return -1
	End Function
	''' <summary>
	''' Returns "" for values strictly between 9e-21 and 1.1e-20 and the value unchanged otherwise,
	''' so 0 and 5.0 both pass through as numbers. Callers test CStr of the result against "" to
	''' decide whether to scale or clear a field.
	''' </summary>
	Private Function HandleEmpty(ByRef val_Renamed As Object) As Object
		If val_Renamed > 9e-21 And val_Renamed < 1.1e-20 Then
			HandleEmpty = ""
		Else
			HandleEmpty = val_Renamed
		End If
	End Function


End Module
