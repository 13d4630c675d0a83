' Switches the application between numbered unit sets, manages which print nodes are visible and
' enabled, refreshes the view models bound to scalars and arrays, and derives heat-load profiles
' for one side. SetUom is the entry point for a unit change: it picks the set, converts every
' GC-category scalar and array through ChangeUnitSet, then tells listeners, the host application
' and each browser. Unit changes and HeatLoadCalc both clear mDoCheck while they run and put back
' its earlier value afterwards. Print state lives in mPrintNodes and is reconciled with the first
' browser's node list whenever the printable nodes are requested.
Option Explicit On

Imports ATVInterfacesVB

Imports System.ComponentModel
Imports System.Windows.Forms

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVApp
    Implements INotifyPropertyChanged

#Region " Member Variables "


#End Region

    Public Function GetPrintableNodes() As IclsPrintNodes Implements ATVInterfacesVB.IATVApp.GetPrintableNodes
        ' The MDI form is loaded first so that mBrowsers can exist before it is tested for
        ' Nothing.
        LoadMDIForm()

        If mBrowsers Is Nothing Then
            Return Nothing
        End If

        ' mBrowsers is indexed from 1, so only the first browser's node tree decides visibility.
        Dim nodes = mBrowsers(1).GetNodes
        Dim node As clsPrintNode

        '
        '*** Make sure to show all of the printable nodes, otherwise they may be unavailable for printing at a later time :)
        '
        For Each node In mPrintNodes
            ' Every node is reset to visible before hiding, so a node hidden by an earlier call
            ' comes back once its browser node is visible again.
            node.Visible = True
        Next

        For Each n In nodes
            If Not n.Visible Then
                For Each node In mPrintNodes
                    ' The print node's form name is matched to the browser node's caption without
                    ' regard to case, and every print node with that name is hidden.
                    If UCase(node.Form) = UCase(n.Caption) Then
                        node.Visible = False
                    End If
                Next
            End If
        Next

        Return mPrintNodes

    End Function


    ''' <summary>
    ''' When ContainerName is given, only the single node keyed "Form.Container" changes; otherwise
    ''' every node for the form changes and each browser is told as well.
    ''' </summary>
    Public Sub EnablePrintForm(ByVal VBFormName As String, Optional ByVal ContainerName As String = "", Optional ByRef Value As Boolean = True) Implements ATVInterfacesVB.IATVApp.EnablePrintForm


        If ContainerName <> "" Then
            Dim printNode As clsPrintNode

            Try

                ' An unknown key makes the collection lookup throw, and the catch turns that into
                ' a silent return.
                printNode = mPrintNodes(VBFormName & "." & ContainerName)

            Catch
                Exit Sub
            End Try

            printNode.Enabled = Value

            Exit Sub
        End If

        ' A request to enable while mResultStatus is 0 is ignored; enabling is left to the end of
        ' a calculation, while disabling always goes through.
        If (Value = True And mResultStatus = 0) Then
            'PRINT FEATURE IS ENABLED AS THE APP FINISHES CALCULATION
            Exit Sub
        End If

        Dim ANode As clsPrintNode

        If Not mPrintNodes Is Nothing Then
            For Each ANode In mPrintNodes
                If Not ANode Is Nothing And UCase(ANode.Form) = UCase(VBFormName) Then
                    ANode.Enabled = Value
                End If
            Next
        End If

        If mBrowsers Is Nothing OrElse mBrowsers.Count <= 0 Then
            Exit Sub
        End If

        Dim Item As Object
        For Each Item In mBrowsers
            ' Browsers are late-bound Objects, so EnableControl is resolved at run time with its
            ' middle optional arguments left out.
            Item.EnableControl(VBFormName, , , Value)
        Next

        Exit Sub
    End Sub

    ''' <summary>
    ''' The sign of vData selects the conversion mode: a positive value forces value conversion for
    ''' this call, and a negative one uses the current ConvertPQValue setting. For example, -3
    ''' selects set 3 and keeps the current mode.
    ''' </summary>
    Public Sub SetUom(ByVal vData As Short) Implements ATVInterfacesVB.IATVApp.SetUom

        Dim mystore As Boolean
        Dim bStoreConvertPQValue As Boolean
        Dim Browser As Object

        Dim myval As Short = Math.Abs(vData)

        ' The early return compares the absolute value before the range check, so an out-of-range
        ' request still goes on and falls back to the default set.
        If mUomSet = myval Then
            Exit Sub
        End If

        'Check to make sure we are not caught in a loop when calling this 
        mystore = mDoCheck
        ' The mDoCheck flag is cleared so that the conversions below do not start checks that
        ' could call back into SetUom. It is put back at the end.
        mDoCheck = False

        If vData > 0 Then
            ' The old ConvertPQValue is saved so it can be restored once the conversion is done.
            bStoreConvertPQValue = mService.ConvertPQValue
            mService.ConvertPQValue = True
        End If
        '
        ' ****** Make sure that the UOM is a valid UOM between 1 and 9
        '
        If myval < 1 Or myval > 9 Then
            ' Any set outside 1..9 (for example 0 or 12) falls back to the service's default
            ' units.
            mUomSet = mService.DefaultUnits
        Else
            mUomSet = myval
        End If

        ChangeUnitSet(mUomSet)

        '
        ' Send the updated Uom Set
        '
        FireUnitUpdated(mUomSet)

        Try
            If ATVService IsNot Nothing AndAlso ATVService.BjacApp IsNot Nothing Then
                ' Every application except the one named "UTILITIES" reports its new set to the
                ' host. A failure here is logged and does not stop the browser refresh below.
                If Name <> "UTILITIES" Then
                    ATVService.BjacApp.UpdateAppUnitSet(Name, mUomSet)
                End If
            End If
        Catch ex As Exception
            ExceptionHelper.Log(ex, "Contoso EDR", "ATVApp.SetUom", True)
        End Try

        If mBrowsers IsNot Nothing Then
            For Each Browser In mBrowsers
                Browser.SetUnit()
            Next
        End If

        ' Restores ConvertPQValue only when this call forced it, matching the same vData > 0 test
        ' above.
        If vData > 0 Then
            mService.ConvertPQValue = bStoreConvertPQValue
        End If

        mDoCheck = mystore

    End Sub


    Private Sub ChangeUnitSet(ByVal NewSet As Short)
        ' Unit sets are numbered from 1, but DefaultUOM is given NewSet - 1. Set 3 therefore asks
        ' each unit class for its default at index 2. Each collection is converted and then has
        ' its controls refreshed.
        ChangeScalarUnitSet(mScalars, NewSet - 1)
        UpdateControlsInScalars(mScalars)

        ChangeArrayUnitSet(mArrays, NewSet - 1)
        UpdateControlsInArrays(mArrays)

        ChangeScalarUnitSet(mResultScalars, NewSet - 1)
        UpdateControlsInScalars(mResultScalars)

        ChangeArrayUnitSet(mResultArrays, NewSet - 1)
        UpdateControlsInArrays(mResultArrays)

        ChangeArrayUnitSet(mRecapArrays, NewSet - 1)
        UpdateControlsInArrays(mRecapArrays)


        ChangeArrayUnitSet(mTempArrays, NewSet - 1)
        UpdateControlsInArrays(mTempArrays)

        ChangeScalarUnitSet(mTempScalars, NewSet - 1)
        UpdateControlsInScalars(mTempScalars)

    End Sub

    ''' <summary>
    ''' Only scalars in the GC category whose value type has a unit class and whose current unit
    ''' differs from the set's default are changed. All others are left alone.
    ''' </summary>
    Private Sub ChangeScalarUnitSet(ByVal Scalars As ATVScalars, ByVal NewSet As Short)
        Dim Item As ATVScalar

        Dim uom As ATVUOMCls
        Dim Cur, New_u As Short
        Dim keepval As Double
        ' The conversion mode is read once, so it stays the same for every scalar in this pass.
        Dim bConvertPQValueStore As Boolean = mService.ConvertPQValue

        For Each Item In Scalars
            '
            ' ****** Skip scalars that are not in the GC Group
            '
            If Item.Category = ATVCategory.aGroupGC Then
                '
                ' ****** Make sure that the UOM is already a valid UOM, if not just skip it
                '
                uom = mService.GetUom(Item.VType)
                If uom Is Nothing Then
                    Continue For
                End If
                ' New_u and Cur are both positions in the same unit class, so an equal pair means
                ' the scalar is already in the target unit.
                New_u = uom.DefaultUOM(NewSet)
                Cur = uom.GetUOMIndex(Item.Uom)

                If New_u = Cur Then
                    Continue For
                End If

                If bConvertPQValueStore Then
                    If Not Item.IsEmpty Then
                        ' A value equal to -1.0E+35 is not converted; only its unit is changed
                        ' below.
                        If Item.Value() <> -1.0E+35 Then
                            ' ConvertUnit changes the number from unit Cur to unit New_u.
                            keepval = uom.ConvertUnit(CDouble(Item.Value()), Cur, New_u)
                            '
                            ' Changing orders so that uom is set first then the value
                            '

                            Item.Uom0 = uom.GetUom(New_u)
                            Dim savedSource As ATVDataSource = Item.Source
                            ' The unit is set through Uom0 before the converted number is stored,
                            ' so the number is read in the new unit. Source is saved and written
                            ' back so the stored value keeps its original source.
                            Item.SetField(CSingle(keepval))
                            Item.Source = savedSource


                        End If
                    End If
                    'Reset the Uom to be sure.
                    Item.Uom0 = uom.GetUom(New_u)
                Else
                    ' With conversion off, the unit is changed through the Uom property and the
                    ' stored number is not converted by this code.
                    Item.Uom = uom.GetUom(New_u)
                End If


                ' Both spreadsheet views are refreshed after every changed scalar, whichever
                ' branch ran.
                Item.RefreshExcel()
                Item.RefreshExcelGear()
            End If
        Next

    End Sub
    ''' <summary>
    ''' Works like ChangeScalarUnitSet, but converts each element from 1 to the array's non-empty
    ''' size.
    ''' </summary>
    Private Sub ChangeArrayUnitSet(ByVal Arrays As ATVInterfacesVB.IATVArrays, ByVal NewSet As Short)
        Dim Item As IATVArray
        Dim uom As IATVUOMCls
        Dim Cur, New_u As Short
        Dim keepval As Double


        Dim limit As Short
        Dim i As Short

        Dim bConvertPQValueStore As Boolean = mService.ConvertPQValue

        For Each Item In Arrays
            '
            ' ****** Skip arrays that are not in the GC Group
            '
            If Item.Category = ATVCategory.aGroupGC Then
                '
                ' ****** Make sure that the UOM is already a valid UOM, if not just skip it
                '
                limit = Item.GetNonEmptySize
                uom = mService.GetUom(Item.VType)
                If uom Is Nothing Then
                    '
                    ' Only arrays that are involved in the calculation have their units initialized, thus
                    ' no scalar or array should be left with an invalid uom index.  Continue if one is found.
                    '
                    Continue For
                End If
                New_u = uom.DefaultUOM(NewSet)
                Cur = uom.GetUOMIndex(Item.Uom)

                '
                ' ****** Make sure the UOM is not the same
                '
                If New_u = Cur Then
                    Continue For
                End If

                If bConvertPQValueStore Then
                    If limit > 0 Then
                        For i = 1 To limit
                            ' Elements are tested by their text: blank entries and the text
                            ' "-1E+35" are skipped, and the unit is still reset after the loop.
                            If Item.szValues(i) <> "" And Item.szValues(i) <> "-1E+35" Then
                                keepval = uom.ConvertUnit(CDouble(Item.Values(i)), Cur, New_u)

                                '
                                ' Changing orders so that uom is set first then the value
                                '
                                Item.Uom0 = uom.GetUom(New_u)
                                ' Each element's Source is saved and restored on its own, because
                                ' SetField writes one element at a time.
                                Dim savedSource As ATVDataSource = Item.Source(i)
                                Item.SetField(CSingle(keepval), i)
                                Item.Source(i) = savedSource

                            End If
                        Next
                    End If
                    'Reset the Uom to be sure.
                    Item.Uom0 = uom.GetUom(New_u)

                Else
                    ' With conversion off, only the array's unit is changed.
                    Item.Uom = uom.GetUom(New_u)
                End If

                Item.RefreshExcel()
                Item.RefreshExcelGear()
            End If

        Next

    End Sub

    ''' <summary>
    ''' Loops all arrays and gets all WPF controls from arrays.
    ''' For all those controls send a SetData call so the control
    ''' is able to update itself with the latest values.
    ''' </summary>
    ''' <param name="Arrays">The arraay instance</param>
    Public Sub UpdateControlsInArrays(ByVal Arrays As ATVInterfacesVB.IATVArrays) Implements IATVApp.UpdateControlsInArrays
        ' Refreshes each view model bound to the arrays, calling SetData at most once per key. A
        ' control shared by several arrays therefore reloads only once per call.
        Dim Key As String
        Dim GridAndControls As New HashSet(Of String)
        Dim item As ATVArray
        Dim control As CControls

        For Each item In Arrays
            If item.Control IsNot Nothing Then
                control = CType(item.Control, CControls)
                For Each viewModel As Object In control.Controls
                    Try
                        'create Key for control using item
                        If TypeName(viewModel) = "EDRGridViewModel" Then
                            ' A grid's key joins its variable name, orientation and stream, so the
                            ' same variable shown in another orientation or stream still
                            ' refreshes.
                            Key = viewModel.VariableName + viewModel.GridOrientation.ToString() + viewModel.Stream.ToString()
                        ElseIf TypeName(viewModel) = "EDRUOMViewModel" Then
                            Dim scalarName As String = String.Empty
                            If viewModel.ScalarDataList.Count > 0 Then
                                scalarName = viewModel.ScalarDataList.Item(0).Name.ToString().Trim()
                            End If
                            ' A unit view model's key uses the name of its first scalar, or an
                            ' empty name when its list is empty.
                            Key = scalarName & TypeName(viewModel)
                        Else
                            ' Plot and graph views always refresh and are never deduplicated.
                            If TypeName(viewModel) = "EDRCalcPlot" Or TypeName(viewModel) = "EDRAcolPlotDetail" Or TypeName(viewModel).Contains("PlotView") Or TypeName(viewModel) = "TemperatureGraphsView" Then
                                viewModel.SetData()
                                Continue For
                            End If

                            If TypeName(viewModel) = "EDRMessageTabsViewModel" Then
                                viewModel.SetData()
                            ElseIf TypeName(viewModel) = "EDRPQEditSpreadViewModel" Then
                                ' A spread editor's key is its variable name plus its stream.
                                Key = viewModel.VariableName + viewModel.Stream.ToString()
                            Else
                                ' Any other control's key is its variable name, its type name and
                                ' its element position.
                                Key = viewModel.VariableName + TypeName(viewModel) + viewModel.ElementInArray.ToString()
                            End If
                        End If

                        ' Only the first view model with a given key is refreshed; later ones with
                        ' the same key are skipped.
                        If Not GridAndControls.Contains(Key) Then
                            GridAndControls.Add(Key)
                            viewModel.SetData()
                        End If
                    Catch ex As MissingMemberException
                        ' If a view model lacks one of the late-bound members used to build its
                        ' key, it is refreshed without deduplication.
                        viewModel.SetData()
                    End Try
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loops thru all scalars and for each associated control
    ''' a SetData call is made.
    ''' </summary>
    ''' <param name="Scalars">The scalar instance</param>
    Public Sub UpdateControlsInScalars(ByVal Scalars As ATVInterfacesVB.IATVScalars) Implements IATVApp.UpdateControlsInScalars
        Dim item As ATVScalar
        Dim control As CControls

        For Each item In Scalars
            If item.Control IsNot Nothing Then
                control = CType(item.Control, CControls)
                For Each viewModel As Object In control.Controls
                    ' Unlike arrays, every view model on every scalar is refreshed with no
                    ' deduplication.
                    viewModel.SetData()
                Next
            End If
        Next
    End Sub

    Public Sub ResetFieldStatus()
        Try
            ' A failure on any item shows a message and stops the remaining resets.
            For Each scal As ATVScalar In Scalars
                scal.GetFieldStatus(True)
            Next
            For Each arr As ATVArray In Arrays
                arr.GetFieldStatus(True)
            Next
        Catch ex As Exception
            MessageBox.Show("Error in ResetFieldStatus: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Item selects the source curve for one Side suffix: 2 derives incremental and cumulative load
    ''' from enthalpy, 3 derives cumulative load and enthalpy from incremental load, and any other
    ''' value derives incremental load and enthalpy from cumulative load.
    ''' </summary>
    Public Sub HeatLoadCalc(Item As Short, Side As String)
        Dim savedDoCheck As Boolean
        Dim flowScalar As ATVScalar
        Dim cumulLoad, enthalpy As ATVArray
        Dim incrLoad As ATVArray
        Dim i As Short, j As Short
        Dim i1 As Short
        Dim uom1, uom2 As String
        Dim limit As Short
        Dim flow As Single

        savedDoCheck = mDoCheck
        mDoCheck = False

        ' Flow is read in kg/s so that W divided by flow gives J/kg. An empty flow returns at
        ' once, with mDoCheck restored.
        flowScalar = mScalars("FlRa" & Side)
        If flowScalar.IsEmpty Then
            mDoCheck = savedDoCheck
            Exit Sub
        End If
        flow = flowScalar.Value("kg/s")

        cumulLoad = mArrays("HtLdCumul" & Side)
        incrLoad = mArrays("HtLdIncr" & Side)
        enthalpy = mArrays("HtLdEnth" & Side)

        'Initialize cumulative & incremental arrays
        For i = 1 To cumulLoad.Sets
            ' The first point of every set is the zero reference for both load curves. Enthalpy
            ' keeps its first value unless it is not numeric.
            cumulLoad.szValues2(1, i) = 0
            incrLoad.szValues2(1, i) = 0

            If IsNumeric(enthalpy.szValues2(1, i)) = False Then
                enthalpy.szValues2(1, i) = 0
            End If
        Next

        Select Case Item
            'cumulative heat load
            Case 2
                With enthalpy
                    limit = .GetSize()
                    If limit = 0 Then Exit Select
                    ' Both load arrays are resized to match the source before any points are
                    ' written.
                    cumulLoad.SetSize(.GetSize, "", False)
                    incrLoad.SetSize(.GetSize, "", False)

                    uom1 = cumulLoad.Uom : uom2 = incrLoad.Uom
                    ' Uom0 switches both load arrays to W without converting, so the sums below
                    ' are stored in W and converted back to the saved units afterwards.
                    cumulLoad.Uom0 = "W" : incrLoad.Uom0 = "W"

                    For i = 1 To .Sets
                        j = 1
                        For i1 = 2 To .SizePerSet
                            If IsNumeric(.szValues2(i1, i)) = True Then
                                ' Non-numeric points are blanked, and j stays on the last numeric
                                ' point, so gaps are bridged. With flow 2 kg/s and enthalpy 0,
                                ' 1000, 3000 J/kg, incremental load becomes 0, 2000, 4000 W and
                                ' cumulative load 0, 2000, 6000 W.
                                incrLoad.szValues2(i1, i) = flow * (.Values2(i1, i, "J/kg") - .Values2(j, i, "J/kg"))
                                cumulLoad.szValues2(i1, i) = cumulLoad.Values2(j, i) + incrLoad.Values2(i1, i)
                                j = i1
                            Else
                                incrLoad.szValues2(i1, i) = ""
                                cumulLoad.szValues2(i1, i) = ""
                            End If
                        Next
                    Next

                    incrLoad.ConvertUom(uom2)
                    cumulLoad.ConvertUom(uom1)
                    incrLoad.Uom0 = uom2
                    cumulLoad.Uom0 = uom1
                End With
                'incremental heat load
            Case 3
                With incrLoad
                    limit = .GetSize()
                    If limit = 0 Then Exit Select
                    cumulLoad.SetSize(.GetSize, "", False)

                    ' The first enthalpy value is written back in J/kg before the unit is
                    ' switched, so the starting point keeps its physical value.
                    enthalpy.SetField(enthalpy.Values(1, "J/kg"), 1)
                    uom2 = enthalpy.Uom : enthalpy.Uom = "J/kg"
                    enthalpy.SetSize(.GetSize, "", False)
                    uom1 = cumulLoad.Uom
                    For i = 1 To .Sets
                        j = 1
                        For i1 = 2 To .SizePerSet
                            If IsNumeric(.szValues2(i1, i)) = True Then
                                ' Cumulative load is added up in its own unit uom1, so it needs no
                                ' conversion afterwards.
                                cumulLoad.szValues2(i1, i) = .Values2(i1, i, uom1) + cumulLoad.Values2(j, i)
                                ' With flow 2 kg/s, a first enthalpy of 0 and incremental loads
                                ' 2000 and 4000 W, enthalpy becomes 1000 and then 3000 J/kg.
                                enthalpy.szValues2(i1, i) = enthalpy.Values2(j, i) + incrLoad.Values2(i1, i, "W") / flow
                                j = i1
                            Else
                                cumulLoad.szValues2(i1, i) = ""
                                enthalpy.szValues2(i1, i) = ""
                            End If
                        Next
                    Next

                    ' Enthalpy was built in J/kg and is converted back to the unit it had on
                    ' entry.
                    enthalpy.ConvertUom(uom2)
                    enthalpy.Uom0 = uom2
                End With
            Case Else
                With cumulLoad
                    limit = .GetSize()
                    If limit = 0 Then Exit Select
                    incrLoad.SetSize(.GetSize, "", False)

                    enthalpy.SetField(enthalpy.Values(1, "J/kg"), 1)
                    uom2 = enthalpy.Uom : enthalpy.Uom0 = "J/kg"
                    enthalpy.SetSize(.GetSize, "", False)
                    uom1 = incrLoad.Uom
                    For i = 1 To .Sets
                        j = 1
                        For i1 = 2 To .SizePerSet
                            If IsNumeric(.szValues2(i1, i)) = True Then
                                ' The incremental load is the difference between this cumulative
                                ' value and the previous numeric one, both read in the incremental
                                ' array's unit. Cumulative values 0, 2000, 6000 give 2000 and
                                ' 4000.
                                incrLoad.szValues2(i1, i) = .Values2(i1, i, uom1) - .Values2(j, i, uom1)
                                enthalpy.szValues2(i1, i) = enthalpy.Values2(j, i) + incrLoad.Values2(i1, i, "W") / flow
                                j = i1
                            Else
                                incrLoad.szValues2(i1, i) = ""
                                enthalpy.szValues2(i1, i) = ""
                            End If
                        Next
                    Next

                    enthalpy.ConvertUom(uom2)
                    enthalpy.Uom0 = uom2
                End With
        End Select

        ' mDoCheck is put back on every path that reaches here, including the early Exit Select
        ' when the source array is empty.
        mDoCheck = savedDoCheck
    End Sub

End Class
