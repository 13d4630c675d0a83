' Loads an engineering case file into the service's application collection mcolApp, then brings
' every loaded application into a consistent state. LoadApp picks a reader from the file's last
' three characters: LoadAppFromBJBFile, LoadXML, the HTFS loader, the HTRI loader, or an in-line
' parser for the tagged text format that hands each application block to LoadSingleApp. Before
' loading, CleanUpApps either drops every app but UTILITIES or keeps the apps and wipes their
' data, chosen by the sign of nFunction. Unless a jump to LoadDone skips them, shared passes then
' attach a sibling BFD document, reset result status, map results to the recap, set legacy
' property flags, refresh data and may add a Contran app. A failed load sets mExecErrorNum, clears
' mFullFileName and locks the file again, and SetDefaultFileDesc fills in the description when
' none was read.
Option Strict Off
Option Explicit On

Imports ATVBEXStructure
Imports ATVInterfacesVB
Imports System.IO
Imports ATVRecapProfile
Imports ATVThermoInfo
Imports ATV_HTFS_Input.NET
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports ATVDB2Exchanger
Partial Public Class ATVService

#Region "Private Properties"
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns True when the file was read. nFunction also works as a mode switch: zero or more is
    ''' the language id for a fresh load that drops apps, while a negative value keeps the apps,
    ''' clears only their data, uses mLanguage, and at the end re-enables DoCheck and refreshes each
    ''' app. Codes left in mExecErrorNum: 1205 when the file is missing, 1201 when the BJB reader
    ''' fails, 1203 when the text file cannot be opened, and 1200 for a bad header or when no apps
    ''' were loaded.
    ''' </summary>
    Public Function LoadApp(ByVal Filename As String, ByVal nFunction As Integer) As Boolean
        Dim intFileNum As Short
        ' These fields are declared As Object so Input can store whichever field type a record
        ' holds; the comparisons, negation and assignments below rely on late binding under Option
        ' Strict Off.
        Dim strObjType As Object
        Dim strObjTitle As Object
        Dim objIsMatch As Object
        Dim objResultStatus As Object
        Dim objUomSet As Object
        Dim strPropName As Object
        Dim a As Boolean
        Dim objApp As ATVApp
        Dim boolWriteFlag As Boolean
        Dim boolFileDesc As Boolean
        Dim boolAppNotSupported As Boolean
        Dim languageid As Integer
        ' These drive the skipping of unsupported app blocks: lngResultCount says how many of the
        ' next records are short three-field records instead of six-field ones.
        Dim boolReadAppendix As Boolean
        Dim boolReadResultCount As Boolean
        Dim lngResultCount As Integer

        boolAppNotSupported = False
        boolReadAppendix = False
        mExecErrorNum = 0
        ' MyDir returns an empty result for a missing file, so the whole Else block is skipped and
        ' control falls straight into the LoadDone handling.
        If modCommon.MyDir(Filename, FileAttribute.Normal) = "" Then
            a = False
            mExecErrorNum = 1205
        Else
            ' The file is unlocked before the load; LoadDone locks it again if the load fails.
            UnlockFile()
            mFullFileName = Filename
            ' Only the last three characters, upper-cased, choose the reader, so "job.edr" and
            ' "JOB.EDR" load the same way.
            Select Case Right(Filename, 3).ToUpperInvariant

                Case "BJB"
                    a = LoadAppFromBJBFile(Filename, nFunction)
                    If Not (a) Then mExecErrorNum = 1201
                Case Else
                    ' The reset here covers only the XML and HTFS types. The text branch does the
                    ' same reset itself, but after its header checks, so a rejected file leaves
                    ' the current apps as they were.
                    Select Case Right(Filename, 3).ToUpperInvariant
                        Case "EDR", "EDT", "TAI", "ACI", "API", "FHI", "MUI"
                            ' Zero or a positive value resets here, as in the text format below.
                            ' Resetting keeps just UTILITIES; otherwise every app
                            ' stays and only its data is cleared.
                            If nFunction > -1 Then
                                languageid = nFunction
                                CleanUpApps(True)
                            Else
                                For Each objApp In mcolApp.Values
                                    objApp.DoCheck = False
                                Next
                                CleanUpApps(False)
                                languageid = mLanguage
                            End If
                            boolFileDesc = False
                    End Select
                    If Right(Filename, 3).ToUpperInvariant = "EDR" Then
                        ' The extension is re-appended in lower case, so LoadXML gets the base
                        ' name plus "edr" whatever case the caller passed.
                        Call LoadXML(Mid(Filename, 1, Len(Filename) - 3) & "edr", languageid, boolFileDesc, "")
                    ElseIf Right(Filename, 3).ToUpperInvariant = "EDT" Then
                        Call LoadXML(Mid(Filename, 1, Len(Filename) - 3) & "edt", languageid, boolFileDesc, "")
                    ElseIf Right(Filename, 3).ToUpperInvariant = "TAI" Then
                        objApp = modHTFSLoadFile.LoadHTFSFile(Me, Filename)
                    ElseIf Right(Filename, 3).ToUpperInvariant = "ACI" Then
                        objApp = modHTFSLoadFile.LoadHTFSFile(Me, Filename)
                    ElseIf Right(Filename, 3).ToUpperInvariant = "API" Then
                        objApp = modHTFSLoadFile.LoadHTFSFile(Me, Filename)
                    ElseIf Right(Filename, 3).ToUpperInvariant = "FHI" Then
                        objApp = modHTFSLoadFile.LoadHTFSFile(Me, Filename)
                    ElseIf Right(Filename, 3).ToUpperInvariant = "MUI" Then
                        objApp = modHTFSLoadFile.LoadHTFSFile(Me, Filename)
                    ElseIf Right(Filename, 3).ToUpperInvariant = "DBO" Then
                        ' DBO is not in the reset list above, so CleanUpApps is not called here
                        ' before this load.
                        Call LoadAppFromHTRIFile(Filename, "Teams")
                    Else
                        boolWriteFlag = False
                        ' FreeFile gives an unused file number; the Finally block below closes it.
                        intFileNum = FreeFile()
                        Try
                            'Open file for input.
                            FileOpen(intFileNum, Filename, OpenMode.Input)
                        Catch
                            mExecErrorNum = 1203
                            a = False
                            GoTo LoadDone
                        End Try
                        Try
                        ' Skip the first line
                        strObjTitle = LineInput(intFileNum)
                        ' The second field is the format tag. It is stored in mFileVersion even
                        ' when the prefix check below rejects the file.
                        Input(intFileNum, strObjType)
                        mFileVersion = strObjType
                        If Left(strObjType, 12) <> "BelneLia/EDR" Then
                            If Left(strObjType, 14) <> "BelneLia/B-JAC" Then
                                mExecErrorNum = 1200
                                a = False
                                Try
                                    FileClose(intFileNum)
                                Catch
                                End Try
                                GoTo LoadDone
                            End If
                        End If
                        ' The reset happens only after the tag is accepted, so a wrong file type
                        ' does not wipe the loaded apps.
                        If nFunction > -1 Then
                            languageid = nFunction
                            CleanUpApps(True)
                        Else
                            For Each objApp In mcolApp.Values
                                objApp.DoCheck = False
                            Next
                            CleanUpApps(False)
                            languageid = mLanguage
                        End If
                        boolFileDesc = False
                        ' The loop stops at end of file or at an [End] record, whichever comes
                        ' first.
                        While (Not EOF(intFileNum))

                            ' The short form applies only while a skipped array section still has
                            ' rows left to read. For example, if a record read in full form
                            ' carries 3 as its sixth field, the next three records are read as
                            ' Type, Title and unit set only, and the full six-field form then
                            ' resumes.
                            If boolReadAppendix And lngResultCount > 0 Then
                                Input(intFileNum, strObjType)   ' Type
                                Input(intFileNum, strObjTitle)  ' Title
                                Input(intFileNum, objUomSet)
                                lngResultCount = lngResultCount - 1
                            Else
                                Input(intFileNum, strObjType)   ' Type
                                Input(intFileNum, strObjTitle)  ' Title
                                Input(intFileNum, objIsMatch)   ' IsMatch
                                Input(intFileNum, objResultStatus) ' Result status
                                Input(intFileNum, objUomSet)    ' Unit set
                                Input(intFileNum, strPropName)  ' Engine Units
                                If boolReadResultCount Then
                                    ' In an array section a record whose sixth field differs from
                                    ' its title is treated as a section header, and that field
                                    ' becomes the row count. A record whose sixth field equals its
                                    ' title leaves the count at zero.
                                    If Not strObjTitle.Equals(strPropName.ToString) Then
                                        lngResultCount = strPropName
                                    End If
                                End If
                            End If
                            ' The records of an unsupported app are read but ignored until
                            ' [EndApplication]. The section tags only switch between the short and
                            ' full record shapes. [Input-Scalar] leaves row counting enabled,
                            ' while [Results-Scalar] turns it off.
                            If boolAppNotSupported Then
                                If strObjType = "[EndApplication]" Then
                                    boolAppNotSupported = False
                                    boolReadResultCount = False
                                ElseIf strObjType = "[Input-Array]" Or strObjType = "[Results-Array]" Then
                                    boolReadAppendix = True
                                    boolReadResultCount = True
                                ElseIf strObjType = "[Input-Scalar]" Or strObjType = "[Results-Scalar]" Then
                                    boolReadAppendix = False
                                    If strObjType = "[Results-Scalar]" Then
                                        boolReadResultCount = False
                                    End If
                                End If
                                Continue While
                            End If
                            Select Case strObjType
                                Case "[FileDescription]"
                                    mFileDescription = strObjTitle
                                    boolFileDesc = True
                                Case "[BeginApplication]"
                                    objApp = Nothing
                                    ' AppNotSupported may show a message box; a rejected block
                                    ' sets objApp to Nothing and is skipped record by record.
                                    boolAppNotSupported = AppNotSupported(strObjTitle)
                                    If boolAppNotSupported Then
                                        Continue While
                                    End If
                                    ' An app already in the collection is reused, which is how a
                                    ' negative nFunction keeps the cleared apps. Only a missing
                                    ' app is created through LoadNewApp with this load's language
                                    ' and the file's unit set.
                                    objApp = GetAppByName(strObjTitle)
                                    If objApp Is Nothing Then
                                        objApp = LoadNewApp(strObjTitle, languageid, objUomSet)
                                    End If
                                    If objApp IsNot Nothing Then
                                        With objApp
                                            ' The unit set is stored negated, so a 2 in the file
                                            ' becomes -2 on the app.
                                            .UomSet = -objUomSet
                                            If (.Name = "Teams" Or .Name = "Teamsc") Then
                                                .EngineUom = strPropName
                                            Else
                                                .EngineUom = 1
                                            End If
                                            .IsMatch = objIsMatch
                                            ' The file status packs two values. For example, 101
                                            ' gives ResultStatus 1 and Status -1, while 3 gives
                                            ' ResultStatus 3 and leaves Status unchanged.
                                            .ResultStatus = CInt(objResultStatus) Mod 100
                                            If CInt(objResultStatus) > 99 Then
                                                .Status = -1
                                            End If
                                        End With
                                        ' LoadSingleApp reads the app's records from the same file
                                        ' number, so the outer loop resumes after the application
                                        ' block.
                                        LoadSingleApp(intFileNum, objApp)
                                        If objApp.Name = "Teams" Then
                                            ' When a Teams case has no tube pass input but does
                                            ' have a TubePasses result, that result is copied into
                                            ' the input.
                                            If objApp.Scalars.Item("TubePassNum").IsEmpty = True Then
                                                If objApp.ResultScalars.Item("TubePasses").IsEmpty = False Then
                                                    objApp.Scalars.Item("TubePassNum").Value = objApp.ResultScalars.Item("TubePasses").Value
                                                End If
                                            End If
                                        End If
                                        ' CheckData runs only after the header fields and
                                        ' LoadSingleApp have filled the app.
                                        objApp.CheckData(False)
                                    End If
                                Case "[AspenPlus/B-JAC]"
                                    objApp = ReadAppendixToApp(intFileNum, languageid)
                                Case "[AspenPlus/B-JAC Results]"
                                    objApp = Nothing
                                    ' Results blocks are matched by title to an app that is
                                    ' already loaded; an unknown title is not handed to
                                    ' ReadSingleAppendixResults.
                                    If mcolApp.ContainsKey(strObjTitle) Then objApp = mcolApp(strObjTitle)
                                    If objApp IsNot Nothing Then
                                        ReadSingleAppendixResults(intFileNum, objApp)
                                    End If
                                Case "[End]"
                                    Exit While
                            End Select
                        End While

                        Finally
                            Try
                                ' The file is closed even when parsing throws, but such an
                                ' exception then leaves LoadApp without reaching LoadDone.
                                FileClose(intFileNum)
                            Catch
                            End Try
                        End Try
                        ' objApp holds the last application handled. If it is unsupported, it is
                        ' removed and the load fails.
                        If Not objApp Is Nothing Then

                            ' This path fails the load without setting an mExecErrorNum code.
                            If mcolApp.ContainsKey(objApp.Name) = True Then
                                If AppNotSupported(objApp.Name) = True Then
                                    mcolApp.Remove(objApp.Name)
                                    a = False
                                    GoTo LoadDone
                                End If
                            End If
                        End If
                    End If
                    ' This check covers every reader in this branch, so an XML, HTFS or DBO load
                    ' that leaves no apps also fails with 1200. A UTILITIES app kept by
                    ' CleanUpApps counts toward the total.
                    If mcolApp.Count < 1 Then
                        mExecErrorNum = 1200
                        a = False
                        GoTo LoadDone
                    End If
                    Dim strBFDName As String
                    Dim objBFDFile As BJDFile
                    ' The BFD file shares the base name: "job.EDR" gives "job.BFD".
                    strBFDName = Mid(Filename, 1, Len(Filename) - 3) & "BFD"
                    If modCommon.MyDir(strBFDName, FileAttribute.Normal) <> "" Then
                        For Each objApp In mcolApp.Values
                            If objApp.Name <> "UTILITIES" Then
                                'Because B-JAC Utilities Expert system does not contain Input data,it should not support this calculation,
                                objBFDFile = New BJDFile
                                ' Each non-UTILITIES app gets its own BJDFile opened with the
                                ' app's name, and it is attached only if the open succeeds.
                                If objBFDFile.OpenDocumentEx(strBFDName, objApp.Name) = True Then
                                    objApp.BFDDoc = objBFDFile
                                    objBFDFile = Nothing
                                Else
                                    objBFDFile = Nothing
                                End If
                                ' mTeamsBFDName is set for each non-UTILITIES app whether or not
                                ' its open succeeded.
                                mTeamsBFDName = strBFDName
                                With objApp
                                    If .Name = "Teams" And .ResultStatus <> 0 Then
                                        modTeamsMapBJI.MapPartCostInfo(objApp)
                                    End If
                                End With
                            End If
                        Next
                    End If
                    If boolWriteFlag Then
                        SaveApp(Filename, 1)
                    End If
                    ' Success is set only after the text, XML, HTFS or DBO load has passed the
                    ' checks above; the BJB branch sets its own result.
                    a = True
            End Select

            ' This pass also runs after a BJB load, whether it succeeded or not. A result with an
            ' empty price array is treated as no result: Hetran and Tasc count non-empty entries,
            ' while Aerotran and Acol use the plain array size.
            For Each objApp In mcolApp.Values
                If objApp IsNot Nothing Then
                    Select Case objApp.Name
                        Case "Hetran", "Tasc"
                            If objApp.ResultArrays.Item("arTotalPrice").GetNonEmptySize = 0 Then objApp.ResultStatus = 0
                        Case "Aerotran", "Acol"
                            If objApp.ResultArrays.Item("arTotPrice").GetSize = 0 Then objApp.ResultStatus = 0
                    End Select
                    If objApp.ResultStatus = 1 Then
                        Select Case objApp.Name
                            Case "Hetran", "Aerotran", "Plextran", "Compump", "Distill", "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                                ' Results are mapped to the recap only outside startup modes 3 and
                                ' 4.
                                If Not (mStartUpMode = 4) And Not (mStartUpMode = 3) Then MapResultsToRecap(objApp, 0)
                        End Select
                    End If
                    If objApp.Name = "Tasc" Then
                        ' OptPathCaseNum is reset to -1 on every Tasc load, whatever the file
                        ' held.
                        objApp.Scalars.Item("OptPathCaseNum").Value = -1
                    End If
                End If
            Next

            ' A legacy property flag is set where a selector equals 2 and AspenPropertySelection
            ' is empty. Flag 1 follows the first selector (HS, TS or array element 1) and flag 2
            ' follows the second.
            For Each objApp In mcolApp.Values
                If objApp IsNot Nothing Then
                    Select Case objApp.Name
                        Case "Tasc"
                            If objApp.Scalars.Item("DBToBeUsedHS").Value = 2 Then
                                If objApp.Scalars.Item("AspenPropertySelection").szValue = "" Then objApp.LegacyAspenProperties(1) = True
                            End If
                            If objApp.Scalars.Item("DBToBeUsedCS").Value = 2 Then
                                If objApp.Scalars.Item("AspenPropertySelection").szValue = "" Then objApp.LegacyAspenProperties(2) = True
                            End If
                        Case "Acol"
                            If objApp.Scalars.Item("DBToBeUsedTS").Value = 2 Then
                                If objApp.Scalars.Item("AspenPropertySelection").szValue = "" Then objApp.LegacyAspenProperties(1) = True
                            End If
                            If objApp.Scalars.Item("DBToBeUsedOT").Value = 2 Then
                                If objApp.Scalars.Item("AspenPropertySelection").szValue = "" Then objApp.LegacyAspenProperties(2) = True
                            End If
                        Case "Aple"
                            If objApp.Arrays.Item("DBToBeUsed").Values(1) = 2 Then
                                If objApp.Scalars.Item("AspenPropertySelection").szValue = "" Then objApp.LegacyAspenProperties(1) = True
                            End If
                            If objApp.Arrays.Item("DBToBeUsed").Values(2) = 2 Then
                                If objApp.Scalars.Item("AspenPropertySelection").szValue = "" Then objApp.LegacyAspenProperties(2) = True
                            End If
                    End Select
                End If
            Next

            For Each objApp In mcolApp.Values
                If objApp IsNot Nothing Then
                    ' SetDataSets runs for every app. The four apps listed then have their
                    ' pressure curves set for HS and then CS.
                    SetDataSets(objApp)
                    Select Case objApp.Name
                        Case "Hetran", "Aerotran", "Tasc", "Acol"
                            SetPresInCurve(objApp, "HS")
                            SetPresInCurve(objApp, "CS")
                    End Select
                    ' DoCheck was turned off before CleanUpApps(False), so it is switched back on
                    ' here before the refresh. RefreshOnCalculation runs only for apps holding
                    ' results.
                    If nFunction < 0 Then
                        objApp.DoCheck = True
                        With objApp
                            .RefreshData()
                            If .ResultStatus = 1 Then .RefreshOnCalculation()
                        End With
                    End If
                End If
            Next

            Dim objContran As ATVApp
            Dim boolLoadContran As Boolean
            boolLoadContran = False
            For Each objApp In mcolApp.Values
                If objApp IsNot Nothing Then
                    If objApp.Name = "Hetran" Then
                        ' A Hetran case with ApplTypeHS 3 or 4 needs a Contran app. A failed
                        ' lookup is caught and treated as Contran being absent.
                        If objApp.Scalars.Item("ApplTypeHS").Value = 4 Or objApp.Scalars.Item("ApplTypeHS").Value = 3 Then
                            objContran = Nothing
                            Try
                                objContran = mcolApp.Item("Contran")
                            Catch
                            End Try
                            If objContran Is Nothing Then boolLoadContran = True
                        End If
                    End If
                End If
            Next
            If boolLoadContran Then
                ' The new Contran takes Hetran's language and unit set, and TransferApps then
                ' copies the Hetran data across.
                objContran = LoadNewApp("Contran", mcolApp.Item("Hetran").Language, mcolApp.Item("Hetran").UomSet)
                TransferApps("Hetran", "Contran", False, True, False)
            End If
        End If

