' Builds and registers a new application object for the program named by AppName. It first picks
' the results form, attaches helper objects and sets the stream count, then fills scalars and
' arrays from a database table named after the program and result scalars, result arrays and recap
' arrays from the matching "_RESULT" table. Afterwards it stores the app in mcolApp and applies
' drawing lists, print info, default values, plots and fixed settings for each program. The stream
' count must be set before the tables are read, because every Array3 row copies NumberOfStreams
' into its array as it is created.
Option Strict Off
Option Explicit On
Imports ATVInterfacesVB
Imports System.Text.RegularExpressions
Imports BelneLia.EDR.Components.Configuration

Partial Public Class ATVService
    Implements IATVService


    ''' <summary>
    ''' create a new app
    ''' </summary>
    Public Function LoadNewApp(ByVal AppName As String, Optional ByVal Lang As Integer = 1, Optional ByVal Units As Integer = 1) As IATVApp Implements IATVService.LoadNewApp

        ' The object is built step by step, added to mcolApp near the end and returned. So any
        ' code that runs after it is registered can already look it up by name.
        Dim NewApp As New ATVApp
        Dim strReturn As String
        Dim cmdl As String
        Dim cmdv As String
        Dim varl As String
        Dim varDefault As String
        Dim varv As String
        ' Holds the category that GetCategory returns for the current row. It decides whether
        ' SetInitialValue runs for that row.
        Dim cate As Short
        Dim Selector As String
        Dim dimv As Integer
        Dim spsv As Integer
        Dim arr1 As ATVArray
        Dim PlotInfo As Boolean
        Dim blnPlotInfo As Boolean
        Dim blnTempAlias As Boolean
        Dim blnRequired As Boolean
        Dim strTitle As String


        ' Reused for each helper object created below. Each instance is handed to
        ' NewApp.Objects.Add before the variable is overwritten.
        Dim ATVObj As ATVINTERFACESLib.ATVObject

        Dim tbl As DataTable

        NewApp.Name = AppName

        ' Seven programs take the results form name from configuration, falling back to a fixed
        ' form name when the setting is empty. Ensea, Qchex, Teamsc and Props always get a fixed
        ' name. Any other name, Hetran for example, leaves ResultFormAfterRun as the new ATVApp
        ' sets it.
        If NewApp.Name <> "UTILITIES" Then

            With ConfigHelper.GetConfigHeper.SettingsSection
                Select Case AppName
                    Case "Aple"
                        NewApp.ResultFormAfterRun = .Settings.ApleResultFormAfterRun
                        If NewApp.ResultFormAfterRun = "" Then NewApp.ResultFormAfterRun = "frmAplOutWarnings"
                    Case "Fire"
                        NewApp.ResultFormAfterRun = .Settings.FireResultFormAfterRun
                        If NewApp.ResultFormAfterRun = "" Then NewApp.ResultFormAfterRun = "frmFirOutWarnings"
                    Case "PlateFin"
                        NewApp.ResultFormAfterRun = .Settings.PlateFinResultFormAfterRun
                        If NewApp.ResultFormAfterRun = "" Then NewApp.ResultFormAfterRun = "frmPlaOutWarnings"
                    Case "Teams"
                        NewApp.ResultFormAfterRun = .Settings.TeamsResultFormAfterRun
                        If NewApp.ResultFormAfterRun = "" Then NewApp.ResultFormAfterRun = "frmTeaOutWarnings"
                    Case "Tasc"
                        NewApp.ResultFormAfterRun = .Settings.TascResultFormAfterRun
                        If NewApp.ResultFormAfterRun = "" Then NewApp.ResultFormAfterRun = "frmTasOutWarnings"
                    Case "Acol"
                        NewApp.ResultFormAfterRun = .Settings.AcolResultFormAfterRun
                        If NewApp.ResultFormAfterRun = "" Then NewApp.ResultFormAfterRun = "frmAcoOutWarnings"
                    Case "CoilWound"
                        NewApp.ResultFormAfterRun = .Settings.CoilWoundResultFormAfterRun
                        If NewApp.ResultFormAfterRun = "" Then NewApp.ResultFormAfterRun = "frmWouOutWarnings"
                    Case "Ensea"
                        NewApp.ResultFormAfterRun = "frmEnsOutWarnings"
                    Case "Qchex"
                        NewApp.ResultFormAfterRun = "frmQchOutWarnings"
                    Case "Teamsc"
                        NewApp.ResultFormAfterRun = "frmTeaOutWarnings"
                    Case "Props"
                        NewApp.ResultFormAfterRun = "frmProOutWarnings"
                End Select
            End With
        End If

        ' Acol gets a properties object under the key "AspenPropertiesTS" and two streams.
        If NewApp.Name = "Acol" Then
            ATVObj = New ATVAspenProps.ATVAspenProperties
            NewApp.Objects.Add(NewApp, ATVObj, "AspenPropertiesTS", "ATVAspenProperties", False, 0)
            NewApp.NumberOfStreams = 2

        End If

        If NewApp.Name = "Tasc" Then
            ' BEXFilename is added as an empty scalar only when it is absent, so a second scalar
            ' is never created under that name here.
            If NewApp.Scalars.Item("BEXFilename") Is Nothing Then
                NewApp.Scalars.Add(NewApp, "", "BEXFilename", "", 3, "", False, 0)
            End If
            ' xObjName and xObjClass are updated before each creation, so the message in the Catch
            ' names the object that failed. Objects added before the failure stay in
            ' NewApp.Objects, and the method carries on without the rest.
            Dim xObjName As String = ""
            Dim xObjClass As String = ""
            Try
                ' The stream count is set first, so Tasc still has two streams even if one of the
                ' object creations below throws.
                NewApp.NumberOfStreams = 2
                xObjName = "TubeLayout" : xObjClass = "ATVDBSys2_NET.ATVDBS2Exchanger"
                ATVObj = New ATVDBSys2_NET.ATVDBS2Exchanger
                NewApp.Objects.Add(NewApp, ATVObj, "TubeLayout", "ATVDBS2Exchanger", False, 0)
                xObjName = "ResultsTubeLayout" : xObjClass = "ATVDBSys2_NET.ATVDBS2Exchanger"
                ATVObj = New ATVDBSys2_NET.ATVDBS2Exchanger
                NewApp.Objects.Add(NewApp, ATVObj, "ResultsTubeLayout", "ATVDBS2Exchanger", False, 0)
                xObjName = "BEXStructure" : xObjClass = "ATVBEXStructure.engExchanger"
                ATVObj = New ATVBEXStructure.engExchanger
                NewApp.Objects.Add(NewApp, ATVObj, "BEXStructure", "ATVDBS2Exchanger", False, 0)

                xObjName = "AspenPropertiesHS" : xObjClass = "ATVAspenProps.ATVAspenProperties"
                ATVObj = New ATVAspenProps.ATVAspenProperties
                NewApp.Objects.Add(NewApp, ATVObj, "AspenPropertiesHS", "ATVAspenProperties", False, 0)

            Catch ex As Exception
                MsgBox("Failed to create " + xObjName + ". Make sure " + xObjClass + " is registered correctly.")
            End Try

        End If

        ' Ensea uses the same guarded pattern as Tasc but adds only the TubeLayout and
        ' BEXStructure objects, and it sets no stream count here.
        If NewApp.Name = "Ensea" Then

            Dim xObjName As String = ""
            Dim xObjClass As String = ""
            Try
                xObjName = "TubeLayout" : xObjClass = "ATVDBSys2_NET.ATVDBS2Exchanger"
                ATVObj = New ATVDBSys2_NET.ATVDBS2Exchanger
                NewApp.Objects.Add(NewApp, ATVObj, "TubeLayout", "ATVDBS2Exchanger", False, 0)
                xObjName = "BEXStructure" : xObjClass = "ATVBEXStructure.engExchanger"
                ATVObj = New ATVBEXStructure.engExchanger
                NewApp.Objects.Add(NewApp, ATVObj, "BEXStructure", "ATVDBS2Exchanger", False, 0)
            Catch ex As Exception
                MsgBox("Failed to create " + xObjName + ". Make sure " + xObjClass + " is registered correctly.")
            End Try

        End If
        ' These four programs share one properties object keyed "AspenProperties1". Their stream
        ' counts differ: CoilWound 3, Aple and PlateFin 2, Fire 1.
        If NewApp.Name = "Aple" Or NewApp.Name = "Fire" Or NewApp.Name = "PlateFin" Or NewApp.Name = "CoilWound" Then
            ATVObj = New ATVAspenProps.ATVAspenProperties
            NewApp.Objects.Add(NewApp, ATVObj, "AspenProperties1", "ATVAspenProperties", False, 0)

            If NewApp.Name = "CoilWound" Then
                NewApp.NumberOfStreams = 3
            ElseIf NewApp.Name = "Aple" Or NewApp.Name = "PlateFin" Then
                NewApp.NumberOfStreams = 2
            Else
                NewApp.NumberOfStreams = 1
            End If
        End If

        ' Teams adds the same three exchanger-related objects as Tasc, but without a Try block. A
        ' failure to create one of them therefore leaves this method with an exception.
        If NewApp.Name = "Teams" Then

            ATVObj = New ATVDBSys2_NET.ATVDBS2Exchanger
            NewApp.Objects.Add(NewApp, ATVObj, "TubeLayout", "ATVDBS2Exchanger", False, 0)
            'DATABASE TABLE UPGRADE
            ATVObj = New ATVDBSys2_NET.ATVDBS2Exchanger
            NewApp.Objects.Add(NewApp, ATVObj, "ResultsTubeLayout", "ATVDBS2Exchanger", False, 0)
            ATVObj = New ATVBEXStructure.engExchanger
            NewApp.Objects.Add(NewApp, ATVObj, "BEXStructure", "ATVDBS2Exchanger", False, 0)
        End If

        ' Hetran and Contran attach only the BEXStructure object.
        If NewApp.Name = "Hetran" Or NewApp.Name = "Contran" Then
            ATVObj = New ATVBEXStructure.engExchanger
            NewApp.Objects.Add(NewApp, ATVObj, "BEXStructure", "ATVDBS2Exchanger", False, 0)
        End If

        ' The unit set is stored as the negated Units argument: the default Units=1 gives UomSet
        ' -1, and Units=2 gives -2.
        NewApp.UomSet = CShort(-Units)

        If AppName = "ResearchNetwork" Then
        Else
            '
            '  //*** Load Variables from Database.
            '
            Dim safeAppName As String = AppName
            ' Removes every character that is not a letter, digit or underscore before the name is
            ' put into the SQL text. For example, "PlateFin" is unchanged, and "Plate Fin" becomes
            ' "PlateFin". The unfiltered AppName is still passed as the second argument.
            If safeAppName IsNot Nothing Then safeAppName = Regex.Replace(safeAppName, "[^A-Za-z0-9_]", "")

            If AppName = "Contran" Then
                ' Contran has no table of its own and reads its input definitions from the HETRAN
                ' table.
                tbl = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("select * from HETRAN", "HETRAN", "")
            Else
                tbl = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("select * from " & safeAppName, AppName, "")
            End If


            ' Each row defines one input variable. Rows whose DataType reads as Nothing are
            ' skipped. Scalar rows become Scalars, and Array, Array2 and Array3 rows become
            ' Arrays. Rows with any other DataType are read but add nothing.
            For i As Integer = 0 To tbl.Rows.Count - 1

                cmdl = _GetString(tbl, "DataType", i)
                If cmdl Is Nothing Then
                    Continue For
                End If
                varl = _GetString(tbl, "Name", i)
                Selector = _GetString(tbl, "UOMIndex", i)
                blnRequired = _GetBool(tbl, "RequiredInput", i)
                dimv = _GetInt(tbl, "HelpID", i)
                cmdv = _GetString(tbl, "Alias", i)
                PlotInfo = _GetBool(tbl, "Plot", i)
                If cmdl = "Scalar" Then

                    varv = _GetString(tbl, "InitialValue", i)
                    varDefault = _GetString(tbl, "VariableType", i)
                    cate = GetCategory(_GetString(tbl, "VariableCategory", i))
                    ' SetInitialValue is called only for input-category rows. For other rows
                    ' strReturn is cleared, because it is a method-level variable and would
                    ' otherwise carry the previous row's value into this Add call.
                    If cate = ATVVariableCategory.ATVVariableCategoryInput Then
                        SetInitialValue(NewApp, varv, strReturn, varDefault, Selector)
                    Else
                        strReturn = ""
                    End If

                    Dim newScalar As ATVScalar
                    ' The cast lets the Alias_Renamed and Plot properties be set on the returned
                    ' scalar. A null Alias column becomes an empty alias.
                    newScalar = CType(NewApp.Scalars.Add(NewApp, varv, varl, varDefault, cate, strReturn, blnRequired, dimv), ATVScalar)
                    strTitle = ""
                    'if variable is not a tagetVariable then don't assign alias.
                    If cmdv Is Nothing Then
                        strTitle = ""
                    Else
                        strTitle = cmdv
                    End If
                    newScalar.Alias_Renamed = strTitle
                    blnPlotInfo = False
                    blnPlotInfo = PlotInfo
                    newScalar.Plot = blnPlotInfo

                ElseIf cmdl = "Array" Or cmdl = "Array2" Or cmdl = "Array3" Then 'for Array fields.
                    ' Acol's PressureReference array row is skipped entirely, so Acol gets no
                    ' array under that name from this table.
                    If (AppName = "Acol") And (_GetString(tbl, "Name", i) = "PressureReference") Then

                    Else
                        varv = _GetString(tbl, "InitialValue", i)
                        spsv = _GetInt(tbl, "Dimension", i)

                        Dim setsPerStream As Short = 0
                        ' The value read is stored in a Short, so a SetsPerStream value beyond the
                        ' Short range would fail on conversion.
                        setsPerStream = _GetInt(tbl, "SetsPerStream", i)
                        varDefault = _GetString(tbl, "VariableType", i)
                        cate = GetCategory(_GetString(tbl, "VariableCategory", i))
                        If cate = ATVVariableCategory.ATVVariableCategoryInput Then
                            SetInitialValue(NewApp, varv, strReturn, varDefault, _GetString(tbl, "UOMIndex", i))
                        Else
                            strReturn = ""
                        End If

                        ' An Array3 is allocated with Dimension times SetsPerStream elements. For
                        ' example, Dimension 5 and SetsPerStream 3 give 15 elements, with
                        ' SizePerSet 5 and SetsPerStream 3 set below. Array and Array2 use
                        ' Dimension alone.
                        If cmdl = "Array3" Then
                            arr1 = CType(NewApp.Arrays.Add(NewApp, varv, spsv * setsPerStream, varl, varDefault, cate, strReturn, blnRequired, dimv), ATVArray)
                        Else : arr1 = CType(NewApp.Arrays.Add(NewApp, varv, spsv, varl, varDefault, cate, strReturn, blnRequired, dimv), ATVArray)
                        End If

                        If cmdl = "Array2" Or cmdl = "Array3" Then arr1.SizePerSet = CShort(spsv)

                        If cmdl = "Array3" Then
                            arr1.SetsPerStream = setsPerStream
                            ' The stream count is copied only when an earlier block set it. So
                            ' Array3 arrays for Acol, Tasc, Aple, PlateFin, Fire and CoilWound get
                            ' streams, while arrays for programs left at zero streams do not.
                            If NewApp.NumberOfStreams > 0 Then
                                arr1.Streams = NewApp.NumberOfStreams
                            End If
                        End If
                        strTitle = ""
                        'if variable is not a tagetVariable then don't assign alias.
                        If cmdv Is Nothing Then
                            strTitle = ""
                        Else
                            strTitle = cmdv
                        End If
                        arr1.Alias_Renamed = strTitle

                        blnPlotInfo = False
                        blnPlotInfo = PlotInfo
                        arr1.Plot = blnPlotInfo

                        Dim strLegend As String
                        strLegend = ""
                        ' PlotLegend is copied only for input arrays. Result arrays below always
                        ' get an empty legend.
                        strLegend = _GetString(tbl, "PlotLegend", i)
                        arr1.PlotLegend = strLegend
                    End If
                End If
            Next i

            '''
            ''' Loading of ATV ResultScalar and ResultArray Information
            '''

            If AppName = "Tasc" Or AppName = "Aple" Or AppName = "Acol" Or AppName = "Fire" Or AppName = "PlateFin" Or AppName = "CoilWound" Then
                Dim tblPpty As System.Data.DataTable
                ' The shared Properties table adds further variables for these six programs only.
                ' Nothing is loaded when the table comes back as Nothing.
                tblPpty = GetJaldeVikDataBaseTable("Properties")

                If Not tblPpty Is Nothing Then
                    LoadPropertiesVariables(NewApp, tblPpty)
                End If

            End If

            ' UTILITIES jumps straight to the common setup. It skips the result tables, the recap
            ' list and the CoilWound stream sizing.
            If AppName = "UTILITIES" Then
                GoTo SkipResultSetup
            End If

            If AppName = "Contran" Then
                ' Contran reads its result definitions from Hetran_RESULT, matching its use of the
                ' HETRAN input table.
                tbl = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("select * from Hetran_RESULT", "Hetran_RESULT", "")
            Else
                tbl = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("select * from " & safeAppName & "_RESULT", AppName & "_RESULT", "")
            End If

            ' Each result row becomes a result scalar or a result array with no initial value,
            ' size 0 and no required flag. The GvalUom column is kept in Param(1).
            For i As Integer = 0 To tbl.Rows.Count - 1
                cmdl = _GetString(tbl, "DataType", i)

                If cmdl Is Nothing Then
                    Continue For
                End If

                varDefault = _GetString(tbl, "VariableType", i)
                varv = _GetString(tbl, "VariableCategory", i)
                varl = _GetString(tbl, "Name", i)
                Dim gvalUnit As Integer
                gvalUnit = _GetInt(tbl, "GvalUom", i)
                blnPlotInfo = _GetBool(tbl, "Plot", i)
                dimv = _GetInt(tbl, "Dimension", i)

                If cmdl = "Scalar" Then
                    Dim atvResultScalar As ATVScalar
                    varDefault = varDefault
                    cate = GetCategory(varv)

                    If cate = ATVVariableCategory.ATVVariableCategoryInput Then
                        SetInitialValue(NewApp, "", strReturn, varDefault, "")
                    Else
                        strReturn = ""
                    End If
                    atvResultScalar = CType(NewApp.ResultScalars.Add(NewApp, "", varl, varDefault, cate, strReturn, False, 0), ATVScalar)
                    Dim strTempAlias As String
                    strTempAlias = ""
                    strTempAlias = ""
                    atvResultScalar.Alias_Renamed = strTempAlias
                    atvResultScalar.Param(1) = gvalUnit
                    blnTempAlias = False
                    blnTempAlias = blnPlotInfo
                    atvResultScalar.Plot = blnTempAlias

                    Select Case AppName
                        ' For these programs a non-zero recap column also adds a recap entry under
                        ' the same name. The entry carries the unit in Param(1) and the recap
                        ' value in Param(2).
                        Case "Hetran", "Contran", "Aerotran", "Plextran", "Compump", "Distill", "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                            Dim recap As Integer = _GetInt(tbl, "recap", i)
                            If recap Then
                                Dim recapArr As ATVArray
                                recapArr = CType(NewApp.RecapArrays.Add(NewApp, "", 0, varl, varDefault, cate, strReturn, False, 0), ATVArray)
                                recapArr.Param(1) = gvalUnit
                                recapArr.Param(2) = recap
                            End If
                        Case Else
                    End Select
                    ' Scalar rows stop here. Only the three array types go on to the array
                    ' handling below, and all other types are skipped.
                    Continue For
                End If

                If Not (cmdl = "Array" Or cmdl = "Array2" Or cmdl = "Array3") Then
                    Continue For
                End If

                spsv = 0
                ' For result rows, the Dimension column gives the per-set size that is applied to
                ' Array2 and Array3 below.
                spsv = dimv

                Dim sv As Integer = 0
                ' Variables for Set and Stream
                varDefault = varDefault
                cate = GetCategory(varv)

                If cate = ATVVariableCategory.ATVVariableCategoryInput Then
                    SetInitialValue(NewApp, "", strReturn, varDefault, "")
                Else
                    strReturn = ""
                End If

                '----------- Start code For Recap Arrays
                Dim recap2 As Integer
                Select Case AppName
                    Case "Hetran", "Contran", "Aerotran", "Plextran", "Compump", "Distill", "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                        recap2 = _GetInt(tbl, "recap", i)
                        Dim optPath As Boolean = _GetBool(tbl, "OptPath", i)
                        If recap2 Then
                            Dim recapArr As ATVArray
                            recapArr = CType(NewApp.RecapArrays.Add(NewApp, "", 0, varl, varDefault, cate, strReturn, False, 0), ATVArray)
                            recapArr.Param(1) = gvalUnit
                            recapArr.Param(2) = recap2
                            ' A recap value below -1 also gives the recap array a per-set size.
                            ' For example, recap -4 gives SizePerSet 4. Values of 0 add no recap
                            ' entry.
                            If recap2 < -1 Then recapArr.SizePerSet = CShort(Math.Abs(recap2))
                        End If
                        arr1 = CType(NewApp.ResultArrays.Add(NewApp, "", 0, varl, varDefault, cate, strReturn, False, 0), ATVArray)
                        arr1.Param(1) = gvalUnit
                        ' OptPath is stored through CInt, so True becomes -1 and False becomes 0
                        ' in Param(2).
                        arr1.Param(2) = CInt(optPath)
                    Case Else
                        arr1 = CType(NewApp.ResultArrays.Add(NewApp, "", 0, varl, varDefault, cate, strReturn, False, 0), ATVArray)
                        arr1.Param(1) = gvalUnit
                End Select
                '------------- End Code For Recap Arrays

                If (cmdl = "Array2") Or (cmdl = "Array3") Then
                    arr1.SizePerSet = CShort(spsv)
                End If

                ' Result Array3 arrays get sv as their sets per stream and, when streams exist,
                ' the app's stream count, just as the input arrays do.
                If cmdl = "Array3" Then
                    arr1.SetsPerStream = sv
                    'If streams are already defined this will result in a call to ResizeStreams from within the ATVArray SetsPerStream property
                    If NewApp.NumberOfStreams > 0 Then
                        arr1.Streams = NewApp.NumberOfStreams
                    End If
                End If

                strTitle = ""
                strTitle = ""
                arr1.Alias_Renamed = strTitle

                blnTempAlias = False
                blnTempAlias = blnPlotInfo
                arr1.Plot = blnTempAlias

                Dim strLegend As String
                strLegend = ""
                arr1.PlotLegend = strLegend
                ' arr1 is cleared so that the For Each below starts from a fresh reference.
                arr1 = Nothing
            Next i

            Select Case AppName
                Case "Hetran", "Contran", "Aerotran", "Plextran", "Compump", "Distill", "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                    Dim recapVariables As ATVArray
                    ' The recap list array is looked up under two spellings. One of them must
                    ' exist for these programs, because Clear is called on the result without a
                    ' further check.
                    recapVariables = NewApp.Arrays("RecapVariables")
                    If recapVariables Is Nothing Then recapVariables = NewApp.Arrays("ReCapVariables")
                    ' The list is rebuilt from scratch: each recap entry with a positive Param(2)
                    ' is written as a field named after the variable. For example, recap 3 writes
                    ' a field with value 3. Negative values, such as -1 or -4, stay in RecapArrays
                    ' but are not listed.
                    recapVariables.Clear(False, False)
                    If NewApp.RecapArrays.Count > 0 Then
                        For Each arr1 In NewApp.RecapArrays
                            If arr1.Param(2) > 0 Then
                                recapVariables.SetField(arr1.VName, CShort(arr1.Param(2)))
                            End If
                        Next

                    End If

            End Select
        End If

        'ensure that the DB_ToBeUsed array has the same size as NumberOfStreams
        If NewApp.Name = "CoilWound" Then
            ' CoilWound's DBToBeUsed array is resized to the stream count, which is 3, and the app
            ' is then reloaded for that many streams. This keeps the arrays consistent with the
            ' three streams set earlier.
            NewApp.Arrays("DBToBeUsed").SetSize(NewApp.NumberOfStreams, "4", False)
            ReLoadAppForMultiStreams(NewApp, NewApp.NumberOfStreams)
        End If


