' Stores a COM-visible array of values, kept as strings in a category-dependent format, with
' parallel per-element data: SI-converted copies, data source, enabled, required and status flags.
' Elements are grouped into data sets of SizePerSet elements and, for stream-based arrays, into
' streams. The Values, szValues and Param accessors and their numbered variants turn (index, set,
' stream) into one 1-based absolute position through AbsIndex. When aliasing is on, GetAbsIndex
' converts a relative index once and sets m_IsAbsIndex so that nested accessor calls pass it
' through unchanged. Each accessor must then restore the flag with ResetGetAbsIndex. The setters
' record where a value came from, store its text, and derive an SI copy through the unit service
' before changes reach the bound control and the application.
Imports ATVInterfacesVB
Imports BelneLia.EDR.Resources
Imports BelneLia.EDR.Resources.Constants
Imports BelneLia.EDR.Resources.Configuration
Imports BelneLia.EDR.Components.Configuration
Imports System.Windows
Imports System.Runtime.InteropServices

<Serializable>
<ProgId("ATVDataServer.ATVArray")>
<Guid("EE91634A-94F2-11D2-89F9-00E029078590")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(IATVArray))>
Partial Public Class ATVArray
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVArray

    ''' <summary>
    ''' Quantity-type key passed to the unit service's GetUom to obtain a converter; PQOrListType
    ''' also returns it.
    ''' </summary>
    Dim mVType As String

    Dim mVName As String
    ''' <summary>
    ''' Chooses between unit conversion (adPQ) and comparison against m_InitialValue (adList) in the
    ''' value setters; it also selects the string format used by modCommon.GetData and
    ''' GetStringData.
    ''' </summary>
    Dim mCategory As AtvDataType

    ''' <summary>
    ''' Zero-based storage of the element text; Inputs reads element N at position N - 1.
    ''' </summary>
    Dim mInputs() As String
    Dim mText() As String
    Dim mBuf() As String

    ''' <summary>
    ''' Zero-based SI-converted copies written by the value setters at position Index - 1.
    ''' </summary>
    Dim mInputsPureSI() As String
    Dim mTextPureSI() As String
    Dim mBufPureSI() As String

    Dim mUom As String
    Dim mRequired As Boolean
    Dim mEnabled As Boolean
    ''' <summary>
    ''' Element count; the Enabled, Required and Status loops run over exactly this many entries.
    ''' </summary>
    Dim mSize As Short
    Dim mStatus As Short
    <NonSerialized>
    Dim mControl As CControls

    Dim mScalar As ATVScalar
    <NonSerialized>
    Protected mApp As ATVApp
    Dim mHelpID As Short
    Dim mNodeIndex As Short
    <NonSerialized>
    Dim mExcelCells As clsExcelCells
    <NonSerialized>
    Dim mExcelGearCells As clsExcelCells
    Dim mParam() As Integer
    ''' <summary>
    ''' Elements per data set; zero means the array is not grouped, and Sets then reports a single
    ''' set.
    ''' </summary>
    Protected mSizePerSet As Short
    ''' <summary>
    ''' Set size that the stored data was laid out with; UpgradeArray uses it to move elements into
    ''' the new layout.
    ''' </summary>
    Protected mOldSizePerSet As Integer
    ''' <summary>
    ''' Zero makes the SizePerSet getter fall back to the whole array size.
    ''' </summary>
    Protected mCurrentSet As Short

    Dim mSets As Short
    Dim m_Type As String
    Dim mSource() As ATVDataSource
    ''' <summary>
    ''' Per-element reference value; a list value equal to it is not treated as a plain user entry.
    ''' </summary>
    Dim m_InitialValue() As String
    Dim mConvert As Boolean
    ''' <summary>
    ''' A positive value marks a stream-based array: the Sets setter then does not resize, and
    ''' IsComplete asks about the current stream instead of the current set.
    ''' </summary>
    Dim m_SetsPerStream As Short
    Dim m_CurrentStream As Short
    Dim m_Streams As Short
    Dim mEnabledElement() As Boolean
    Dim mRequiredElement() As Boolean
    ''' <summary>
    ''' Per-element statuses, combined with a bitwise And in the Status getter.
    ''' </summary>
    Dim mStatusElement() As Short
    Dim m_EnabledStream() As Boolean
    ''' <summary>
    ''' Per-stream statuses, read at m_CurrentStream - 1 when the array has more than one stream.
    ''' </summary>
    Dim mStatusStream() As Short
    Dim m_EngineStatus() As ATVEngineStatus
    Dim m_ErrorElement() As Boolean
    Dim m_WarningElement() As Boolean
    Dim m_Alias As String
    Dim m_Plot As Boolean
    Dim m_PlotLegend As String
    Dim m_Properties As Boolean
    ''' <summary>
    ''' Optional override for IsComplete; a Nothing result keeps the status-based answer.
    ''' </summary>
    Public CheckCompletenessAction As Func(Of Short, Boolean?)
    ''' <summary>
    ''' When True, indexes passed to the accessors are relative and go through AbsIndex.
    ''' </summary>
    Dim m_IsAliased As Boolean
    ''' <summary>
    ''' True while the index being processed is already absolute, so nested accessor calls do not
    ''' translate it again.
    ''' </summary>
    Dim m_IsAbsIndex As Boolean
    Dim m_NoOfAliases As Integer
    Dim mVTypes() As String

    ''' <summary>
    ''' Turning aliasing off also sets m_IsAbsIndex, so GetAbsIndex returns indexes unchanged from
    ''' then on.
    ''' </summary>
    Public Sub SetAliasing(ByVal YesOrNo As Boolean, ByVal NoOfAliases As Integer) Implements IATVArray.SetAliasing
        If YesOrNo Then
            m_IsAliased = True
            m_IsAbsIndex = False
            m_NoOfAliases = NoOfAliases
        Else
            m_IsAliased = False
            m_IsAbsIndex = True
            m_NoOfAliases = 0
        End If
    End Sub

    ''' <summary>
    ''' Returns Index unchanged unless aliasing is on and no translation has happened yet. In that
    ''' case Index 3, for example, becomes AbsIndex(3, 0, 0), and the flag is set. The flag's value
    ''' on entry is handed back through IsAbsIndexOnEntry so that the caller can restore it.
    ''' </summary>
    Private Function GetAbsIndex(ByVal Index As Integer, ByRef IsAbsIndexOnEntry As Boolean) As Integer
        GetAbsIndex = Index
        IsAbsIndexOnEntry = m_IsAbsIndex
        If m_IsAliased Then
            If Not m_IsAbsIndex Then
                GetAbsIndex = AbsIndex(CShort(Index), 0, 0)
                m_IsAbsIndex = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Each accessor that called GetAbsIndex must call this on every exit path. A flag left True
    ''' would make later relative indexes be read as absolute.
    ''' </summary>
    Private Sub ResetGetAbsIndex(ByVal IsAbsIndexOnEntry As Boolean)
        m_IsAbsIndex = IsAbsIndexOnEntry
    End Sub

    ''' <summary>
    ''' Example: with mSize 12 and mSizePerSet 4, the getter returns 12 while mCurrentSet is 0 and 4
    ''' once a set is selected. An array whose sizes are both 0 reports 1, so a divisor is never 0.
    ''' </summary>
    Public Property SizePerSet As Short Implements IATVArray.SizePerSet
        Get
            If mSizePerSet = 0 Or mCurrentSet = 0 Then
                SizePerSet = mSize
            Else
                SizePerSet = mSizePerSet
            End If
            If SizePerSet = 0 Then SizePerSet = 1
        End Get
        Set(ByVal Value As Short)
            mSizePerSet = Value

        End Set
    End Property
    ''' <summary>
    ''' Re-lays out the stored elements when the set size grows from mOldSizePerSet to mSizePerSet.
    ''' It first resizes to whole new sets, then copies each element's source and SI value into its
    ''' set at the new size.
    ''' </summary>
    Protected Overridable Sub UpgradeArray()
        'If the array size is shrinked we cannot deduce anything about how to upgrade the arrays.
        ' we cannot simply divide the current size by old size per set since input can be bad data,
        ' maybe simply need to truncate the data. so, replacement is disastorous.
        If mSizePerSet >= mOldSizePerSet Then
            Dim Index As Integer
            Dim lastelement As Integer
            Dim newLength As Integer
            Dim nonemptysize As Integer = GetNonEmptySize()

            ' Example: with 10 non-empty elements and an old set size of 4, size is 2 and remain
            ' is 1. The array is therefore resized to 3 sets of the new size, or 18 elements for a
            ' new size of 6.
            Dim size As Integer = (nonemptysize \ mOldSizePerSet)
            Dim remain As Integer
            If (nonemptysize Mod mOldSizePerSet) > 0 Then remain = 1
            'set the size to the multiplier of the new size per set
            SetSize(CType((size + remain) * mSizePerSet, Short), "", False)

            ' Read after the resize, so it is the number of the last set in the new layout.
            lastelement = Sets             'it gets the last set and not necessarily the current set
            ' Offset of the last old set's first element: 8 for set 3 with an old set size of 4.
            newLength = (lastelement - 1) * mOldSizePerSet

            ' Walks from the last non-empty element down. Element 10 in the example becomes
            ' position 2 of set 3.
            For Index = nonemptysize To 1 Step -1
                'upgrade to the last table if that is necessary
                Source2(CType(Index - newLength, Short), CType(lastelement, Short)) = Me.Source(CType(Index, Short))
                szValues2PureSI(CType(Index - newLength, Short), CType(lastelement, Short)) = Me.szInputsPureSI(CType(Index, Short))

                'now, reset the system generated values in all of the remaining sets
                If newLength <> 0 AndAlso mSizePerSet <> mOldSizePerSet Then
                    Me.szValuesPureSI(CType(Index, Short)) = ""
                    Me.Source(CType(Index, Short)) = ATVDataSource.atvDataSourceBlank
                End If

                ' Passing the first element of an old set (index 9, 5, then 1 in the example)
                ' moves the target to the previous set and recomputes its offset.
                If ((Index - 1) Mod mOldSizePerSet) = 0 Then
                    lastelement = lastelement - 1
                    newLength = (lastelement - 1) * mOldSizePerSet
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' A set number beyond the existing ones grows the array through the Sets setter first; values
    ''' below 1 are clamped to 1.
    ''' </summary>
    Public Overridable Property CurrentSet As Short Implements IATVArray.CurrentSet
        Get
            CurrentSet = mCurrentSet
        End Get
        Set(ByVal Value As Short)
            If Value > mSets Then    'That means the dataset does not exist yet
                Sets = Value        'Create the datasets
            End If

            mCurrentSet = Value
            If mCurrentSet < 1 Then mCurrentSet = 1
        End Set
    End Property
    Public Overridable Property Sets As Short
        Get
            If mSizePerSet > 0 Then
                ' The floating division is rounded by CType, so the next line adds the partial
                ' set. For example, 10 / 4 = 2.5 rounds to 2, and 10 > 8 makes 3 sets. The getter
                ' also refreshes mSets.
                mSets = CType((mSize / mSizePerSet), Short)
                If mSize > mSets * mSizePerSet Then mSets = mSets + 1
                If mSets < 1 Then mSets = 1
            Else
                mSets = 1
            End If
            Sets = mSets
        End Get
        Set(ByVal Value As Short)
            'need to expand the arrays to message sets
            If m_SetsPerStream > 0 Then 'physical properties array does not need to integrate stream
            Else
                ' Only grows: a larger count resizes to Value * mSizePerSet elements, and a
                ' smaller count is ignored.
                If mSizePerSet > 0 Then
                    If Value > mSets Then
                        mSets = Value
                        SetSize(CType((Value * mSizePerSet), Short), "", False)
                    End If
                Else
                    mSets = 1
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property Parent() As Object
        Get
            Parent = Me.mApp
        End Get
    End Property

    ''' <summary>
    ''' Loads the main form before reading the status; a data-set status of 1 counts as complete,
    ''' unless CheckCompletenessAction returns a value.
    ''' </summary>
    Public ReadOnly Property IsComplete() As Boolean
        Get
            mApp.LoadMDIForm()
            If GetFieldStatusDataSet(False) = 1 Then
                IsComplete = True
            Else
                IsComplete = False
            End If

            If (CheckCompletenessAction IsNot Nothing) Then
                Dim complete As Boolean? = If(m_SetsPerStream > 0, Me.CheckCompletenessAction(CurrentStream), Me.CheckCompletenessAction(CurrentSet))
                If complete.HasValue Then IsComplete = complete.Value
            End If

        End Get
    End Property

    Public ReadOnly Property PQOrListType() As String Implements IATVArray.PQOrListType
        Get
            PQOrListType = mVType
        End Get
    End Property

    ''' <summary>
    ''' One-based. Reading beyond the stored elements returns 0. Writing beyond them grows mParam
    ''' with ReDim Preserve, so setting Param(5) on a two-element array leaves positions 3 and 4 at
    ''' 0.
    ''' </summary>
    Public Overridable Property Param(Optional ByVal Index As Short = 1) As Integer
        Get
            Dim wasAbsIndex As Boolean

            Index = GetAbsIndex(Index, wasAbsIndex)
            If UBound(mParam) + 1 < Index Then
                Param = 0
            Else
                Param = mParam(Index - 1)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As Integer)
            Dim wasAbsIndex As Boolean

            Index = GetAbsIndex(Index, wasAbsIndex)
            If UBound(mParam) + 1 < Index Then ReDim Preserve mParam(Index - 1)
            mParam(Index - 1) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property
    ''' <summary>
    ''' Node index from the ATV structure
    ''' </summary>
    Public Property NodeIndex As Short Implements IATVArray.NodeIndex
        Get
            NodeIndex = mNodeIndex
        End Get
        Set(ByVal Value As Short)
            mNodeIndex = Value
        End Set
    End Property

    Public Property HelpID As Short Implements IATVArray.HelpID
        Get
            ' An attached scalar supplies the help id. The setter still stores only the local
            ' field, so a written value is not returned while a scalar is attached.
            If mScalar Is Nothing Then
                HelpID = mHelpID
            Else
                HelpID = mScalar.HelpID
            End If
        End Get
        Set(ByVal Value As Short)
            mHelpID = Value
        End Set
    End Property

    Public Property ShowInOptPath As Boolean Implements IATVArray.ShowInOptPath
        Get
            ' Shares mHelpID with HelpID. Setting True stores CType(True, Short), which is -1, and
            ' replaces any help id.
            ShowInOptPath = (mHelpID <> 0)
        End Get
        Set(ByVal Value As Boolean)
            mHelpID = CType(Value, Short)
        End Set
    End Property
    Public Property App() As IATVApp Implements IATVArray.App
        Get
            App = mApp
        End Get
        Set(ByVal Value As IATVApp)
            mApp = CType(Value, ATVApp)
        End Set
    End Property

    Public Property Scalar() As IATVScalar Implements IATVArray.Scalar
        Get
            Scalar = mScalar
        End Get
        Set(ByVal Value As IATVScalar)
            mScalar = CType(Value, ATVScalar)
        End Set
    End Property

    Public Property Control() As Object Implements IATVArray.Control
        Get
            Control = mControl
        End Get
        Set(ByVal Value As Object)
            ' Values that are not CControls are ignored, so the current control stays bound.
            If TypeOf Value Is CControls Then
                mControl = CType(Value, CControls)
            End If
        End Set
    End Property

    Public Property Enabled() As Boolean Implements IATVArray.Enabled
        Get
            Enabled = mEnabled
        End Get
        Set(ByVal Value As Boolean)
            Dim i As Short
            ' Acts only on a real change. It overwrites every element and stream flag, tells the
            ' control, then rechecks status.
            If Value <> mEnabled Then
                mEnabled = Value
                For i = 0 To mSize - 1
                    mEnabledElement(i) = Value
                Next i
                For i = 0 To m_Streams - 1
                    m_EnabledStream(i) = Value
                Next i

                If Not mControl Is Nothing Then
                    mControl.EnableControl(Value, mVName, 0)
                End If
                Me.CheckStatus()
            End If
        End Set

    End Property
    Public Property Status() As Short Implements IATVArray.Status
        Get
            Status = mStatus
            ' With more than one stream, the current stream's status is returned. Otherwise the
            ' element statuses are And-ed starting from 1, so elements 1, 1, 0 give 0 and an empty
            ' array gives 1.
            If Me.Streams > 1 Then   'if the user has activated the second stream, then we compute the status based on the current stream
                Status = mStatusStream(m_CurrentStream - 1)
            Else
                Status = 1
                For i As Short = 1 To mSize
                    Status = Status And mStatusElement(i - 1)
                Next i
            End If
        End Get

        Set(ByVal Value As Short)
            ' Assigning the current value does nothing. Notifications to the control and to up to
            ' four node indexes of the stream are sent only while mApp.DoCheck is set.
            If Value <> mStatus Then
                Dim i As Short
                Dim noParentCheck As Boolean = True

                SetmStatus(Value, noParentCheck)

                If mApp.DoCheck Then
                    If Not mControl Is Nothing Then
                        mControl.StatusNotify(mStatus)
                    End If
                    For i = 1 To 4
                        If m_CurrentStream > 0 Then
                            If mNodeIndex1(i, m_CurrentStream) > 0 Then
                                mApp.StatusNotify(CStr(mNodeIndex1(i, m_CurrentStream)))
                            End If
                        Else            'during load, streams have not been defined yet. Use stream 1.
                            If mNodeIndex1(i, 1) > 0 Then
                                mApp.StatusNotify(CStr(mNodeIndex1(i, 1)))
                            End If
                        End If
                    Next i
                End If

            End If
        End Set
    End Property
    Public ReadOnly Property GvalUom As Integer Implements IATVArray.GvalUom
        Get
            ' Reads the first Param element directly, so mParam must hold at least one element.
            Return mParam(0)
        End Get
    End Property
    Public Property Required() As Boolean Implements IATVArray.Required
        Get
            Required = mRequired
        End Get
        Set(ByVal Value As Boolean)
            Dim i As Short
            ' Overwrites every element's required flag. Status is rechecked only once an
            ' application is attached.
            mRequired = Value

            For i = 0 To mSize - 1
                mRequiredElement(i) = Value
            Next i
            'we cannot check status here as we are loading workbook. the status of arrays are checked each time the cell is changed (ArrayChanged). there will be no missing required arrays.
            If Not mApp Is Nothing Then
                Me.CheckStatus()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Like Values2, but with an explicit stream passed to AbsIndex.
    ''' </summary>
    Public Overridable Property Values3(Optional Index As Short = 1, Optional DataSet As Short = 0, Optional UomString As String = "", Optional Stream As Short = 0) As Object
        Get
            Dim wasAbsIndex As Boolean
            Dim ind As Integer

            ind = GetAbsIndex(Index, wasAbsIndex)

            Values3 = Values(AbsIndex(Index, DataSet, Stream), UomString)
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As Object)
            Dim ind As Integer
            Dim Index2 As Integer
            Dim wasAbsIndex As Boolean

            ' Absolute position for this set and stream; every later read and write in the setter
            ' uses it.
            ind = AbsIndex(Index, DataSet, Stream)
            Dim serv As IATVService = mApp.ATVService
            Dim un As ATVUOMCls

            Index2 = GetAbsIndex(Index, wasAbsIndex)
            Inputs(ind) = Value

            If AbsIndex(Index, DataSet, 0) > 0 Then
                ' And binds tighter than Or. The value is non-user when a list value equals its
                ' initial value, or when a non-list value is empty. For the listed application
                ' names such a value is marked blank; other applications mark it as user data.
                If System.DBNull.Value.Equals(Value) Then
                    Source(ind) = ATVDataSource.atvDataSourceUser
                ElseIf CStr(Value) = m_InitialValue(ind - 1) And mCategory = AtvDataType.adList Or CStr(Value) = "" And mCategory <> AtvDataType.adList Then
                    'The case when Value = m_InitialValue... means the user re-enter the same value as the real database or default.
                    'This value will not appear in ATV, So ATV will mark it as from-table instead of source.
                    Select Case mApp.Name
                        Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                            Source(ind) = ATVDataSource.atvDataSourceBlank
                        Case Else
                            Source(ind) = ATVDataSource.atvDataSourceUser
                    End Select
                Else
                    Source(ind) = ATVDataSource.atvDataSourceUser
                End If
            End If
            ' The unit is updated before conversion because the conversion reads mUom.
            If UomString <> "" Then Uom = UomString
            If System.DBNull.Value.Equals(Value) Then
                InputsPureSI(ind) = Value
            Else
                un = serv.GetUom(mVType)

                ' Without a converter, the raw text is stored as the SI value; the assertion
                ' expects this only while recording is off or a replay is running.
                If un Is Nothing Then
                    'COM + DB library is obsolete. No database intrface is allowed from calculation except for some cases in thermo 
                    Debug.Assert(mApp.DontRecord Or mApp.DoReplay)
                    mInputsPureSI(ind - 1) = CStr(Value)
                Else
                    With un
                        ' Converts from the stored unit mUom to the unit returned by
                        ' DefaultUOM(9).
                        mInputsPureSI(ind - 1) = .ConvertUnit(CDouble(Inputs(ind)), .GetUOMIndex(mUom), .DefaultUOM(9))
                    End With
                End If

            End If

            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    ''' <summary>
    ''' Accessor for one element of a data set, always on stream 0; the element position inside the
    ''' set is passed to AbsIndex.
    ''' </summary>
    Public Overridable Property Values2(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal UomString As String = "") As Object
        Get
            Dim wasAbsIndex As Boolean
            Dim ind As Integer

            ind = GetAbsIndex(Index, wasAbsIndex)

            Values2 = Values(AbsIndex(Index, DataSet, 0), UomString)

            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As Object)
            Dim Index2 As Integer
            Dim wasAbsIndex As Boolean

            Dim serv As IATVService = mApp.ATVService
            Dim mUnit As ATVUOMCls

            Index2 = GetAbsIndex(Index, wasAbsIndex)

            Inputs(AbsIndex(Index, DataSet, 0)) = Value

            If AbsIndex(Index, DataSet, 0) > 0 Then
                ' Uses VarType Null where Values3 checks for DBNull; either null marks the element
                ' as user data.
                If VarType(Value) = VariantType.Null Then
                    Source(AbsIndex(Index, DataSet, 0)) = ATVDataSource.atvDataSourceUser
                ElseIf CStr(Value) = m_InitialValue(AbsIndex(Index, DataSet, 0) - 1) And mCategory = AtvDataType.adList Or CStr(Value) = "" And mCategory <> AtvDataType.adList Then
                    'The case when Value = m_InitialValue... means the user re-enter the same value as the real database or default.
                    'This value will not appear in ATV, So ATV will mark it as from-table instead of source.
                    Select Case mApp.Name
                        Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                            Source(AbsIndex(Index, DataSet, 0)) = ATVDataSource.atvDataSourceBlank
                        Case Else
                            Source(AbsIndex(Index, DataSet, 0)) = ATVDataSource.atvDataSourceUser
                    End Select
                Else                                  'This indicate the initial array value is set by the user
                    Source(AbsIndex(Index, DataSet, 0)) = ATVDataSource.atvDataSourceUser
                End If
            End If
            If UomString <> "" Then Uom = UomString

            If VarType(Value) = VariantType.Null Then
                InputsPureSI(AbsIndex(Index, DataSet, 0)) = Value
            Else
                mUnit = serv.GetUom(mVType)

                If mUnit Is Nothing Then
                    'COM + DB library is obsolete. No database intrface is allowed from calculation except for some cases in thermo 
                    Debug.Assert(mApp.DontRecord Or mApp.DoReplay)
                    mInputsPureSI(AbsIndex(Index, DataSet, 0) - 1) = CStr(Value)
                Else
                    With mUnit
                        ' Converts the value just stored, read back through Inputs, so it uses the
                        ' category formatting of the stored text.
                        mInputsPureSI(AbsIndex(Index, DataSet, 0) - 1) = .ConvertUnit(CDouble(Inputs(AbsIndex(Index, DataSet, 0))), .GetUOMIndex(mUom), .DefaultUOM(9))
                    End With
                End If

            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property


    ''' <summary>
    ''' Absolute-index accessor; with aliasing on, the index is first translated by GetAbsIndex.
    ''' </summary>
    Public Property Values(Optional ByVal Index As Short = 0, Optional ByVal UomString As String = "") As Object Implements IATVArray.Values

        Get
            Dim wasAbsIndex As Boolean
            Dim un As ATVUOMCls
            Dim u As String
            Dim serv As IATVService = mApp.ATVService

            Index = GetAbsIndex(Index, wasAbsIndex)

            ' Conversion happens only for physical quantities when a target unit is requested and
            ' the element is not empty; every other case returns the stored value as is.
            If mCategory = AtvDataType.adPQ And Len(UomString) > 0 And Len(szInputs(Index)) > 0 Then

                u = GetValidUom(UomString)
                un = serv.GetUom(mVType)

                If un Is Nothing Then
                    Values = Inputs(Index)
                    ResetGetAbsIndex(wasAbsIndex)
                    Exit Property
                Else
                    With un
                        Dim val As Object = .ConvertUnit(CDouble(Inputs(Index)), .GetUOMIndex(mUom), .GetUOMIndex(u))

                        ' When trimming is on, the converted value is rounded for the target unit.
                        ' Trailing zeros are kept only when the ShowTrailingZeros setting is 1.
                        If mTrim Then
                            Dim r As Boolean = False

                            If ConfigHelper.GetConfigHeper.SettingsSection.Settings.ShowTrailingZeros = 1 Then
                                r = True
                            End If

                            Values = .Trim_Renamed(val, un.GetUOMIndex(u), r)
                        Else
                            Values = val
                        End If

                    End With
                End If
            Else
                Values = Inputs(Index)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get

        Set(ByVal Value As Object)
            Dim wasAbsIndex As Boolean
            Dim serv As IATVService = mApp.ATVService
            Dim mUnit As ATVUOMCls

            Index = GetAbsIndex(Index, wasAbsIndex)

            ' Writing past the end grows the array to Index elements first.
            If Index > mSize Then SetSize(Index, "", False)
            'only set source if user assigned value is differ from database value
            If Index > 0 Then
                If VarType(Value) = VariantType.Null Then
                    Source(Index) = ATVDataSource.atvDataSourceUser
                ElseIf CStr(Value) = m_InitialValue(Index - 1) And mCategory = AtvDataType.adList Or CStr(Value) = "" And mCategory <> AtvDataType.adList Then
                    'The case when Value = m_InitialValue... means the user re-enter the same value as the real database or default.
                    'This value will not appear in ATV, So ATV will mark it as from-table instead of source.
                    Select Case mApp.Name
                        Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                            Source(Index) = ATVDataSource.atvDataSourceBlank
                        Case Else
                            Source(Index) = ATVDataSource.atvDataSourceUser
                    End Select
                Else                                  'This indicate the initial array value is set by the user
                    Source(Index) = ATVDataSource.atvDataSourceUser
                End If
            End If
            Inputs(Index) = Value
            If UomString <> "" Then   'uom must be set before calculating InputsPureSI
                Uom = UomString
            End If
            If VarType(Value) = VariantType.Null Then
                InputsPureSI(Index) = Value
            Else
                mUnit = serv.GetUom(mVType)

                If mUnit Is Nothing Then
                    'COM + DB library is obsolete. No database intrface is allowed from calculation except for some cases in thermo 
                    Debug.Assert(mApp.DontRecord Or mApp.DoReplay)
                    ' The early exit still restores the aliasing flag before leaving.
                    mInputsPureSI(Index - 1) = CStr(Value)
                    ResetGetAbsIndex(wasAbsIndex)
                    Exit Property
                Else
                    With mUnit
                        mInputsPureSI(Index - 1) = .ConvertUnit(CDouble(Inputs(Index)), .GetUOMIndex(mUom), .DefaultUOM(9))
                    End With
                End If


            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    ''' <summary>
    ''' An attached scalar overrides all elements. An empty array returns Nothing, and index 0 or a
    ''' position past the end returns the category's value for an empty string.
    ''' </summary>
    Private Property Inputs(Optional ByVal Index As Short = 0) As Object
        Get
            If mScalar Is Nothing Then
                If mSize = 0 Then Exit Property
                If Index = 0 Or Index > mSize Then
                    Inputs = modCommon.GetData("", CShort(mCategory))
                Else
                    Inputs = modCommon.GetData((mInputs(Index - 1)), CShort(mCategory))
                End If
            Else
                Inputs = mScalar.Value("")
            End If
        End Get
        Set(ByVal Value As Object)
            ' Stores the value as text converted for the array's category.
            szInputs(Index) = modCommon.GetStringData(Value, CShort(mCategory))
        End Set
    End Property

    ''' <summary>
    ''' Text accessor for (index, set, stream). The setter writes through SetField and marks the
    ''' application dirty while checks are on.
    ''' </summary>
    Public Overridable Property szValues3(Optional Index As Short = 1, Optional DataSet As Short = 0, Optional Stream As Short = 0) As String
        Get
            Dim wasAbsIndex As Boolean
            Dim ind As Integer

            ind = GetAbsIndex(Index, wasAbsIndex)

            szValues3 = szInputs(AbsIndex(Index, DataSet, Stream))

            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)
            Dim ind As Integer
            Dim wasAbsIndex As Boolean

            ind = GetAbsIndex(Index, wasAbsIndex)

            SetField(Value, AbsIndex(Index, DataSet, Stream))

            If mApp.DoCheck Then mApp.IsDirty = True


            ResetGetAbsIndex(wasAbsIndex)
            If Not mControl Is Nothing Then
                ' The control is updated directly on the WPF UI thread; from other threads the
                ' update is queued to the dispatcher.
                If System.Windows.Application.Current.Dispatcher.CheckAccess Then
                    mControl.SetData(mVName, AbsIndex(Index, DataSet, Stream))
                Else
                    System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub()
                                                                                  ' The queued call evaluates AbsIndex when it runs,
                                                                                  ' so it uses the set and stream state of that
                                                                                  ' moment.
                                                                                  mControl.SetData(mVName, AbsIndex(Index, DataSet, Stream))
                                                                              End Sub)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Text accessor for one element of a data set on stream 0; unlike szValues3, it does not
    ''' update the control.
    ''' </summary>
    Public Overridable Property szValues2(Optional Index As Short = 1, Optional DataSet As Short = 0) As String Implements IATVArray.szValues2
        Get
            Dim wasAbsIndex As Boolean
            Dim ind As Integer

            ind = GetAbsIndex(Index, wasAbsIndex)

            szValues2 = szInputs(AbsIndex(Index, DataSet, 0))

            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)
            Dim ind As Integer
            Dim wasAbsIndex As Boolean

            ind = GetAbsIndex(Index, wasAbsIndex)

            SetField(Value, AbsIndex(Index, DataSet, 0))

            If mApp.DoCheck Then mApp.IsDirty = True

            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property
    ''' <summary>
    ''' Get/Set the value given the index
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <value>The string value</value>
    ''' <remarks></remarks>
    Public Property szValues(Optional ByVal Index As Short = 0) As String Implements IATVArray.szValues
        Get
            Dim wasAbsIndex As Boolean

            Index = GetAbsIndex(Index, wasAbsIndex)
            szValues = szInputs(Index)
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)
            Dim wasAbsIndex As Boolean
            Dim ATVService As IATVService = mApp.ATVService
            Dim atvUom As ATVUOMCls
            Index = GetAbsIndex(Index, wasAbsIndex)

            ' Writing past the end grows the array to Index elements first.
            If Index > mSize Then
                SetSize(Index, "", False)
            End If

            If Index > 0 Then
                ' Uses the same non-user test as the Values setters, but writes the atvOptional
                ' and atvUser source values.
                If Value = m_InitialValue(Index - 1) And mCategory = AtvDataType.adList Or _
                Value = "" And mCategory <> AtvDataType.adList Then
                    Select Case mApp.Name
                        Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                            ' No need to send back in source
                            Me.Source(Index) = ATVDataSource.atvOptional
                        Case Else
                            Me.Source(Index) = ATVDataSource.atvUser
                    End Select
                Else
                    Me.Source(Index) = ATVDataSource.atvUser
                End If
            End If

            szInputs(Index) = Value
            atvUom = CType(ATVService.GetUOM(mVType), ATVUOMCls)
            ' Empty text, or a quantity type without a converter, is copied unconverted into the
            ' SI store.
            If atvUom Is Nothing Or Value = "" Then
                szInputsPureSI(Index) = Value
                ResetGetAbsIndex(wasAbsIndex)
            Else
                With atvUom
                    ' The value is read back through Inputs for conversion, and the target is the
                    ' SI row of the unit table.
                    InputsPureSI(Index) = _
                            .ConvertUnit(CDouble(Me.Inputs(Index)), .GetUOMIndex(mUom), .DefaultUOM(atvUOMRow.atvUOMSI))
                End With
                ResetGetAbsIndex(wasAbsIndex)
            End If
        End Set
    End Property

End Class
