' Loads application data into ATVApp objects from two sources: a text appendix file read by file
' number, and a binary BJB file. ReadAppendixToApp scans header records and hands each application
' section to ReadSingleAppendix, which maps item identifiers to property names through a
' per-application database table and converts units with the BJACUOM table that GetBJACUOM caches
' in mBjacUOM. Results sections for applications already in mcolApp clear the result collections
' and then reload them. LoadAppFromBJBFile checks the header and reads an application name, unit
' set and result flags for each application. It then passes the open file to
' LoadSingleAppFromBJBFile.
Option Strict Off
Option Explicit On

Imports System.IO.Path
Imports System.Data.DataTable
Imports ATVInterfacesVB
Imports ATVThermoInfo.ATVThermoPropertyCollection
Imports ATVPropertyImport.clsFileConversion
Imports DatabaseManager


Partial Public Class ATVService
    Implements IATVService



#Region "Accept Zone..."
    '---------------------------------------------------------------------------------
    'SetPresInCurve: add operation pressure to the data curves if there is no
    '                existing pressure profile value. (Based on available P1s in BJAC)
    Private Sub SetPresInCurve(ByRef pApp As ATVApp, ByVal sSide As String)
        With pApp
            Dim arT As ATVArray = .Arrays("Temp" & sSide)
            Dim arP As ATVArray = .Arrays("PresRef" & sSide)
            Dim scP As ATVScalar

            ' The array check comes before any indexing, so an application without these arrays is
            ' left unchanged.
            If (arT Is Nothing Or arP Is Nothing) Then Exit Sub
            If (arT.GetNonEmptySize() = 0) Then Exit Sub
            ' Only an empty first pressure element is filled, so an existing pressure profile is
            ' never overwritten.
            If (arP.szValues(1) <> "") Then Exit Sub
            ' The inlet operating pressure is preferred, and the outlet pressure is used only when
            ' the inlet scalar is empty.
            scP = .Scalars("PresOperIn" & sSide)
            If (scP.IsEmpty()) Then scP = .Scalars("PresOperOut" & sSide)
            If (scP.IsEmpty()) Then Exit Sub
            CopyScalarToArray(scP, arP, 1)
        End With
    End Sub
    '------------------------------------------------------------------------------------------------------
    'Set DataSet of arrays
    '------------------------------------------------------------------------------------------------------
    Private Sub SetDataSets(ByRef pApp As ATVApp)

        If (pApp Is Nothing) Then Exit Sub

        Dim ar As ATVArray
        Dim szArraySet As Short, szArrayAtrributeShare As Short, Sets As Short

        ' Sets is recalculated only when the total size exceeds SizePerSet, so arrays that fit in
        ' one set keep their current Sets value.
        For Each ar In pApp.Arrays
            szArraySet = ar.SizePerSet
            szArrayAtrributeShare = ar.GetSize()

            If (szArraySet < szArrayAtrributeShare) Then
                ' This is a ceiling division, and the check below corrects CType's rounding. For
                ' example, size 5 with 2 per set gives 2.5, which rounds to 2; since 5 > 4, Sets
                ' becomes 3. Size 8 with 3 per set gives 2.67, which rounds to 3, and no
                ' correction is needed.
                Sets = CType(szArrayAtrributeShare / szArraySet, Short)
                If (szArrayAtrributeShare > Sets * szArraySet) Then Sets += 1
                ar.Sets = Sets
            End If
        Next

    End Sub

    '-----------------------------------------------------------------------------------------------------
    'ReadAppendix
    '   Add Applications
    '-----------------------------------------------------------------------------------------------------
    Private Function ReadAppendixToApp(ByVal fn As Short, ByVal Lang As Integer) As ATVInterfacesVB.IATVApp
        Dim v1, v2, v3, v4, v5, v6 As Object
        Dim pApp As ATVApp = Nothing
        Dim appUomSet As Short

        'Read all apps in this file
        Do While (Not EOF(fn))
            '[BeginApplication]/app name(one element only)/UomSet/IsMatch/Apresults(result exist)/AppKey (required)

            'changed the following from IO.Read... to IO.Input... because "AppKey" includes a space which
            'IO.Read sees as two appendix entries whereas IO.Input reads it as one
            Try
                ' Each header record has six comma-separated fields: the marker, the application
                ' name, and four more values. Read errors are swallowed here.
                Input(fn, v1)
                Input(fn, v2)
                Input(fn, v3)
                Input(fn, v4)
                Input(fn, v5)
                Input(fn, v6)
            Catch
            End Try

            Dim bFound As Boolean
            ' Only the two marker strings below are acted on, and any other first field is
            ' ignored.
            Select Case v1
                Case "[BeginApplication]"
                    pApp = Nothing

                    Try
                        ' Dictionary.Item throws for an unknown name, which is how an application
                        ' not yet loaded is detected. The unit set is stored first, so a new
                        ' application gets the file's unit set too.
                        appUomSet = CType(v5, Short)
                        pApp = CType(mcolApp.Item(CStr(v2)), ATVApp)
                        bFound = True
                    Catch
                        bFound = False
                    End Try

                    ' If the name is not loaded yet, a new application is created. Its UomSet is
                    ' stored as the negative of the file's unit set, as the BJB loader also does.
                    If (Not bFound Or pApp Is Nothing) Then
                        pApp = LoadNewApp(CStr(v2), Lang, appUomSet)
                        If (pApp IsNot Nothing) Then pApp.UomSet = -appUomSet
                    End If

                    If (pApp IsNot Nothing) Then
                        With pApp
                            ' These flags are reset before reading because appendix values replace
                            ' the application's inputs, so earlier results no longer match.
                            .EngineUom = 1
                            .IsMatch = False
                            .IsDirty = True
                        End With
                        ' Reads this application's item records up to its [EndApplication] marker.
                        ReadSingleAppendix(fn, pApp, appUomSet)
                    End If

                Case "[AspenPlus/B-JAC Results]"
                    pApp = Nothing
                    Try
                        ' Results are read only for an application already in mcolApp. An unknown
                        ' name throws, and the exception is swallowed.
                        pApp = CType(mcolApp.Item(CStr(v2)), ATVApp)
                        If (pApp IsNot Nothing) Then
                            ReadSingleAppendixResults(fn, pApp)
                        End If
                    Catch
                    End Try

            End Select

        Loop

        ' Returns the application of the last recognized header, or Nothing if that header's
        ' application could not be found or created.
        Return pApp

    End Function

    Private Sub ReadSingleAppendixResults(ByVal fn As Short, ByVal pApp As ATVApp)
        Dim vr As Object
        ' Old results are cleared first, so values that the file does not supply cannot survive
        ' from an earlier load.
        For Each vr In pApp.ResultArrays
            vr.Clear()
        Next

        For Each vr In pApp.ResultScalars
            vr.Clear()
        Next

        LoadResults(fn, pApp, pApp.ResultArrays, pApp.ResultScalars, 0)

        ' OptPathItemNum is set to the length of the total-price result array, whose name differs
        ' between these application families.
        Select Case pApp.Name
            Case "Hetran", "Tasc"
                pApp.ResultScalars("OptPathItemNum").Value("") = pApp.ResultArrays("arTotalPrice").GetSize()
            Case "Aerotran", "Acol"
                pApp.ResultScalars("OptPathItemNum").Value("") = pApp.ResultArrays("arTotPrice").GetSize()
        End Select

        ' Marks the freshly loaded results as matching the inputs, with ResultStatus 1.
        pApp.IsMatch = True
        pApp.ResultStatus = 1

    End Sub

