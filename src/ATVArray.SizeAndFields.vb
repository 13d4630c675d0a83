' Keeps an array-valued variable's per-element data in parallel zero-based arrays: inputs, text,
' SI-unit copies, source, initial values and the required, enabled, status, engine, error and
' warning flags. SetSize and Insert resize these arrays together so they stay the same length, and
' mSize holds the logical count. SetField and SetValue take a 1-based index and map it through
' GetAbsIndex to a position inside the current set and stream, using the layout that AbsIndex
' computes. They grow the arrays on demand and store the value under lockObject, then update the
' source, SI copy, Excel cells and control. Each GetAbsIndex call is paired with a
' ResetGetAbsIndex call on the paths that follow it.
Imports BelneLia.DataEngineering.ATV.Services
Imports BelneLia.DataEngineering.ATV.UOM
Imports AtvVCDll
Imports System.ComponentModel
Imports Microsoft.Win32

Partial Public Class ATVArray
    Implements ATVINTERFACESLib.ATVPersistence

    'Output Array Size can not be defined during ATV construction.
    'Can get property quality for ATVArray during PROC execute when array contains items exceeding its default/initial size.
    'Added new lock object

    Private Sub CheckStatus()
        Dim nStatus As Short

        ' Recomputes status without writing it, so the comparison with mStatus below sees the old
        ' value; only a real change is stored and broadcast.
        nStatus = GetFieldStatus(False)
        If mApp.DoCheck Then
            If nStatus <> mStatus Then

                Dim i As Short
                SetmStatus(nStatus, True)
                ' Notifies up to four node numbers for the active stream, or for stream 1 when no
                ' stream is selected, and skips zero entries.
                For i = 1 To 4
                    If m_CurrentStream > 0 Then
                        If mNodeIndex1(i, m_CurrentStream) > 0 Then mApp.StatusNotify(CStr(mNodeIndex1(i, m_CurrentStream)))
                    Else
                        If mNodeIndex1(i, 1) > 0 Then mApp.StatusNotify(CStr(mNodeIndex1(i, 1)))
                    End If
                Next i
            End If
        End If
    End Sub
    ''' <summary>
    ''' A field counts as missing (0) only when it is both required and enabled and the current set
    ''' holds no non-empty value; every other case gives 1.
    ''' </summary>
    Public Function GetFieldStatus(Optional ByVal UpdateStatus As Boolean = False) As Short
        Dim iStatus As Short
        If mRequired Then
            If mEnabled Then

                ' Range of the current set, e.g. CurrentSet=2, SizePerSet=5 gives elements 6 to
                ' 10.
                Dim setFirst As Short = (CurrentSet - 1) * SizePerSet + 1
                Dim setLast As Short = CurrentSet * SizePerSet
                If GetNonEmptyStreamSize(setFirst, setLast) > 0 Then
                    iStatus = 1
                Else
                    iStatus = 0
                End If
            Else
                iStatus = 1
            End If
        Else
            iStatus = 1
        End If
        If UpdateStatus Then
            ' Passes False here, unlike SetStatus and CheckStatus, which pass True.
            SetmStatus(iStatus, False)
        End If
        Return iStatus
    End Function
    Public Sub EnableControl(ByVal vData As Boolean)
        ' Without a bound control this is a no-op.
        If mControl Is Nothing Then
        Else
            mControl.EnableControl(vData, mVName, 0)
        End If

    End Sub
    ''' <summary>
    ''' Index is 1-based against the zero-based mInputs, so GetField(1) returns mInputs(0); no set
    ''' or stream mapping is applied.
    ''' </summary>
    Public Overridable Function GetField(ByVal Index As Integer) As Object Implements ATVInterfacesVB.IATVArray.GetField
        GetField = mInputs(Index - 1)
    End Function
    ''' <summary>
    ''' Stores the status through the same SetmStatus path that CheckStatus uses, with the True
    ''' flag.
    ''' </summary>
    Public Sub SetStatus(ByVal New_V As Short)
        SetmStatus(New_V, True)

    End Sub
    ''' <summary>
    ''' Resizes every parallel array to Size. Reset rebuilds them from defaults; otherwise existing
    ''' entries are kept and new ones are filled from their neighbours. Negative sizes are ignored.
    ''' </summary>
    Public Overridable Sub SetSize(ByVal Size As Short, Optional ByVal Dat As Object = "", Optional ByVal Reset_Renamed As Boolean = True) Implements ATVInterfacesVB.IATVArray.SetSize
        'Purpose to set the array size to the requested Value by the Control
        Dim i As Short
        ' Size 0 still leaves one slot in each array, so element 0 can be written safely while
        ' mSize reports 0.
        If Size = 0 Then

            ReDim mInputs(0)
            ReDim mText(0)
            ReDim mInputsPureSI(0)
            ReDim mTextPureSI(0)
            ReDim mSource(0)
            ReDim m_InitialValue(0)
            ReDim mRequiredElement(0)
            ReDim mEnabledElement(0)
            ReDim mStatusElement(0)
            ReDim m_EngineStatus(0)
            ReDim m_ErrorElement(0)
            ReDim m_WarningElement(0)

            mSize = 0
            mSource(0) = ATVInterfacesVB.ATVDataSource.adsClear
            m_CurrentStream = 1

            mEnabledElement(0) = True
            mStatusElement(0) = 1
            ' These two stream arrays are written at slot 0 here but are not re-dimensioned by
            ' this method.
            m_EnabledStream(0) = True
            mStatusStream(0) = 1
            m_EngineStatus(0) = ATVInterfacesVB.ATVEngineStatus.atvCOMPLETE
            m_ErrorElement(0) = False
            m_WarningElement(0) = False
        Else

            ' A negative size leaves all arrays and mSize unchanged.
            If Size < 0 Then Exit Sub
            If Reset_Renamed Then
                ReDim mInputs(Size - 1)
                ReDim mText(Size - 1)
                ReDim mInputsPureSI(Size - 1)
                ReDim mTextPureSI(Size - 1)
                ReDim mSource(Size - 1)
                ' After the non-preserving ReDim, slot 1 holds only its default, so this copies
                ' that default into every slot from 1 on.
                For i = 1 To Size - 1
                    mSource(i) = mSource(1)
                Next
                ReDim m_InitialValue(Size - 1)
                If Len(Dat) > 0 Then
                    ' The literal "1234" fills each element with its 1-based position, e.g. Size=3
                    ' gives "1","2","3"; any other text is copied into every element.
                    If Dat = "1234" Then
                        For i = 0 To Size - 1
                            mInputs(i) = CStr(i + 1)
                            mInputsPureSI(i) = CStr(i + 1)
                            m_InitialValue(i) = CStr(i + 1)
                        Next
                    Else
                        For i = 0 To Size - 1
                            mInputs(i) = Dat
                            mInputsPureSI(i) = Dat
                            m_InitialValue(i) = CStr(Dat)
                        Next
                    End If

                Else
                    ' With no data, new slots copy m_InitialValue(mSize), which right after the
                    ' ReDim is itself a default value; the loop does not run when mSize >= Size.
                    For i = mSize To Size - 1
                        If mSize >= 0 Then
                            m_InitialValue(i) = m_InitialValue(mSize)
                        End If
                    Next
                End If

                'Required Attribute
                ReDim mRequiredElement(Size - 1)
                For i = 1 To Size - 1
                    mRequiredElement(i) = mRequiredElement(0)
                Next
                'enable Attribute
                ReDim mEnabledElement(Size - 1)
                ' Enabled, status, engine status, error and warning are reset to fixed defaults in
                ' slot 0 (True, 1, COMPLETE, False, False) and then copied to every slot.
                mEnabledElement(0) = True
                For i = 1 To Size - 1
                    mEnabledElement(i) = mEnabledElement(0)
                Next
                'Status Attribute
                ReDim mStatusElement(Size - 1)
                mStatusElement(0) = 1
                For i = 1 To Size - 1
                    mStatusElement(i) = mStatusElement(0)
                Next
                'engine status
                ReDim m_EngineStatus(Size - 1)
                m_EngineStatus(0) = ATVInterfacesVB.ATVEngineStatus.atvCOMPLETE
                For i = 1 To Size - 1
                    m_EngineStatus(i) = m_EngineStatus(0)
                Next
                ReDim m_ErrorElement(Size - 1)
                m_ErrorElement(0) = False
                For i = 1 To Size - 1
                    m_ErrorElement(i) = m_ErrorElement(0)
                Next
                ReDim m_WarningElement(Size - 1)
                m_WarningElement(0) = False
                For i = 1 To Size - 1
                    m_WarningElement(i) = m_WarningElement(0)
                Next

            Else

                ' Preserving resize: shrinking truncates the tail, and growing keeps old entries
                ' and fills only slots mSize to Size-1.
                ReDim Preserve mInputs(Size - 1)
                ReDim Preserve mText(Size - 1)
                ReDim Preserve mInputsPureSI(Size - 1)
                ReDim Preserve mTextPureSI(Size - 1)
                ReDim Preserve mSource(Size - 1)
                ' New source slots are cleared when data already existed; from an empty array they
                ' copy slot 1 instead.
                If mSize > 0 Then
                    For i = mSize To Size - 1
                        mSource(i) = ATVInterfacesVB.ATVDataSource.adsClear
                    Next
                Else
                    For i = 1 To Size - 1
                        mSource(i) = mSource(1)
                    Next
                End If
                ReDim Preserve m_InitialValue(Size - 1)
                ' Given data is written only into the new slots; existing inputs are untouched.
                If Len(Dat) > 0 Then
                    For i = mSize To Size - 1
                        mInputs(i) = Dat
                        mInputsPureSI(i) = Dat
                        m_InitialValue(i) = CStr(Dat)
                    Next
                Else
                    For i = mSize To Size - 1
                        If mSize > 0 Then
                            m_InitialValue(i) = m_InitialValue(mSize - 1)
                        End If
                    Next
                End If

                'Required Attribute
                ReDim Preserve mRequiredElement(Size - 1)
                ' Each new flag copies its predecessor, so all new slots inherit the old last
                ' value, e.g. mSize=3, Size=5 sets (3)=(2) and then (4)=(3).
                If mSize > 0 Then
                    For i = mSize To Size - 1
                        mRequiredElement(i) = mRequiredElement(i - 1)
                    Next
                Else
                    For i = 1 To Size - 1
                        mRequiredElement(i) = mRequiredElement(0)
                    Next
                End If
                'enable Attribute
                ReDim Preserve mEnabledElement(Size - 1)
                If mSize > 0 Then
                    For i = mSize To Size - 1
                        mEnabledElement(i) = mEnabledElement(i - 1)
                    Next
                Else
                    For i = 1 To Size - 1
                        mEnabledElement(i) = mEnabledElement(0)
                    Next
                End If
                'Status Attribute
                ReDim Preserve mStatusElement(Size - 1)
                If mSize > 0 Then
                    For i = mSize To Size - 1
                        mStatusElement(i) = mStatusElement(i - 1)
                    Next
                Else
                    For i = 1 To Size - 1
                        mStatusElement(i) = mStatusElement(0)
                    Next
                End If

                'engine level status
                ReDim Preserve m_EngineStatus(Size - 1)
                If mSize > 0 Then
                    For i = mSize To Size - 1
                        m_EngineStatus(i) = m_EngineStatus(i - 1)
                    Next
                Else
                    For i = 1 To Size - 1
                        m_EngineStatus(i) = m_EngineStatus(0)
                    Next

                End If

                'engine level error/warning
                ReDim Preserve m_ErrorElement(Size - 1)
                If mSize > 0 Then
                    For i = mSize To Size - 1
                        m_ErrorElement(i) = m_ErrorElement(i - 1)
                    Next
                Else
                    For i = 1 To Size - 1
                        m_ErrorElement(i) = m_ErrorElement(0)
                    Next
                End If
                ReDim Preserve m_WarningElement(Size - 1)
                If mSize > 0 Then
                    For i = mSize To Size - 1
                        m_WarningElement(i) = m_WarningElement(i - 1)
                    Next
                Else
                    For i = 1 To Size - 1
                        m_WarningElement(i) = m_WarningElement(0)
                    Next
                End If
            End If
            ' mSize is updated last because the fill loops above rely on the old count.
            mSize = Size
        End If
    End Sub
    Public Function GetSize() As Short Implements ATVInterfacesVB.IATVArray.GetSize
        GetSize = mSize
    End Function


    ''' <summary>
    ''' Converts a set-relative 1-based index into a position across all sets and streams. When
    ''' mSizePerSet is 0 there is no set layout and Index is returned as is.
    ''' </summary>
    Private Function AbsIndex(ByVal Index As Short, Optional ByRef nDataSet As Short = 0, Optional ByVal nStream As Short = 0) As Integer
        'Enhancement to Global Mixer Streams. For single stream vars, nstream would be = 0
        If mSizePerSet = 0 Then
            AbsIndex = Index
            Exit Function
        End If

        Dim nSetTemp As Short
        Dim nStreamTemp As Short

        If nStream = 0 Then
            nStreamTemp = m_CurrentStream
        Else
            nStreamTemp = nStream
        End If
        ' An out-of-range or zero nDataSet falls back to the current set, and nStream 0 falls back
        ' to the current stream.
        If nDataSet > 0 And nDataSet <= Sets Then
            nSetTemp = nDataSet
        Else
            nSetTemp = mCurrentSet
        End If
        If nSetTemp < 1 Then
            AbsIndex = Index
        Else
            If m_SetsPerStream > 0 And nStreamTemp > 0 Then
                ' e.g. SizePerSet=4, SetsPerStream=3, stream 2, set 2, Index 1 gives (1*3)*4 + 1*4
                ' + 1 = 17.
                AbsIndex = ((nStreamTemp - 1) * m_SetsPerStream) * mSizePerSet + (nSetTemp - 1) * mSizePerSet + Index
            Else
                AbsIndex = (nSetTemp - 1) * mSizePerSet + Index
            End If
        End If
    End Function


    Public Sub SetField(ByVal Dat As String, Optional ByVal Index As Short = 1) Implements ATVInterfacesVB.IATVArray.SetField
        Dim wasAbsIndex As Boolean

        ' The lock covers only the index mapping, growth and store; the source, Excel and unit
        ' updates below run outside it.
        SyncLock lockObject
            If Not mScalar Is Nothing Then
                mScalar.SetField(Dat)
                Return
            End If
            ' Index now holds the absolute position, and every later use of Index in this method
            ' is absolute.
            Index = GetAbsIndex(Index, wasAbsIndex)


            ' Writing past the end grows the arrays with a preserving resize, so earlier values
            ' survive.
            If Index > mSize Then SetSize(Index, "", False)
            mInputs(Index - 1) = Dat
        End SyncLock

        If Index > 0 Then
            ' A value counts as a default when it equals the initial value for list types, or is
            ' empty for other types. For the listed applications a default clears the source;
            ' elsewhere a cleared source becomes method-assigned either way.
            If (Dat = m_InitialValue(Index - 1) And mCategory = AtvDataType.adList) Or (Dat = "" And mCategory <> AtvDataType.adList) Then
                Select Case mApp.Name
                    Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                        Source(Index) = ATVInterfacesVB.ATVDataSource.adsClear
                    Case Else
                        If Source(Index) = ATVInterfacesVB.ATVDataSource.adsClear Then Source(Index) = ATVInterfacesVB.ATVDataSource.adsMethodAssigned
                End Select
            Else
                If Source(Index) = ATVInterfacesVB.ATVDataSource.adsClear Then Source(Index) = ATVInterfacesVB.ATVDataSource.adsMethodAssigned
            End If 'test for defaults
        End If

        ' Excel refresh runs before the SI update, so it sees the new input but the previous SI
        ' copy.
        If Not (mApp Is Nothing) Then RefreshExcel(Index)
        If Not (mApp Is Nothing) Then RefreshExcelGear(Index)
        Dim svc As ATVInterfacesVB.IATVService
        Dim uom As ATVUOMCls
        If Not (mApp Is Nothing) Then

            If Not (mApp.ATVService Is Nothing) Then

                svc = CType(mApp.ATVService, ATVInterfacesVB.IATVService)
                uom = svc.GetUom(mVType)
                If uom Is Nothing Or Dat = "" Then
                    mInputsPureSI(Index - 1) = Dat
                    ' GetAbsIndex saved the absolute-index state in wasAbsIndex; the flag is
                    ' handed back here before returning.
                    ResetGetAbsIndex(wasAbsIndex)
                    Return
                End If
                ' With conversion off, a non-empty value leaves the SI copy unchanged.
                If mConvert Then

                    With uom
                        ' CDouble parses the stored text, which is converted from the unit mUom to
                        ' the SI default unit and formatted back to text for the category.
                        mInputsPureSI(Index - 1) = GetStringData(.ConvertUnit(CDouble(mInputs(Index - 1)), .GetUOMIndex(mUom), .DefaultUOM(BaseUnitsUOMEnum.SIUnits)), mCategory)
                    End With
                End If
                ResetGetAbsIndex(wasAbsIndex)
            Else
                ResetGetAbsIndex(wasAbsIndex)
            End If
        Else
            ResetGetAbsIndex(wasAbsIndex)
        End If
    End Sub

    ''' <summary>
    ''' Index is ByRef, so the caller's variable receives the absolute index. Unlike SetField, the
    ''' source is not changed here.
    ''' </summary>
    Public Sub SetValue(ByRef vData As String, Optional ByRef Index As Short = 1)
        Dim wasAbsIndex As Boolean
        If Not mScalar Is Nothing Then
            mScalar.SetValue(vData, 0)
        Else
            SyncLock lockObject
                Index = GetAbsIndex(Index, wasAbsIndex)

                If Index > mSize Then
                    SetSize(Index, "", False)
                End If

                ' An unchanged value returns here, skipping the status check, the control update,
                ' the SI update and Excel.
                If mInputs(Index - 1) = vData Then
                    ResetGetAbsIndex(wasAbsIndex)
                    Return
                End If
                mInputs(Index - 1) = vData
            End SyncLock

            CheckStatus()
            If Not (mControl Is Nothing) Then
                ' The control is updated directly on the UI thread; from other threads the update
                ' is queued asynchronously.
                If System.Windows.Application.Current.Dispatcher.CheckAccess Then
                    mControl.SetData(mVName, Index)
                Else
                    ' A VB lambda cannot capture a ByRef parameter, so Index is copied into a
                    ' local first.
                    Dim nIndex As Short = Index
                    System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub() mControl.SetData(mVName, nIndex), New Object() {})
                End If
            End If

            Dim svc As ATVInterfacesVB.IATVService
            Dim uom As ATVUOMCls
            If Not (mApp Is Nothing) Then
                If Not (mApp.ATVService Is Nothing) Then
                    svc = CType(mApp.ATVService, ATVInterfacesVB.IATVService)
                    uom = svc.GetUom(mVType)
                    If uom Is Nothing Or vData = "" Then
                        mInputsPureSI(Index - 1) = vData
                    ElseIf mConvert Then
                        With uom
                            mInputsPureSI(Index - 1) = GetStringData(.ConvertUnit(CDouble(mInputs(Index - 1)), .GetUOMIndex(mUom), .DefaultUOM(BaseUnitsUOMEnum.SIUnits)), mCategory)
                        End With
                    End If
                End If
            End If

            If Not (mApp.EnableExcel) Then
                ResetGetAbsIndex(wasAbsIndex)
            Else
                ' Only list-type values redraw Excel cells, and only cells whose display type ends
                ' in 3, e.g. 13 or 23.
                If mCategory = AtvDataType.adList Then

                    If mApp.EnableExcel Then

                        Dim cell As clsExcelCell
                        For Each cell In mExcelCells.Values()
                            If cell.DisplayType Mod 10 = 3 Then
                                DisplayExcel(cell)
                            End If
                        Next

                    End If

                    Dim cellGear As clsExcelCell
                    For Each cellGear In mExcelGearCells.Values()

                        If cellGear.DisplayType Mod 10 = 3 Then
                            DisplayExcelGear(cellGear)
                        End If

                    Next
                End If

                ResetGetAbsIndex(wasAbsIndex)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Adds a value either before the 1-based position Index (after MoveDown) or at the end. Index
    ''' 0 or any position at or past the new size appends.
    ''' </summary>
    Public Sub Insert(ByVal Dat As Object, Optional ByVal Index As Short = 0) Implements ATVInterfacesVB.IATVArray.Insert
        Dim j As Short
        ' From empty, slot 0 already exists (see SetSize with Size 0), so only the inputs and
        ' initial value are written and no control is marked dirty.
        If mSize = 0 Then
            mInputs(0) = Dat
            m_InitialValue(0) = Dat
            mSize = 1
        Else
            ' Arrays grow by one only while mSize is within Sets*mSizePerSet, or when there are no
            ' sets. When they do not grow, the append below writes into the existing last slot.
            If mSize <= Sets * mSizePerSet Or mSizePerSet = 0 Then
                mSize = mSize + 1

                ReDim Preserve mInputs(mSize - 1)
                ReDim Preserve mText(mSize - 1)
                ReDim Preserve mInputsPureSI(mSize - 1)
                ReDim Preserve mTextPureSI(mSize - 1)
                ReDim Preserve mSource(mSize - 1)
                ReDim Preserve m_InitialValue(mSize - 1)
                ReDim Preserve mRequiredElement(mSize - 1)
                ReDim Preserve mEnabledElement(mSize - 1)
                ReDim Preserve mStatusElement(mSize - 1)
                ReDim Preserve m_EngineStatus(mSize - 1)
                ReDim Preserve m_ErrorElement(mSize - 1)
                ReDim Preserve m_WarningElement(mSize - 1)
            End If

            j = Index
            ' The new element takes its source from element 0, uses Dat as its initial value and
            ' has empty text. Its flag slots keep the defaults from the resize.
            If j > 0 And j < mSize Then
                MoveDown(j)
                mInputs(j - 1) = Dat
                mSource(j - 1) = mSource(0)
                'Update Initial Value
                m_InitialValue(j - 1) = Dat
                mText(j - 1) = ""
            Else
                mInputs(mSize - 1) = Dat
                mSource(mSize - 1) = mSource(0)

                'Update Initial Value
                m_InitialValue(mSize - 1) = Dat
                mText(mSize - 1) = ""

            End If
            ' Marks the application dirty through the control only when one is bound.
            If Not (mControl Is Nothing) Then
                mControl.SetAppDirty(mApp)
            End If
        End If

    End Sub

End Class
