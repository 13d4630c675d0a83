' Removes single elements or whole sets from an ATVArray, clears its contents, and formats one
' value as trimmed display text. Each element's data is spread across twelve parallel arrays, and
' every resize or shift here touches all twelve so they stay the same length. Values are stored
' flat: a set is mSizePerSet consecutive slots, and sets may be grouped into streams of
' m_SetsPerStream sets. Remove shifts with MoveUp and then blanks or truncates the freed slot. A
' negative index sends Remove to DeleteSet, which uses ShiftLeft and then shrinks the arrays.
' Remove and Clear mark the application dirty through mControl.
Option Strict Off
Option Explicit On

Imports ATVDataServer.modCommon
Imports VB = Microsoft.VisualBasic

Partial Public Class ATVArray
    Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVArray

#Region "Members Declaration"

    'IPO properties

#End Region 'Members Declaration

#Region "Interface implementation of Properties"


    ''' <summary>
    ''' A negative Index means "delete that whole set", so Remove(-2) calls DeleteSet(2). Otherwise
    ''' one element is removed: its followers are shifted up, and the freed end slot is either
    ''' blanked or cut off. Removing from an empty array does nothing.
    ''' </summary>
    Public Overridable Sub Remove(Optional ByVal Index As Short = 0, Optional ByVal nDataSet As Short = 0) Implements ATVInterfacesVB.IATVArray.Remove
        Dim i As Short
        Dim nItemID As Short

        If Index < 0 Then
            DeleteSet(Math.Abs(Index))
        ElseIf mSize = 0 Then
            Exit Sub
        Else
            ' This is the physical array length, not mSize, so a one-slot array falls to the reset
            ' branch below.
            nItemID = UBound(mInputs) + 1

            If nItemID > 1 Then
                If mSets > 0 And mSizePerSet > 0 Then
                    ' The set acted on; as in AbsIndex, a set outside 1..Sets means the current set.
                    Dim nSet As Short = If(nDataSet > 0 And nDataSet <= Sets, nDataSet, mCurrentSet)
                    ' i is the absolute 1-based position, which is why the guard accepts 1 through
                    ' the array length.
                    i = AbsIndex(Index, nDataSet, 0)

                    If i > 0 And i < (nItemID + 1) Then
                        ' nDataSet is passed on unchanged, so 0 also means the current set inside
                        ' MoveUp.
                        MoveUp(i, nDataSet)

                        If nSet < Sets Then
                            ' A set that is not the last one must keep exactly mSizePerSet slots,
                            ' or every later set would be misaligned. So the duplicate that MoveUp
                            ' leaves in the set's last slot is reset to the empty defaults instead
                            ' of being dropped. The "- 1" turns the 1-based position into an array
                            ' index.
                            i = AbsIndex(mSizePerSet, nSet, 0) - 1

                            mInputs(i) = ""
                            mSource(i) = 0
                            m_InitialValue(i) = ""
                            mText(i) = ""
                            mRequiredElement(i) = False
                            mEnabledElement(i) = True
                            mStatusElement(i) = 1
                            m_EngineStatus(i) = 4
                            m_ErrorElement(i) = False
                            m_WarningElement(i) = False
                        End If
                    End If

                    ' Only the last set can actually shrink, because its slots sit at the end of
                    ' the arrays. Truncating by one drops the duplicate that MoveUp left there.
                    If nSet = Sets Then
                        ReDim Preserve mInputs(nItemID - 1 - 1)
                        ReDim Preserve mText(nItemID - 1 - 1)
                        ReDim Preserve mInputsPureSI(nItemID - 1 - 1)
                        ReDim Preserve mTextPureSI(nItemID - 1 - 1)
                        ReDim Preserve mSource(nItemID - 1 - 1)
                        ReDim Preserve m_InitialValue(nItemID - 1 - 1)

                        ReDim Preserve mRequiredElement(nItemID - 1 - 1)
                        ReDim Preserve mEnabledElement(nItemID - 1 - 1)
                        ReDim Preserve mStatusElement(nItemID - 1 - 1)
                        ReDim Preserve m_EngineStatus(nItemID - 1 - 1)
                        ReDim Preserve m_ErrorElement(nItemID - 1 - 1)
                        ReDim Preserve m_WarningElement(nItemID - 1 - 1)

                        mSize = mSize - 1
                    End If
                Else
                    ' Removing the final element (Index equal to the length) needs no shift,
                    ' because the ReDim below drops it. Example: with a length of 5, Remove(2)
                    ' copies slots 2 to 4 down into 1 to 3 (0-based), and the ReDim then keeps 0
                    ' to 3.
                    If Index > 0 And Index < nItemID Then
                        MoveUp(Index)
                    End If

                    ReDim Preserve mInputs(nItemID - 1 - 1)
                    ReDim Preserve mText(nItemID - 1 - 1)
                    ReDim Preserve mInputsPureSI(nItemID - 1 - 1)
                    ReDim Preserve mTextPureSI(nItemID - 1 - 1)
                    ReDim Preserve mSource(nItemID - 1 - 1)
                    ReDim Preserve m_InitialValue(nItemID - 1 - 1)

                    ReDim Preserve mRequiredElement(nItemID - 1 - 1)
                    ReDim Preserve mEnabledElement(nItemID - 1 - 1)
                    ReDim Preserve mStatusElement(nItemID - 1 - 1)
                    ReDim Preserve m_EngineStatus(nItemID - 1 - 1)
                    ReDim Preserve m_ErrorElement(nItemID - 1 - 1)
                    ReDim Preserve m_WarningElement(nItemID - 1 - 1)

                    mSize = mSize - 1
                End If
            Else
                ' Removing from a one-slot array leaves a single empty slot rather than a
                ' zero-length array, and sets mSize to 0.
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
            End If

            If Not mControl Is Nothing Then
                mControl.SetAppDirty(mApp)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes set nSetNum by sliding every later slot left by mSizePerSet, then resizes the arrays
    ''' to the new mSize. Numbers of 0 or above mSets are ignored.
    ''' </summary>
    Private Sub DeleteSet(ByVal nSetNum As Short)
        Dim i As Short
        Dim OldItem_id As Short

        If nSetNum > mSets Or nSetNum = 0 Then Exit Sub

        ' With streams active, the set number is relative to the current stream, so the stream's
        ' base offset is added.
        If m_SetsPerStream > 0 And m_CurrentStream > 0 Then
            If m_CurrentStream < m_Streams Then
                ' Example: with mSizePerSet 3, m_SetsPerStream 2 and stream 2, set 1 starts at 0 +
                ' 1 + 1*3*2 = 7 (1-based).
                OldItem_id = mSizePerSet * (nSetNum - 1) + 1 + (m_CurrentStream - 1) * mSizePerSet * m_SetsPerStream
                ShiftLeft(OldItem_id, mSizePerSet)

                ' Here the start of the stream's last set is passed to ShiftRight. mSize is not
                ' reduced in this branch, so the array length is unchanged.
                OldItem_id = mSizePerSet * (m_SetsPerStream - 1) + 1 + (m_CurrentStream - 1) * mSizePerSet * m_SetsPerStream
                ShiftRight(OldItem_id, mSizePerSet)
            Else
                OldItem_id = mSizePerSet * (nSetNum - 1) + 1 + (m_CurrentStream - 1) * mSizePerSet * m_SetsPerStream
                ShiftLeft(OldItem_id, mSizePerSet)
                mSize -= mSizePerSet
            End If
        Else
            ' Example: with mSizePerSet 4, deleting set 3 starts at position 9 and removes
            ' positions 9 to 12.
            OldItem_id = mSizePerSet * (nSetNum - 1) + 1

            ShiftLeft(OldItem_id, mSizePerSet)

            mSize -= mSizePerSet
        End If

        ' A size of 0 or less collapses to the single-slot empty state.
        If (mSize > 0) Then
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
        Else
            mSize = 0
            ReDim Preserve mInputs(0)
            ReDim Preserve mText(0)
            ReDim Preserve mInputsPureSI(0)
            ReDim Preserve mTextPureSI(0)
            ReDim Preserve mSource(0)
            ReDim Preserve m_InitialValue(0)

            ReDim Preserve mRequiredElement(0)
            ReDim Preserve mEnabledElement(0)
            ReDim Preserve mStatusElement(0)
            ReDim Preserve m_EngineStatus(0)
            ReDim Preserve m_ErrorElement(0)
            ReDim Preserve m_WarningElement(0)
        End If

        ' mSets drops by one on every path past the guard, including the non-final-stream branch
        ' where mSize is kept.
        mSets = mSets - 1
    End Sub
    ''' <summary>
    ''' Opens a gap at 1-based position Index by copying each element one slot toward the end. The
    ''' range ends at the current set's end, or at the array end when there are no sets or the
    ''' current set is the last one. The element in the range's last slot is overwritten.
    ''' </summary>
    Private Sub MoveDown(ByVal Index As Short)
        Dim i As Short
        Dim mShift As Short
        Dim nSizePerSet As Short

        If mSizePerSet = 0 Or mCurrentSet = mSets Then
            nSizePerSet = UBound(mInputs) + 1
        Else
            nSizePerSet = AbsIndex(mSizePerSet, 0, 0)
        End If

        ' The loop runs backwards so that each source slot is read before a previous step
        ' overwrites it.
        For i = nSizePerSet - 1 - 1 To Index - 1 Step -1
            'Move Data
            mInputs(i + 1) = mInputs(i)
            mText(i + 1) = mText(i)
            mSource(i + 1) = mSource(i)
            m_InitialValue(i + 1) = m_InitialValue(i)

            mInputsPureSI(i + 1) = mInputsPureSI(i)
            mTextPureSI(i + 1) = mTextPureSI(i)

            mRequiredElement(i + 1) = mRequiredElement(i)
            mEnabledElement(i + 1) = mEnabledElement(i)
            mStatusElement(i + 1) = mStatusElement(i)
            m_EngineStatus(i + 1) = m_EngineStatus(i)
            m_ErrorElement(i + 1) = m_ErrorElement(i)
            m_WarningElement(i + 1) = m_WarningElement(i)
        Next i
    End Sub
    ''' <summary>
    ''' Closes the gap at 1-based position Index by copying each later element of the set one slot
    ''' toward the front. The range is limited to set mCurSet (or the current set when mCurSet is
    ''' 0), or to the whole array when there are no sets or that set is the last.
    ''' </summary>
    Private Sub MoveUp(ByVal Index As Short, Optional ByVal mCurSet As Short = 0)
        Dim i As Short
        Dim nSizePerSet As Short
        Dim CurItem_id As Short

        If mCurSet <> 0 Then
            CurItem_id = mCurSet
        Else
            CurItem_id = mCurrentSet
        End If

        If mSizePerSet = 0 Or CurItem_id = mSets Then
            nSizePerSet = UBound(mInputs) + 1
        Else
            nSizePerSet = AbsIndex(mSizePerSet, CurItem_id, 0)
        End If

        ' The loop runs forwards so that each source is read before it is overwritten. The range's
        ' last slot keeps its old value, and Remove then blanks it or truncates it.
        For i = Index - 1 To nSizePerSet - 1 - 1
            'Move Data
            mInputs(i) = mInputs(i + 1)

            mSource(i) = mSource(i + 1)
            m_InitialValue(i) = m_InitialValue(i + 1)
            mText(i) = mText(i + 1)
            mInputsPureSI(i) = mInputsPureSI(i + 1)
            mTextPureSI(i) = mTextPureSI(i + 1)

            mRequiredElement(i) = mRequiredElement(i + 1)
            mEnabledElement(i) = mEnabledElement(i + 1)
            mStatusElement(i) = mStatusElement(i + 1)
            m_EngineStatus(i) = m_EngineStatus(i + 1)
            m_ErrorElement(i) = m_ErrorElement(i + 1)
            m_WarningElement(i) = m_WarningElement(i + 1)
        Next i
    End Sub
    ''' <summary>
    ''' Removes nShifts elements starting at 1-based nStart by moving the tail left. Example: with a
    ''' length of 10, ShiftLeft(4, 3) gives totalShifts 6 and nLast 4, and copies 0-based slots 6 to
    ''' 9 into 3 to 6. The array length is unchanged, and the last nShifts slots keep stale values
    ''' until the caller's ReDim cuts them off.
    ''' </summary>
    Private Sub ShiftLeft(ByVal nStart As Short, ByVal nShifts As Short)
        Dim i As Short
        Dim totalShifts As Short
        Dim nLast As Short

        totalShifts = nShifts + nStart - 1

        ' nLast is the number of elements after the removed block. If it is 0 or less, the loop
        ' does not run.
        nLast = UBound(mInputs) + 1 - totalShifts

        nStart = nStart - 1
        totalShifts = totalShifts - 1

        For i = 1 To nLast
            mInputs(i + nStart - 1) = mInputs(totalShifts + i)
            mSource(i + nStart - 1) = mSource(totalShifts + i)
            m_InitialValue(i + nStart - 1) = m_InitialValue(totalShifts + i)
            mText(i + nStart - 1) = mText(totalShifts + i)
            mInputsPureSI(i + nStart - 1) = mInputsPureSI(totalShifts + i)
            mTextPureSI(i + nStart - 1) = mTextPureSI(totalShifts + i)

            mRequiredElement(i + nStart - 1) = mRequiredElement(totalShifts + i)
            mEnabledElement(i + nStart - 1) = mEnabledElement(totalShifts + i)
            mStatusElement(i + nStart - 1) = mStatusElement(totalShifts + i)
            m_EngineStatus(i + nStart - 1) = m_EngineStatus(totalShifts + i)
            m_ErrorElement(i + nStart - 1) = m_ErrorElement(totalShifts + i)
            m_WarningElement(i + nStart - 1) = m_WarningElement(totalShifts + i)
        Next i
    End Sub
    Public Sub Clear(Optional ByVal ZeroSize As Boolean = True, Optional ByVal Preserve As Boolean = False) Implements ATVInterfacesVB.IATVArray.Clear
        Dim i As Short

        If mSize = 0 Then Exit Sub 'no need to continue

        ' An aliased array is cleared only when it has more than one alias, and then only its
        ' current stream (when there are several streams) or its current set (when there are
        ' several sets). This branch never marks the application dirty.
        If Me.m_IsAliased Then
            If Me.m_NoOfAliases > 1 Then
                If Me.Streams > 1 Then
                    Me.ClearStream(m_CurrentStream, False)
                ElseIf Me.Sets > 1 Then
                    Me.ClearSet(mCurrentSet, False)
                End If
            End If
        Else
            ' ZeroSize collapses the array to one slot with the same defaults Remove uses for a
            ' blank element: source 0, engine status 4, status 1, enabled.
            If ZeroSize Then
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

                mSource(0) = 0
                m_EngineStatus(0) = 4
                mStatusElement(0) = 1
                mEnabledElement(0) = True
            Else

                ' ReDim without Preserve reallocates at the same length and discards every value.
                ' Only the status fields and the enabled flag, which comes from mEnabled, are then
                ' set again.
                If Not Preserve Then
                    ReDim mInputs(mSize - 1)
                    ReDim mText(mSize - 1)
                    ReDim mInputsPureSI(mSize - 1)
                    ReDim mTextPureSI(mSize - 1)
                    ReDim mSource(mSize - 1)
                    ReDim m_InitialValue(mSize - 1)

                    ReDim mRequiredElement(mSize - 1)
                    ReDim mEnabledElement(mSize - 1)
                    ReDim mStatusElement(mSize - 1)
                    ReDim m_EngineStatus(mSize - 1)
                    ReDim m_ErrorElement(mSize - 1)
                    ReDim m_WarningElement(mSize - 1)

                    For i = 0 To mSize - 1
                        m_EngineStatus(i) = 4
                        mStatusElement(i) = 1
                        mEnabledElement(i) = mEnabled
                    Next i
                Else
                    ' Preserve keeps the values but still resets each element's engine status,
                    ' status and enabled flag.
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

                    For i = 0 To mSize - 1
                        m_EngineStatus(i) = 4
                        mStatusElement(i) = 1
                        mEnabledElement(i) = mEnabled
                    Next i
                End If
            End If

            ' Dirty marking depends on mApp.DoCheck here, unlike in Remove.
            If Me.mApp.DoCheck Then
                If Not mControl Is Nothing Then
                    mControl.SetAppDirty(mApp)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Converts a set-relative Index into an absolute one through AbsIndex before calling TrimMe.
    ''' GetAbsIndex and ResetGetAbsIndex are called as a pair around it, sharing the wasAbsIndex
    ''' flag. Because a function result is passed to TrimMe's ByRef parameter, TrimMe's rewrite of
    ''' Index affects only a temporary copy.
    ''' </summary>
    Public Overridable Function TrimMe2(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As String Implements ATVInterfacesVB.IATVArray.TrimMe
        Dim mAbsIndex As Integer
        Dim wasAbsIndex As Boolean

        mAbsIndex = GetAbsIndex(Index, wasAbsIndex)
        TrimMe2 = TrimMe(AbsIndex(Index, DataSet, 0))
        ResetGetAbsIndex(wasAbsIndex)
    End Function
    ''' <summary>
    ''' Returns the value at Index as text. Physical quantities are trimmed through the
    ''' unit-of-measure object for mVType in unit mUom, plain numbers are cut to 2 decimals, and
    ''' anything else, or any non-numeric text, is returned unchanged.
    ''' </summary>
    Public Function TrimMe(Optional ByRef Index As Short = 1) As String
        Dim szVal As String
        Dim UomCls As ATVUOMCls
        Dim wasAbsIndex As Boolean
        Dim nVal As Double
        'AbsIndex
        If Index > mSize Then TrimMe = "" : Exit Function 'No need to continue 
        ' The bounds check above exits before GetAbsIndex runs, so that path needs no
        ' ResetGetAbsIndex. Every later exit does call it. Because Index is ByRef, a caller's
        ' variable receives the converted index.
        Index = GetAbsIndex(Index, wasAbsIndex)

        szVal = Me.szValues(Index)

        If mCategory <> modCommon.AtvDataType.adPQ And mCategory <> modCommon.AtvDataType.adNumeric Then
            TrimMe = szVal
            ResetGetAbsIndex(wasAbsIndex)
            Exit Function
        End If

        Select Case mCategory
            Case modCommon.AtvDataType.adPQ
                If IsNum(szVal) Then
                    ' The unit-of-measure object is fetched from the application's service for
                    ' each call, and the unit index is looked up from mUom.
                    With CType(mApp.ATVService, ATVInterfacesVB.IATVService)
                        UomCls = CType(.GetUom(mVType), ATVUOMCls)
                        nVal = CDouble(szVal)
                        TrimMe = UomCls.Trim_Renamed(nVal, UomCls.GetUOMIndex(mUom), False)
                    End With
                Else
                    TrimMe = szVal
                End If
            Case modCommon.AtvDataType.adNumeric
                If IsNum(szVal) Then
                    ' Numeric values keep 2 decimals via TrimDecimal, with no unit handling.
                    TrimMe = TrimDecimal(CDouble(szVal), 2)
                Else
                    TrimMe = szVal
                End If
        End Select

        UomCls = Nothing
        ResetGetAbsIndex(wasAbsIndex)

    End Function

#End Region 'Interface implementation of Properties and functions

End Class
