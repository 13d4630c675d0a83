' Runs one named calculation application from start to finish. It looks up the ATVApp, checks and
' prepares its input, clears old results, runs the engine for that application, loads and maps the
' results, then restores UI state and reports the outcome. Module fields such as mStartUpMode,
' mMainForm, mShowStatusWindow and mExecutionControl decide which steps happen. mExecErrorNum
' carries the result code back to callers: 0 for success, -1 for a missing or blocked app,
' otherwise a validation or engine code. Hetran, Contran, Aerotran and the small batch apps write
' a .BJT file and go through LoadAppVB, while Tasc, Acol and Teams call theApp.Engine.Execute with
' a TascMonitor and pull results through TransferResults. Runs that pass the validation checks end
' at the ExitSub label, which raises RunFinished, shows any error and resets the status display.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.IO
Imports ATVDataServer.modCommon
Imports ATVRecapProfileLib
Imports System.Threading
Imports System.Reflection
Imports ATVThermoInfo
Imports ATVPropertiesHelper
Imports ATVDataServer.Model
Imports BelneLia.EDR.Components.Configuration
Imports System.Windows.Forms
Imports ATVDB2Exchanger
Imports System.ComponentModel
Imports BelneLia.EDR.Resources
Imports ATVInterfacesVB
Imports ATVINTERFACESLib
Imports ATVDBSys2Lib
Imports System.Xml
Imports System.Xml.Serialization
Imports ACVComp_Class
Imports ATVDataServer.Model.Options


