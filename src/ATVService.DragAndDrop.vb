' Builds the tab- or line-separated text that describes an array when it is dragged out for
' dropping into a spreadsheet, and releases the service's objects on shutdown. The public entry
' points choose between plain value text (drag types 10 to 12) and named JALDEVIKVariable
' references (types 0 to 4), then delegate per-element reference lists to GetArrayVariables or
' GetArraySectionVariables. Each builder also sets the shared field mExcelDropCount as a side
' effect. The entry points reset it, and the helpers add to it, so a helper must run after the
' caller has set its own count. ReleaseObjects notifies every app, destroys them, and then clears
' the shared references in a fixed order.
Imports System.Runtime.InteropServices
Imports ATVInterfacesVB
Imports AtvVcDll
Imports System.Guid

Partial Public Class ATVService

	Implements IATVService

#Region "Variable Declaration"

	''' <summary>
	''' Late-bound handles kept as Object; ReleaseObjects sets both to Nothing.
	''' </summary>
	Private mJaldevikApp As Object 'ATVBJAC
	Private mJaldevikUOM As Object 'ATVBJACUOMCOMLib.UOM

	'IS THE SPREADSHEET BEING UPDATED?
#End Region

#Region "Dragging and Dropping"

	' *****************************************************************************
	' Routine:		GetArrayDragDropString
	' Description:	Returns the drag drop string of the whole array
	' Parameters:	objDat - The ATVArray
	'				Orientation - 0 for vertical, 1 for horizontal
	' *****************************************************************************
	Function GetArrayDragDropString(ByRef objDat As IATVArray, ByRef IsResult As Boolean, Orientation As Short, Optional DataSet As Short = -1, Optional StreamNumber As Short = -1) As String
		Dim j As Short
		Dim sExcelVariable As String
		Dim sAddress As String
		Dim sName As String
		Dim sSeparator As String
		Dim sOrientation As String

		If objDat Is Nothing Then
			GetArrayDragDropString = ""
			Exit Function
		End If


		' The count is reset before any branch so that a stale value from an earlier drag never
		' survives; the helper functions add to whatever is set here.
		mExcelDropCount = 0
		' Orientation 0 stacks entries on separate lines (CrLf), and any other value lays them
		' across columns (tab). The matching V/H letter becomes part of the reference names built
		' below.
		If Orientation = 0 Then
			sSeparator = vbCrLf
			sOrientation = "V"
		Else
			sSeparator = vbTab
			sOrientation = "H"
		End If

		'VARIABLE DRAG
		If mVarDragDropType > 9 Then
			' Variable drags (types 10 to 12) emit the array's own displayed values rather than
			' named references.
			Select Case mVarDragDropType
				Case 10, 11, 12
					' Elements 1 to GetNonEmptySize are joined with the separator, taken from Text
					' when Category is 1 and from szValues otherwise. For example, values a, b and
					' c with Orientation 1 give "a<tab>b<tab>c". A size below 2 leaves just
					' element 1.
					With objDat
						If .Category = 1 Then
							sAddress = .Text(1)
							For j = 2 To .GetNonEmptySize
								sAddress = sAddress & sSeparator & .Text(j)
							Next j
						Else
							sAddress = .szValues(1)
							For j = 2 To .GetNonEmptySize
								sAddress = sAddress & sSeparator & .szValues(j)
							Next j
						End If
					End With
			End Select
			' Type 10 is values only, 11 puts the Uom first when Category is 0, and 12 also puts
			' the caption from App.GetCaption in front.
			Select Case mVarDragDropType
				Case 10
					GetArrayDragDropString = sAddress

				Case 11
					If objDat.Category = 0 Then
						GetArrayDragDropString = objDat.Uom & sSeparator & sAddress

					Else
						GetArrayDragDropString = sAddress
					End If

				Case 12
					sName = objDat.App.GetCaption(objDat.Name, IsResult) & sSeparator
					If objDat.Category = 0 Then
						GetArrayDragDropString = sName & objDat.Uom & sSeparator & sAddress
					Else
						GetArrayDragDropString = sName & sAddress
					End If


			End Select

		Else 'JALDEVIK DRAG

			'TYPE OF SCALAR OR ARRAY (RESULT = "R"/INPUT "I")
			If IsResult Then
				' A result with no Scalar is an array: its suffix is "@-" plus the non-empty size,
				' so 5 values give "@-5". A scalar result gets no suffix, and inputs always get
				' "@0".
				If objDat.Scalar Is Nothing Then
					sName = "JALDEVIKVariable.RA" & sOrientation
					sAddress = "@-" & CStr(objDat.GetNonEmptySize)
				Else
					sName = "JALDEVIKVariable.RS" & sOrientation
					sAddress = ""
				End If
			Else
				sName = "JALDEVIKVariable.IA" & sOrientation
				sAddress = "@" & CStr(0)
			End If

			' Types 0 to 4 choose which named pieces are emitted: 0 gives values, 1 gives U. and
			' values, 2 gives C., U. and values, 3 gives U. only, and 4 gives C. only. U. appears
			' only when Category is 0.
			Select Case mVarDragDropType
				Case 0
					If IsResult Then
						' A result is dropped as one V. reference that carries the size suffix, so
						' the count is exactly 1.
						GetArrayDragDropString = sName & "V." & objDat.Name & sAddress
						mExcelDropCount = 1
					Else
						' The count is zeroed before the call because GetArrayVariables adds its
						' own element count to it.
						mExcelDropCount = 0
						GetArrayDragDropString = GetArrayVariables(objDat, Orientation, DataSet, StreamNumber)
					End If

				Case 1
					If IsResult Then
						If objDat.Category = 0 Then
							sExcelVariable = sName & "U." & objDat.Name & sSeparator & sName & "V." & objDat.Name & sAddress
							mExcelDropCount = 2
						Else
							sExcelVariable = sName & "V." & objDat.Name & sAddress
							mExcelDropCount = 1
						End If
						GetArrayDragDropString = sExcelVariable
					Else
						If objDat.Category = 0 Then
							' The U. entry is counted here first, and GetArrayVariables then adds
							' one per value, so for 4 values the total becomes 5.
							mExcelDropCount = 1
							GetArrayDragDropString = sName & "U." & objDat.Name & sSeparator & GetArrayVariables(objDat, Orientation, DataSet, StreamNumber)
						Else
							mExcelDropCount = 0
							GetArrayDragDropString = GetArrayVariables(objDat, Orientation, DataSet, StreamNumber)
						End If
					End If

				Case 2
					' The C. entry always leads for type 2, so every count in this case is one
					' higher than the matching count in case 1.
					sExcelVariable = sName & "C." & objDat.Name & sSeparator
					If IsResult Then
						If objDat.Category = 0 Then
							sExcelVariable = sExcelVariable & sName & "U." & objDat.Name & sSeparator & sName & "V." & objDat.Name & sAddress
							mExcelDropCount = 3
						Else
							sExcelVariable = sExcelVariable & sName & "V." & objDat.Name & sAddress
							mExcelDropCount = 2
						End If
						GetArrayDragDropString = sExcelVariable
					Else
						If objDat.Category = 0 Then
							' Starts at 2 for the C. and U. entries, and the helper then adds the
							' per-value count.
							mExcelDropCount = 2
							GetArrayDragDropString = sExcelVariable & sName & "U." & objDat.Name & sSeparator & GetArrayVariables(objDat, Orientation, DataSet, StreamNumber)
						Else
							mExcelDropCount = 1
							GetArrayDragDropString = sExcelVariable & GetArrayVariables(objDat, Orientation, DataSet, StreamNumber)
						End If
					End If

				' Only the U. reference is produced, and only when Category is 0; otherwise the
				' result is an empty string with a count of 0.
				Case 3
					sExcelVariable = ""
					If objDat.Category = 0 Then
						sExcelVariable = sName & "U." & objDat.Name
						mExcelDropCount = 1
					Else
						mExcelDropCount = 0
					End If
					GetArrayDragDropString = sExcelVariable

				Case 4
					mExcelDropCount = 1
					GetArrayDragDropString = sName & "C." & objDat.Name
			End Select
		End If

	End Function


	' *****************************************************************************
	' Routine: 		GetArraySectionDragDropString
	' Description:	Returns the drag drop string of only part of the array
	'				0 indicates no data has been copied
	' Parameters: 	objDat - The ATVArray
	'				sAddress - The address of the array variable
	'				Orientation - whether its horizontal or vertical
	'				StartIndex - the starting index in the array
	'				EndIndex - the ending index in the array
	'				DataSet - the bathc number
	'				StreamNumber - the feed number
	' *****************************************************************************
	Private Function GetArraySectionDragDropString(ByRef objDat As IATVArray, ByRef IsResult As Boolean, Orientation As Short, StartIndex As Short, EndIndex As Short, Optional DataSet As Short = -1, Optional StreamNumber As Short = -1) As String Implements IATVService.GetArraySectionDragDropString
		' Mirrors GetArrayDragDropString, but only elements StartIndex to EndIndex are emitted.
		Dim j As Short
		Dim sExcelVariable As String
		Dim sAddress As String
		Dim sName As String
		Dim sSeparator As String
		Dim sOrientation As String

		If objDat Is Nothing Then
			GetArraySectionDragDropString = ""
			Exit Function
		End If

		' Cleared first for the same reason as in GetArrayDragDropString: the section helper
		' accumulates onto it.
		mExcelDropCount = 0
		If Orientation = 0 Then
			sSeparator = vbCrLf
			sOrientation = "V"
		Else
			sSeparator = vbTab
			sOrientation = "H"
		End If

		'VARIABLE DRAG
		If mVarDragDropType > 9 Then
			' Joins only elements StartIndex to EndIndex. If EndIndex is below StartIndex, the
			' loop is skipped and just the start element is returned.
			Select Case mVarDragDropType
				Case 10, 11, 12
					With objDat
						If .Category = 1 Then
							sAddress = .Text(StartIndex)
							For j = StartIndex + 1 To EndIndex
								sAddress = sAddress & sSeparator & .Text(j)
							Next j
						Else
							sAddress = .szValues(StartIndex)
							For j = StartIndex + 1 To EndIndex
								sAddress = sAddress & sSeparator & .szValues(j)
							Next j
						End If
					End With
			End Select
			Select Case mVarDragDropType
				Case 10
					GetArraySectionDragDropString = sAddress
				Case 11
					If objDat.Category = 0 Then
						GetArraySectionDragDropString = objDat.Uom & sSeparator & sAddress
					Else
						GetArraySectionDragDropString = sAddress
					End If
				Case 12
					sName = objDat.App.GetCaption(objDat.Name, IsResult) & sSeparator
					If objDat.Category = 0 Then
						GetArraySectionDragDropString = sName & objDat.Uom & sSeparator & sAddress
					Else
						GetArraySectionDragDropString = sName & sAddress
					End If
			End Select

		Else 'JALDEVIK DRAG

			' sName is still chosen by IsResult for the U. and C. entries. The value references
			' themselves get their RA/IA prefix inside GetArraySectionVariables.
			If IsResult Then
				If objDat.Scalar Is Nothing Then
					sName = "JALDEVIKVariable.RA" & sOrientation
					sAddress = "@-" & CStr(objDat.GetNonEmptySize)
				Else
					sName = "JALDEVIKVariable.RS" & sOrientation
					sAddress = ""
				End If
			Else
				sName = "JALDEVIKVariable.IA" & sOrientation
				sAddress = "@" & CStr(0)
			End If

			' Unlike the whole-array version, results and inputs share one path here, because
			' IsResult is passed on to GetArraySectionVariables.
			Select Case mVarDragDropType
				Case 0
					mExcelDropCount = 0
					GetArraySectionDragDropString = GetArraySectionVariables(objDat, IsResult, Orientation, StartIndex, EndIndex, DataSet, StreamNumber)
				Case 1
					If objDat.Category = 0 Then
						' U. is counted before the helper adds 1 + EndIndex - StartIndex for the
						' values.
						mExcelDropCount = 1
						GetArraySectionDragDropString = sName & "U." & objDat.Name & sSeparator & GetArraySectionVariables(objDat, IsResult, Orientation, StartIndex, EndIndex, DataSet, StreamNumber)
					Else
						mExcelDropCount = 0
						GetArraySectionDragDropString = GetArraySectionVariables(objDat, IsResult, Orientation, StartIndex, EndIndex, DataSet, StreamNumber)
					End If
				Case 2
					sExcelVariable = sName & "C." & objDat.Name & sSeparator
					If objDat.Category = 0 Then
						' C. and U. account for 2 before the helper adds the per-value count.
						mExcelDropCount = 2
						GetArraySectionDragDropString = sExcelVariable & sName & "U." & objDat.Name & sSeparator & GetArraySectionVariables(objDat, IsResult, Orientation, StartIndex, EndIndex, DataSet, StreamNumber)
					Else
						mExcelDropCount = 1
						GetArraySectionDragDropString = sExcelVariable & GetArraySectionVariables(objDat, IsResult, Orientation, StartIndex, EndIndex, DataSet, StreamNumber)
					End If
				Case 3
					sExcelVariable = ""
					If objDat.Category = 0 Then
						sExcelVariable = sName & "U." & objDat.Name
						mExcelDropCount = 1
					Else
						mExcelDropCount = 0
					End If
					GetArraySectionDragDropString = sExcelVariable
				Case 4
					mExcelDropCount = 1
					GetArraySectionDragDropString = sName & "C." & objDat.Name
			End Select
		End If

	End Function


	' *****************************************************************************
	' Routine:		GetArrayVariables
	' Description:	Returns a string containing indexed variables for all of the values
	' Parameters:	objDat - The ATVArray
	'				Orient - 0 for vertical, 1 for horizontal
	' *****************************************************************************
	Private Function GetArrayVariables(ByRef objDat As ATVArray, Orient As Short, Optional DataSet As Short = -1, Optional StreamNumber As Short = -1) As String
		Dim j As Short
		Dim sExcelVariable As String
		Dim sAddress As String
		Dim sSeparator As String
		Dim sValueOpt As String
		Dim sIndexOpt As String
		Dim k As Short

		' An empty string is returned without touching mExcelDropCount.
		If objDat Is Nothing Then
			GetArrayVariables = ""
			Exit Function
		End If

		' Always uses the input (IA) prefixes. Results reach this helper only through
		' GetArrayDragDropString, and only on input paths.
		If Orient = 0 Then
			sValueOpt = "JALDEVIKVariable.IAVV."
			sIndexOpt = "JALDEVIKVariable.IAVI."
			sSeparator = vbCrLf
		Else
			sValueOpt = "JALDEVIKVariable.IAHV."
			sIndexOpt = "JALDEVIKVariable.IAHI."
			sSeparator = vbTab
		End If

		With objDat
			If .Category = 1 Then
				sAddress = sValueOpt & objDat.Name & "@1" & vbTab & sIndexOpt & objDat.Name & "@1"
				For j = 2 To .SizePerSet
					sAddress = sAddress & sSeparator & sValueOpt & objDat.Name & "@" & CStr(j) & vbTab & sIndexOpt & objDat.Name & "@" & CStr(j)
				Next j
				' Adds two per position plus 10000. With SizePerSet 3 the count rises by 10006.
				mExcelDropCount = mExcelDropCount + 2 * .SizePerSet + 10000
			Else
				' An explicitly supplied set and stream override the array's current ones. Both
				' must be given, because a single -1 falls through to the next branch.
				If (DataSet <> -1) And (StreamNumber <> -1) Then
					Dim stream As Integer = StreamNumber
					Dim batch As Integer = DataSet

					' Sets are numbered across streams to find the block offset. With
					' SetsPerStream 3, stream 2 and set 1, the offset is 3*1+0 = 3. With
					' SizePerSet 4, that gives references @13 to @16.
					Dim linearBatchComputation As Integer = .SetsPerStream * (stream - 1) + (batch - 1)
					Dim actualBatchSize As Integer = .SizePerSet
					Dim startIndexComputedValue As Integer = 1 + actualBatchSize * linearBatchComputation
					Dim endIndexComputedValue As Integer = actualBatchSize + actualBatchSize * linearBatchComputation

					sAddress = sValueOpt & objDat.Name & "@" & CStr(startIndexComputedValue)
					For j = startIndexComputedValue + 1 To endIndexComputedValue
						sAddress = sAddress & sSeparator & sValueOpt & .Name & "@" & CStr(j)
					Next j

				' With several streams and no explicit choice, the array's CurrentStream and
				' CurrentSet pick the block, using the same offset formula.
				ElseIf .Streams > 1 Then
					Dim stream As Integer = .CurrentStream
					Dim batch As Integer = .CurrentSet

					Dim linearBatchComputation As Integer = .SetsPerStream * (stream - 1) + (batch - 1)
					Dim actualBatchSize As Integer = .SizePerSet
					Dim startIndexComputedValue As Integer = 1 + actualBatchSize * linearBatchComputation
					Dim endIndexComputedValue As Integer = actualBatchSize + actualBatchSize * linearBatchComputation

					sAddress = sValueOpt & objDat.Name & "@" & CStr(startIndexComputedValue)
					For j = startIndexComputedValue + 1 To endIndexComputedValue
						sAddress = sAddress & sSeparator & sValueOpt & .Name & "@" & CStr(j)
					Next j

				Else
					' A single stream uses the first block, 1 to SizePerSet.
					Dim startIndexComputedValue As Integer = 1
					Dim endIndexComputedValue As Integer = .SizePerSet

					sAddress = sValueOpt & objDat.Name & "@" & CStr(startIndexComputedValue)
					For j = startIndexComputedValue + 1 To endIndexComputedValue
						sAddress = sAddress & sSeparator & sValueOpt & .Name & "@" & CStr(j)
					Next j
				End If


				' Adds one per emitted reference; every branch above emits exactly SizePerSet of
				' them.
				mExcelDropCount = mExcelDropCount + .SizePerSet
			End If
		End With

		GetArrayVariables = sAddress
	End Function


	' *****************************************************************************
	' Routine:		GetArraySectionVariables
	' Description:	Returns a string containing indexed variables for a section of the values
	' Parameters:	objDat - The ATVArray
	' *****************************************************************************
	Private Function GetArraySectionVariables(ByRef objDat As ATVArray, IsResult As Boolean, Orient As Short, StartIndex As Short, EndIndex As Short, Optional DataSet As Short = -1, Optional StreamNumber As Short = -1) As String
		Dim j As Short
		Dim sExcelVariable As String
		Dim sAddress As String
		Dim sSeparator As String
		Dim sValueOpt As String
		Dim sIndexOpt As String
		Dim k As Short

		If objDat Is Nothing Then
			GetArraySectionVariables = ""
			Exit Function
		End If

		' The prefix depends on both orientation and IsResult, which gives RAVV, RAHV, IAVV or
		' IAHV plus the matching index forms.
		If Orient = 0 Then
			If IsResult Then
				sValueOpt = "JALDEVIKVariable.RAVV."
				sIndexOpt = "JALDEVIKVariable.RAVI."
			Else
				sValueOpt = "JALDEVIKVariable.IAVV."
				sIndexOpt = "JALDEVIKVariable.IAVI."
			End If
			sSeparator = vbCrLf
		Else
			If IsResult Then
				sValueOpt = "JALDEVIKVariable.RAHV."
				sIndexOpt = "JALDEVIKVariable.RAHI."
			Else
				sValueOpt = "JALDEVIKVariable.IAHV."
				sIndexOpt = "JALDEVIKVariable.IAHI."
			End If
			sSeparator = vbTab
		End If

		With objDat
			If .Category = 1 Then
				' In Category 1, each position yields a value reference and an index reference on
				' one row, for the section's own StartIndex to EndIndex.
				sAddress = sValueOpt & objDat.Name & "@" & CStr(StartIndex) & vbTab & sIndexOpt & objDat.Name & "@" & CStr(StartIndex)
				For j = StartIndex + 1 To EndIndex
					sAddress = sAddress & sSeparator & sValueOpt & objDat.Name & "@" & CStr(j) & vbTab & sIndexOpt & objDat.Name & "@" & CStr(j)
				Next j
				' Two per position plus 10000. A section from 2 to 4 adds 2*3+10000 = 10006.
				mExcelDropCount = mExcelDropCount + 2 * (1 + EndIndex - StartIndex) + 10000
			Else
				Dim startIndex_computedValue As Integer
				Dim endIndex_computedValue As Integer

				' StartIndex and EndIndex are positions within one set, so they are shifted by
				' SizePerSet times the linear set offset. With SizePerSet 4 and offset 3,
				' positions 2 to 3 become @14 to @15.
				If (DataSet <> -1) And (StreamNumber <> -1) Then
					Dim stream As Integer = StreamNumber
					Dim batch As Integer = DataSet

					Dim linearBatchComputation As Integer = .SetsPerStream * (stream - 1) + (batch - 1)
					Dim actualBatchSize As Integer = .SizePerSet
					startIndex_computedValue = StartIndex + actualBatchSize * linearBatchComputation
					endIndex_computedValue = EndIndex + actualBatchSize * linearBatchComputation
				' Falls back to the array's current stream and set when no explicit pair was
				' passed.
				ElseIf .Streams > 1 Then
					Dim stream As Integer = .CurrentStream
					Dim batch As Integer = .CurrentSet

					Dim linearBatchComputation As Integer = .SetsPerStream * (stream - 1) + (batch - 1)
					Dim actualBatchSize As Integer = .SizePerSet
					startIndex_computedValue = StartIndex + actualBatchSize * linearBatchComputation
					endIndex_computedValue = EndIndex + actualBatchSize * linearBatchComputation
				Else
					' A single stream needs no shift; the positions are used as given.
					startIndex_computedValue = StartIndex
					endIndex_computedValue = EndIndex
				End If

				sAddress = sValueOpt & objDat.Name & "@" & CStr(startIndex_computedValue)
				For j = startIndex_computedValue + 1 To endIndex_computedValue
					sAddress = sAddress & sSeparator & sValueOpt & objDat.Name & "@" & CStr(j)
				Next j
				' Counts the positions in the section, not the shifted indices, so the offset does
				' not affect the total.
				mExcelDropCount = mExcelDropCount + (1 + EndIndex - StartIndex)
			End If
		End With

		GetArraySectionVariables = sAddress
	End Function

	' *****************************************************************************
	' Routine:		GetUomString
	' Description:	Returns the string for a uom key for a pqtype
	' Parameters:	sPQType - A string for the PQtype
	'				vUomKey - A U_ enumeration for the uom
	' *****************************************************************************
	Function GetUomString(PQType As String, UomKey As Object) As String Implements IATVService.GetUomString
		' Any exception from GetUom or the UOM lookup is swallowed, and the function then returns
		' Nothing.
		Try
			GetUomString = GetUom(PQType).GetUomString(UomKey)
		Catch
		End Try
	End Function

#End Region

#Region "Window Closing And Release Objects"

	''' <summary>
	''' Runs the full release sequence in ReleaseObjects.
	''' </summary>
	Private Sub Class_Terminate_Renamed()
		ReleaseObjects()
	End Sub

	' *****************************************************************************
	' Routine:  	ReleaseObjects
	' Description:	Release all objects so that they can be removed from memory
	'				Methods must be in opposite order in which the modules are used by ATVApp
	' *****************************************************************************
	Private Sub ReleaseObjects()
		Dim App As ATVApp
		Dim j As Short

		' Any exception stops the remaining steps and is not rethrown.
		Try

			'SEND NOTICE TO APPS THAT LISTENS CLEANUPSTARTED EVENT
			If Not mcolApp Is Nothing Then
				' Every app gets its clean-up-started notice before anything is logged out or
				' destroyed, so listeners still see live objects.
				For Each App In mcolApp.Values
					If Not App Is Nothing Then
						App.RaiseSubCleanUpStarted()
					End If
				Next App
			End If

			'SECURITY LOGOUT CAPABILITIES
			modCommon.SecurityLogout()

			' Released before the apps are destroyed, as the routine header requires reverse order
			' of use.
			If Not psfFileGen Is Nothing Then psfFileGen = Nothing

			mDynaLists = Nothing

			' Clean Up Solver Object
			If Not mcolApp Is Nothing Then
				' Destroy is called on each non-null app only after all of them have been
				' notified.
				For Each App In mcolApp.Values
					If Not App Is Nothing Then
						App.Destroy()

					End If
				Next App
			End If

			mForeignApp = Nothing
			mJaldevikApp = Nothing
			mMainForm = Nothing

			mUomTables = Nothing

			' The collection is dropped only after every app in it has been destroyed, and
			' mIsDestroyed is set once the references are cleared.
			mcolApp = Nothing
			mTeamsBFDName = ""
			mIsDestroyed = True
			mJaldevikUOM = Nothing

			' UnlockFile is the final step, after every reference has been released.
			UnlockFile()

		Catch ex As Exception

		End Try
	End Sub

#End Region

	Public Sub LockFile()
	End Sub
	Public Sub UnlockFile()
	End Sub

	''' <summary>
	''' Read-only here: _updatingApp is not assigned anywhere in this code.
	''' </summary>
	Public ReadOnly Property AppUpdating() As Boolean
		Get
			Return _updatingApp
		End Get
	End Property

	''' <summary>
	''' Exposes _transferringApp for callers to read or set directly; no other action is taken on
	''' change.
	''' </summary>
	Public Property AppTransferring() As Boolean
		Get
			Return _transferringApp
		End Get
		Set(value As Boolean)
			_transferringApp = value
		End Set
	End Property

End Class
