' Runs data checks for an application object that is selected by its Name: empty scalars that are
' still at their default source are restored, inputs go to the Engine, and Engine.CheckData runs.
' After that, the UI dispatcher action is queued and DataChecked is raised. AsyncCheckData runs
' checks on a background task and merges calls that arrive during a run into one more pass, using
' _AsyncCheckIsRunning and _RecallAsyncCheckData. CheckData callers on other threads spin until
' that task ends. The remaining members forward tab and stream notices to every browser in
' mBrowsers, derive array element statuses, copy composition and component data between sets, and
' write log dumps.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ATVDataExchanger
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports ATVInterfacesVB
Imports System.Threading

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVApp
    Implements INotifyPropertyChanged

    Public Function AsyncCheckData(Optional ByVal SuppressEvents As Boolean = False) As Integer Implements ATVInterfacesVB.IATVApp.AsyncCheckData
        ' While a run is active, only the recall flag is set, so any number of calls during one
        ' run cause a single extra pass.
        If _AsyncCheckIsRunning Then
            _RecallAsyncCheckData = True
        Else
            ' For Tasc with TubeInsertType "7", or Acol with EnhanceTypeTS "5", the check is
            ' queued on the WPF dispatcher instead of the background task; with no WPF
            ' Application, no check runs at all.
            Dim bForceCheck As Object
            bForceCheck = False
            If Name = "Tasc" Then
                'For TASC shell tube RepConds iteration has to be done synchrounously with CheckData
                If Scalars("TubeInsertType").szValue = "7" Then bForceCheck = True

            ElseIf Name = "Acol" Then
                'For Aircooler Solve Exit Temp iteration has to be done synchrounously with CheckData
                If Scalars("EnhanceTypeTS").szValue = "5" Then bForceCheck = True
            End If
            If CBool(bForceCheck) Then
                If (Not System.Windows.Application.Current Is Nothing) Then
                    System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub() CheckData(False))
                End If

            Else
                ' The background task checks once, and again for each call that arrived while it
                ' ran (those only set the recall flag).
                _AsyncCheckIsRunning = True
                ' The recall flag is cleared before each pass, so a call that arrives during
                ' CheckData sets it again and the loop repeats.
                Task.Factory.StartNew(Sub()
                                          Dim bSuppressEvent As Boolean
                                          ' Recording this thread lets CheckData skip its spin
                                          ' wait here; the running flag is cleared only after the
                                          ' loop, so waiting on it from this thread would never
                                          ' end.
                                          AsyncCheckThread = Thread.CurrentThread
                                          Do
                                              _RecallAsyncCheckData = False
                                              bSuppressEvent = SuppressEvents
                                              CheckData(SuppressEvents:=bSuppressEvent)
                                          Loop While _RecallAsyncCheckData
                                          AsyncCheckThread = Nothing
                                          _AsyncCheckIsRunning = False
                                      End Sub)

            End If

        End If

    End Function

    Public Function CheckData(Optional ByVal SuppressEvents As Boolean = False) As Integer Implements ATVInterfacesVB.IATVApp.CheckData
        ' Another caller waits until the background check has ended.
        If _AsyncCheckIsRunning AndAlso Thread.CurrentThread IsNot AsyncCheckThread Then
            ' SpinUntil has no timeout, so the caller, possibly the UI thread, blocks through
            ' every pass of the background loop, including recall passes.
            SpinWait.SpinUntil(Function() Not _AsyncCheckIsRunning)
        End If

        Dim bStatus As Boolean
        Dim bDoCheck As Boolean

        ' Only these names reach the Engine; any other name goes straight to the dispatcher action
        ' and the event below.
        Select Case mName
            Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "Teams", "CoilWound"

                m_IgnoreIsDirty = True
                Dim scalar As ATVScalar
                'set initial value for undefined default false variable
                If Scalars.Count > 0 Then
                    For Each scalar In Scalars
                        ' SetField may change the scalar's Source, so Source is put back to
                        ' default afterwards and the scalar still counts as defaulted.
                        If scalar.Source = ATVDataSource.ATVDS_DEFAULT Then
                            If scalar.szValue = "" Then
                                scalar.SetField(scalar.InitialValue)
                                If Not scalar.Source = ATVDataSource.ATVDS_DEFAULT Then
                                    scalar.Source = ATVDataSource.ATVDS_DEFAULT
                                End If
                            End If

                        End If
                    Next
                End If

                ' For these four names, default-sourced entries of NumberOfCurves up to its last
                ' non-empty element are blanked; a non-empty size of 0 skips the loop.
                Select Case mName
                    Case "Aple", "Fire", "PlateFin", "CoilWound"
                        Dim iSize As Short
                        iSize = CShort(Arrays("NumberOfCurves").GetNonEmptySize)

                        For i As Short = 1 To iSize
                            If Arrays("NumberOfCurves").Source(i) = ATVDataSource.ATVDS_DEFAULT Then
                                Arrays("NumberOfCurves").SetField("", i)
                            End If
                        Next i
                End Select

                SetUndefined()
                ' PFFileName elements 2 to 4 hold the document name and two names derived by
                ' dropping its last four characters: "job.EDR" becomes "job.psf" and "job.mui".
                If mName = "PlateFin" Or mName = "CoilWound" Then
                    Dim sFName As String
                    sFName = mService.GetFullFileName
                    mArrays("PFFileName").szValues(2) = sFName
                    If Len(sFName) > 0 Then
                        mArrays("PFFileName").szValues(3) = VB.Left(sFName, Len(sFName) - 4) & ".psf"
                        mArrays("PFFileName").szValues(4) = VB.Left(sFName, Len(sFName) - 4) & ".mui"
                    End If
                End If
                ' A ThreadAbortException is swallowed silently and other exceptions are shown in a
                ' message box; either way the method goes on to Engine.CheckData.
                Try
                    bStatus = Engine.TransferData(CType(mScalars, ATVInterfacesVB.IATVScalars), CType(mArrays, ATVInterfacesVB.IATVArrays))

                Catch ex As System.Threading.ThreadAbortException
                Catch ex As Exception
                    MsgBox("Fatal Error in ATVApp.CheckData: Function Engine.TransferData threw exception: " & ex.Message)

                End Try

                ' mDoCheck is forced True only for the Engine check, and the caller's value is
                ' restored afterwards.
                bDoCheck = mDoCheck
                mDoCheck = True
                Try
                    bStatus = Engine.CheckData(CType(mScalars, ATVInterfacesVB.IATVScalars), CType(mArrays, ATVInterfacesVB.IATVArrays))
                Catch ex As System.Threading.ThreadAbortException
                Catch ex As Exception
                    MsgBox("Fatal Error in ATVApp.CheckData: Function Engine.CheckData threw exception: " & ex.Message)

                End Try
                SetIntialValue()
                mDoCheck = bDoCheck

                m_IgnoreIsDirty = False

        End Select

        ' CheckDataAction is queued on the UI dispatcher, so it runs after this method and on the
        ' UI thread even when the check ran on the background task; it is tested for Nothing when
        ' it runs, not when it is queued.
        If Not IsNothing(System.Windows.Application.Current) Then
            System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                          If CheckDataAction IsNot Nothing Then
                                                                              CheckDataAction.Invoke()
                                                                          End If
                                                                      End Sub)
        End If

        ' DataChecked is raised on the calling thread, which may be the background task.
        If SuppressEvents = False Then FireDataChecked()

    End Function

    ''' <summary>
    ''' Each browser receives the inverse of New_Value; when New_Value is False, the control is also
    ''' enabled with that same inverse, True. The calls are late-bound on Object.
    ''' </summary>
    Public Sub HideTab(ByVal formname As String, Optional ByVal ControlName As String = "", Optional ByVal TabIndex As Short = -1, Optional ByVal New_Value As Boolean = True) Implements IATVApp.HideTab
        Dim oBrowser As Object
        If mBrowsers Is Nothing Then Exit Sub

        For Each oBrowser In mBrowsers
            oBrowser.HideTab(formname, ControlName, TabIndex, Not New_Value)

            If New_Value = False Then oBrowser.EnableControl(formname, ControlName, TabIndex, Not New_Value)
        Next oBrowser
    End Sub

    ''' <summary>
    ''' Asks every browser to show tab iTab of the form; no value is ever assigned, so the result is
    ''' Nothing.
    ''' </summary>
    Public Function ShowTab(ByRef formname As String, Optional ByRef iTab As Short = 1) As Object Implements IATVApp.ShowTab
        Dim oBrowser As Object

        If mBrowsers Is Nothing Then Exit Function

        For Each oBrowser In mBrowsers
            oBrowser.ShowTab(formname, iTab)

        Next oBrowser

    End Function

    ''' <summary>
    ''' For Tasc and Acol, the composition arrays of both sides are rebuilt from the selected
    ''' database before the Engine transfer. Teams is not in the transfer list here, unlike
    ''' CheckData.
    ''' </summary>
    Public Function TransferData() As Integer Implements ATVInterfacesVB.IATVApp.TransferData
        Dim bStatus As Boolean

        Select Case mName
            Case "Tasc" 'exchanger composition arrays have to be copied from DBToBeUsed (i.e BJACDB or ASPENDB)
                CopyCompositionArrays("HS")
                CopyCompositionArrays("CS")
            Case "Acol"
                CopyCompositionArrays("TS")
                CopyCompositionArrays("OT")
        End Select

        Select Case mName
            Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"

                m_IgnoreIsDirty = True

                bStatus = Engine.TransferData(Scalars, Arrays)

                m_IgnoreIsDirty = False

                ' IsDirty is set after m_IgnoreIsDirty is cleared again, so the document is marked
                ' as changed by the transfer.
                IsDirty = True

        End Select

    End Function

    ''' <summary>
    ''' Engine results go into ResultScalars and ResultArrays for the same names as CheckData,
    ''' including Teams, and the document is then marked dirty.
    ''' </summary>
    Public Function TransferResults() As Integer Implements ATVInterfacesVB.IATVApp.TransferResults
        Dim bStatus As Boolean

        Select Case mName
            Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "Teams", "CoilWound"

                m_IgnoreIsDirty = True

                bStatus = Engine.TransferResults(ResultScalars, ResultArrays)

                m_IgnoreIsDirty = False

                IsDirty = True
        End Select

    End Function

    ''' <summary>
    ''' Without a current file, the name falls back to Untitled.EDR in the temp path. The last three
    ''' characters are replaced by markExt plus ".log": "C:\w\job.EDR" with markExt "In" becomes
    ''' "C:\w\job.In.log". StreamWriter overwrites an existing file.
    ''' </summary>
    Private Sub DumpData(ByVal markExt As String, ByRef scalars As ATVScalars, ByRef arrays As ATVArrays)
        Dim fName As String
        If Not ATVService.GetFullFileName = "" Then
            fName = ATVService.GetFullFileName
        Else
            fName = ATVService.GetTempPath + "Untitled.EDR"
        End If

        fName = VB.Left(fName, Len(fName) - 3) + markExt + ".log"

        Using fWriter As StreamWriter = New StreamWriter(fName)
            DumpScalars(fWriter, scalars)
            DumpArrays(fWriter, arrays)
        End Using

    End Sub

    ''' <summary>
    ''' Same as the overload above, but uses the given file name, with the same three-character
    ''' suffix rule.
    ''' </summary>
    Private Sub DumpData(ByVal fName As String, ByVal markExt As String, ByRef scalars As ATVScalars, ByRef arrays As ATVArrays)

        fName = VB.Left(fName, Len(fName) - 3) + markExt + ".log"

        Using fWriter As StreamWriter = New StreamWriter(fName)
            DumpScalars(fWriter, scalars)
            DumpArrays(fWriter, arrays)
        End Using

    End Sub
    ''' <summary>
    ''' After a header and the count, each scalar takes two lines: its name, then its value in pure
    ''' SI units.
    ''' </summary>
    Private Sub DumpScalars(ByRef fWriter As StreamWriter, ByRef scalars As ATVScalars)
        Dim scalar As ATVScalar

        fWriter.WriteLine(New String("="c, 20) + " Scalars " + New String("="c, 20))
        fWriter.WriteLine("Total scalar count: " + VB.Trim(Str(scalars.Count)))
        For Each scalar In scalars
            fWriter.WriteLine(scalar.Name)
            fWriter.WriteLine(scalar.ValuePureSI)
        Next scalar
    End Sub

    ''' <summary>
    ''' Each array writes its name, then one line per element from 1 to GetSize; an array of size 0
    ''' writes only its name.
    ''' </summary>
    Private Sub DumpArrays(ByRef fWriter As StreamWriter, ByRef arrays As ATVArrays)
        Dim array As ATVArray
        Dim i As Integer

        fWriter.WriteLine(New String("="c, 20) + " Arrays " + New String("="c, 20))
        fWriter.WriteLine("Total array count: " + VB.Trim(Str(arrays.Count)))
        For Each array In arrays
            fWriter.WriteLine(array.Name)
            For i = 1 To array.GetSize
                fWriter.WriteLine(array.ValuesPureSI(CShort(i)))
            Next

        Next array

    End Sub

    ''' <summary>
    ''' Up to eight named arrays are looked up, and nOK counts those whose field status at Element
    ''' is positive. A name that cannot be found shows a message and ends the method before any
    ''' status is written. An empty name leaves its slot Nothing, and the status loops below stop at
    ''' the first Nothing, so names after a blank get no status.
    ''' </summary>
    Public Sub CCheckArrayElement(ByVal Element As Short, ByVal NumMustBeTrue As Short, ByVal Var1 As String, Optional ByVal Var2 As String = "", Optional ByVal Var3 As String = "", Optional ByVal Var4 As String = "", Optional ByVal Var5 As String = "", Optional ByVal Var6 As String = "", Optional ByVal Var7 As String = "", Optional ByVal Var8 As String = "") Implements IATVApp.CCheckArrayElement

        Dim Dat(7) As Object
        Dim Stat(7) As Short
        Dim nOK As Short
        Dim iTemp As Short
        Dim iDatTemp As Short
        Dim ArrayDat As ATVArray
        Dim savedDoCheck As Boolean

        nOK = 0

        If CheckOneElement(Element, Var1, Dat(0), nOK) = False Then Exit Sub
        If CheckOneElement(Element, Var2, Dat(1), nOK) = False Then Exit Sub
        If CheckOneElement(Element, Var3, Dat(2), nOK) = False Then Exit Sub
        If CheckOneElement(Element, Var4, Dat(3), nOK) = False Then Exit Sub
        If CheckOneElement(Element, Var5, Dat(4), nOK) = False Then Exit Sub
        If CheckOneElement(Element, Var6, Dat(5), nOK) = False Then Exit Sub
        If CheckOneElement(Element, Var7, Dat(6), nOK) = False Then Exit Sub
        If CheckOneElement(Element, Var8, Dat(7), nOK) = False Then Exit Sub

        ' A value of 100 selects a row-wise mode. For each row where the first array is non-blank,
        ' any other array that is blank in that row gets status 0 for the whole array; otherwise
        ' it gets 1. For example, first "A","B" and second "0.5","" gives the second array status
        ' 0. The first array's own status is not changed.
        If NumMustBeTrue = 100 Then
            'Like Column Composition
            savedDoCheck = mDoCheck
            ' mDoCheck is off while the values are read and is restored before the statuses are
            ' written.
            mDoCheck = False
            For iTemp = 1 To 7

                If Dat(iTemp) Is Nothing Then Exit For
                Stat(iTemp) = 1
            Next iTemp

            'Loop over all elements. If one is blank then the row is blank
            For iDatTemp = 0 To Dat(0).GetNonEmptySize - 1
                If Dat(0).szValues(iDatTemp) <> "" Then
                    For iTemp = 1 To 7
                        If Dat(iTemp) Is Nothing Then Exit For
                        If Dat(iTemp).szValues(iDatTemp) = "" Then Stat(iTemp) = 0
                    Next iTemp
                End If
            Next iDatTemp
            mDoCheck = savedDoCheck
            For iTemp = 1 To 7
                If Dat(iTemp) Is Nothing Then Exit For
                Dat(iTemp).Status = Stat(iTemp)
            Next iTemp
        Else
            ' Example: two names with field statuses 1 and 0 and NumMustBeTrue 1 give nOK 1, so
            ' both elements get status 1; with NumMustBeTrue 2, each element takes back its own
            ' field status.
            If nOK >= NumMustBeTrue Then
                For iTemp = 0 To 7
                    If Dat(iTemp) Is Nothing Then Exit For
                    Dat(iTemp).StatusElement(Element) = 1
                Next iTemp
            Else
                For iTemp = 0 To 7
                    If Dat(iTemp) Is Nothing Then
                        Exit For
                    Else
                        Dat(iTemp).StatusElement(Element) = Dat(iTemp).GetFieldStatusElement(Element)
                    End If
                Next iTemp
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns False only when a non-empty name has no array. An empty name returns True with Dat
    ''' set to Nothing and does not change nOK.
    ''' </summary>
    Private Function CheckOneElement(ByVal Element As Short, ByVal var As String, ByRef Dat As Object, ByRef nOK As Short) As Boolean

        If Len(var) > 0 Then
            Dat = mArrays(var)
            If Dat Is Nothing Then
                MsgBox("Variable <" + var + "> not found!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Aspen EDR")
                CheckOneElement = False
            Else
                If Dat.GetFieldStatusElement(Element) > 0 Then nOK = nOK + 1
                CheckOneElement = True
            End If
        Else
            CheckOneElement = True
            Dat = Nothing
        End If

    End Function

    ''' <summary>
    ''' The result starts True and is passed to the GetProperties handlers, and whatever value
    ''' remains is returned.
    ''' </summary>
    Friend Function RaiseGetProperties() As Boolean

        RaiseGetProperties = True
        RaiseEvent GetProperties(RaiseGetProperties)

    End Function


    ''' <summary>
    ''' Every browser is told about the stream with a fixed 1 and True, after the stream index and
    ''' name.
    ''' </summary>
    Public Sub StatusNotifyStream(ByRef iStream As Short, ByRef VName As String) Implements IATVApp.StatusNotifyStream
        Dim oBrowser As Object
        If mBrowsers Is Nothing Then Exit Sub

        For Each oBrowser In mBrowsers
            oBrowser.StatusNotifyStream(iStream, 1, VName, True)
        Next oBrowser

    End Sub

    ''' <summary>
    ''' Copies each component name and formula from set Stream into the same slot of every other
    ''' stream's set; with 3 streams and Stream 2, sets 1 and 3 receive them. CurrentSet is reset on
    ''' each pass because the inner loop moves it, and the component count comes from the symbol
    ''' array.
    ''' </summary>
    Public Function CopyComponentNamesAndFormulas(ByRef Stream As Short) As Integer Implements IATVApp.CopyComponentNamesAndFormulas
        Dim ASPENDBNAME As ATVArray
        Dim ASPENDBSymbol As ATVArray
        Dim iStream As Short
        Dim iSetSize As Short
        Dim iComp As Short

        ASPENDBNAME = Arrays("AspenDBName")
        ASPENDBSymbol = Arrays("AspenDBSymbol")

        iSetSize = CShort(ASPENDBSymbol.SizePerSet)

        For iComp = 1 To iSetSize
            ASPENDBSymbol.CurrentSet = Stream
            ASPENDBNAME.CurrentSet = Stream

            Dim aspenName As String
            Dim aspenFormula As String

            aspenName = ASPENDBNAME.szValues2(iComp)
            aspenFormula = ASPENDBSymbol.szValues2(iComp)
            For iStream = 1 To Me.NumberOfStreams
                If Not iStream = Stream Then
                    ASPENDBNAME.CurrentSet = iStream
                    ASPENDBNAME.Values2(iComp) = aspenName
                    ASPENDBSymbol.CurrentSet = iStream
                    ASPENDBSymbol.Values2(iComp) = aspenFormula
                End If
            Next
        Next

    End Function

    ''' <summary>
    ''' Clears Composition plus the side name, then fills it from the database chosen by DBToBeUsed
    ''' for that side: for "HS" with 2 the source is ASPENDBHSComposition. Any other value leaves
    ''' the array cleared.
    ''' </summary>
    Private Function CopyCompositionArrays(ByRef sSide As String) As Integer
        Dim iDBToBeUsed As Object
        Arrays("Composition" & sSide).Clear(True)


        iDBToBeUsed = Scalars("DBToBeUsed" & sSide).Value
        Select Case iDBToBeUsed
            Case 1
                'multiphase properties database
                ATVService.CopyArray(Arrays("BjacDB" & sSide & "Composition"), Arrays("Composition" & sSide))

            Case 2
                'pure components library
                ATVService.CopyArray(Arrays("ASPENDB" & sSide & "Composition"), Arrays("Composition" & sSide))


            Case 3
                'COMTHERM database
                ATVService.CopyArray(Arrays("COMTHERMDB" & sSide & "Composition"), Arrays("Composition" & sSide))

        End Select

    End Function

End Class
