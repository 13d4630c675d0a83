' Copies values, units, text and source flags between scalar and array variables of an
' application, with the destination picked by a name string. CopyScalarData and CopyArrayData read
' that string for an 'R_' prefix (result collections) and for '@', '!' or '(' markers, then hand
' off to the element-level copy routines. Those routines share the mIsResult flag, which sends
' numeric values through RoundValue. GetDefaultHeadings fills a Heading array from a data file.
' GetDragDropString builds the tab-separated text for a dragged variable and records its field
' count in mExcelDropCount.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports ATVInterfacesVB
Imports ATVInterfaces.My.Resources
Imports ATVInterfaces.GlobalStrings
Imports System.IO
Imports System.Text
Imports ATVInterfaces

Partial Public Class ATVService
	Implements ATVInterfacesVB.IATVService

	''' <summary>
	''' Writes one scalar into the variable named by sVar. If sVar has an '@' or '(' marker, the
	''' target is an array element; otherwise it is a scalar. For example, "Temp@3" targets element
	''' 3 of Arrays "Temp", and "R_Temp(4)" targets element 4 of ResultArrays "Temp". A name that
	''' isn't found makes it return silently.
	''' </summary>
	Private Sub CopyScalarData(ByRef Source As ATVScalar, ByRef pAppDest As ATVApp, ByRef sVar As String, Optional ByRef SetSourceToUser As Boolean = False)
		Dim nPos As Short
		Dim objArray As ATVArray
		Dim objScalar As ATVScalar
		Dim bCopy As Boolean

		bCopy = False
		' '@' is checked first, so '(' is only looked at when there is no '@'. bCopy records which
		' form was found, because the two forms take their index differently.
		nPos = VB.InStr(1, sVar, "@")
		If nPos = 0 Then
			nPos = VB.InStr(1, sVar, "(")
			If nPos > 0 Then
				bCopy = True
			End If
		End If
		If nPos > 0 Then
			If VB.Left(sVar, 2) = "R_" Then
				' Mid from 3 drops the "R_" prefix, so the name is the text between the prefix and
				' the marker.
				objArray = pAppDest.ResultArrays.Item(VB.Mid(sVar, 3, nPos - 3))
			Else
				objArray = pAppDest.Arrays.Item(VB.Left(sVar, nPos - 1))
			End If
			If objArray Is Nothing Then Exit Sub

			' nPos is reused to hold the element index; with Option Strict Off the substring is
			' converted to Short implicitly.
			If bCopy Then
				nPos = VB.Mid(sVar, nPos + 1, VB.InStr(sVar, ")") - nPos - 1)
			Else
				nPos = VB.Mid(sVar, nPos + 1)
			End If
			Me.CopyScalarToArray(Source, objArray, nPos)
			If SetSourceToUser Then
				objArray.Source(nPos) = ATVInterfacesVB.ATVDataSource.atvUser
			End If
		Else
			' Without a marker, the whole string (less any "R_" prefix) names a scalar.
			If VB.Left(sVar, 2) = "R_" Then
				objScalar = pAppDest.ResultScalars.Item(VB.Mid(sVar, 3))
			Else
				objScalar = pAppDest.Scalars.Item(sVar)
			End If
			If objScalar Is Nothing Then
				Exit Sub
			End If
			Me.CopyScalar(Source, objScalar)
			If SetSourceToUser Then
				objScalar.Source = ATVInterfacesVB.ATVDataSource.atvUser
			End If
		End If
	End Sub


	''' <summary>
	''' Sends an array copy to the routine that fits sVar's form. The markers are tested in this
	''' order: '@' (single element; DataType "Array" means array-to-scalar), then '!' (element
	''' remapping), then '(' (a range). If none is present, the whole array is copied into the named
	''' array.
	''' </summary>
	Private Sub CopyArrayData(ByRef Source As ATVArray, ByRef pAppDest As ATVApp, ByRef sVar As String, ByVal DataType As String, Optional ByVal SetSourceToUser As Boolean = False)
		Dim objDest As ATVArray
		Dim nPos As Short

		If Source Is Nothing Then Exit Sub

		'check if sVar contains the '@' sign - if yes,
		'this sVar is xxxV@yy or xxxU@yy or xxxC@yy
		nPos = VB.InStr(1, sVar, "@")
		If nPos > 0 Then
			'this sVar is xxxV@yy or xxxU@yy or xxxC@yy
			'find the name of the array and read its value and read the index yy
			If DataType = "Array" Then
				'copy the single array element to a scalar
				Call Me.CopyArrayToScalar(Source, pAppDest, sVar, nPos, SetSourceToUser)
				Exit Sub
			Else
				'copy the variable name from one array to another
				Call Me.CopyArray2ToArray(Source, pAppDest, sVar, nPos, DataType, SetSourceToUser)
				Exit Sub
			End If
		Else
			nPos = VB.InStr(1, sVar, "!")
			If nPos > 0 Then
				'this sVar is an array formula xxxV!2>4!5>6
				'all the variables are array1
				'this formula is applied to array2
				Call Me.CopyArrayToArray(Source, pAppDest, sVar, nPos, SetSourceToUser)
				Exit Sub
			Else
				nPos = VB.InStr(1, sVar, "(")
				If nPos > 0 Then
					'this sVar is xxxV(1:x) or xxxU(y:z)
					Call Me.CopyArrayToArray2(Source, pAppDest, sVar, nPos, DataType, SetSourceToUser)
				Else
					'this sVar is copied to this variable name
					If VB.Left(sVar, 2) = "R_" Then
						objDest = pAppDest.ResultArrays.Item(VB.Mid(sVar, 3))
					Else
						objDest = pAppDest.Arrays.Item(sVar)
					End If
					If objDest Is Nothing Then Exit Sub
					Me.CopyArray(Source, objDest)
					If SetSourceToUser Then
						Call Me.SetCopiedArraySource(objDest)
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Returns the value as text rounded to a precision set by its order of magnitude. Empty or
	''' non-numeric input returns "", and zero returns "0".
	''' </summary>
	Private Function RoundValue(ByVal sValue As String) As String
		Dim value As Single
		Dim ii As Integer

		RoundValue = ""
		If sValue = "" Then Exit Function

		If Not VB.IsNumeric(sValue) Then Exit Function
		If Not (IsNum(CStr(CSng(sValue))) = True) Then Exit Function
		value = CStr(CSng(sValue))
		If value = 0 Then
			RoundValue = "0"
		Else
			Try
				'find order of magnitude
				ii = VB.Int(System.Math.Log(Math.Abs(value)) / System.Math.Log(10.0))
				If ii > 4 Then 'large number
					ii = 1
				ElseIf ii < 0 Then '0.xxxx
					ii = 5
				ElseIf ii = 0 Then 'x.xxxx
					ii = 4
				ElseIf ii = 4 Then
					ii = 2
				Else
					ii = 4
				End If
				RoundValue = (System.Math.Round(CDbl(value), ii).ToString)
			Catch ex As Exception
				MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Aspen EDR")
				GoTo e_handler
			End Try

			Exit Function
e_handler:
			RoundValue = ""
			MsgBox("Rounding Error SValue= " & sValue & " Value= " & CStr(value) & " n= " & CStr(ii), MsgBoxStyle.OkOnly, " Developer Message")
		End If
	End Function

	''' <summary>
	''' Clears Target, then copies every non-empty source element with its value, source flag and
	''' either its unit (categories 0 and 2) or its text (other categories).
	''' </summary>
	Public Sub CopyArray(ByRef Source As IATVArray, ByRef Target As IATVArray) Implements ATVInterfacesVB.IATVService.CopyArray
		Dim jj, ll, mm As Short
		Dim pSource As IATVArray
		Dim bAll As Boolean

		bAll = True
		Call Target.Clear(False, Not bAll)

		pSource = Source
		ll = 0
		For jj = 1 To pSource.GetNonEmptySize
			' When the source has fewer elements per set than the target, the target index jumps
			' at each new source set so that each set starts at the matching target set. With
			' source size 3 and target size 5, source 1..3 go to 1..3, 4..6 go to 6..8, and 7 goes
			' to 11. Otherwise the indices match one to one.
			If pSource.SizePerSet < Target.SizePerSet Then
				mm = jj
				If (jj Mod pSource.SizePerSet) = 1 And jj > 1 Then
					ll = ll + Target.SizePerSet - pSource.SizePerSet + 1
				Else
					ll = ll + 1
				End If
			Else
				mm = jj
				ll = jj
			End If
			Select Case pSource.Category
				Case 0, 2
					Target.Uom0 = Source.Uom
					' For a result, the raw value is written first and then overwritten with its
					' rounded form.
					Call Target.SetField(pSource.szValues(mm), ll)
					If mIsResult Then
						Call Target.SetField(RoundValue(pSource.szValues(mm)), ll)
					Else
						Call Target.SetField(pSource.szValues(mm), ll)
					End If
				Case Else
					Target.Text(ll) = pSource.Text(mm)
					Call Target.SetField(pSource.szValues(mm), ll)
			End Select
			Target.Source(ll) = pSource.Source(mm)
		Next jj
		pSource = Nothing
	End Sub

	''' <summary>
	''' Copies a scalar. Numeric categories 0 and 2 take the unit and a value that is rounded for
	''' results. Other categories copy the value directly, and copy the text only when both scalars
	''' have the same VType.
	''' </summary>
	Public Sub CopyScalar(ByRef Source As IATVScalar, ByRef Target As IATVScalar) Implements ATVInterfacesVB.IATVService.CopyScalar
		Dim pSource As IATVScalar

		pSource = Source
		Select Case pSource.Category
			Case 0, 2
				Target.Uom0 = Source.Uom
				If mIsResult Then
					Call Target.SetField(RoundValue(pSource.szValue))
				Else
					Call Target.SetField(pSource.szValue)
				End If
			Case Else
				If Target.VType = pSource.VType Then
					Target.Text = pSource.Text
				End If
				Target.szValue = pSource.szValue
		End Select
		Target.Source = pSource.Source
		pSource = Nothing
	End Sub


	''' <summary>
	''' Handles "name@yy": it clears the named scalar, then fills it from element yy of Source. The
	''' target's source flag is changed only when SetSourceToUser is set.
	''' </summary>
	Private Sub CopyArrayToScalar(ByRef Source As ATVArray, ByRef pAppDest As ATVApp, ByRef sVar As String, ByVal nPos As Short, Optional ByRef SetSourceToUser As Boolean = False)
		Dim nElem As Integer
		Dim objScalar As ATVScalar

		If Source Is Nothing Then Exit Sub

		'xxxV@yy
		'find the name of the Scalar and read its value and read the index yy
		If VB.Left(sVar, 2) = "R_" Then
			objScalar = pAppDest.ResultScalars.Item(VB.Mid(sVar, 3, nPos - 3))
		Else
			objScalar = pAppDest.Scalars.Item(VB.Left(sVar, nPos - 1))
		End If
		If objScalar Is Nothing Then Exit Sub

		' CInt raises an exception if the text after '@' is not numeric.
		nElem = CInt(VB.Mid(sVar, nPos + 1))
		Call objScalar.Clear()
		With Source
			If .Category = 0 Then
				objScalar.Uom0 = .Uom
			End If
			' An index beyond GetSize leaves the scalar with an empty value and empty text instead
			' of failing.
			If nElem > .GetSize Then
				Call objScalar.SetField("")
				objScalar.Text = ""
			Else
				Call objScalar.SetField(.szValues(CShort(nElem)))
				objScalar.Text = .Text(CShort(nElem))
				If mIsResult Then
					Call objScalar.SetField(RoundValue(objScalar.szValue))
				End If
			End If
		End With
		If SetSourceToUser Then
			objScalar.Source = ATVInterfacesVB.ATVDataSource.atvUser
		End If
	End Sub

	''' <summary>
	''' Handles "name!2&gt;4!5&gt;6". The whole Source is copied into the named array first, then
	''' each "a&gt;b" pair overwrites target element b with source element a.
	''' </summary>
	Private Sub CopyArrayToArray(ByRef Source As ATVArray, ByRef pAppDest As ATVApp, ByRef sVar As String, ByVal nPos As Short, Optional ByRef SetSourceToUser As Boolean = False)
		Dim mm As Short
		Dim itarget, isource As Short
		Dim objDest As ATVArray
		Dim sTemp As String
		Dim sInput As List(Of String)

		If Source Is Nothing Then Exit Sub

		'find the name of the array and read its value and read the index yy
		If VB.Left(sVar, 2) = "R_" Then
			objDest = pAppDest.ResultArrays.Item(VB.Mid(sVar, 3, nPos - 3))
		Else
			objDest = pAppDest.Arrays.Item(VB.Left(sVar, nPos - 1))
		End If
		If objDest Is Nothing Then Exit Sub

		'copy the variable name from one array to another
		sInput = ParseString(VB.Mid(sVar, nPos + 1), "!")
		' sInput holds the text after the first '!', split by ParseString on '!'; the whole-array
		' copy must come before the pair loop, or the pairs would be cleared.
		Call CopyArray(Source, objDest)
		If SetSourceToUser Then
			Call SetCopiedArraySource(objDest)
		End If

		For mm = 0 To sInput.Count - 1
			sTemp = sInput(mm)
			nPos = VB.InStr(sTemp, ">")
			' Entries with no '>' or with '>' first have no source index and are skipped.
			If nPos < 2 Then
				Continue For
			End If
			itarget = CShort(VB.Mid(sTemp, nPos + 1))
			isource = CShort(VB.Left(sTemp, nPos - 1))
			' A source index past GetSize blanks the target element and leaves its source flag as
			' the bulk copy set it.
			If isource > Source.GetSize Then
				Call objDest.SetField("", itarget)
				objDest.Text(itarget) = ""
			Else
				Call objDest.SetField(Source.szValues(isource), itarget)
				objDest.Text(itarget) = Source.Text(isource)
				If mIsResult Then
					Call objDest.SetField(RoundValue(objDest.szValues(itarget)), itarget)
				End If
				objDest.Source(itarget) = Source.Source(isource)
			End If

			' Only elements that end up non-empty are marked as user-sourced.
			If SetSourceToUser = True And Not (objDest.szValues(itarget) = "") Then
				objDest.Source(itarget) = ATVInterfacesVB.ATVDataSource.atvUser
			End If
		Next
	End Sub

	''' <summary>
	''' Writes a scalar's value, text and source flag into element nElem. For category 0 it also
	''' sets the unit, which belongs to the whole array; the value is rounded when mIsResult is set.
	''' </summary>
	Public Sub CopyScalarToArray(ByRef Source As IATVScalar, ByRef Target As IATVArray, ByVal nElem As Integer) Implements ATVInterfacesVB.IATVService.CopyScalarToArray
		Dim pSource As IATVScalar

		pSource = Source
		With pSource
			If .Category = 0 Then
				Target.Uom0 = .Uom
			End If
			Call Target.SetField(.szValue, CShort(nElem))
			Target.Text(CShort(nElem)) = .Text
			If mIsResult Then
				Call Target.SetField(RoundValue(Target.szValues(CShort(nElem))), CShort(nElem))
			End If
			Target.Source(CShort(nElem)) = .Source
		End With
		pSource = Nothing
	End Sub


	Private Sub GetDefaultHeadings(ByVal pApp As ATVApp)
		Dim sFile As String
		Dim arr() As String
		Dim ii As Short
		Dim pAry As ATVArray

		'read the headings from units file
		pAry = pApp.Arrays.Item("Heading")
		If pAry Is Nothing Then Exit Sub
		sFile = GetPath() & "DAT\PDA\" & "G_PROFIL.PDA"
		If Not File.Exists(sFile) Then Exit Sub
		arr = Nothing
		Try
			arr = File.ReadAllLines(sFile)
		Catch ex As Exception
		End Try
		If arr Is Nothing OrElse arr.Count < 2 Then Exit Sub
		For ii = 1 To 5
			' Stops when the lines run out; with four lines, only elements 1 to 3 are filled.
			If ii = arr.Count Then Exit Sub
			Call pAry.SetField(arr(ii), ii)
		Next ii
	End Sub


	Public Function GetDragDropString(ByRef objDat As Object, ByRef nElem As Integer, Optional ByRef IsResult As Boolean = False) As String
		If objDat Is Nothing Then
			GetDragDropString = ""
			Exit Function
		End If

		Dim sCopy As String
		Dim sCopy1 As String
		Dim sNamePref As String
		Dim nElemSuf As String
		Dim nCategory As Short
		Dim sPrefix As String
		nCategory = objDat.Category
		If IsResult Then
			sPrefix = "R"
		Else
			sPrefix = "I"
		End If
		If nElem > 0 Then
			sNamePref = "JALDEVIKVariable." & sPrefix & "AX"
			nElemSuf = "@" & nElem
		Else
			sNamePref = "JALDEVIKVariable." & sPrefix & "SX"
			nElemSuf = ""
		End If

		' mExcelDropCount is reset first and then set to the number of tab-separated fields
		' produced; the value-only cases 10 to 12 leave it at 0.
		mExcelDropCount = 0
		Select Case mVarDragDropType 'insert name or value
			Case 10
				GetDragDropString = objDat.szValue
			Case 11
				sCopy1 = objDat.szValue
				If objDat.Category = 0 Then
					sCopy1 = sCopy1 & System.Convert.ToChar(9) & objDat.Uom
				End If
				GetDragDropString = sCopy1
			Case 12
				sCopy1 = objDat.szValue
				If objDat.Category = 0 Then
					sCopy1 = sCopy1 & System.Convert.ToChar(9) & objDat.Uom
				End If
				Dim oName As Object = objDat.App.GetCaption(objDat.Name)
				GetDragDropString = oName & System.Convert.ToChar(9) & sCopy1

			Case 0
				sCopy = sNamePref & "V." & objDat.Name & nElemSuf
				mExcelDropCount = 1
				If Not IsResult And nCategory = 1 Then
					sCopy = sCopy & System.Convert.ToChar(9) & sNamePref & "I." & objDat.Name & nElemSuf
					mExcelDropCount = 2
				Else
					mExcelDropCount = 1
				End If
				GetDragDropString = sCopy

			Case 1
				sCopy = sNamePref & "V." & objDat.Name & nElemSuf
				If nCategory = 0 Then
					'datum plus units
					sCopy = sCopy & System.Convert.ToChar(9) & sNamePref & "U." & objDat.Name & nElemSuf
					mExcelDropCount = 2
				ElseIf Not IsResult And nCategory = 1 Then
					sCopy = sCopy & System.Convert.ToChar(9) & sNamePref & "I." & objDat.Name & nElemSuf
					mExcelDropCount = 2
				Else
					mExcelDropCount = 1
				End If
				GetDragDropString = sCopy

			Case 2 'full definition
				sCopy = sNamePref & "C." & objDat.Name & nElemSuf &
						System.Convert.ToChar(9) & sNamePref & "V." & objDat.Name & nElemSuf
				If objDat.Category = 0 Then
					sCopy = sCopy & System.Convert.ToChar(9) & sNamePref & "U." & objDat.Name & nElemSuf
					mExcelDropCount = 3
				Else
					If Not IsResult And nCategory = 1 Then
						sCopy = sCopy & System.Convert.ToChar(9) & sNamePref & "I." & objDat.Name & nElemSuf
						mExcelDropCount = 3
					Else
						mExcelDropCount = 2
					End If
				End If
				GetDragDropString = sCopy

			' Returns only the units field; for categories other than 0 the string is empty and
			' the count is 0.
			Case 3
				sCopy1 = ""
				If objDat.Category = 0 Then
					sCopy1 = sNamePref & "U." & objDat.Name & nElemSuf
					mExcelDropCount = 1
				Else
					mExcelDropCount = 0
				End If
				GetDragDropString = sCopy1

			Case 4
				mExcelDropCount = 1
				GetDragDropString = sNamePref & "C." & objDat.Name & nElemSuf

		End Select
	End Function

End Class
