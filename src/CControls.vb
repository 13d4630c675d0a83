' Holds a set of mixed UI controls and view models and passes each command (enable, colour, error
' status, data refresh, units, text, clear) to its members through late-bound calls on Object.
' Each method picks the call for a member by its runtime type name. Display-only types are
' skipped, and a variable name or element index goes only to the types that accept one.
' Element-scoped methods act on a generic member only when its ElementInArray equals the requested
' index. The set is created in the constructor and filled through Add and Remove, and every method
' assumes it exists.
Imports ATVInterfacesVB

Public Class CControls
    Implements ICControls

    ''' <summary>
    ''' The set ignores duplicates by object equality, and its contract fixes no iteration order. So
    ''' the order in which members are notified, and which member DecimalPoints reads first, is not
    ''' something callers can count on.
    ''' </summary>
    Private mControls As HashSet(Of Object)
    Public Finalized As Boolean = False

    ''' <summary>
    ''' Returns the live set itself, so members added or removed through it are seen by every method
    ''' here.
    ''' </summary>
    Public ReadOnly Property Controls As HashSet(Of Object)
        Get
            Return mControls
        End Get
    End Property

    '----------------------------------------------------------------------------
    '  Global Sub to set UOM on all controls
    '----------------------------------------------------------------------------
    WriteOnly Property Uom As String Implements ICControls.Uom
        Set(ByVal Value As String)

            ' VBLabel members get the value through a typed assignment. Any other member is
            ' updated only if reflection finds a public property named Uom on it.
            Dim Cntrl As Object
            Dim Label As VBLabel
            For Each Cntrl In mControls
                If TypeName(Cntrl) = "VBLabel" Then
                    ' Assigning the Object to a VBLabel variable relies on implicit conversion;
                    ' the TypeName check above guarantees it succeeds.
                    Label = Cntrl
                    Label.Uom = Value
                Else
                    ' The empty Catch swallows any failure, including a read-only Uom or an
                    ' ambiguous property match. One bad member therefore does not stop the
                    ' remaining members from being updated.
                    Try
                        'use reflection to check for Uom in case of controls from dotnet like grid
                        Dim PropInfo = Cntrl.GetType.GetProperty("Uom")
                        If PropInfo IsNot Nothing Then
                            Cntrl.Uom = Value
                        End If
                    Catch ex As Exception

                    End Try
                End If
            Next
        End Set
    End Property

    WriteOnly Property Text As String Implements ICControls.Text
        Set(ByVal Value As String)
            ' Every member that is not a VBLabel must expose a settable Text. Otherwise the
            ' late-bound assignment throws, nothing here catches it, and the loop stops.
            For Each Cntrl In mControls
                If Not TypeOf Cntrl Is VBLabel Then
                    Cntrl.Text = Value
                End If
            Next
        End Set
    End Property

    ReadOnly Property Count As Integer Implements ICControls.Count
        Get
            Return mControls.Count
        End Get
    End Property


    '----------------------------------------------------------------------------
    '  Mark up all contained object in block to recalculate
    '----------------------------------------------------------------------------
    Public Sub SetAppDirty(ByVal pApp As Object)
        ' Clears IsMatch on the block every time unless pApp is Nothing. IsDirty is set only when
        ' the block is not already dirty and at least one member is an input type. For example, a
        ' set holding a VBLabel and an ATVEdit marks the block dirty, while a set of labels alone
        ' leaves IsDirty unchanged.
        Dim lControls As Object
        ' do not test, if block is not matched

        If pApp Is Nothing Then Exit Sub
        pApp.IsMatch = False

        ' An already-dirty block needs no scan, so the method returns early; IsMatch has already
        ' been cleared.
        If CType(pApp.IsDirty, Boolean) Then Exit Sub
        For Each lControls In mControls

            Select Case TypeName(lControls)
                Case "ATVPQEdit", "ATVGrid", "ATVComboBox", "ATVListBox", "ATVCheckBox", "ATVEdit", "ATVOptionBox", "ATVSpread", "EDRGridViewModel"

                    pApp.IsDirty = True
                    ' One input member is enough to mark the block, so the scan stops at the first
                    ' match.
                    Exit For

            End Select
        Next
    End Sub

    '----------------------------------------------------------------------------
    ' Adds a Control to mControls Collection
    '----------------------------------------------------------------------------
    Public Sub Add(ByRef Control As Object) Implements ICControls.Add
        ' Only reads Control despite ByRef. Adding an existing member is a no-op, so each control
        ' is notified once per broadcast.
        If Not mControls.Contains(Control) Then
            mControls.Add(Control)
        End If

    End Sub

    '----------------------------------------------------------------------------
    ' Removes a Control from mControls Collection
    '----------------------------------------------------------------------------
    Public Sub Remove(ByVal Control As Object) Implements ICControls.Remove
        ' Removing a control that is not in the set does nothing.
        If mControls.Contains(Control) Then
            mControls.Remove(Control)
        End If
    End Sub

    '----------------------------------------------------------------------------
    ' Initialize
    '----------------------------------------------------------------------------
    Private Sub Class_Initialize_Renamed()
        'Create the mControls collection
        mControls = New HashSet(Of Object)
    End Sub
    ''' <summary>
    ''' Creates the empty set; every other method dereferences mControls without a Nothing check.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    '----------------------------------------------------------------------------
    ' Terminate
    '----------------------------------------------------------------------------
    Private Sub Class_Terminate_Renamed()
        '***************************************************
        'Release the controls collection
        '***************************************************
        mControls = Nothing
    End Sub

    '================================================================================================================================================
    '*  EnableControl
    '
    '================================================================================================================================================

    Public Sub EnableControl(ByVal Enabled As Boolean, Optional ByVal sVarName As String = "", Optional ByVal iStream As Short = 0) Implements ICControls.EnableControl
        ' With no variable name, every member except labels and unit controls gets
        ' EnableControl(Enabled). With a name, only EDRGridViewModel members receive the name.
        ' ATVResultGrid and PropertiesPlotsView are skipped in that case, and the remaining
        ' members get the plain call, which ignores the name.
        Dim Cntrl As Object
        If sVarName = "" Then
            For Each Cntrl In mControls
                Select Case TypeName(Cntrl)
                    Case "VBLabel", "VBUom"
                        'case do nothing
                    Case Else
                        Cntrl.EnableControl(Enabled)
                End Select
            Next Cntrl
        Else
            For Each Cntrl In mControls
                Select Case TypeName(Cntrl)
                    Case "EDRGridViewModel"
                        'If iStream>0 and the stream is not the same of the stream on the object then skip
                        If iStream > 0 AndAlso Cntrl.Stream <> iStream Then Continue For
                        Cntrl.EnableControl(Enabled, sVarName)

                    Case "ATVResultGrid", "VBLabel", "VBUom", "PropertiesPlotsView"
                        'case do nothing
                        Continue For

                    Case Else
                        Cntrl.EnableControl(Enabled)
                End Select
            Next Cntrl
        End If
    End Sub


    '================================================================================================================================================
    '''  StatusNotify
    '
    '================================================================================================================================================

    Public Sub StatusNotify(Optional ByVal NewStatus As Integer = -1) Implements ICControls.StatusNotify
        ' Labels and unit controls are skipped for every status.
        Dim Cntrl As Object

        For Each Cntrl In mControls
            Select Case TypeName(Cntrl)
                Case "VBLabel", "VBUom"
                    'case do nothing
                Case Else
                    ' -1 is the sentinel for no status, so the member's own parameterless
                    ' StatusNotify runs instead of receiving a value.
                    If NewStatus = -1 Then
                        Cntrl.StatusNotify()
                    Else
                        Cntrl.StatusNotify(NewStatus)
                    End If
            End Select

        Next Cntrl
    End Sub


    '================================================================================================================================================
    '''  SetData
    '
    '================================================================================================================================================
    Public Delegate Sub ControlSetData(ByVal sVarName As String, ByVal Index As Integer)

    ''' <summary>
    ''' With no variable name, every member, labels included, gets SetData(). With a name, the name
    ''' itself is never passed on and serves only to switch to this filtered branch.
    ''' </summary>
    Public Sub SetData(Optional ByVal sVarName As String = "", Optional ByVal Index As Integer = 0) Implements ICControls.SetData
        Dim Cntrl As Object

        If sVarName = "" Then
            For Each Cntrl In mControls
                Cntrl.SetData()
            Next Cntrl
        Else
            For Each Cntrl In mControls

                Select Case TypeName(Cntrl)
                    ' These view models always refresh, whatever Index says; Continue For keeps
                    ' them from a second SetData call below.
                    Case "EDRPQEditSpreadViewModel", "EDRMessageTabsViewModel", "EDRInputColumnDataGridViewModel", "EDRInputRowDataGridViewModel", "CompositionInputDataGridViewModel", "EDRGridViewModel"
                        Cntrl.SetData()
                        Continue For
                    ' Unit and plot view models in the cases that follow are skipped entirely when
                    ' a variable name is given.
                    Case "EDRUOMViewModel"
                        Continue For
                    Case "EDRPropertiesPlot", "AllStreamPlotViewModel", "CompositeCurvePlotViewModel"
                        Continue For
                    Case "EDRCalcPlot", "EDRAcolPlotDetail", "TemperatureGraphsView", "TemperatureGraphs3DView", "AllStream3DPlotViewModel"
                        Continue For
                    Case "Tasc3DPlotViewModel", "MultiStream3DPlotViewModel"
                        Continue For
                    Case "ZigzagDiagramView", "ConvergencePlotView"
                        Continue For
                    Case "AcolPlotViewModel"
                        Continue For
                End Select

                ' Remaining members refresh unconditionally when Index is 0. Otherwise only the
                ' member whose ElementInArray matches refreshes; for Index = 3, that is only the
                ' member with ElementInArray 3.
                If Index > 0 Then
                    ' Find the grid
                    If Index = Cntrl.ElementInArray Then
                        Cntrl.SetData()
                    End If
                Else
                    Cntrl.SetData()
                End If


            Next Cntrl
        End If
    End Sub


    '================================================================================================================================================
    '''  ChangeColor
    '
    '================================================================================================================================================

    Public Sub ChangeColor(Optional ByVal NewStatus As Integer = 1) Implements ICControls.ChangeColor
        ' No member is skipped, so every member, labels included, must expose
        ' ChangeColor(Integer).
        Dim Cntrl As Object

        For Each Cntrl In mControls
            Cntrl.ChangeColor(NewStatus)
        Next Cntrl
    End Sub


    '================================================================================================================================================
    '''  DecimalPoints
    '
    '================================================================================================================================================

    Public Function DecimalPoints() As Integer Implements ICControls.DecimalPoints
        ' Starts at -1, and that value is returned when the first enumerated member is an
        ' EDRBlockViewModel. Otherwise the first member's own DecimalPoints is returned. On an
        ' empty set ElementAt(0) throws ArgumentOutOfRangeException.
        DecimalPoints = -1

        If TypeName(mControls.ElementAt(0)) = "EDRBlockViewModel" Then
        Else
            DecimalPoints = mControls.ElementAt(0).DecimalPoints
        End If
        Exit Function

    End Function
    '================================================================================================================================================
    '''  ChangeGridColor
    '
    '================================================================================================================================================

    Public Sub ChangeGridColor(ByRef VarName As String, Optional ByVal Index As Short = 0, Optional ByVal NewStatus As Integer = 1) Implements ICControls.ChangeGridColor
        ' ATV grids and EDRGridViewModel receive the variable name and index unchanged; here,
        ' unlike the element methods below, the EDR grid's index is not reduced by one. The spread
        ' view model gets only the status. ATVResultGrid and the plot types match empty cases, so
        ' they are skipped rather than falling into Case Else.
        Dim Cntrl As Object


        For Each Cntrl In mControls
            Select Case TypeName(Cntrl)
                Case "ATVGrid", "ATVSpread"
                    Cntrl.ChangeColor(VarName, Index, NewStatus)
                Case "ATVResultGrid"
                Case "EDRPQEditSpreadViewModel"
                    Cntrl.ChangeColor(NewStatus)
                Case "EDRGridViewModel"
                    Cntrl.ChangeColor(VarName, Index, NewStatus)
                ' Listing these types with an empty body keeps them out of Case Else, where the
                ' ElementInArray read or the ChangeColor call would otherwise be made on them.
                Case "PropertiesPlotsView", "EDRPropertiesPlot", "EDRUOMViewModel", "EDRCalcPlot", "EDRAcolPlotDetail", "TemperatureGraphsView", "TemperatureGraphs3DView", "AllStream3DPlotViewModel", "AllStreamPlotViewModel", "Tasc3DPlotViewModel", "MultiStream3DPlotViewModel", "CompositeCurvePlotViewModel", "ZigzagDiagramView", "ConvergencePlotView", "AcolPlotViewModel"
                Case Else
                    ' Index 0 recolours every remaining member; a positive Index recolours only
                    ' the member whose ElementInArray equals it.
                    If Index > 0 Then
                        ' Find the grid
                        If Index = Cntrl.ElementInArray Then
                            Cntrl.ChangeColor(NewStatus)
                        End If
                    Else
                        Cntrl.ChangeColor(NewStatus)
                    End If
            End Select
        Next Cntrl
    End Sub
    '================================================================================================================================================
    '*  EnableControlElement
    '
    '================================================================================================================================================

    Public Sub EnableControlElement(ByRef iElement As Short, ByVal Enabled As Boolean, Optional ByVal sVarName As String = "") Implements ICControls.EnableControlElement
        ' With no variable name, iElement is ignored and every member, labels included, gets
        ' EnableControl(Enabled). iElement is ByRef but never written.
        Dim Cntrl As Object

        If sVarName = "" Then
            For Each Cntrl In mControls
                Cntrl.EnableControl(Enabled)
            Next
        Else
            For Each Cntrl In mControls
                Select Case TypeName(Cntrl)
                    Case "EDRInputColumnDataGridViewModel", "EDRInputRowDataGridViewModel"
                        ' Input data grids re-read their own status instead of taking Enabled.
                        Cntrl.RefreshGridStatus()

                    Case "ATVGrid", "ATVResultGrid"
                        Cntrl.EnableControl(Enabled, sVarName)
                    Case "EDRBaseGridViewModel"
                        Cntrl.EnableControl(Enabled, sVarName)
                    Case "EDRGridViewModel"
                        ' The EDR grid view model is given one less than iElement, so element 1
                        ' arrives as 0, while ATVSpread below receives iElement unchanged.
                        Cntrl.EnableControl(Enabled, sVarName, iElement - 1)
                    Case "ATVSpread"
                        Cntrl.EnableControl(Enabled, sVarName, iElement)
                    Case "EDRUOMViewModel"
                        Cntrl.EnableControl(Enabled)
                    Case "PropertiesPlotsView"
                        ' Do nothing
                    Case "VBLabel", "VBUom"
                        ' do nothing
                    Case Else
                        ' Members without a type-specific case act only when their ElementInArray
                        ' equals iElement.
                        If Cntrl.ElementInArray = iElement Then
                            Select Case TypeName(Cntrl)
                                Case "ATVComboBox", "ATVCheckBox"
                                    ' Combo and check boxes also set Enabled on the object
                                    ' returned by GetVar before enabling the control itself.
                                    Cntrl.GetVar.Enabled = Enabled
                                    Cntrl.EnableControl(Enabled)
                                Case Else

                                    Cntrl.EnableControl(Enabled)
                            End Select
                        End If
                End Select
            Next
        End If
    End Sub
    '================================================================================================================================================
    '*  ChangeColorElement
    '
    '================================================================================================================================================

    Public Sub ChangeColorElement(ByRef iElement As Short, Optional ByVal NewStatus As Integer = 1) Implements ICControls.ChangeColorElement
        ' Grids, labels, unit controls and the plots view are skipped. Every other member is
        ' recoloured only when its ElementInArray equals iElement.
        Dim Cntrl As Object

        For Each Cntrl In mControls
            Select Case TypeName(Cntrl)
                Case "ATVGrid", "ATVResultGrid", "ATVSpread", "VBLabel", "VBUom", "PropertiesPlotsView"
                Case Else
                    If Cntrl.ElementInArray = iElement Then
                        Cntrl.ChangeColor(NewStatus)
                    End If
            End Select
        Next
    End Sub

    '================================================================================================================================================
    '*  ChangeEngineErrorStatus
    '
    '================================================================================================================================================


    Public Sub ChangeEngineErrorStatus(ByVal NewStatus As Boolean) Implements ICControls.ChangeEngineErrorStatus
        ' Only the listed ATV types are skipped. Every other member, including labels and grids,
        ' gets ChangeErrorColor with just the status.
        Dim Cntrl As Object

        For Each Cntrl In mControls
            Select Case TypeName(Cntrl)
                Case "ATVCheckBox", "ATVDrawing", "ATVListBox", "ATVMaterial", "ATVOptionBox", "ATVPQEditSpread", "ATVText", "ATVUOM"
                Case Else
                    Cntrl.ChangeErrorColor(NewStatus)
            End Select
        Next Cntrl
    End Sub

    '================================================================================================================================================
    '*  ChangeEngineErrorStatusElement
    '
    '================================================================================================================================================

    Public Sub ChangeEngineErrorStatusElement(ByRef VarName As String, ByRef iElement As Short, ByVal NewStatus As Boolean) Implements ICControls.ChangeEngineErrorStatusElement
        ' Shares the index rule of EnableControlElement. ATV grids get iElement unchanged,
        ' EDRGridViewModel gets iElement - 1, and other members match on ElementInArray. Input
        ' data grids only refresh their status.
        Dim Cntrl As Object

        For Each Cntrl In mControls
            Select Case TypeName(Cntrl)
                Case "EDRInputColumnDataGridViewModel", "EDRInputRowDataGridViewModel"
                    Cntrl.RefreshGridStatus()
                Case "ATVGrid", "ATVSpread"
                    Cntrl.ChangeErrorColor(VarName, iElement, NewStatus)
                Case "EDRGridViewModel"
                    Cntrl.ChangeErrorColor(VarName, iElement - 1, NewStatus)
                Case "ATVResultGrid"
                    'Do nothing
                Case Else
                    If Cntrl.ElementInArray = iElement Then
                        Cntrl.ChangeErrorColor(NewStatus)
                    End If
            End Select
        Next Cntrl
    End Sub
    '================================================================================================================================================
    '*  ClearControl
    '
    '   18 Jul 05	TransferEdit moved to ClearControl since it is only valid on
    '               ATVComboBox controls
    '================================================================================================================================================

    Public Function ClearControl() As Integer Implements ICControls.ClearControl
        ' Only ATVComboBox members are cleared. The function never assigns its result, so callers
        ' always receive the Integer default 0.
        Dim Cntrl As Object

        For Each Cntrl In mControls
            Select Case TypeName(Cntrl)
                Case "ATVComboBox"
                    Cntrl.ClearControl()
            End Select
        Next Cntrl
    End Function

    '================================================================================================================================================
    '*  ClearControlElement
    '
    '   18 Jul 05	TransferEdit moved to ClearControl since it is only valid on
    '               ATVComboBox controls
    '================================================================================================================================================

    Public Function ClearControlElement(ByRef iElement As Short) As Integer Implements ICControls.ClearControlElement
        ' Clears only the ATVComboBox whose ElementInArray equals iElement and, like ClearControl,
        ' returns 0.
        Dim Cntrl As Object

        For Each Cntrl In mControls
            Select Case TypeName(Cntrl)
                Case "ATVComboBox"
                    If Cntrl.ElementInArray = iElement Then
                        Cntrl.ClearControl()
                    End If
            End Select
        Next Cntrl
    End Function

    '================================================================================================================================================
    '*  ResizeGrid
    '
    '================================================================================================================================================

    Public Sub ResizeGrid() Implements ICControls.ResizeGrid
        ' Despite its name, only refreshes EDRGridViewModel members; every other type is ignored.
        Dim Cntrl As Object

        For Each Cntrl In mControls
            Select Case TypeName(Cntrl)
                Case "EDRGridViewModel"
                    Cntrl.Refresh()
            End Select
        Next

    End Sub


End Class