Partial Public Class ATVService : Implements ATVInterfacesVB.IATVService

    ''' <summary>
    ''' AppName must be a key of Apps. An OptPathItemNumIn of 0 means a full run over all
    ''' optimisation path items. A positive value reruns only that item: result arrays are then only
    ''' partly cleared, and the item number plus the stored OptPathOffset is what reaches the
    ''' engine.
    ''' </summary>
    Public Sub RunApp(AppName As String, Optional OptPathItemNumIn As Short = 0) Implements ATVInterfacesVB.IATVService.RunApp

        Dim theArray As ATVArray
        Dim EngFile As String
        Dim i As Integer
        Dim teamsRunMode As Integer
        Dim theScalar As ATVScalar
        Dim ErrStr As String
        Dim theApp As ATVApp
        Dim PathIn As String
        Dim RunID As String

        Dim retVal As Integer
        Dim isFirstLaunch As Boolean
        Dim iOptPathItemNum As Short
        Dim iOptPathOffset As Short

        ' A missing key leaves theApp as Nothing, so the next check covers both an unknown name
        ' and a stored Nothing. Either case sets mExecErrorNum to -1 and leaves before RunStarted
        ' is fired or any app state is touched.
        If Apps.ContainsKey(AppName) Then theApp = Apps(AppName)
        If theApp Is Nothing Then
            mExecErrorNum = -1
            Exit Sub
        End If

        ' Startup modes 3 and 4 are the simulator modes tested again below. In those modes the
        ' input check is skipped here; in every other mode CheckData(False) runs before anything
        ' else.
        If mStartUpMode <> 3 _
       And mStartUpMode <> 4 Then
            theApp.CheckData(False)
        End If

        retVal = 0
        ' iOptPathItemNum is the working copy used for engine calls and result bookkeeping, while
        ' the result-clearing loops below test the original parameter.
        iOptPathItemNum = OptPathItemNumIn
        'Maximize the window width when the application is executed
        If (Not mMainForm Is Nothing) And (Not theApp.MDIForm Is Nothing) Then
            Dim arParams(0) As [Object]
            Dim fWidth As Single = 8000
            arParams(0) = fWidth
            Dim tmpVal As Double = 8000
            tmpVal = tmpVal
            arParams(0) = tmpVal
            ' Width is set late-bound through reflection on the MDI form, with the value 8000
            ' boxed as a Double in arParams.
            theApp.MDIForm.GetType().InvokeMember("Width", BindingFlags.SetProperty, Nothing,
            theApp.MDIForm, arParams)

            ' This check sits inside the form block, so it only applies when both mMainForm and
            ' theApp.MDIForm exist. It jumps to ExitSub with mExecErrorNum -1 and retVal still 0,
            ' so no error box is shown there, but RunFinished is raised and the run menu is
            ' refreshed.
            If mExecutionControl <> 0 And theApp.Status = 0 Then
                mExecErrorNum = -1
                GoTo ExitSub
            End If
        End If

        If mStartUpMode = 4 _
       Or mStartUpMode = 3 Then
            'Last call from simulator
            theScalar = theApp.Scalars.Item("LastCallFromSimulator")
            If Not theScalar Is Nothing Then
                ' A LastCallFromSimulator value of 1 marks a first launch, and any other value,
                ' for example 0, makes this a repeat call. A missing scalar also counts as a first
                ' launch, and mode 4 forces a first launch whatever the scalar holds.
                If theScalar.Value("") = 1 Then
                    isFirstLaunch = True
                Else
                    isFirstLaunch = False
                End If
                theScalar = Nothing
            Else
                isFirstLaunch = True
            End If
            If mStartUpMode = 4 Then
                isFirstLaunch = True
            End If

            theScalar = theApp.Scalars.Item("Calc_FullOutput")
            If Not theScalar Is Nothing Then
                Dim tmpVal As Boolean
                tmpVal = theApp.DoCheck
                ' DoCheck is held False while Calc_FullOutput is written and then restored to its
                ' earlier value, and each write only happens when the value differs. Example: mode
                ' 3 with LastCallFromSimulator 0 gives isFirstLaunch False, so Calc_FullOutput
                ' becomes 2.
                theApp.DoCheck = False
                If isFirstLaunch Then
                    If theScalar.Value("") <> 1 Then 'Reset Change by simulator only if isFirstLaunch is yes
                        theScalar.Value("") = 1
                    End If
                Else
                    If theScalar.Value("") <> 2 Then 'Change option to Customized report, if isFirstLaunch is No
                        theScalar.Value("") = 2
                    End If
                End If
                theApp.DoCheck = tmpVal
                theScalar = Nothing
            End If
        Else
            ' Outside the simulator modes every run counts as a first launch. This turns on the
            ' tube layout copying, the recap mapping and the CheckData calls further down.
            isFirstLaunch = True
        End If

        If Not mMainForm Is Nothing Then
            If mSaveWhenStarts Then
                ' Save all changes to the DB file to DB Browser
                mMainForm.SaveFile()
            End If
        End If
        Dim SaveEnableRun As Boolean
        ' EnableRun is captured first because it is read again after FireRunStarted to decide
        ' whether to go on. In mode 0 a False value stops the run here, after showing the
        ' component tab for that app. The saved value is put back on both paths.
        SaveEnableRun = theApp.EnableRun
        theApp.FireRunStarted()


        If mStartUpMode = 0 Then
            If theApp.EnableRun = False Then
                Select Case theApp.Name
                    Case "Acol"
                        theApp.ShowTab("frmAcoCompTS", 0)
                    Case "Aerotran"
                        theApp.ShowTab("frmAerCompHS", 0)
                    Case "Hetran", "Contran"
                        theApp.ShowTab("frmHetCompHS", 0)
                    Case "Tasc"
                        theApp.ShowTab("frmTasCompHS", 0)
                End Select
                theApp.EnableRun = SaveEnableRun
                Exit Sub
            End If
        End If
        theApp.EnableRun = SaveEnableRun

        If Not mMainForm Is Nothing Then
            ' With a main form the status bar shows the RunApp message. Without one, the wait
            ' cursor and the app's own status message are used instead, and both are reset the
            ' same way at the end.
            mMainForm.SetStatusBarMsg("RunApp", 11)
        Else
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            theApp.StatusMessage("RunApp")
        End If
        If mShowStatusWindow = True Then
            ' When the status window is enabled, listeners are initialised with this service and
            ' the app name and then shown. The window is later closed through OnClose on early
            ' exits or through OnRunAppCompleted.
            Dim ievent As New InitEventArgs
            ievent.AppName = theApp.Name
            ievent.Service = Me
            OnInit(ievent)
            OnShow(EventArgs.Empty)
        Else
            retVal = 0
        End If

        Select Case theApp.Name
            Case "Teams"
                ' For Teams, part cost info is mapped only when the app still holds results from
                ' an earlier run. The browser's CCCheck also runs here, before those results are
                ' cleared below.
                If theApp.ResultStatus Then
                    MapPartCostInfo(theApp)
                End If

                If Not theApp.ATVBrowser Is Nothing Then
                    theApp.ATVBrowser.CCCheck()
                End If

        End Select
        UserCustomDBFilesLocation(theApp)

        Select Case AppName
            Case "Hetran", "Aerotran", "Contran"
                iOptPathOffset = theApp.Scalars.Item("OptPathOffset").Value("")
                For Each theArray In theApp.ResultArrays
                    ' Result arrays are cleared on a full run (OptPathItemNumIn = 0), or when
                    ' their Param(2) is 0. On a single-item rerun, arrays with a nonzero Param(2)
                    ' keep their earlier values.
                    If OptPathItemNumIn = 0 _
                    Or theArray.Param(2) = 0 Then

                        theArray.Clear(True, False)

                    End If ' Array validating
                Next theArray
                'Load FullCurve into the arrCShelCaloricPoint and arrHShelCaloricPoint array

                Call SetPresInCurve(theApp, "HS")

                Call SetPresInCurve(theApp, "CS")

                ' Each step runs for HS and then for CS: curve pressures are set first, then the
                ' heat load for the item GetHeatItem picks, then the flow rate with argument 3.
                theApp.HeatLoadCalc(GetHeatItem(theApp, "HS"), "HS")
                theApp.HeatLoadCalc(GetHeatItem(theApp, "CS"), "CS")

                theApp.FlowrateCalc(3, "HS")
                theApp.FlowrateCalc(3, "CS")

            Case "Tasc", "Acol"
                iOptPathOffset = theApp.Scalars.Item("OptPathOffset").Value("")
                For Each theArray In theApp.ResultArrays
                    If OptPathItemNumIn = 0 _
                    Or theArray.Param(2) = 0 Then

                        theArray.Clear(True, False)

                    End If ' Array validating
                Next theArray
            ' Every other app has all of its result arrays cleared, whatever OptPathItemNumIn is.
            Case Else
                For Each theArray In theApp.ResultArrays
                    theArray.Clear(True, False)
                Next theArray
        End Select

        ' Result scalars are cleared for every app, including single-item reruns.
        For Each theScalar In theApp.ResultScalars
            theScalar.Clear()
        Next theScalar


        ' Fire gets RunStarted fired a second time, now after its results have been cleared.
        If theApp.Name = "Fire" Then theApp.FireRunStarted()
        Select Case theApp.Name
            Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                ' Each of these apps keeps its messages in a result array named after the app, for
                ' example TascMsg. The array is created when missing and emptied, so messages from
                ' the previous run are not mixed with this one.
                If theApp.ResultArrays.Item(theApp.Name & "Msg") Is Nothing Then
                    theApp.ResultArrays.Add(theApp, "", 0, theApp.Name & "Msg", "", 6, "", False, 0)
                End If
                theApp.ResultArrays.Item(theApp.Name & "Msg").Clear(True, False)

                If mStartUpMode = 3 _
                Or mStartUpMode = 4 Then
                    'Don't adjust the data in this case.
                Else
                    ' In modes 3 and 4 the input is left as it is. Otherwise GetProperties must
                    ' succeed; on failure error 1700 is shown, the status window is closed and the
                    ' status is reset before returning. This return comes before EnableExcel is
                    ' touched and does not pass through ExitSub.
                    If GetProperties(theApp) = False Then

                        MsgBox(GetExecError(1700, "", mLanguage), MsgBoxStyle.Critical, "Aspen EDR")
                        If mShowStatusWindow = True Then
                            Dim e As New RunAppCompletedEventArgs(True)
                            OnClose(e)
                        End If

                        If Not mMainForm Is Nothing Then
                            mMainForm.SetStatusBarMsg("Ready", 0)
                        Else
                            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                            theApp.StatusMessage("Ready")
                        End If
                        Return
                    End If
                End If
            Case "Teams" 'If any of the teams/shellcylod data is zero throw warning "does not have enough data to execute"
                ' And binds tighter than Or, so this reads as (TEAMSEData and TEAMSVData both 0 or
                ' blank) or (ShlCylOD and ShlCylID both 0 or blank). Example: TEAMSEData "0" with
                ' TEAMSVData blank stops the run even when both diameters are set.
                If (theApp.Scalars.Item("TEAMSEData").szValue = "0" Or theApp.Scalars.Item("TEAMSEData").szValue = "") _
                And (theApp.Scalars.Item("TEAMSVData").szValue = "0" Or theApp.Scalars.Item("TEAMSVData").szValue = "") _
                Or (theApp.Scalars.Item("ShlCylOD").szValue = "0" Or theApp.Scalars.Item("ShlCylOD").szValue = "") _
                And (theApp.Scalars.Item("ShlCylID").szValue = "0" Or theApp.Scalars.Item("ShlCylID").szValue = "") Then
                    MsgBox("Shell & Tube Mechanical - Does not contain sufficient data to execute", MsgBoxStyle.Critical, "Aspen EDR")
                    If mShowStatusWindow = True Then
                        Dim e As New RunAppCompletedEventArgs(True)
                        OnClose(e)
                    End If
                    If Not mMainForm Is Nothing Then
                        mMainForm.SetStatusBarMsg("Ready", 0)
                    Else
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                        theApp.StatusMessage("Ready")
                    End If

                    Exit Sub
                End If
        End Select

        ' EnableExcel is restored in the success and error branches further down, and before the
        ' Teams abort jump. The early returns above happen before this line,
        ' so they have nothing to restore.
        theApp.BFDDoc = Nothing 'Invalidate the developing BFD
        Dim CurrentExcelFlag As Boolean 'To preserve Excel flag of application
        CurrentExcelFlag = theApp.EnableExcel
        theApp.EnableExcel = False  'disable until after run.
        DeleteTempFiles(theApp) 'Delete EngXX.1 file in temp folder before each execution
        ' EngFile starts as the temp folder path, and each branch appends its RunID. The
        ' extensions that follow name the files of one run: .BJT is written from the app, .BOU is
        ' read back as results, and .BJX is read as text results.
        PathIn = mPathName
        EngFile = mTempPath

        Select Case AppName
            Case "Hetran", "Contran"
                ' Hetran and Contran run in batch. The app is written to the .BJT file, the
                ' monitor is handed to LoadAppVB, and results come back from the .BOU file only
                ' when LoadAppVB returns 0.
                Dim oMon As New TascMonitor()
                oMon.ATVService = Me
                oMon.App = theApp
                RunID = GetUniqueName("HE")  'Create Unique run ID
                theApp.RunID = RunID    'RunID is used in the bex file etc. when a case is run from a simulator
                EngFile = EngFile & RunID
                SaveAppToEngFile(EngFile & ".BJT", theApp)
                If iOptPathItemNum > 0 Then
                    iOptPathOffset = theApp.Scalars.Item("OptPathOffset").Value("")
                Else
                    iOptPathOffset = 0
                End If
                ' The engine gets the item number plus the offset. For a full run both are 0. For
                ' example, rerunning item 3 with a stored OptPathOffset of 2 passes 5.
                retVal = LoadAppVB("HETRAN", retVal, PathIn, EngFile & ".BJT", "BATCH", CShort(iOptPathItemNum + iOptPathOffset), oMon)

                If retVal = 0 Then ' Check that it was run successfully.
                    LoadResultsFromFile(EngFile & ".BOU", theApp, iOptPathItemNum)
                    ' An empty arTotalPrice array after loading turns the run into error 1250,
                    ' even though LoadAppVB returned 0.
                    If theApp.ResultArrays.Item("arTotalPrice").GetSize() = 0 Then
                        'Application has failed
                        retVal = 1250
                    Else
                        MapTubeLayoutToInput(theApp)
                        ' On a full run, OptPathItemNum records how many path items came back (the
                        ' arTotalPrice size), and the results offset is copied into the input
                        ' scalars for later single-item reruns. On a rerun it records the
                        ' requested item instead.
                        If (iOptPathItemNum = 0) Then
                            theApp.ResultScalars.Item("OptPathItemNum").SetField(theApp.ResultArrays.Item("arTotalPrice").GetSize())
                            theApp.ResultStatus = 1
                            MapResultsToRecap(theApp, iOptPathItemNum)
                            theApp.Scalars.Item("OptPathOffset").SetField((theApp.ResultScalars.Item("OptPathOffset").Value("")))
                        Else
                            theApp.ResultScalars.Item("OptPathItemNum").SetField(iOptPathItemNum)
                            theApp.ResultStatus = 1
                            MapResultsToRecap(theApp, iOptPathItemNum)
                        End If

                        ' The BEX structure is pointed at the per-run .BEX file in the temp
                        ' folder, named after RunID.
                        DirectCast(theApp.Objects.Item("BEXStructure").Value, ATVINTERFACESLib.IATVObject).SetProperty("BexFilename", GetTempPath() & theApp.RunID & ".BEX")
                    End If
                End If
            Case "Tasc"
                ' Tasc runs in-process through theApp.Engine instead of LoadAppVB. Nothing in this
                ' branch changes retVal before the check below, so success is judged only from
                ' arTotalPrice after TransferResults.
                RunID = GetUniqueName("TA")
                theApp.RunID = RunID

                If iOptPathItemNum > 0 Then
                    iOptPathOffset = theApp.Scalars.Item("OptPathOffset").Value("")
                Else
                    iOptPathOffset = 0
                End If

                'Create new monitor
                Dim oMon As New TascMonitor()
                ' The monitor writes engine messages into the TascMsg array prepared above.
                oMon.MessageArray = theApp.ResultArrays.Item("TascMsg")
                oMon.ATVService = Me
                oMon.App = theApp

                Dim objMainTubeLayout As ATVINTERFACESLib.ATVPersistence
                Dim objTubeLayout As ATVINTERFACESLib.ATVPersistence
                Dim aXMLString As String = ""
                Dim eTubeLayout As IEDRTubeLayout
                Dim theGroup As _IDataGroup

                ' On a first launch the input TubeLayout is serialised to XML, the results layout
                ' group is reset and reloaded from that XML, and the engine's tube layout root is
                ' bound to the results group. Later simulator calls reuse whatever the first run
                ' left there.
                If (isFirstLaunch) Then  'Load tube layout only once during simulation, then reuse what has been resulted in 1st run.
                    'Data gets cleared and reloaded later, so take a backup and reload
                    objMainTubeLayout = theApp.Objects.Item("TubeLayout")
                    aXMLString = objMainTubeLayout.SaveToXMLString()

                    'tube layout should be cleared before loading from xml in simulation case.
                    theGroup = DirectCast(theApp.Objects.Item("ResultsTubeLayout").Value, ATVINTERFACESLib.IATVObject).GetProperty("DBS2Exchanger")
                    theGroup.Reset(True)
                    theGroup = Nothing

                    objMainTubeLayout = theApp.Objects.Item("ResultsTubeLayout")
                    objMainTubeLayout.LoadFromXMLString(aXMLString)
                    objMainTubeLayout = Nothing
                    aXMLString = ""

                    'Load the Tube Layout DBS object from the App.
                    eTubeLayout = theApp.Engine.TubeLayout
                    If Not eTubeLayout Is Nothing Then
                        Try
                            ' A failure to bind the root group is ignored, and execution goes
                            ' ahead with the engine layout as it was.
                            eTubeLayout.RootGroup = DirectCast(theApp.Objects.Item("ResultsTubeLayout").Value, ATVINTERFACESLib.IATVObject).GetProperty("DBS2Exchanger")
                        Catch ex As Exception
                            'Do nothing for now.
                        End Try
                    End If
                End If
                If theApp.Scalars.Item("BEXFilename") Is Nothing Then
                    'Legacy template add variable
                    theApp.Scalars.Add(theApp, "", "BEXFilename", "", 3, "", False, 0)
                End If
                ' BEXFilename gets the same temp-folder .BEX name that is later set on
                ' BEXStructure after a successful first launch.
                theApp.Scalars.Item("BEXFilename").szValue = GetTempPath() & theApp.RunID & ".BEX"
                theApp.TransferData()  'Tasc application needs to be reloaded to get the updated unit information.

                If mShowStatusWindow = True Then
                    Dim e As New SendAppEventArgs(theApp)
                    ' With the status window on, listeners receive the app just before execution
                    ' starts.
                    OnSendApp(e)
                End If

                Try
                    ' A ThreadAbortException disables running and clears ResultStatus. Any other
                    ' exception is caught, its text is shown, and when the low byte of Err.Number
                    ' is 70 the app is also marked unlicensed; the code then goes on to
                    ' TransferResults.
                    theApp.Engine.Execute(oMon)
                Catch ex As Threading.ThreadAbortException
                    theApp.EnableRun = False
                    theApp.ResultStatus = 0
                    oMon = Nothing
                Catch ex As Exception
                    MsgBox("Encountered an exception. This needs to be converted to a description!" + Constants.vbNewLine +
                               "Error number: " + Err.Number.ToString + Constants.vbNewLine +
                               "Err.Number And &HFF = " + (Err.Number And Byte.MaxValue).ToString + Constants.vbNewLine + Constants.vbNewLine +
                               ex.ToString)

                    If (Err.Number And Byte.MaxValue) = 70 Then
                        theApp.EnableRun = False
                        theApp.Licensed = False
                    End If
                End Try
                ' Results are pulled from the engine into the app after the Execute attempt. First
                ' launches also rerun CheckData, and OptPathCaseNum is reset to 0 on every call.
                theApp.TransferResults()
                If isFirstLaunch Then
                    theApp.CheckData(False)
                End If
                theApp.Scalars.Item("OptPathCaseNum").Value("") = 0  'reset case num
                oMon = Nothing

                'mapping is done before the message text file is loaded
                If retVal = 0 Then
                    If theApp.ResultArrays.Item("arTotalPrice").GetSize() = 0 Then
                        retVal = 1250

                        'Application has failed
                        If (StartUpMode = 4) Then
                            Dim ErrDescription As String
                            Dim ErrSource As String

                            theApp.Engine.GetErrorMsg(ErrDescription, ErrSource)
                            If StrComp(ErrSource, "No Error Descriptions available", CompareMethod.Binary) = 0 Then Exit Select
                            If Not ErrSource.Contains("TR_PML_") Then
                                Dim dlgSLMError As Interop.SLMErrorDialogLib.SLMCommonErrorDialogObject = New Interop.SLMErrorDialogLib.SLMCommonErrorDialogObjectClass
                                If dlgSLMError Is Nothing Then
                                    MsgBox(String.Format(Localization.ShellApp.msg_FailedLicense, ErrDescription),
                                           MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Aspen EDR")
                                Else
                                    dlgSLMError.Display(ErrDescription, ErrSource)
                                End If
                                theApp.EnableRun = False
                                theApp.Licensed = False
                            End If
                        End If
                    Else
                        ' After a successful first launch, the results tube layout is copied back
                        ' into the input TubeLayout through XML, and the engine layout is flagged
                        ' as past its first run. BEXStructure then receives both the .BEX path and
                        ' the layout XML.
                        If isFirstLaunch Then
                            'Copy the results tube layout back into the input tube layout
                            objMainTubeLayout = theApp.Objects.Item("ResultsTubeLayout")
                            aXMLString = objMainTubeLayout.SaveToXMLString()
                            theGroup = DirectCast(theApp.Objects.Item("TubeLayout").Value, ATVINTERFACESLib.IATVObject).GetProperty("DBS2Exchanger")
                            theGroup.Reset(True)
                            theGroup = Nothing
                            objTubeLayout = theApp.Objects.Item("TubeLayout")
                            objTubeLayout.LoadFromXMLString(aXMLString)
                            objTubeLayout = Nothing

                            If eTubeLayout IsNot Nothing Then eTubeLayout.FirstRun = False
                            DirectCast(theApp.Objects.Item("BEXStructure").Value, ATVINTERFACESLib.IATVObject).SetProperty("BexFilename", GetTempPath() & theApp.RunID & ".BEX")
                            DirectCast(theApp.Objects.Item("BEXStructure").Value, ATVINTERFACESLib.IATVObject).SetProperty("TubeLayoutXML", aXMLString)
                            objMainTubeLayout = Nothing
                            aXMLString = ""
                        End If

                        ' This is the same bookkeeping as Hetran, except that recap mapping
                        ' happens only on a first launch, so repeat simulator calls leave the
                        ' recap as it is.
                        If iOptPathItemNum = 0 Then
                            theApp.ResultScalars.Item("OptPathItemNum").SetField(theApp.ResultArrays.Item("arTotalPrice").GetSize())
                            theApp.ResultStatus = 1
                            If isFirstLaunch Then MapResultsToRecap(theApp, iOptPathItemNum)
                            theApp.Scalars.Item("OptPathOffset").SetField((theApp.ResultScalars.Item("OptPathOffset").Value("")))
                        Else
                            theApp.ResultScalars.Item("OptPathItemNum").SetField(iOptPathItemNum)
                            theApp.ResultStatus = 1
                            If isFirstLaunch Then MapResultsToRecap(theApp, iOptPathItemNum)
                        End If
                    End If
                End If

            ' Aerotran follows the Hetran batch path, but judges success from arTotPrice and does
            ' not map the tube layout or set the BEX path.
            Case "Aerotran"
                'Create new monitor
                Dim oMon As New TascMonitor()
                oMon.ATVService = Me
                oMon.App = theApp
                RunID = GetUniqueName("AE")  'Create Unique run ID
                theApp.RunID = RunID
                EngFile = EngFile & RunID
                SaveAppToEngFile(EngFile & ".BJT", theApp)
                If iOptPathItemNum > 0 Then
                    iOptPathOffset = theApp.Scalars.Item("OptPathOffset").Value("")
                Else
                    iOptPathOffset = 0
                End If
                retVal = LoadAppVB("AEROTRAN", retVal, PathIn, EngFile & ".BJT", "BATCH", CShort(iOptPathItemNum + iOptPathOffset), oMon)

                If retVal = 0 Then ' Check that it was run successfully.
                    LoadResultsFromFile(EngFile & ".BOU", theApp, iOptPathItemNum)
                    If theApp.ResultArrays.Item("arTotPrice").GetSize() = 0 Then
                        retVal = 1250

                        'Application has failed
                    Else

                        If (iOptPathItemNum = 0) Then
                            theApp.ResultScalars.Item("OptPathItemNum").SetField(theApp.ResultArrays.Item("arTotPrice").GetSize())
                            theApp.ResultStatus = 1
                            MapResultsToRecap(theApp, iOptPathItemNum)
                            theApp.Scalars.Item("OptPathOffset").SetField((theApp.ResultScalars.Item("OptPathOffset").Value("")))
                        Else
                            theApp.ResultScalars.Item("OptPathItemNum").SetField(iOptPathItemNum)
                            theApp.ResultStatus = 1
                            MapResultsToRecap(theApp, iOptPathItemNum)
                        End If
                    End If
                End If
            ' Acol runs in-process like Tasc and then also reads the .BOU file. Execute does not
            ' change retVal, so once execution returns, the .BOU load always follows
            ' TransferResults.
            Case "Acol"
                Dim oMon As TascMonitor

                RunID = GetUniqueName("AC")
                theApp.RunID = RunID
                EngFile = EngFile & RunID
                If iOptPathItemNum > 0 Then
                    iOptPathOffset = theApp.Scalars.Item("OptPathOffset").Value("")
                Else
                    iOptPathOffset = 0
                End If

                'Create new monitor
                oMon = New TascMonitor()
                theApp.TransferData() 'Acol input file needs to be reloaded ..
                oMon.MessageArray = theApp.ResultArrays.Item("AcolMsg")
                oMon.ATVService = Me
                oMon.App = theApp


                ' Unlike Tasc, OnSendApp is raised here whether or not the status window is shown.
                OnSendApp(New SendAppEventArgs(theApp))
                Try
                    theApp.Engine.Execute(oMon)
                Catch tae As Threading.ThreadAbortException
                    theApp.EnableRun = False
                    theApp.ResultStatus = 0
                    oMon = Nothing

                Catch ex As Exception
                    MsgBox("Encountered an exception. This needs to be converted to a description!" + Constants.vbNewLine +
                               "Error number: " + Err.Number.ToString + Constants.vbNewLine +
                               "Err.Number And &HFF = " + (Err.Number And Byte.MaxValue).ToString + Constants.vbNewLine + Constants.vbNewLine +
                               ex.ToString)
                    If (Err.Number And Byte.MaxValue) = 70 Then
                        theApp.EnableRun = False
                        theApp.Licensed = False
                    End If
                End Try

                theApp.TransferResults()
                If isFirstLaunch Then
                    theApp.CheckData(False)
                End If
                oMon = Nothing
                If retVal = 0 Then
                    LoadResultsFromFile(EngFile & ".BOU", theApp, iOptPathItemNum)

                    If theApp.ResultArrays.Item("arTotPrice").GetSize() = 0 Then
                        retVal = 1250

                        'Application has failed
                    Else

                        If (iOptPathItemNum = 0) Then
                            theApp.ResultScalars.Item("OptPathItemNum").SetField(theApp.ResultArrays.Item("arTotPrice").GetSize())
                            theApp.ResultStatus = 1
                            'Mapping to recap is skipped when the run comes from a simulator.
                            If Not (mStartUpMode = 4) And Not (mStartUpMode = 3) Then
                                MapResultsToRecap(theApp, iOptPathItemNum)
                            End If
                            theApp.Scalars.Item("OptPathOffset").SetField((theApp.ResultScalars.Item("OptPathOffset").Value("")))
                        Else
                            theApp.ResultScalars.Item("OptPathItemNum").SetField(iOptPathItemNum)
                            theApp.ResultStatus = 1
                            'Mapping to recap is skipped when the run comes from a simulator.
                            If Not (mStartUpMode = 4) And Not (mStartUpMode = 3) Then
                                MapResultsToRecap(theApp, iOptPathItemNum)
                            End If
                        End If
                    End If
                End If
            Case "Aple"
                ' These apps share RunHtfsApplication, which is given the RunID prefix and the
                ' name of the message array prepared earlier. CoilWound passes the same PL prefix
                ' as PlateFin.
                RunHtfsApplication(theApp, iOptPathItemNum, retVal, EngFile, "AP", "ApleMsg")
                If isFirstLaunch Then
                    theApp.CheckData(False)
                End If
            Case "Fire"
                RunHtfsApplication(theApp, iOptPathItemNum, retVal, EngFile, "FI", "FireMsg")
                If isFirstLaunch Then
                    theApp.CheckData(False)
                End If
            Case "PlateFin"
                RunHtfsApplication(theApp, iOptPathItemNum, retVal, EngFile, "PL", "PlateFinMsg")
                If isFirstLaunch Then
                    theApp.CheckData(False)
                End If
            Case "CoilWound"
                RunHtfsApplication(theApp, iOptPathItemNum, retVal, EngFile, "PL", "CoilWoundMsg")
                If isFirstLaunch Then
                    theApp.CheckData(False)
                End If

            ' Teams runs in-process, but the .BJT file is still written first, and the engine is
            ' given a file name built from it.
            Case "Teams"
                RunID = GetUniqueName("TE")
                theApp.RunID = RunID
                EngFile = EngFile & RunID

                ' DesCode is kept in theScalar for the engine file-name suffix built inside the
                ' Try below.
                theScalar = theApp.Scalars.Item("DesCode")

                ' NozzleSizeSpecType is copied from the service setting before the app is saved,
                ' so the .BJT file carries it.
                theApp.Scalars.Item("NozzleSizeSpecType").Value("") = mNozzleSizeSpecType

                SaveAppToEngFile(EngFile & ".BJT", theApp)
                Dim oMon As New TascMonitor()
                ' Teams uses the TascMsg array name as well; the array is created if missing and
                ' then emptied.
                If theApp.ResultArrays.Item("TascMsg") Is Nothing Then
                    theApp.ResultArrays.Add(theApp, "", 0, "TascMsg", "", 6, "", False, 0)
                End If
                theApp.ResultArrays.Item("TascMsg").Clear(True, False)
                oMon.MessageArray = theApp.ResultArrays.Item("TascMsg")
                oMon.ATVService = Me
                oMon.App = theApp
                '*****************************************************
                'Data gets cleared later, so take a backup and reload
                Dim objMainTubeLayout As ATVINTERFACESLib.ATVPersistence
                Dim aXMLString As String = ""
                Dim eTubeLayout As IEDRTubeLayout

                ' The input TubeLayout is copied into ResultsTubeLayout through XML on every Teams
                ' run, not only on first launches as in Tasc.
                objMainTubeLayout = theApp.Objects.Item("TubeLayout")
                aXMLString = objMainTubeLayout.SaveToXMLString()
                Dim theGroup As _IDataGroup

                theGroup = DirectCast(theApp.Objects.Item("ResultsTubeLayout").Value, ATVINTERFACESLib.IATVObject).GetProperty("DBS2Exchanger")
                theGroup.Reset(True)
                theGroup = Nothing
                objMainTubeLayout = theApp.Objects.Item("ResultsTubeLayout")
                objMainTubeLayout.LoadFromXMLString(aXMLString)
                objMainTubeLayout = Nothing
                aXMLString = ""

                'Load the Tube Layout DBS object from the App.
                eTubeLayout = theApp.Engine.TubeLayout
                If Not eTubeLayout Is Nothing Then
                    Try
                        eTubeLayout.RootGroup = DirectCast(theApp.Objects.Item("ResultsTubeLayout").Value, ATVINTERFACESLib.IATVObject).GetProperty("DBS2Exchanger")
                    Catch ex As Exception
                        'Do nothing for now.
                    End Try
                End If

                If theApp.Scalars.Item("BEXFilename") Is Nothing Then
                    'Legacy template does not have this variable
                    theApp.Scalars.Add(theApp, "", "BEXFilename", "", 3, "", False, 0)
                End If
                theApp.Scalars.Item("BEXFilename").szValue = GetTempPath() & theApp.RunID & ".BEX"

                '*****************************************************
                theApp.TransferData()  'Teams read in the data differently.
                OnSendApp(New SendAppEventArgs(theApp))

                Try
                    ' The file name ends with .BJT followed by the item number plus DesCode; for
                    ' example, item 0 and DesCode 2 give the suffix .BJT2. A TeamsRunMode that
                    ' does not parse as an integer leaves teamsRunMode at 0 for the monitor.
                    theApp.Engine.SetFileName(EngFile & ".BJT" & CStr(iOptPathItemNum + theScalar.Value("")))
                    Integer.TryParse(theApp.Scalars.Item("TeamsRunMode").szValue, teamsRunMode)
                    oMon.mTeamsRunMode = teamsRunMode
                    theApp.Engine.Execute(oMon)
                Catch ex As Threading.ThreadAbortException
                    theApp.EnableRun = False
                    theApp.ResultStatus = 0
                    oMon = Nothing
                Catch ex As Exception
                    MsgBox("Encountered an exception. This needs to be converted to a description!" + Constants.vbNewLine +
                               "Error number: " + Err.Number.ToString + Constants.vbNewLine +
                               "Err.Number And &HFF = " + (Err.Number And Byte.MaxValue).ToString + Constants.vbNewLine + Constants.vbNewLine +
                               ex.ToString)
                    If (Err.Number And Byte.MaxValue) = 70 Then
                        theApp.EnableRun = False
                        theApp.Licensed = False
                    End If
                End Try

                theApp.TransferResults()

                If retVal = 0 Then
                    ' Results are loaded for item 0 whatever iOptPathItemNum is.
                    LoadResultsFromFile(EngFile & ".BOU", theApp, 0)
                    Dim cacbool As Boolean = False
                    ' When the calculation was aborted, this jumps to ExitSub with error 0 and
                    ' skips the .BJX load, the tube layout copy, the BEX path and the refresh.
                    ' EnableExcel is put back to its earlier value.
                    modTeamsHelper.CleanTeamsIfCalcAbort(theApp, cacbool)
                    If (cacbool = True) Then
                        theApp.EnableExcel = CurrentExcelFlag
                        theApp.IsDirty = True
                        theApp.IsMatch = True
                        mExecErrorNum = 0
                        GoTo ExitSub
                    End If
                    LoadResultsTextFile(EngFile & ".BJX", theApp)
                    MapTubeLayoutToInput(theApp)
                    Dim aXMLStringtl As String
                    Dim thetlGroup As _IDataGroup
                    Dim resultTL As ATVINTERFACESLib.ATVPersistence
                    resultTL = theApp.Objects.Item("ResultsTubeLayout")
                    aXMLStringtl = resultTL.SaveToXMLString()
                    ' Only when TubeLayoutOption is 0 is the results layout copied back into the
                    ' input TubeLayout and the engine layout marked as past its first run.
                    ' Otherwise the input layout keeps its pre-run content.
                    If (theApp.Scalars.Item("TubeLayoutOption").Value("") = 0) Then
                        thetlGroup = DirectCast(theApp.Objects.Item("TubeLayout").Value, ATVINTERFACESLib.IATVObject).GetProperty("DBS2Exchanger")
                        thetlGroup.Reset(True)
                        thetlGroup = Nothing
                        resultTL = theApp.Objects.Item("TubeLayout")
                        resultTL.LoadFromXMLString(aXMLStringtl)
                        resultTL = Nothing
                        If Not eTubeLayout Is Nothing Then
                            eTubeLayout.FirstRun = False
                        End If
                    End If
                    DirectCast(theApp.Objects.Item("BEXStructure").Value, ATVINTERFACESLib.IATVObject).SetProperty("BexFilename", GetTempPath() & theApp.RunID & ".BEX")
                End If

                ' CCCheck runs after result loading, whatever retVal is.
                If Not theApp.ATVBrowser Is Nothing Then
                    theApp.ATVBrowser.CCCheck()
                End If
            Case "Teamsc"
                Dim oMon As New TascMonitor()
                oMon.ATVService = Me
                oMon.App = theApp
                RunID = GetUniqueName("TC")
                ' RunIDs for these apps are cut to at most 8 characters before being used in file
                ' names.
                If RunID.Length > 8 Then
                    RunID = RunID.Substring(0, 8)
                End If
                theApp.RunID = RunID
                EngFile = EngFile & RunID
                theScalar = theApp.Scalars.Item("DesCode")
                SaveAppToEngFile(EngFile & ".BJT", theApp)
                ' Teamsc passes 10 plus DesCode as the option number instead of a path item; for
                ' example, DesCode 1 gives 11.
                retVal = LoadAppVB("TEAMS", retVal, PathIn, EngFile & ".BJT", "BATCH", 10 + theScalar.Value(""), oMon)
                If retVal = 0 Then
                    LoadResultsFromFile(EngFile & ".BOU", theApp, 0)
                    LoadResultsTextFile(EngFile & ".BJX", theApp)
                End If

            Case "Props"
                Dim oMon As New TascMonitor()
                oMon.ATVService = Me
                oMon.App = theApp
                RunID = GetUniqueName("PR")
                If RunID.Length > 8 Then
                    RunID = RunID.Substring(0, 8)
                End If
                theApp.RunID = RunID
                EngFile = EngFile & RunID
                SaveAppToEngFile(EngFile & ".BJT", theApp)
                retVal = LoadAppVB("PROPS", retVal, PathIn, EngFile & ".BJT", "BATCH", iOptPathItemNum, oMon)
                If retVal = 0 Then
                    LoadResultsFromFile(EngFile & ".BOU", theApp, 0)
                End If

            Case "Ensea"
                Dim oMon As New TascMonitor()
                oMon.ATVService = Me
                oMon.App = theApp
                RunID = GetUniqueName("EN")
                If RunID.Length > 8 Then
                    RunID = RunID.Substring(0, 8)
                End If
                theApp.RunID = RunID
                EngFile = EngFile & RunID
                SaveAppToEngFile(EngFile & ".BJT", theApp)
                retVal = LoadAppVB("ENSEA", retVal, PathIn, EngFile & ".BJT", "BATCH", iOptPathItemNum, oMon)
                If retVal = 0 Then
                    LoadResultsFromFile(EngFile & ".BOU", theApp, 0)
                    'Fill in the TubeLayout data for modification in BFD
                    MapTubeLayoutToInput(theApp)
                End If
            Case "Qchex"
                Dim oMon As New TascMonitor()
                oMon.ATVService = Me
                oMon.App = theApp
                RunID = GetUniqueName("QC")
                If RunID.Length > 8 Then
                    RunID = RunID.Substring(0, 8)
                End If
                theApp.RunID = RunID
                EngFile = EngFile & RunID
                SaveAppToEngFile(EngFile & ".BJT", theApp)
                retVal = LoadAppVB("QCHEX", retVal, PathIn, EngFile & ".BJT", "BATCH", iOptPathItemNum, oMon)
                If retVal = 0 Then
                    LoadResultsFromFile(EngFile & ".BOU", theApp, 0)
                End If
            Case "Metals"
                Dim oMon As New TascMonitor()
                oMon.ATVService = Me
                oMon.App = theApp
                RunID = GetUniqueName("ME")
                If RunID.Length > 8 Then
                    RunID = RunID.Substring(0, 8)
                End If
                theApp.RunID = RunID
                EngFile = EngFile & RunID
                SaveAppToEngFile(EngFile & ".BJT", theApp)
                retVal = LoadAppVB("METALS", retVal, PathIn, EngFile & ".BJT", "BATCH", iOptPathItemNum, oMon)
                If retVal = 0 Then
                    LoadResultsFromFile(EngFile & ".BOU", theApp, 0)
                End If
            Case "Plextran", "Distill", "Compump"
                Dim oMon As New TascMonitor()
                oMon.ATVService = Me
                oMon.App = theApp
                RunID = GetUniqueName("DU")
                theApp.RunID = RunID
                EngFile = EngFile & RunID
                SaveAppToEngFile(EngFile & ".BJT", theApp)
                ' The engine name is the app name in upper case, for example Compump becomes
                ' COMPUMP. Results are always mapped to the recap for item 0.
                retVal = LoadAppVB(UCase(AppName), retVal, PathIn, EngFile & ".BJT", "BATCH", iOptPathItemNum, oMon)
                If retVal = 0 Then
                    LoadResultsFromFile(EngFile & ".BOU", theApp, 0)
                    MapResultsToRecap(theApp, 0)
                End If

        End Select

        ' Any positive retVal is an error, but ResultStatus is still set to 1 and the view
        ' refreshed. ResultFormAfterRun is held empty during the refresh and restored afterwards.
        ' A retVal of zero or below takes the success branch.
        If retVal > 0 Then
            theApp.ResultStatus = 1
            Dim tmpFormAfter As String = theApp.ResultFormAfterRun
            theApp.ResultFormAfterRun = ""
            theApp.RefreshOnCalculation()
            theApp.ResultFormAfterRun = tmpFormAfter
            theApp.EnableExcel = CurrentExcelFlag
            mExecErrorNum = retVal
        Else
            ' On success the app is marked dirty and matched and refreshed. EnableExcel is
            ' restored to its pre-run value before RefreshExcel and RefreshExcelGear run.
            Dim _app As ATVApp = theApp
            _app.ResultStatus = 1
            _app.IsDirty = True
            _app.IsMatch = True
            _app.RefreshOnCalculation()
            _app.EnableExcel = CurrentExcelFlag
            _app.RefreshExcel()
            _app.RefreshExcelGear()
            _app = Nothing
            mExecErrorNum = 0
        End If
' This label is reached by falling through and by the GoTo jumps from the execution-control check
' and the Teams abort. Apps not listed in the run Select also arrive with retVal 0, after taking
' the success branch above.
ExitSub:
        'Raise run finished before completing the run.
        theApp.RaiseRunFinished()

        ' Error dialogs appear only for interactive runs: a positive retVal, the status window on,
        ' and startup mode 0. Otherwise, when a main form exists, the run menu is enabled
        ' according to ResultStatus.
        If retVal > 0 And mShowStatusWindow = True And mStartUpMode = 0 Then
            If retVal = 1012 Then
                Dim ErrString As String = Space(256)
                ' GetLMMessage fills the 256-character buffer and returns the used length i, so
                ' Mid keeps only the first i characters. The GetLMStatus value is placed between
                ' the error text and that message.
                i = GetLMMessage(ErrString)
                ErrStr = GetExecError(retVal, "", mLanguage) & vbNewLine & vbNewLine & "Status = " & GetLMStatus() & vbNewLine & Mid(ErrString, 1, i)
                MsgBox(ErrStr, MsgBoxStyle.Critical, "Aspen EDR")
            ElseIf retVal = 1600 Then
                ' Error 1600 is prefixed with the display text of the PlateProgMode scalar.
                ErrStr = theApp.Scalars("PlateProgMode").Text & GetExecError(retVal, "", mLanguage)
                MsgBox(ErrStr, MsgBoxStyle.Critical, "Aspen EDR")
            Else
                ErrStr = GetExecError(retVal, "", mLanguage)
                MsgBox(ErrStr, MsgBoxStyle.Critical, "Aspen EDR")
            End If
        ElseIf Not mMainForm Is Nothing Then
            mMainForm.EnableRunMenu(theApp.Name, theApp.ResultStatus <> 0)
        End If
        If mShowStatusWindow = True Then
            ' A nonzero CloseStatusForm setting asks listeners to close the status window when the
            ' run completes.
            Dim closeStatus As New RunAppCompletedEventArgs(If(ConfigHelper.GetConfigHeper().SettingsSection.Settings.CloseStatusForm <> 0, True, False))
            OnRunAppCompleted(closeStatus)
        End If

        If Not mMainForm Is Nothing Then
            mMainForm.SetStatusBarMsg("Ready", 0)
        Else
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            ' Without a main form the cursor is reset, and the status message reports
            ' mExecErrorNum. For example, it shows ErrorCode: 1250 for an empty price array, or -1
            ' after a blocked run.
            If mExecErrorNum = 0 Then
                theApp.StatusMessage("Ready")
            Else
                theApp.StatusMessage("Error occurred during the calculation! ErrorCode: " & CStr(mExecErrorNum))
            End If
        End If

        theApp = Nothing

    End Sub


End Class
