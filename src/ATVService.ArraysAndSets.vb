Imports BelneLia.EDR.Components.Configuration
Imports System.IO
Imports System.Xml
Imports System.Text

Imports AtvVCDll.AtvVC
Imports System.Xml.Serialization

Imports ATVDataServer.ATVService
Imports ATVInterfacesVB
Imports ATVInterfacesVB.ATVUnits
Imports System.Linq
Imports System.Collections.Generic


Partial Public Class ATVService
	Implements IATVService

    ''' <summary>
    ''' Runs one application's engine and then checks its results by application name. ErrorCode is
    ''' ByRef, so any code set here goes back to the caller. ResultStatus becomes 1 only on the
    ''' branches that accept the run. The function sets no return value.
    ''' </summary>
    Private Function RunHtfsApplication(ByRef pApp As ATVApp, ByRef OptPathItemNum As Short, ByRef ErrorCode As Integer, _
                                        ByRef szTemp As String, ByRef UniqueString As String, ByRef MsgArray As String) As Integer
        ' The run identifier is assigned before any data moves, so TransferData and the monitor
        ' already see the new RunID.
        pApp.RunID = GetUniqueName(UniqueString)

        Dim aMonitor As New TascMonitor
		Dim ix As Integer

        ' PlateFin and CoilWound get their file names in slots 2 to 4 of PFFileName. Slots 3 and 4
        ' replace the last four characters of the full name, so "case.edr" becomes "case.psf" and
        ' "case.mui". The length check keeps Left from getting a negative length when no file name
        ' is set; only slot 2 is written then.
        If (pApp.Name = "PlateFin") Or (pApp.Name = "CoilWound") Then
            pApp.Arrays.Item("PFFileName").szValues(2) = mFullFileName
            If Len(mFullFileName) > 0 Then
                pApp.Arrays.Item("PFFileName").szValues(3) = CStr(Left(mFullFileName, Len(mFullFileName) - 4)) & ".psf"
                pApp.Arrays.Item("PFFileName").szValues(4) = CStr(Left(mFullFileName, Len(mFullFileName) - 4)) & ".mui"
            End If
        End If
        ' Inputs, including the file names just set, must be transferred before Execute, or the
        ' engine runs on stale data.
        pApp.TransferData()
        ' The monitor needs the message array named by MsgArray, the service and the app before
        ' the run. OnSendApp is raised before execution starts.
        aMonitor.MessageArray = CType(pApp.ResultArrays.Item(MsgArray), ATVArray)
        aMonitor.ATVService = Me
        aMonitor.App = pApp
        OnSendApp(New SendAppEventArgs(pApp))
        Try
            ' Execute blocks until the engine finishes. TransferResults then copies the outputs
            ' into ResultScalars and ResultArrays, which every Select branch below reads.
            pApp.Engine.Execute(aMonitor)
            pApp.TransferResults()
            aMonitor = Nothing
            Select Case pApp.Name
                Case "Aple"
					' The Aple results are checked only if no earlier error code is set. An empty
					' AreaRatio result sets code 1600, and recap mapping is skipped.
					If (ErrorCode = 0) Then
						If pApp.ResultScalars("AreaRatio").szValue = "" Then
							ErrorCode = 1600
						Else
							' When the caller passes item 0, the item number becomes the size of
							' arAreaRatio, and OptPathOffset is copied back into the input
							' scalars. Otherwise the caller's number is stored as it is. In both
							' cases recap mapping is skipped in startup modes 3 and 4.
							If OptPathItemNum = 0 Then
								pApp.ResultScalars("OptPathItemNum").SetField(CStr(pApp.ResultArrays("arAreaRatio").GetSize()))
								pApp.ResultStatus = 1
								If Not (mStartUpMode = 4) And Not (mStartUpMode = 3) Then
									MapResultsToRecap(pApp, OptPathItemNum)
								End If
								pApp.Scalars("OptPathOffset").SetField(CStr(pApp.ResultScalars("OptPathOffset").Value()))
							Else
								pApp.ResultScalars("OptPathItemNum").SetField(CStr(OptPathItemNum))
								pApp.ResultStatus = 1
								If Not (mStartUpMode = 4) And Not (mStartUpMode = 3) Then
									MapResultsToRecap(pApp, OptPathItemNum)
								End If
							End If
						End If
					End If
				Case "Fire"
					If (ErrorCode = 0) Then
						' A Calc_OutputLevel of 0 counts as a failed Fire run with code 1250. Any
						' other value marks success and maps the results with item 0.
						If (pApp.ResultScalars.Item("Calc_OutputLevel").Value = 0) Then
							ErrorCode = 1250
						Else
							pApp.ResultStatus = 1
							If Not (mStartUpMode = 4) And Not (mStartUpMode = 3) Then
								MapResultsToRecap(pApp, 0)
							End If
						End If
					End If
				Case "PlateFin", "CoilWound"
					Dim aMsgArray As ATVArray
					aMsgArray = CType(pApp.ResultArrays.Item(pApp.Name & "Msg"), ATVArray)
					' Scans the 1-based "<Name>Msg" result array and stops at the first message
					' containing "Error". ResultStatus is still set to 1 afterwards. Recap mapping
					' happens only if ErrorCode is 0, so an error code set earlier by the caller
					' also blocks it.
					For ix = 1 To aMsgArray.GetSize()
						If InStr(1, aMsgArray.szValues(CShort(ix)), "Error") > 0 Then
							ErrorCode = 1250
							Exit For
						End If
					Next
					pApp.ResultStatus = 1
					If (ErrorCode = 0) Then
						If Not (mStartUpMode = 4) And Not (mStartUpMode = 3) Then
							MapResultsToRecap(pApp, 0)
						End If
					End If
            End Select
        Catch ex As Threading.ThreadAbortException
            ' An aborted thread leaves the app not runnable and with result status 0. ErrorCode is
            ' left unchanged.
            pApp.EnableRun = False
            pApp.ResultStatus = 0
            aMonitor = Nothing
        Catch ex As Exception
            ' Show a simple error dialog in case of run-time error
            MsgBox("Encountered an exception. This needs to be converted to a description!" & vbCrLf & _
                "Error number: " & Err.Number & vbCrLf & "Err.Number And &HFF = " & (Err.Number And &HFFS) & _
                vbCrLf & vbCrLf & ex.ToString(), MsgBoxStyle.OkOnly, "Aspen EDR")
            ' Only the low byte of Err.Number is compared. When it equals 70, the app loses both
            ' its run and licensed flags.
            If (Err.Number And &HFFS) = 70 Then
                pApp.EnableRun = False
                pApp.Licensed = False
            End If
        End Try
    End Function
#Region " Arrays and Sets "

    ''' <summary>
    ''' sVar names a target array with the set number in parentheses, optionally prefixed by "R_",
    ''' and nPos is the position of "(". For "R_Temp(2)" with nPos 7, Mid(sVar, 3, 4) gives "Temp",
    ''' and the text between positions 8 and the ")" at 9 gives set 2.
    ''' </summary>
    Private Sub CopyArrayToArray2(ByRef Source As ATVArray, ByRef pAppDest As ATVApp, ByRef sVar As String, ByVal nPos As Short, _
                                  ByRef DataType As String, Optional ByRef SetSourceToUser As Boolean = False)
		Dim aTarget As ATVArray

        If Source Is Nothing Then Exit Sub
        If Left(sVar, 2) = "R_" Then
            aTarget = CType(pAppDest.Arrays.Item(Mid(sVar, 3, nPos - 3)), ATVArray)
        Else
            aTarget = CType(pAppDest.Arrays.Item(Left(sVar, nPos - 1)), ATVArray)
        End If

        If aTarget Is Nothing Then Exit Sub
        ' Non-numeric text between the parentheses makes CShort throw, and the exception reaches
        ' the caller.
        Dim nSet As Short = CShort(Mid(sVar, nPos + 1, InStr(sVar, ")") - nPos - 1))

		CopyArray2(Source, aTarget, DataType, nSet, SetSourceToUser)
    End Sub

	''' <summary>
	''' Copies a flat source into one set ("Array") or one stream ("Array2") of the target. That
	''' block of the target is cleared first, so entries beyond the source's non-empty size do not
	''' keep old values.
	''' </summary>
	Private Sub CopyArray2(ByRef Source As ATVArray, ByRef Target As ATVArray, ByRef DataType As String, _
                           ByRef nSet As Short, Optional ByRef SetSourceToUser As Boolean = False)

		Dim ix, i, k As Short
		Select Case DataType
			Case "Array"
				Target.ClearSet(nSet)
			Case "Array2"
				Target.ClearStream(nSet)
		End Select
		With Source
			i = 0
			For ix = 1 To .GetNonEmptySize()
				k = ix
				Select Case DataType
					Case "Array"
						' Target offsets are 1-based. With SizePerSet 10 and nSet 3, source
						' element 1 lands at 21. For "Array2" with SetsPerStream 4 and nSet 2, it
						' lands at 1 + 1·10·4 = 41.
						i = CShort(k + (nSet - 1) * Target.SizePerSet)
					Case "Array2"
						i = CShort(k + (nSet - 1) * Target.SizePerSet * Target.SetsPerStream)
				End Select

				' Categories 0 and 2 carry the source unit into Uom0 and store the value, rounded
				' through RoundValue when mIsResult is set. Other categories copy the display text
				' as well as the value.
				Select Case .Category
					Case 0, 2
						Target.Uom0 = Source.Uom
						Target.SetField(.szValues(k), i)
						If mIsResult Then
							Target.SetField(RoundValue(.szValues(k)), i)
						Else
							Target.SetField(.szValues(k), i)
						End If
					Case Else
						Target.Text(i) = .Text(k)
						Target.SetField(.szValues(k), i)
				End Select
				' Each element keeps its source flag. When SetSourceToUser is passed, any
				' non-empty value is relabelled dsUser.
				Target.Source(i) = .Source(k)
				If SetSourceToUser And (Target.szValues(i) <> "") Then
					Target.Source(i) = ATVDataSource.dsUser
				End If
			Next
		End With
	End Sub

    ''' <summary>
    ''' Reverse of CopyArrayToArray2. The target name is parsed the same way, but the set number is
    ''' all the text after position nPos, with no closing parenthesis expected.
    ''' </summary>
    Private Sub CopyArray2ToArray(ByRef Source As ATVArray, ByRef pAppDest As ATVApp, ByRef sVar As String, ByVal nPos As Short, _
                                  ByRef DataType As String, Optional ByRef SetSourceToUser As Boolean = False)
        Dim aTarget As ATVArray
        If Source Is Nothing Then Exit Sub
        If Left(sVar, 2) = "R_" Then
            aTarget = CType(pAppDest.Arrays.Item(CStr(Mid(sVar, 3, nPos - 3))), ATVArray)
        Else
            aTarget = CType(pAppDest.Arrays.Item(CStr(Left(sVar, nPos - 1))), ATVArray)
        End If
        If aTarget Is Nothing Then Exit Sub
        Dim nSet = CShort(Mid(sVar, nPos + 1))
        CopyArray3(Source, aTarget, DataType, nSet, SetSourceToUser)
    End Sub

	''' <summary>
	''' Reads one block of a blocked source into target positions starting at 1. "Array2" copies
	''' GetValidSize(nSet) elements of one set. "Array3" copies a whole stream of
	''' SetsPerStream·SizePerSet elements, and only this mode clears the target set first.
	''' </summary>
	Private Sub CopyArray3(ByRef Source As ATVArray, ByRef Target As ATVArray, ByRef DataType As String, _
						   ByRef nSet As Short, Optional ByRef SetSourceToUser As Boolean = False)

		Dim ix, i, nSize, k As Short
		If DataType = "Array3" Then
			Target.ClearSet(nSet)
		End If
		With Source
			k = 0
			Select Case DataType
				Case "Array2"
					nSize = .GetValidSize(nSet)
				Case "Array3"
					nSize = CShort(.SetsPerStream * .SizePerSet)
			End Select
			For ix = 1 To nSize
				k = ix
				Select Case DataType
					Case "Array2"
						' Source offset example: with SizePerSet 5 and nSet 2, target element 1 is
						' read from source element 6.
						i = CShort(k + (nSet - 1) * Source.SizePerSet)
					Case "Array3"
						i = CShort(k + (nSet - 1) * Source.SizePerSet * Source.SetsPerStream)
				End Select
				Select Case .Category
					Case 0, 2
						Target.Uom0 = Source.Uom
						Target.SetField(CStr(.szValues(i)), k)
						If mIsResult Then
							Target.SetField(RoundValue(.szValues(i)), k)
						Else
							Target.SetField(.szValues(i), k)
						End If
					Case Else
						Target.Text(k) = .Text(i)
						Target.SetField(.szValues(i), k)
				End Select
				Target.Source(k) = .Source(i)
				If SetSourceToUser And Target.szValues(k) <> "" Then
					Target.Source(k) = ATVDataSource.dsUser
				End If
			Next
		End With
	End Sub

