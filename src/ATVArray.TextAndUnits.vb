Imports ATVINTERFACESLib
Imports ATVCalcsUOMs
Imports ATVService.Enumerations
Imports ATVInterfacesVB
Imports AtvVCDll.Enumerations
Imports VB = Microsoft.VisualBasic

Partial Public Class ATVArray
    Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVArray

    'Stores a '; delimited lists if VType was such a list.  Set in set_VType.
    'Filled only if a value is inserted into VType with the delimiter in it.



    ''' <summary>
    ''' Get/Set the value given the index
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns>The value (string)</returns>
    ''' <remarks></remarks>
    Private Property szInputs(Optional ByVal Index As Short = 0) As String
        Get
            ' A scalar takes precedence and the index is ignored.
            If Not mScalar Is Nothing Then
                szInputs = mScalar.szValue
            Else
                ' An empty array returns Nothing, while index 0 or an index past the end returns
                ' "".
                If mSize = 0 Then Return Nothing

                If Index = 0 Or Index > mSize Then
                    szInputs = "" ' this bug produced wrong Inputs(0) if the array had size 0.
                Else
                    ' trim string
                    szInputs = RTrim(mInputs(Index - 1))
                End If
            End If
        End Get
        Set(ByVal Value As String)
            If Not mScalar Is Nothing Then
                mScalar.szValue = Value
            Else
                ' Index 0 has no slot in a 1-based array, so the write is ignored.
                If Index = 0 Then Exit Property

                If Index > mSize Then SetSize(Index, "", False)

                'Don't change a thing if the value is the same.  2-2-00
                If mInputs(Index - 1) = Value Then
                    Exit Property
                End If

                'Don't clear the flash in ReadOnly mode
                If mApp.DoCheck Then mApp.IsDirty = True

                'Set the new value
                mInputs(Index - 1) = Value

                ' Status checks and refreshes run only after the new value is stored, so they see
                ' it.
                CheckStatus()
                'Ask the elements with which this array is associated, to say they are dirty
                CheckStatusElement(Index)
                'Refresh Excel
                If Not mApp Is Nothing Then RefreshExcel(Index)
                'Refresh Excel/Gear
                If Not mApp Is Nothing Then RefreshExcelGear(Index)

                If Not mControl Is Nothing Then
                    If Not mApp Is Nothing Then

                        If Not mApp.ATVService Is Nothing Then
                            Dim startUpMode As Int16 = CType(mApp.ATVService, IATVService).StartUpMode
                        End If
                    End If

                    ' The control may only be touched on the UI thread; from other threads the
                    ' update is queued and can run after this setter has returned.
                    If Windows.Application.Current.Dispatcher.CheckAccess() = True Then
                        Call mControl.SetData(mVName, Index)
                    Else
                        Windows.Application.Current.Dispatcher.BeginInvoke(Sub() mControl.SetData(mVName, Index))
                    End If


                End If
            End If

        End Set
    End Property

    ''Returns the string associated with the value
    Public Overridable Property Text3(Optional ByVal Index As Short = 0, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As String
        Get
            Dim wasAbsIndex As Boolean
            Dim IDX As Integer = GetAbsIndex(Index, wasAbsIndex)
            ' AbsIndex folds index, data set and stream into the single index that Text expects.
            Text3 = Text(AbsIndex(Index, DataSet, Stream))
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)

            Dim wasAbsIndex As Boolean
            Dim IDX As Integer = GetAbsIndex(Index, wasAbsIndex)
            Text(AbsIndex(Index, DataSet, Stream)) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property
    ''Returns the string associated with the value
    Public Overridable Property Text2(Optional ByVal Index As Short = 0, Optional ByVal DataSet As Short = 0) As String
        Get

            Dim wasAbsIndex As Boolean
            Dim IDX As Integer = GetAbsIndex(Index, wasAbsIndex)
            ' Same as Text3 with stream fixed at 0.
            Text2 = Text(AbsIndex(Index, DataSet, 0))
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)

            Dim wasAbsIndex As Boolean
            Dim IDX As Integer = GetAbsIndex(Index, wasAbsIndex)
            Text(AbsIndex(Index, DataSet, 0)) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property
    '''<exclude/>
    Public Property Text(Optional ByVal Index As Short = 0) As String Implements IATVArray.Text
        Get
            Dim wasAbsIndex As Boolean
            Dim ATVList As ATVList
            Dim ListIndex As Short
            Dim ATVService As IATVService = mApp.ATVService
            Dim sInputs As String
            Index = GetAbsIndex(Index, wasAbsIndex)


            'Call the scalar object
            If Not mScalar Is Nothing Then
                ' Only a scalar of category 1 supplies text; any other scalar returns empty.
                If mScalar.Category = 1 Then
                    Text = mScalar.Text
                Else
                    Text = String.Empty
                End If
            Else
                If mSize = 0 Then
                    ' Reset before the early exit so the GetAbsIndex call above is balanced.
                    ResetGetAbsIndex(wasAbsIndex)
                    Text = String.Empty
                    Exit Property
                End If

                If Index = 0 Or Index > mSize Then
                    Text = String.Empty

                Else  'Get the text from arrays of the application
                    ' Case-insensitive substring match on the array name; InStr is non-zero when a
                    ' name is found, so the Or is non-zero if any of the three occurs.
                    If (InStr(UCase(mVName), UCase("PROPMETHOD")) Or InStr(UCase(mVName), UCase("PROPERTYMETHOD")) Or _
                        InStr(UCase(mVName), UCase("FREEWATERMETHOD"))) Then
                        ' If User want to view the property Methods in French language
                        ' An additional array with property method as "PropertyMethod" + "String" needs to check Text.
                        If Me.mText(Index - 1) = "" Then
                            Dim PropertyStringMethodArrayName As String
                            ' This name does not follow the name + "String" pattern and is mapped
                            ' explicitly.
                            If (mVName = "AspenPropertyMethod") Then
                                PropertyStringMethodArrayName = "PropertyMethodString"
                            Else
                                PropertyStringMethodArrayName = mVName + "String"
                            End If
                            If Not mApp.Arrays(PropertyStringMethodArrayName) Is Nothing Then
                                Text = mApp.Arrays(PropertyStringMethodArrayName).Values(Index, "")
                                If Not String.IsNullOrEmpty(Text) Then
                                    ResetGetAbsIndex(wasAbsIndex)
                                    Exit Property
                                End If
                            End If
                        End If
                    End If
                    If mCategory <> AtvDataType.adList Then

                        Text = mText(Index - 1)
                    Else

                        'Exact code/Text for String option values
                        'Categories of status toggle, label toggle, options and
                        'output

                        sInputs = szValues(Index)
                        If sInputs <> "" Then

                            ' The stored code is looked up in the list for the first type, in the
                            ' application's language.
                            ATVList = ATVService.GetList(VTypes(0), mApp.Language, True)
                            If Not ATVList Is Nothing Then
                                'Recently added to block errors in Setting up form
                                ListIndex = ATVList.GetListIndex(sInputs)
                                ' -30000 is the not-found result of GetListIndex.
                                If ListIndex <> -30000 Then

                                    Text = ATVList.Item(ListIndex).Item

                                Else

                                    Select Case mVType
                                        ' Codes missing from the list fall back to a material-name
                                        ' lookup; 1 is passed for generic material types and 2 for
                                        ' gasket types.
                                        Case "MatGeneric", "MatGenericNoTeams", "HTFSMatGeneric", "HTFSMatGenericNoTeams"

                                            Dim tmpVal As String = mApp.ATVService.GetMaterialName(sInputs, 1)
                                            Text = tmpVal

                                        Case "GasketMtl", "HTFSGasketMtl"
                                            Text = ATVService.GetMaterialName(sInputs, 2)
                                        Case Else
                                            Text = mText(Index - 1)
                                    End Select
                                End If

                            Else
                                Text = String.Empty
                            End If
                        Else

                            ' An empty stored code yields empty text instead of a list lookup.
                            Text = String.Empty
                        End If
                    End If
                End If
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)
            Dim wasAbsIndex As Boolean
            Index = GetAbsIndex(Index, wasAbsIndex)
            If Not mScalar Is Nothing Then
                mScalar.Text = Value
                ResetGetAbsIndex(wasAbsIndex)
            Else
                If Index > mSize Then SetSize(Index, "", False)
                ' Index 0 writes the last element rather than being ignored; on an empty array it is ignored.
                If Index = 0 Then
                    If mSize > 0 Then mText(mSize - 1) = Value
                Else
                    mText(Index - 1) = Value
                End If
                ResetGetAbsIndex(wasAbsIndex)
            End If
        End Set
    End Property
    ''<exclude/>
    ''Used to get the Name -- Name as compared to ElementName
    Property VName() As String Implements IATVArray.VName
        Get
            VName = mVName
        End Get
        Set(ByVal Value As String)
            mVName = Value

            ' Only these names set mOldSizePerSet; any other name leaves the previous value
            ' unchanged.
            Select Case mVName
                Case "ComThermoDBComposition", "ComThermoDBHypID", "ComThermoDBHypMW", "ComThermoDBSymbols"
                    mOldSizePerSet = 10
                Case "arVibResFtFnAst", "arVibResFvFnAst", _
                "arVibVorShedAmpAst", "arVibNatFreqTubeRef", _
                "arVibFlElInstTubeRef", "arVibResTubeRef", _
                "arVibTubeNatFreq", "arVibTubeEffectMass", _
                "arVibNatFreqMeth", "arVibCrossFlowFrac", _
                "arVibVorShedAmp", "arVibTurbBufAmp", _
                "arVibTemaAmpLim", "arVibFlElInsInd", _
                "arVibFlElInsWWcHeavy", "arVibFlElInsWWcMed", _
                "arVibFlElInsWWcLight", "arVibFlElInsEstDamp", _
                "arVibFlElInsWWcEst", "arVibResLoc", _
                "arVibResInd", "arVibResSpan", _
                "arVibResNatFreq", "arVibResAcRes", _
                "arVibResFlowVel", "arVibResRhoV2", _
                "arVibResStrouNum", "arVibResFvFn", _
                "arVibResFvFa", "arVibResFtFn", _
                "arVibResFtFa"
                    mOldSizePerSet = 12
                Case "Layer_ElementDistance", "Layer_ElementLength", _
                "Layer_ElementNo", "Layer_ElementType", _
                "Layer_StreamNo"
                    mOldSizePerSet = 25
            End Select

        End Set
    End Property
    ''Used to get the Name -- Name as compared to ElementName
    Public ReadOnly Property Name() As String Implements IATVArray.Name
        Get
            Name = mVName
        End Get
    End Property

    Property VType() As String Implements IATVArray.VType
        Get
            VType = mVType
        End Get
        Set(ByVal Value As String)
            mVType = Value

            ' Create the array of VTypes this could be (if a delimited list is passed in).
            If (Value.Contains(";")) Then
                mVTypes = Value.Split(";"c)
            End If
        End Set
    End Property
    '''<exclude/>
    Property Category() As Short Implements IATVArray.Category
        Get
            Category = mCategory
        End Get
        Set(ByVal Value As Short)
            mCategory = Value
        End Set
    End Property
    '''<exclude/>
    Public WriteOnly Property Uom0() As String Implements IATVArray.Uom0
        Set(ByVal Value As String)
            ' Stores the unit with no conversion, dirty flag or refresh, unlike Uom.
            mUom = Value
            If Not mScalar Is Nothing Then
                mScalar.Uom0 = Value
            End If
        End Set
    End Property
    '''<exclude/>
    Public Property Uom() As String Implements IATVArray.Uom
        Get
            Uom = mUom
        End Get
        Set(ByVal Value As String)
            Dim i As Short
            Dim MyAtvUom As ATVUOMCls
            Dim ATVService As IATVService

            ' Return if no new value assigned
            If UCase(Value) = UCase(mUom) Then
                Exit Property
            Else
                ' The unit is recorded even when mApp is Nothing and the exit below skips
                ' recomputing.
                mUom = Value   'Returns properly a converted UOM
            End If

            'Skip if the array is not yet set e.g. there have been no calls to Used_Arrays
            If mApp Is Nothing Then Exit Property

            'Don't clear the flash in ReadOnly mode
            If mApp.DoCheck Then mApp.IsDirty = True

            ' If attempt to assign an invalid Value, returns the default Uom
            mUom = GetValidUom(Value)

            'Recompute the values
            ATVService = mApp.ATVService
            MyAtvUom = CType(ATVService.GetUOM(mVType), ATVUOMCls)

            'Take input in current UOM and convert to
            '  default English UOM for storing
            For i = LBound(mInputs) + 1 To UBound(mInputs) + 1
                ' Empty entries are skipped so CDouble is never given an empty string.
                If Not (MyAtvUom Is Nothing) And Not String.IsNullOrEmpty(szInputs(i)) Then
                    With MyAtvUom
                        InputsPureSI(i) = .ConvertUnit( _
                            CDouble(Me.Inputs(i)), .GetUOMIndex(mUom), .DefaultUOM(atvUOMRow.atvUOMSI))
                    End With
                End If
            Next i

            'Recalculate the ATVElements to which this array belongs
            RefreshExcel(0)
            'Recalculate the ATVElements to which this array belongs
            RefreshExcelGear(0)


        End Set
    End Property
    ''Returns the index of type of ATVArray
    Public Property ArrayType() As String Implements IATVArray.ArrayType
        Get
            'Exact code/Text for Column and status arrays
            ArrayType = m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    ''' <exclude/>
    Public Property szValuesPureSI(Optional ByVal Index As Short = 0) As String Implements IATVArray.szValuesPureSI
        Get
            Dim wasAbsIndex As Boolean
            Index = GetAbsIndex(Index, wasAbsIndex)

            If Me.szInputsPureSI(Index) <> "" Then ' intuitive idea
                Select Case mCategory
                    ' Non-numeric categories return the stored text unchanged.
                    Case AtvDataType.adBoolean, AtvDataType.adCode, AtvDataType.adHiddenValue, AtvDataType.adList, AtvDataType.adString

                        szValuesPureSI = Me.szInputsPureSI(Index)
                    Case Else

                        ' Str always uses a period as the decimal separator and adds a leading
                        ' space for non-negative numbers, for example 12.5 becomes " 12.5".
                        szValuesPureSI = Str(CDouble(Me.szInputsPureSI(Index)))
                End Select
            Else
                szValuesPureSI = Me.szInputsPureSI(Index)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)
            Dim wasAbsIndex As Boolean
            Dim ATVService As IATVService = mApp.ATVService
            Dim atvUom As ATVUOMCls
            Index = GetAbsIndex(Index, wasAbsIndex)

            ' Trimmed first so both the SI copy and the display value derived from it are free of
            ' surrounding spaces.
            Value = Trim(Value)

            ' The SI copy is stored first; the display value is then derived from it, the reverse
            ' order of szValues.
            szInputsPureSI(Index) = Value
            atvUom = CType(ATVService.GetUOM(mVType), ATVUOMCls)
            If atvUom Is Nothing Or String.IsNullOrEmpty(Value) Then
                If String.IsNullOrEmpty(Value) Then
                    szInputs(Index) = Value
                Else
                    ' With no unit set the display value is the SI value formatted for the
                    ' category, with no conversion.
                    szInputs(Index) = GetStringData(Me.InputsPureSI(Index), mCategory)
                End If
                ResetGetAbsIndex(wasAbsIndex)
            Else
                With atvUom
                    szInputs(Index) = _
                        GetStringData(.ConvertUnit(CDouble(InputsPureSI(Index)), .DefaultUOM(atvUOMRow.atvUOMSI), .GetUOMIndex(mUom)), mCategory)
                End With
                ResetGetAbsIndex(wasAbsIndex)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Index defaults to 1 here, unlike szValues, where it defaults to 0.
    ''' </summary>
    Public Overridable Property szValues3PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As String
        Get
            Dim wasAbsIndex As Boolean
            Dim IDX As Integer = GetAbsIndex(Index, wasAbsIndex)

            szValues3PureSI = szInputsPureSI(AbsIndex(Index, DataSet, Stream))
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)
            Dim wasAbsIndex As Boolean
            Dim IDX As Integer = GetAbsIndex(Index, wasAbsIndex)
            ' Writes go through SetFieldPureSI at the folded index.
            Me.SetFieldPureSI(Value, AbsIndex(Index, DataSet, Stream))
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    'Used for cases in which Index and Dataset are 1 Based
    Public Overridable Property szValues2PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As String Implements IATVArray.szValues2PureSI
        Get
            Dim wasAbsIndex As Boolean
            Dim IDX As Integer = GetAbsIndex(Index, wasAbsIndex)
            szValues2PureSI = szInputsPureSI(AbsIndex(Index, DataSet, 0))
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)
            Dim wasAbsIndex As Boolean
            Dim IDX As Integer = GetAbsIndex(Index, wasAbsIndex)
            SetFieldPureSI(Value, AbsIndex(Index, DataSet, 0))
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

End Class