' Every path, including UTILITIES, reaches this point. The app gets its final name, language and
' input status, is marked clean, is linked back to this service and is added to mcolApp under its
' name.
SkipResultSetup:
        With NewApp
            .Name = AppName
            .Language = Lang
            .IsDirty = False
            .IsMatch = False
            .Status = ATVStatus.ATVAppStatusInput
            .ResultStatus = ATVResultStatus.ATVResultStatusNothing
            .ATVService = Me
            mcolApp.Add(.Name, NewApp)
        End With

        '   //*** GET List of Drawings
        Select Case AppName
            ' The drawing list table has one column per program. Each row with a non-empty cell in
            ' this program's column adds that drawing name with the row's ID.
            Case "Hetran", "Teams", "Aerotran", "Ensea"

                tbl = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("select * from BFDDrawingList", "BFDDrawingList", "")
                For i As Integer = 0 To tbl.Rows.Count - 1
                    strReturn = _GetString(tbl, AppName, i)
                    If (strReturn <> "") Then
                        NewApp.AddDrawingName(strReturn, _GetInt(tbl, "ID", i))
                    End If
                Next

        End Select

        ' UTILITIES gets no print info, headings or default values, and ResearchNetwork skips only
        ' the print info.
        If NewApp.Name <> "UTILITIES" Then

            If NewApp.Name <> "ResearchNetwork" Then
                LoadPrintInfo(NewApp)
            End If

            GetDefaultHeadings(NewApp)

            If mFileDescription = "" Then
                SetDefaultFileDesc()
            End If

            ' Exceptions from these default setters are swallowed. A failure in one of them stops
            ' the remaining setters in the list, but app creation still continues.
            Try
                GetDefaultDrawingNumber(NewApp, "", "")
                GetDefaultDesignLoad(NewApp)
                GetDefaultOperatingLoad(NewApp)
                SetDefaultSSPress(NewApp)
                SetDefaultSSTemp(NewApp)
                SetDefaultTSPress(NewApp)
                SetDefaultTSTemp(NewApp)

            Catch ex As Exception

            End Try
        End If

        ' In VB, And binds tighter than Or, so this check means either a new untitled case or
        ' SaveAs. An untitled new case is recognised by "Untitled." appearing in mFileName.
        If mStartUpMode = StartUpModes.NewCase And InStr(mFileName, "Untitled.") <> 0 Or _
            mStartUpMode = StartUpModes.SaveAs Then
            NewApp.CheckData(False)
        End If

        ' Unlike the check above, this one also accepts an untitled case copied from an old case.
        If ((mStartUpMode = StartUpModes.NewCase OrElse mStartUpMode = StartUpModes.CopyFromOldCase) AndAlso InStr(mFileName, "Untitled.") <> 0) OrElse _
            mStartUpMode = StartUpModes.SaveAs Then
            Select Case AppName
                Case "Tasc", "Acol"
                    ' DesignDimUnits is changed only when it still holds its default. Units=1 sets
                    ' it to 2, and any other Units value sets it to 1.
                    If (NewApp.Scalars("DesignDimUnits").Source = ATVDataSource.ATVSourceDefault) Then
                        NewApp.Scalars("DesignDimUnits").Value("") = 1
                        If Units = 1 Then
                            NewApp.Scalars("DesignDimUnits").Value("") = 2
                        End If
                    End If
                Case Else
            End Select
        End If

        Select Case AppName
            Case "Tasc"
                NewApp.Scalars("OptPathCaseNum").Value("") = -1
            Case "Contran"
                ' Contran fixes ApplTypeHS at 4 and disables it so that it cannot be edited.
                NewApp.Scalars("ApplTypeHS").Value("") = 4
                NewApp.Scalars("ApplTypeHS").Enabled = False
            Case "PlateFin", "CoilWound"
                ' Element 1 of PFFileName is set to a data file under the service path's XEQ
                ' folder and then disabled.
                NewApp.Arrays("PFFileName").szValues(1) = NewApp.ATVService.GetPath + "XEQ\Findata.txt"
                NewApp.Arrays("PFFileName").EnabledElement(1) = False
            Case Else

        End Select
        ' Only new cases load plot definitions. The shipped default plots load first, then the
        ' user's plot file and then the user's recap file, all through LoadDefaultPlots.
        If mStartUpMode = StartUpModes.NewCase Then
            Select Case AppName
                Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound", "Teams"
                    strReturn = mPathName + "DAT\XML\defaultplots.xml"
                    Call LoadDefaultPlots(strReturn, NewApp)
                    strReturn = UserCustomizedFilesPath & "NORVEMEX_User_Plots.xml"
                    Call LoadDefaultPlots(strReturn, NewApp)
                    strReturn = UserCustomizedFilesPath & "NORVEMEX_User_Recap.xml"
                    Call LoadDefaultPlots(strReturn, NewApp)
            End Select
        End If
        Select Case AppName
            Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                ' The startup mode is stored in CallingProgram only when that scalar exists for
                ' the app.
                If Not (NewApp.Scalars.Item("CallingProgram") Is Nothing) Then
                    NewApp.Scalars.Item("CallingProgram").Value("") = mStartUpMode
                End If
        End Select
        ' EnableDoCheck is called last, once every value and default above has been set.
        EnableDoCheck(NewApp)
        Return NewApp

    End Function


End Class