#Region "Input and output items"


    Private Function GetBJACUOM() As Object
        Dim bJacUOMDataSet As DataSet = New DataSet
        ' The table is read from disk only once, and later calls return the cached array.
        If (Not (mBjacUOM Is Nothing)) Then Return mBjacUOM

        Dim customizedFolder As String = BelneLia.EDR.Components.Configuration.ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder
        Dim sUOMFilePath As String
        ' With a customized folder, UOM.MDF is used from there. The first time, it is copied there
        ' from the installation's DAT\MDF folder together with its log file.
        If (customizedFolder <> "") Then
            sUOMFilePath = IO.Path.Combine(customizedFolder, "UOM.MDF")
            If IO.File.Exists(sUOMFilePath) Then

            Else
                ' customizedFolder is reused here to hold the source file path inside the
                ' installation folder.
                customizedFolder = IO.Path.Combine(GetPath(), "DAT\MDF\UOM.MDF")
                If (IO.File.Exists(customizedFolder)) Then
                    IO.File.Copy(customizedFolder, sUOMFilePath)
                    ' The log file name is formed by replacing ".MDF" with "_log.ldf", so
                    ' ...\UOM.MDF becomes ...\UOM_log.ldf. The replacement is case-sensitive.
                    Dim sUOMLogPath As String = customizedFolder.Replace(".MDF", "_log.ldf")
                    Dim sCustomizedLogPath As String = sUOMFilePath.Replace(".MDF", "_log.ldf")
                    IO.File.Copy(sUOMLogPath, sCustomizedLogPath)
                    Dim fi As IO.FileInfo = New IO.FileInfo(sCustomizedLogPath)
                    If fi.IsReadOnly Then
                        fi.IsReadOnly = False
                    End If
                End If
            End If

        Else
            ' Plain concatenation is used, so GetPath() must end with a path separator.
            sUOMFilePath = GetPath() & "DAT\MDF\UOM.MDF"
        End If


        Dim info As IO.FileInfo = New IO.FileInfo(sUOMFilePath)
        ' The read-only flag is cleared before the database is opened.
        If (info.IsReadOnly) Then
            info.IsReadOnly = False
        End If
        Dim dt As DataTable
        ' The whole BJACUOM table is converted to an array. ReadSingleAppendix indexes it with 2
        ' and the zero-based unit code.
        dt = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("SELECT * FROM BJACUOM", "BJACUOM", sUOMFilePath)
        mBjacUOM = ConvertDataTableToArray(dt)
        Return mBjacUOM
    End Function

    Private Sub ReadSingleAppendix(ByVal fn As Short, ByVal pApp As ATVApp, ByVal ApUom As Short)
        Dim vGvalue, vDvalue As Object
        Dim vName, vStream, vPropertiesArraySize As Object
        ' The unit table is fetched once per call and reused for every converted item.
        Dim mFromUOM As Object = GetBJACUOM()

        Dim strCurUom As String
        Dim iCurUom As String
        Dim iTemp As Short

        Dim arProp As ATVArray
        Dim dbProp As ATVScalar
        Dim TdbName As Object
        Dim dt As DataTable
        dt = GetJaldeVikDataBaseTable(pApp.Name)
        'add found items
        Dim _short As Short
        Dim conv As New colFileConv()
        Dim convUnit As clsFileConv
        Dim dr As DataRow = Nothing
        ' Each row adds an entry keyed by its GvalNum, and a second entry for a nonzero GvalNum2.
        ' Both entries carry the same Name and GvalUom.
        For Each dr In dt.Rows
            If Not IsDBNull(dr("GvalNum")) Then _
                    conv.Add(CStr(dr("Name")), "", "", "", dr("GvalNum"), CInt(dr("GvalUom")), CStr(dr("GvalNum")))
            ' TrimInt defaults to 0, so a null or missing GvalNum2 adds no second entry.
            iTemp = TrimInt(dr("GvalNum2"), 0)
            If (iTemp <> 0) Then _
                    conv.Add(CStr(dr("Name")), "", "", "", iTemp, CInt(dr("GvalUom")), CStr(iTemp))
        Next dr

        Dim index, iProp, jProp As Short
        Dim iCurArray As ATVArray
        ' add properties
        Do Until EOF(fn)
            Input(fn, vName)
            Input(fn, vGvalue)
            Input(fn, vDvalue)
            Input(fn, TdbName)
            Input(fn, vStream)
            Input(fn, vPropertiesArraySize)
            ' The end marker is tested only after all six fields are read, so the marker line must
            ' carry six fields too.
            If (vName = "[EndApplication]") Then Exit Do
            iProp = vPropertiesArraySize
            For index = 1 To iProp
                Input(fn, vName)
                Input(fn, vGvalue)
                Input(fn, vDvalue)
                ' The D value is the count of array elements that follow this item, and 0 or less
                ' means the item is a scalar.
                _short = CType(vDvalue, Short)
                convUnit = conv(CStr(vName))
                If (_short > 0) Then
                    If (convUnit Is Nothing) Then
                        ' The elements are read and discarded so that the next item starts at the
                        ' right field, even though nothing stores them.
                        For jProp = 1 To _short
                            Input(fn, vName)
                        Next 'jProp
                    Else
                        iCurArray = CType(pApp.Arrays(convUnit.Name), ATVArray)
                        If (iCurArray Is Nothing) Then
                            For jProp = 1 To _short
                                Input(fn, vName)
                            Next 'jProp
                        Else
                            With iCurArray
                                ' The array is cleared before it is filled, so elements beyond the
                                ' file's count end up cleared.
                                .Clear(True, False)
                                For jProp = 1 To _short

                                    Input(fn, vName)
                                    ' Categories 0 and 2 keep the value as text. Any magnitude of
                                    ' 1.0E+34 or more is stored as empty, and other categories are
                                    ' stored as Short values.
                                    Select Case .Category
                                        Case 0, 2
                                            If (Math.Abs(Val(vName)) < 1.0E+34) Then
                                                .SetField(CStr(vName), jProp)
                                            Else
                                                .SetField("", jProp)
                                            End If
                                        Case Else
                                            .SetField(CStr(CType(vName, Short)), jProp)
                                    End Select
                                Next 'jProp
                                'Convert Unit Start
                                If (convUnit.GvalUom > 0 And .Category = 0) Then
                                    strCurUom = CType(mFromUOM(2, convUnit.GvalUom - 1), String)
                                    ' The array is briefly labelled with the file's unit while
                                    ' ConvertUom converts to its own unit iCurUom. The original
                                    ' unit name is then restored.
                                    If (strCurUom <> .Uom) Then
                                        iCurUom = .Uom
                                        .Uom = strCurUom
                                        .ConvertUom(iCurUom)
                                        .Uom = iCurUom
                                    End If
                                End If
                                'Convert Unit End
                            End With
                        End If

                    End If
                Else
                    ' Scalar items take their value from the G field. Unmapped items need no
                    ' skipping because they have no trailing elements.
                    If (convUnit IsNot Nothing) Then
                        dbProp = pApp.Scalars(convUnit.Name)
                        If (dbProp IsNot Nothing) Then
                            Select Case dbProp.Category
                                Case 0, 2
                                    If (Math.Abs(Val(vGvalue)) < 1.0E+34) Then
                                        dbProp.SetField(CStr(vGvalue))
                                    Else
                                        dbProp.SetField("")
                                    End If
                                Case Else
                                    ' Non-numeric categories must fit the Short range. A value of
                                    ' 40000, for example, is stored as empty instead of
                                    ' overflowing.
                                    If (Val(vGvalue) <= 32767.0#) AndAlso (Val(vGvalue) >= -32768.0#) Then
                                        dbProp.SetField(CStr(CType(vGvalue, Short)))
                                    Else
                                        dbProp.SetField("")
                                    End If
                            End Select
                            'Convert Unit Start
                            If (convUnit.GvalUom > 0 And dbProp.Category = 0) Then
                                strCurUom = CType(mFromUOM(2, convUnit.GvalUom - 1), String)
                                If (strCurUom <> dbProp.Uom) Then
                                    iCurUom = dbProp.Uom
                                    dbProp.Uom = strCurUom
                                    dbProp.ConvertUom(iCurUom)
                                    dbProp.Uom = iCurUom
                                End If
                            End If
                            'Convert Unit End
                        End If
                    End If
                End If
            Next index
        Loop

        'extra operation to make SP(&P)UOM the same as Dyn(&P)UOM
        With pApp
            ' Once all values are loaded, the flow rate and heat load are recomputed for each
            ' side, and both FlowSpec scalars are set to 3.
            .FlowrateCalc(1, "HS")
            .Scalars("FlowSpecHS").Value("") = 3
            .HeatLoadCalc(1, "HS")
            .FlowrateCalc(2, "CS")
            .Scalars("FlowSpecCS").Value("") = 3
            .HeatLoadCalc(1, "CS")

        End With
    End Sub

    Private Function GetHeatItem(ByRef pApp As ATVApp, ByVal Side As String) As Short
        ' Dim iSize(2) gives three elements, indexed 0 to 2, one for each heat-load array.
        Dim iSize(2) As Short
        Dim MaxSize, item As Short

        With pApp

            iSize(0) = .Arrays("HtLdCumul" & Side).GetNonEmptySize()

            iSize(1) = .Arrays("HtLdEnth" & Side).GetNonEmptySize()

            iSize(2) = .Arrays("HtLdIncr" & Side).GetNonEmptySize()

        End With

        ' HtLdEnth is the starting choice. A later array replaces it only with a strictly larger
        ' count, so ties keep the earlier choice.
        MaxSize = iSize(1)

        item = 1
        If (MaxSize < iSize(0)) Then
            MaxSize = iSize(0)
            item = 0
        End If

        ' The result is 1 when HtLdCumul has strictly more non-empty entries than HtLdEnth and at
        ' least as many as HtLdIncr, 3 when HtLdIncr has the most, and 2 otherwise.
        If (MaxSize < iSize(2)) Then
            MaxSize = iSize(2)
            item = 2
        End If

        ' For example, counts 5, 5, 3 keep HtLdEnth and return 2, and counts 6, 5, 6 pick
        ' HtLdCumul and return 1.
        Return item + 1

    End Function
#End Region


    Private Function LoadAppFromBJBFile(ByVal Filename As String, ByVal nFunction As Integer) As Boolean
        Dim l As Short
        ' In binary mode, FileGet fills the whole fixed-length string, so each name field is read
        ' as exactly 32 characters.
        Dim buffer As String = Space(32)
        Dim pApp As ATVApp
        Dim nLanguage As Integer, appUomSet As Short
        Dim aResults(1) As Short

        'Open it as a binary file
        l = FreeFile()
        FileOpen(l, Filename, OpenMode.Binary, OpenAccess.Default, OpenShare.Default)
        Try
        'Read it into the Buffer variable
        FileGet(l, buffer)
        ' The trimmed first 15 characters must equal "AspenTech/EDR". On a mismatch the function
        ' returns False, and Finally still closes the file.
        If (Trim(Left(buffer, 15)) <> Left("AspenTech/EDR", 15)) Then
            Return False
        End If

        ' A non-negative nFunction supplies the language and calls CleanUpApps(True), while
        ' otherwise the current mLanguage is kept with CleanUpApps(False).
        If (nFunction > -1) Then
            nLanguage = nFunction
            CleanUpApps(True)
        Else
            CleanUpApps(False)
            nLanguage = mLanguage  'get current language setting
        End If
        Do While (Not EOF(l))

            'next item is Name of application  (Since BJB file is binary mode, use fileget())
            FileGet(l, buffer)

            'Performance Speed up
            Dim s As String
            s = Trim(buffer)
            Select Case s
                ' A name outside this list ends the loop, and so does end of file.
                Case "Hetran", "Aerotran", "Teams", "Teamsc", "Plextran", "Compump", "Distill", "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                    'next item is application UomSet
                    Dim sAppName As String = Trim(buffer)
                    ' The unit set is read as a 2-byte Short right after the 32-character name.
                    FileGet(l, appUomSet)

                    pApp = Nothing

                    pApp = CType(GetAppByName(sAppName), ATVApp)
                    If (pApp Is Nothing) Then
                        pApp = LoadNewApp(Trim(buffer), nLanguage, appUomSet)
                    End If
                    With pApp
                        If (pApp IsNot Nothing) Then
                            ' UomSet is stored negated, and only Teams and Teamsc take the file's
                            ' unit set as their EngineUom.
                            .UomSet = -appUomSet
                            If (.Name = "Teams" Or .Name = "Teamsc") Then
                                .EngineUom = appUomSet
                            Else
                                .EngineUom = 1
                            End If
                            'get "IsMatch"
                            FileGet(l, aResults)
                            'get it from calculated result checkbox
                            .IsMatch = (aResults(0) <> 0)
                            'get it from calculated result radiobutton
                            .ResultStatus = aResults(1)

                            ' Reads the rest of this application's data from the same file number,
                            ' leaving the position at the next name field.
                            LoadSingleAppFromBJBFile(l, pApp)

                            Select Case pApp.Name
                                ' Every recognized application except Teams and Teamsc maps its
                                ' results to the recap.
                                Case "Hetran", "Aerotran", "Plextran", "Compump", "Distill", "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                                    MapResultsToRecap(pApp, 0)
                            End Select
                        End If
                    End With

                Case Else
                    Exit Do
            End Select

        Loop
        Finally
            ' The file is closed on every exit path, including the early False return.
            FileClose(l)
        End Try
        ' True means a valid header was found, even if the loop stopped at an unrecognized name.
        Return True

    End Function

#End Region 'Accept Zone...
End Class 'ATVService