LoadDone:
        ' Every failure path, including a missing file and a failed BJB read, clears the stored
        ' name and locks the file again.
        If Not a Then
            mFullFileName = ""
            LockFile()
        End If
        ' The text parser sets this flag only on a [FileDescription] record, and the BJB, HTFS and
        ' DBO branches never set it in this method, so those loads always take the Heading
        ' fallback.
        If Not boolFileDesc Then
            'Changed the Heading values as Description value if description is empty
            Call SetDefaultFileDesc()
        End If
        ' EnableDoCheck runs on every exit through LoadDone, whether the load succeeded or failed.
        EnableDoCheck(Nothing)
        Return a
    End Function

    Private Function AppNotSupported(ByVal AppName As String) As Boolean
        ' The test is true for Hetran, Contran, Aerotran and ResearchNetwork. Those names are
        ' rejected, with a message, only when mStartUpMode is 0. In any other mode the function
        ' ends without a Return and so yields False.
        If Not (AppName <> "Hetran" And AppName <> "Contran" And AppName <> "Aerotran") Or AppName = "ResearchNetwork" Then
            If mStartUpMode = 0 Then
                Dim strMsg As String
                strMsg = String.Format(BelneLia.EDR.Resources.Localization.ATVDataServer.AppNotSupported, AppName)
                System.Windows.Forms.MessageBox.Show(strMsg)
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ' Set the Heading array as FileDescription
    Private Sub SetDefaultFileDesc()

        '----- This will set the file description only for one 
        '----- application which has defined Heading, and thus 
        '----- Heading not returned for other application.
        Dim objHeadingArr As ATVArray
        Dim i As Integer
        Dim objHeading As String
        Dim objApp As ATVApp
        ' Only the first app, in collection order, that has a non-empty Heading array supplies the
        ' description. An app whose GetArray throws or returns Nothing is skipped.
        For Each objApp In mcolApp.Values
            Try
                objHeadingArr = objApp.GetArray("Heading", False)
            Catch
                objHeadingArr = Nothing
            End Try
            If objHeadingArr Is Nothing Then

                Continue For
            End If

            If objHeadingArr.GetNonEmptySize = 0 Then Continue For

            objHeading = ""
            ' The loop runs from 1 to the non-empty count, and entries are joined by the two
            ' characters backslash and n, since VB does not treat "\n" as a newline. For example,
            ' headings "A" and "B" give "A\nB".
            For i = 1 To objHeadingArr.GetNonEmptySize
                If objHeading = "" Then
                    objHeading = objHeadingArr.szValues(CShort(i))
                Else
                    objHeading = objHeading & "\n" & objHeadingArr.szValues(CShort(i))
                End If
            Next
            mFileDescription = objHeading
            Exit For
        Next
    End Sub