#End Region

#Region "Clean Apps"

	Public Function CleanApps() As Integer Implements IATVService.CleanApps
		CleanUpApps(False)
	End Function

#End Region

#Region "Save Recap Profile"
	''' <summary>
	''' Builds a &lt;recap&gt; fragment with two attributes. SecurityElement.Escape encodes &amp;,
	''' &lt;, &gt;, quote and apostrophe, so the name and variable list cannot break the attribute
	''' markup.
	''' </summary>
	Public Function SaveRecapToXMLString(ByRef obj As IATVObjectVB) As String
		Dim strRecapName As String = CStr(CType(obj.Value, ATVINTERFACESLib.IATVObject).GetProperty("RecapName"))
		Dim strRecapVariables As String = CStr(CType(obj.Value, ATVINTERFACESLib.IATVObject).GetProperty("RecapVariables"))

		Dim ret As String = "<recap>"
		ret += "<recapname value=""" + System.Security.SecurityElement.Escape(strRecapName) + """/>"
		ret += "<recapvariables value=""" + System.Security.SecurityElement.Escape(strRecapVariables) + """/>"
		ret += "</recap>"

		Return ret
	End Function

	''' <summary>
	''' Writes the recap profile file. Each non-null app except UTILITIES contributes an
	''' &lt;application&gt; element holding its ATVRecap objects, or an empty &lt;objects&gt;
	''' element if it has none. Applications already in the file are then merged in, and the whole
	''' text is parsed and saved.
	''' </summary>
	Public Function SaveRecap(ByRef fileName As String) As Integer Implements IATVService.SaveRecap
		Dim strXML As String = ""
		For Each pApp As ATVApp In mcolApp.Values
			If Not (pApp Is Nothing) Then
				With pApp
					If (.Name <> "UTILITIES") Then
						strXML &= "<application name=""" & System.Security.SecurityElement.Escape(pApp.Name) & """>"
						strXML &= "<objects>"
						For Each obj As ATVObject In .Objects
							If obj.VType = "ATVRecapProfile.ATVRecap" Then
								Dim aRP As ATVINTERFACESLib.ATVPersistence
								aRP = obj
								Dim strTemp As String = "<object name=""" & System.Security.SecurityElement.Escape(obj.VName) & """>"
								strTemp += SaveRecapToXMLString(aRP)
								strTemp += "</object>"
								strXML += strTemp
							End If
						Next
						strXML &= "</objects>"
						strXML &= "</application>"
					End If
				End With
			End If
		Next

		Dim xmlDoc As System.Xml.Linq.XDocument = Nothing
		' A missing or unparsable file leaves xmlDoc as Nothing, and the file is then written
		' using only the current applications.
		Try
			xmlDoc = System.Xml.Linq.XDocument.Load(fileName)
		Catch ex As Exception

		End Try

		'check if document already contains some application with the same name
		'if document contains other applications merge that information
		If Not (xmlDoc Is Nothing) Then
			' The list holds every loaded app name, UTILITIES included. A stored application with
			' any of these names is dropped rather than merged, so current state replaces it.
			Dim lstAppNames As New Generic.List(Of String)
			For Each pApp As ATVApp In mcolApp.Values
				If Not (pApp Is Nothing) Then
					lstAppNames.Add(pApp.Name)
				End If
			Next

			For Each elt As System.Xml.Linq.XElement In xmlDoc.Root.Elements(System.Xml.Linq.XName.Get("application", ""))
				Dim attrName As String = elt.Attribute("name").Value
				If Not lstAppNames.Contains(attrName) Then
					strXML &= elt.ToString()
				End If
			Next
		End If

		Dim xmlstr As String = "<recapprofiles>" + strXML + "</recapprofiles>"
		' Re-parsing the concatenated string checks that it is well-formed before the file is
		' overwritten. On any parse or save failure the message is shown and 0 is returned.
		Try
			' Load the XML document 
			Dim memStream As New MemoryStream(System.Text.UnicodeEncoding.Unicode.GetBytes(xmlstr))
			xmlDoc = System.Xml.Linq.XDocument.Load(memStream)

			' Save the XML document to the file
			xmlDoc.Save(fileName)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Aspen EDR")
			Return 0
		End Try
	End Function

#End Region
#Region "IATVService_InitializeThermoInfo"
	''' <summary>
	''' Rebuilds thermo info containers when the startup mode is not 3 or 4 and a licence can be
	''' checked out. Each existing container is serialised to XML, removed, replaced by a new
	''' ATVInfoContainer, and reloaded from that XML. A container that did not exist is loaded from
	''' a string that was never assigned.
	''' </summary>
	Public Sub InitializeThermoInfo(ByRef objApp As IATVApp) Implements IATVService.InitializeThermoInfo
		Dim tsType1, tsType2 As String
		Dim siStreamNum As String
		Dim siTempThermoInfo, siThermoInfo As String
		Select Case objApp.Name
			Case "Acol"
				tsType1 = "OT"
				tsType2 = "TS"
			Case "Tasc"
				tsType1 = "CS"
				tsType2 = "HS"
		End Select
		' If not startup mode, load and save thermainfo objects for later recall
		If mStartUpMode <> 3 And mStartUpMode <> 4 Then
			If Not CheckOutAppLicense(objApp) Then Exit Sub
			Select Case objApp.Name
				' Acol and Tasc use two containers with fixed suffixes, OT/TS and CS/HS. The
				' tsType2 check passes for both, since each assigns a suffix.
				Case "Tasc", "Acol"
					If Not (objApp.Objects("COMThermoInfo" & tsType1) Is Nothing) Then
						siStreamNum = CType(objApp.Objects("COMThermoInfo" & tsType1), ATVINTERFACESLib.ATVPersistence).SaveToXMLString
						objApp.Objects.Remove("COMThermoInfo" & tsType1)
					End If
					objApp.Objects.Add(objApp, New BelneLia.EDR.ATVThermoInfo.ATVInfoContainer, "COMThermoInfo" & tsType1, "ATVThermoInfo.ATVInfoContainer", False)
					CType(objApp.Objects("COMThermoInfo" & tsType1), ATVINTERFACESLib.ATVPersistence).LoadFromXMLString(siStreamNum)
					If tsType2 <> "" Then
						If Not (objApp.Objects("COMThermoInfo" & tsType2) Is Nothing) Then
							siTempThermoInfo = CType(objApp.Objects("COMThermoInfo" & tsType2), ATVINTERFACESLib.ATVPersistence).SaveToXMLString
							objApp.Objects.Remove("COMThermoInfo" & tsType2)
						End If
						objApp.Objects.Add(objApp, New BelneLia.EDR.ATVThermoInfo.ATVInfoContainer, "COMThermoInfo" & tsType2, "ATVThermoInfo.ATVInfoContainer", False)
						CType(objApp.Objects("COMThermoInfo" & tsType2), ATVINTERFACESLib.ATVPersistence).LoadFromXMLString(siTempThermoInfo)

					End If
				Case Else
					' All other apps get one container per stream. Format(i, "") turns the stream
					' number into the key suffix, such as "COMThermoInfo1".
					For i As Short = 1 To objApp.NumberOfStreams
						siStreamNum = Format(i, "")
						siThermoInfo = ""
						If Not (objApp.Objects("COMThermoInfo" & siStreamNum) Is Nothing) Then
							siThermoInfo = CType(objApp.Objects("COMThermoInfo" & siStreamNum), ATVINTERFACESLib.ATVPersistence).SaveToXMLString
							objApp.Objects.Remove("COMThermoInfo" & siStreamNum)
						End If
						objApp.Objects.Add(objApp, New BelneLia.EDR.ATVThermoInfo.ATVInfoContainer, "COMThermoInfo" & siStreamNum, "ATVThermoInfo.ATVInfoContainer", False)
						CType(objApp.Objects("COMThermoInfo" & siStreamNum), ATVINTERFACESLib.ATVPersistence).LoadFromXMLString(siThermoInfo)
					Next
			End Select
		End If
	End Sub
#End Region

	''' <summary>
	''' Reads a selector, either from the stream's element of the array m_DatabaseToBeUsed or from
	''' the scalar of that name. A value of 4 enables every comma-separated grid variable, a value
	''' below 4 disables them, and a value above 4 changes nothing. m_Stream &gt; 0 limits the
	''' change to that stream. Unknown grid names make Arrays.Item return a value that is
	''' dereferenced directly.
	''' </summary>
	Private Function CCheckPropertyArrays(ByRef mApp As ATVApp, ByRef m_DatabaseToBeUsed As String, _
									  ByRef m_GridVariables As String, _
									  Optional ByRef m_Stream As Short = 0, _
									  Optional ByRef MultiStream As Boolean = True) As Integer
		Dim ix As Short
		Dim test As Short
		Dim Gridvars As String()
		Gridvars = Split(m_GridVariables, ",")

		If MultiStream = True Then
			test = CType(mApp.Arrays.Item(m_DatabaseToBeUsed).Values(m_Stream), Short)
		Else
			test = CType(mApp.Scalars.Item(m_DatabaseToBeUsed).Value, Short)
		End If
		If test = 4 Then
			If m_Stream > 0 Then
				For ix = LBound(Gridvars) To UBound(Gridvars)
					mApp.Arrays.Item(Gridvars(ix)).EnabledStream(m_Stream) = True
				Next ix
			Else
				For ix = LBound(Gridvars) To UBound(Gridvars)
					mApp.Arrays.Item(Gridvars(ix)).Enabled = True
				Next ix
			End If
		ElseIf test < 4 Then
			If m_Stream > 0 Then
				For ix = LBound(Gridvars) To UBound(Gridvars)
					mApp.Arrays.Item(Gridvars(ix)).EnabledStream(m_Stream) = False
				Next ix
			Else
				For ix = LBound(Gridvars) To UBound(Gridvars)
					mApp.Arrays.Item(Gridvars(ix)).Enabled = False
				Next ix
			End If
		End If
	End Function

	''' <summary>
	''' Resizes every Array/Array2 variable whose ResizeVariable column in the app's data table
	''' (with "_RESULT" appended for results) equals VarName. The new size is that scalar's value. A
	''' missing scalar, a size of 0 or the ResearchNetwork app leaves everything untouched.
	''' </summary>
	Public Function ResizeArrays(ByRef objApp As IATVApp, ByRef VarName As String, Optional ByRef IsResult As Boolean = False) As Integer Implements IATVService.ResizeArrays
        Dim tDatabase As DataTable
        Dim row As DataRow = Nothing
        Dim tResizeVariable As String
        Dim tArraySize As Short
        Dim apArray As ATVArray
        Dim arrayUpdated As New List(Of String)

        If objApp.Name = "ResearchNetwork" Then Return 0

        Dim strApp As String
        If Not IsResult Then
            strApp = objApp.Name
        Else
            strApp = objApp.Name & "_RESULT"
        End If

        tDatabase = GetJaldeVikDataBaseTable(strApp)

        If Not IsResult Then
            If objApp.Scalars(VarName) Is Nothing Then Exit Function
            tArraySize = CShort(objApp.Scalars(VarName).Value)
        Else
            If objApp.ResultScalars(VarName) Is Nothing Then Exit Function
            tArraySize = CShort(objApp.ResultScalars(VarName).Value)
        End If
        If tArraySize = 0 Then Exit Function

        For Each row In tDatabase.Rows
            Select Case row.Item("DataType")
                Case "Array", "Array2"
                    tResizeVariable = ""
                    Try
                        ' Tables without the ResizeVariable column, or rows that fail to read it,
                        ' leave the name empty, so those rows never match a real VarName.
                        If row.Table.Columns.Contains("ResizeVariable") Then
                            If Not row.IsNull("ResizeVariable") Then
                                tResizeVariable = row.Item("ResizeVariable")
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    If tResizeVariable = VarName Then
                        If Not IsResult Then
                            apArray = CType(objApp.Arrays.Item(CStr(row.Item("Name"))), ATVArray)
                        Else
                            apArray = CType(objApp.ResultArrays.Item(CStr(row.Item("Name"))), ATVArray)
                        End If

                        If apArray Is Nothing Then Continue For
                        ' Plain arrays change their element count through SetSize. "Array2"
                        ' variables change their number of sets instead.
                        If row.Item("DataType") = "Array" Then
                            apArray.SetSize(tArraySize)
                        Else
                            apArray.Sets = tArraySize
                        End If

                        arrayUpdated.Add(apArray.VName)
                    End If
            End Select
        Next

        apArray = Nothing

        Dim propName As String
        Dim varSizeEDRGridViewModels As New HashSet(Of String)
        For Each propName In arrayUpdated
            ' Controls are looked up by name in the input Arrays collection. Arrays without a
            ' bound control are skipped.
            Dim varSizeApArray As ATVArray = CType(objApp.Arrays.Item(propName), ATVArray)
            If Not (varSizeApArray IsNot Nothing AndAlso varSizeApArray.Control IsNot Nothing) Then Continue For

            Dim arCustomControls As CControls = CType(CType(varSizeApArray.Control, Object), CControls)

            For Each ctrl As Object In arCustomControls.Controls
                Try
                    ' Several controls can show the same grid variable, so each grid is refreshed
                    ' only once per call. Controls are late-bound. If the object lacks
                    ' VariableName or Refresh, SetData is called on it instead.
                    If TypeName(ctrl) = "EDRGridViewModel" Then
                        Dim gridVarName As String = ctrl.VariableName
                        If varSizeEDRGridViewModels.Contains(gridVarName) Then Continue For
                        varSizeEDRGridViewModels.Add(gridVarName)
                        ctrl.Refresh()
                    End If
                Catch mEx As MissingMemberException
                    ctrl.SetData()
                End Try

            Next
        Next

    End Function

    ''' <summary>
    ''' Applies the same rule as SetSourceToUser in the copy routines: every non-empty entry up to
    ''' GetNonEmptySize is marked dsUser, and empty ones keep their flag.
    ''' </summary>
    Private Sub SetCopiedArraySource(ByRef Target As ATVArray)
        Dim ix As Short
        With Target
            For ix = 1 To .GetNonEmptySize
                If .szValues(ix) <> "" Then
                    .Source(ix) = ATVDataSource.dsUser
                End If
            Next
        End With
    End Sub

End Class
