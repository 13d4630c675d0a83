' Imports HTRI and TASC files by running an external converter that writes a temporary text file,
' then reading that file twice. The first pass only finds the HTRIUOM unit-system value, which
' each app needs when it is created. The second pass loads the results into new apps. Nothing is
' loaded unless conversion returns zero and MyDir finds the output. GetNewUom turns a unit number
' into unit text through a two-dimensional table.
Option Strict Off
Option Explicit On

Imports System.Collections.ObjectModel
Imports ATVInterfacesVB

Partial Public Class ATVService
	Implements ATVInterfacesVB.IATVService
#Region "Class Variables"
	'Application collection that will be associated with the service
#End Region

	Public Function LoadAppFromHTRIFile(ByVal Filename As String, ByVal AppName As String) As Boolean Implements ATVInterfacesVB.IATVService.LoadAppFromHTRIFile
		Dim tok As String
		Dim tword As Single
		If Not IsNothing(mMainForm) Then System.Windows.Forms.Application.DoEvents()

		Dim flag As Boolean = False
        Dim inti, i, FHnum As Short
        Dim intenguom As Integer

		If MyDir(Filename) = "" Then
			Exit Function
		End If

		Dim sfname As String = mTempPath & "HTRI2JALDEVIK.TXT"
        ' A failure here returns False before the app collection is touched.
        If HTRI2BJAC(Filename, sfname, 0) <> 0 OrElse MyDir(sfname) = "" Then
            Exit Function
        End If

		FHnum = FreeFile
        FileOpen(FHnum, sfname, OpenMode.Input)
		' Each record holds a token, a value and a count, followed by that many value/text pairs,
		' which are skipped. If no zero-count HTRIUOM record appears, intenguom stays 0.
		While Not EOF(FHnum)
			Input(FHnum, tok)
			Input(FHnum, tword)
			Input(FHnum, inti)
			If inti > 0 Then
				For i = 1 To inti
					Input(FHnum, tword)
					Input(FHnum, tok)
				Next
			Else
				If String.Equals(tok, "HTRIUOM", StringComparison.OrdinalIgnoreCase) Then
					intenguom = tword
					Exit While
				End If
			End If
		End While
		FileClose(FHnum)

		' ToList takes a snapshot, so removing keys does not break the enumeration. Only apps
		' named UTILITIES survive.
		For Each kvp In mcolApp.ToList()
			If kvp.Value.Name <> "UTILITIES" Then
				mcolApp.Remove(kvp.Key)
			End If
		Next

		Dim vApp As ATVApp = DirectCast(LoadNewApp(AppName, mLanguage, intenguom), ATVApp)
		vApp.EngineUom = intenguom
		FHnum = FreeFile
		FileOpen(FHnum, sfname, OpenMode.Input)
		Try
			LoadResults(FHnum, vApp, vApp.Arrays, vApp.Scalars, 0)
		Finally
			FileClose(FHnum)
		End Try

		' The same file is also loaded into Tasc and Acol apps unless one of them was the
		' requested app. A third name therefore yields three loaded apps.
		If AppName <> "Tasc" Then
		vApp = DirectCast(LoadNewApp("Tasc", mLanguage, intenguom), ATVApp)
		vApp.EngineUom = intenguom
		FHnum = FreeFile
		FileOpen(FHnum, sfname, OpenMode.Input)
		Try
			LoadResults(FHnum, vApp, vApp.Arrays, vApp.Scalars, 0)
		Finally
			FileClose(FHnum)
		End Try
		End If

		If AppName <> "Acol" Then
		vApp = DirectCast(LoadNewApp("Acol", mLanguage, intenguom), ATVApp)
		vApp.EngineUom = intenguom
		FHnum = FreeFile
		FileOpen(FHnum, sfname, OpenMode.Input)
		Try
			LoadResults(FHnum, vApp, vApp.Arrays, vApp.Scalars, 0)
		Finally
			FileClose(FHnum)
		End Try
		End If
		flag = True

Fin:

		Return flag

	End Function

	Public Function LoadAppFromTASCFile(ByVal Filename As String, ByVal AppName As String) As Boolean Implements ATVInterfacesVB.IATVService.LoadAppFromTASCFile
		Dim tok As String
		Dim tword As Single
		If Not IsNothing(mMainForm) Then System.Windows.Forms.Application.DoEvents()

		Dim flag As Boolean = False
        Dim inti, i, FHnum, appType As Short
        Dim intenguom As Integer

		If MyDir(Filename) = "" Then
			Exit Function
		End If

		Dim sfname As String
		' Both branches set 2, so every AppName converts the same way.
		Select Case AppName
			Case "Teams"
                appType = 2
			Case Else
                appType = 2
		End Select

		sfname = mTempPath & "TASC2JALDEVIK.TXT"
        If TASC2TEAMS(Filename, sfname, appType) <> 0 OrElse MyDir(sfname) = "" Then
            Exit Function
        End If

		FHnum = FreeFile
        FileOpen(FHnum, sfname, OpenMode.Input)
		While Not EOF(FHnum)
			Input(FHnum, tok)
			Input(FHnum, tword)
			Input(FHnum, inti)
			If inti > 0 Then
				For i = 1 To inti
					Input(FHnum, tword)
					Input(FHnum, tok)
				Next
			Else
				If String.Equals(tok, "HTRIUOM", StringComparison.OrdinalIgnoreCase) Then
					intenguom = tword
					Exit While
				End If
			End If
		End While
		FileClose(FHnum)

		' Unlike the HTRI import, this also removes UTILITIES apps.
		mcolApp.Clear()

		Dim vApp As ATVApp = DirectCast(LoadNewApp(AppName, mLanguage, intenguom), ATVApp)
		vApp.EngineUom = intenguom
		FHnum = FreeFile
		FileOpen(FHnum, sfname, OpenMode.Input)
		Try
			LoadResults(FHnum, vApp, vApp.Arrays, vApp.Scalars, 0)
		Finally
			FileClose(FHnum)
		End Try
		flag = True

Fin:

		Return flag

	End Function

	''' <summary>
	''' Returns "" and leaves PQCategory unchanged when BUomNum &lt; 1. Otherwise column BUomNum-1
	''' is read, with unit text from row UnitOfMeasure+1 and the category from row 1. For example,
	''' the defaults with BUomNum 1 read rows 2 and 1 of column 0.
	''' </summary>
	Public Function GetNewUom(ByVal BUomNum As Short, ByRef PQCategory As String, Optional ByRef UnitOfMeasure As Short = 1) As String Implements ATVInterfacesVB.IATVService.GetNewUom
		Dim ret As String = ""

		Dim NewUom As Object

		If BUomNum < 1 Then
			Return ret
		End If
        NewUom = GetBJACUOM()
        ret = NewUom(UnitOfMeasure + 1, BUomNum - 1)
		PQCategory = NewUom(1, BUomNum - 1)
Fin:

		Return ret

	End Function
End Class