#End Region

#Region "Private Functions"
    ' Clears out the ATVApps; with RemoveApps only the UTILITIES module is kept
    Private Sub CleanUpApps(ByRef RemoveApps As Boolean)
        ' An empty collection needs no cleanup, so UTILITIES is not looked up at all.
        If mcolApp.Count = 0 Then Exit Sub
        Dim objApp As ATVApp
        Dim mDataArr As ATVArray
        Dim objScalar As ATVScalar

        'This removes all apps and leaves only UTILITIES.
        If RemoveApps = True Then

            objApp = Nothing
            Try
                ' UTILITIES is fetched before Clear so it survives; when it is absent nothing is
                ' kept.
                objApp = CType(mcolApp.Item("UTILITIES"), ATVApp)
            Catch
            End Try
            mcolApp.Clear()
            ' UTILITIES goes back in under its own key, so later lookups by that name still find
            ' it.
            If objApp IsNot Nothing Then mcolApp.Add("UTILITIES", objApp)
            objApp = Nothing

        Else

            ' The app objects stay in mcolApp with only their values emptied, so the next load
            ' finds them again through GetAppByName. UTILITIES keeps its data as well.
            For Each objApp In mcolApp.Values
                'clear input and result Scalar/Arrays properties
                If objApp.Name = "UTILITIES" Then
                    Continue For
                End If
                'clear result array value
                For Each mDataArr In objApp.ResultArrays
                    ' Result arrays pass True as the first Clear argument and input arrays pass
                    ' False, while scalars of both kinds use the plain Clear.
                    mDataArr.Clear(True, False)
                Next
                'clear result scalar value
                For Each objScalar In objApp.ResultScalars
                    objScalar.Clear()
                Next
                'clear input array value
                For Each mDataArr In objApp.Arrays
                    mDataArr.Clear(False, False)
                Next
                'clear input scalar value
                For Each objScalar In objApp.Scalars
                    objScalar.Clear()
                Next

            Next
        End If
    End Sub
#End Region

End Class
