' Gives per-element access to an array-valued variable: its values stored as SI strings, each
' element's data source, its enabled, required, error and warning flags, its engine status, and
' how elements are grouped into sets and streams. When mScalar is present, the value and source
' accessors forward to it and leave the local arrays alone. Each index-taking member passes the
' caller's index through GetAbsIndex and must call ResetGetAbsIndex with the returned flag on
' every exit path. The …2 and …3 variants use AbsIndex to build one flat index from element, data
' set and stream, then call the one-index form. Setters that change a flag update attached
' controls through mControl and re-run CheckStatusElement or CheckStatusStream.
Option Strict Off
Option Explicit On
Imports ATVINTERFACESLib

Imports ATVInterfacesVB

Imports VB = Microsoft.VisualBasic

Partial Public Class ATVArray
    Implements ATVINTERFACESLib.ATVPersistence

    Implements ATVInterfacesVB.IATVArray
    'local variable(s) to hold property value(s)

    Public Property ValuesPureSI(Optional ByVal Index As Short = 0) As Object Implements ATVInterfacesVB.IATVArray.ValuesPureSI
        Get
            Dim wasAbsIndex As Boolean
            ' Elements are numbered from 1 here, and the backing arrays are read at Index - 1.
            Index = CShort(GetAbsIndex(Index, wasAbsIndex))
            Dim temp As Object
            ' InputsPureSI does no index translation of its own, so it needs the index already
            ' resolved above.
            temp = InputsPureSI(Index)
            ResetGetAbsIndex(wasAbsIndex)
            Return temp
        End Get
        Set(ByVal Value As Object)
            ' Notes OK
            Dim wasAbsIndex As Boolean
            Dim mSrv As ATVInterfacesVB.IATVService
            Dim oUom As ATVUOMCls


            ' The service is needed only to look up the unit-of-measure object for this variable's
            ' type (mVType).
            mSrv = mApp.ATVService

            ' The SI string is stored first because the unit conversion below reads it back
            ' through InputsPureSI instead of using Value directly.
            Index = CShort(GetAbsIndex(Index, wasAbsIndex))

            ' Set the value
            InputsPureSI(Index) = Value

            oUom = mSrv.GetUom(mVType)
            ' If the variable type has no unit object, the display value Inputs gets the SI value
            ' unchanged. The early return still has to reset the GetAbsIndex state.
            If oUom Is Nothing Then
                Me.Inputs(Index) = Value
                ResetGetAbsIndex(wasAbsIndex)
                Return
            End If

            With oUom
                ' Converts from the type's default SI unit to the unit currently chosen in mUom.
                ' The result goes to Inputs, so the SI copy and the displayed copy stay in step.
                Inputs(Index) = .ConvertUnit(CDouble(InputsPureSI(Index)), .DefaultUOM(ATVInterfacesVB.ATVUomType.SI), .GetUOMIndex(mUom))
            End With
            ResetGetAbsIndex(wasAbsIndex)
        End Set

    End Property
    ''' <summary>
    ''' Addresses an element by position inside a data set. The default Index is 1, while
    ''' ValuesPureSI defaults to 0. The combined index from AbsIndex is passed to ValuesPureSI,
    ''' which runs its own GetAbsIndex/ResetGetAbsIndex pair on it.
    ''' </summary>
    Public Overridable Property Values2PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As Object Implements ATVInterfacesVB.IATVArray.Values2PureSI
        Get
            Dim wasAbsIndex As Boolean
            Index = GetAbsIndex(Index, wasAbsIndex)

            Dim temp As Object
            ' Restituisce il valore in bcc
            temp = Me.ValuesPureSI(CShort(AbsIndex(Index, DataSet)))
            ResetGetAbsIndex(wasAbsIndex)
            Return temp
        End Get
        Set(ByVal Value As Object)
            Dim wasAbsIndex As Boolean
            Index = GetAbsIndex(Index, wasAbsIndex)

            Me.ValuesPureSI(CShort(AbsIndex(Index, DataSet))) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    ''' <summary>
    ''' Backing store for ValuesPureSI. mInputsPureSI is a zero-based string array, and GetData
    ''' turns the string into a value according to mCategory. The setter turns the value into a
    ''' string with GetStringData and writes through szInputsPureSI, so growing the array and
    ''' setting the dirty flag happen in one place.
    ''' </summary>
    Private Property InputsPureSI(Optional ByVal Index As Short = 0) As Object
        Get
            If Not mScalar Is Nothing Then
                Return mScalar.ValuePureSI
            End If
            ' An empty array gives Nothing. An index of 0 or past the end instead gives whatever
            ' GetData returns for an empty string.
            If mSize = 0 Then Return Nothing

            If Index = 0 Or Index > mSize Then
                Return GetData("", mCategory)
            Else
                Return GetData(mInputsPureSI(Index - 1), mCategory)
            End If
        End Get
        Set(ByVal Value As Object)
            Me.szInputsPureSI(Index) = GetStringData(Value, mCategory)
        End Set
    End Property

    Public Property szInputsPureSI(Optional ByVal Index As Short = 0) As String Implements ATVInterfacesVB.IATVArray.szInputsPureSI
        Get
            If Not mScalar Is Nothing Then
                Return mScalar.szValuePureSI
            End If
            ' This check comes before the index translation, so no reset is needed on this path.
            If mSize = 0 Then Return ""
            Dim wasAbsIndex As Boolean
            Index = CShort(GetAbsIndex(Index, wasAbsIndex))
            If Index = 0 Or Index > mSize Then
                szInputsPureSI = ""
            Else
                ' Trailing spaces are removed from the stored string before it is returned.
                szInputsPureSI = VB.RTrim(mInputsPureSI(Index - 1))
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As String)
            Dim wasAbsIndex As Boolean

            If Not mScalar Is Nothing Then
                mScalar.szValuePureSI = Value
                Return
            End If
            Index = CShort(GetAbsIndex(Index, wasAbsIndex))

            ' Index 0 is ignored when writing. Callers reach the scalar only through mScalar, not
            ' through index 0.
            If Index = 0 Then ResetGetAbsIndex(wasAbsIndex) : Return
            ' Writing past the end grows the array to exactly Index elements, with new slots
            ' empty. For example, mSize 3 and Index 5 give mSize 5.
            If Index > mSize Then
                SetSize(Index, "", False)
            End If

            ' An unchanged value returns here, before the dirty flag is touched, so writing the
            ' same value again does not mark the document as modified.
            If mInputsPureSI(Index - 1) = Value Then ResetGetAbsIndex(wasAbsIndex) : Return
            ' The application is marked modified only while its DoCheck mode is on.
            If mApp.DoCheck Then mApp.IsDirty = True
            mInputsPureSI(Index - 1) = Value

            ResetGetAbsIndex(wasAbsIndex)

        End Set
    End Property

    Public Property Source(Optional ByVal Index As Short = 0) As ATVInterfacesVB.ATVDataSource Implements ATVInterfacesVB.IATVArray.Source
        Get
            Dim wasAbsIndex As Boolean

            If Not mScalar Is Nothing Then
                Return mScalar.Source
            End If
            Index = CShort(GetAbsIndex(Index, wasAbsIndex))

            ' Outside 1..mSize the getter returns data source 0 instead of raising an error.
            If Index = 0 Or Index > mSize Then
                Source = CType(0, ATVDataSource)
            Else
                Source = mSource(Index - 1)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As ATVInterfacesVB.ATVDataSource)
            Dim wasAbsIndex As Boolean

            If Not mScalar Is Nothing Then
                mScalar.Source = Value
                Return
            End If
            Index = CShort(GetAbsIndex(Index, wasAbsIndex))
            If Index = 0 Then
                ResetGetAbsIndex(wasAbsIndex)
                Return
            End If

            ' This grows the array the same way the szInputsPureSI setter does.
            If Index > mSize Then
                SetSize(Index, "", False)
            End If

            ' The grid colour is refreshed only when the source actually changes. It uses the
            ' array-wide mStatus, not a per-element status.
            If mSource(Index - 1) <> Value Then
                mSource(Index - 1) = Value
                If Not mControl Is Nothing Then
                    mControl.ChangeGridColor(mVName, Index, mStatus)
                End If
            End If
            ResetGetAbsIndex(wasAbsIndex)

        End Set
    End Property

    ''' <summary>
    ''' This is the data-set form of Source. The index from AbsIndex(Index, DataSet) is resolved
    ''' again inside Source.
    ''' </summary>
    Public Overridable Property Source2(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As ATVInterfacesVB.ATVDataSource Implements ATVInterfacesVB.IATVArray.Source2
        Get
            Dim wasAbsIndex As Boolean
            Index = GetAbsIndex(Index, wasAbsIndex)


            Dim Temp As Object

            Temp = Source(CShort(AbsIndex(Index, DataSet)))

            ResetGetAbsIndex(wasAbsIndex)
            Return Temp

        End Get
        Set(ByVal Value As ATVInterfacesVB.ATVDataSource)
            Dim wasAbsIndex As Boolean
            Index = GetAbsIndex(Index, wasAbsIndex)

            Source(CShort(AbsIndex(Index, DataSet))) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    ''' <summary>
    ''' This is like Source2, but the stream number is also passed to AbsIndex.
    ''' </summary>
    Public Overridable Property Source3(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As ATVInterfacesVB.ATVDataSource Implements ATVInterfacesVB.IATVArray.Source3
        Get
            Dim wasAbsIndex As Boolean
            Index = GetAbsIndex(Index, wasAbsIndex)


            Dim Temp As Object

            Temp = Source(CShort(AbsIndex(Index, DataSet, Stream)))

            ResetGetAbsIndex(wasAbsIndex)
            Return Temp

        End Get
        Set(ByVal Value As ATVInterfacesVB.ATVDataSource)
            Dim wasAbsIndex As Boolean
            Index = GetAbsIndex(Index, wasAbsIndex)

            Source(CShort(AbsIndex(Index, DataSet, Stream))) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored setting, which can be 0. SetsPerStream below never returns 0.
    ''' </summary>
    ReadOnly Property ActualSetsPerStream() As Short
        Get
            Return m_SetsPerStream
        End Get
    End Property
    Property SetsPerStream() As Short Implements ATVInterfacesVB.IATVArray.SetsPerStream
        Get
            ' With no explicit sets-per-stream, or no current stream, the whole array counts as
            ' one stream, so all mSize elements are reported. An empty array still reports 1.
            If m_SetsPerStream = 0 Or m_CurrentStream = 0 Then
                SetsPerStream = mSize
            Else
                SetsPerStream = m_SetsPerStream
            End If
            If SetsPerStream = 0 Then SetsPerStream = 1

        End Get
        Set(ByVal Value As Short)
            m_SetsPerStream = Value
        End Set
    End Property

    Property CurrentStream() As Short Implements ATVInterfacesVB.IATVArray.CurrentStream
        Get
            Return m_CurrentStream
        End Get
        Set(ByVal Value As Short)

            ' The value is stored before Streams is set because the Streams setter resets
            ' m_CurrentStream to 1 when it exceeds the stream count. It is assigned again
            ' afterwards to restore it, and values below 1 are raised to 1.
            m_CurrentStream = Value
            If Value > m_Streams Then
                Streams = Value
            End If
            m_CurrentStream = Value
            If m_CurrentStream < 1 Then m_CurrentStream = 1
        End Set
    End Property

    Property Streams() As Short Implements ATVInterfacesVB.IATVArray.Streams
        Get
            ' Computes the stream count from the size, rounded up. For example, mSize 7 with 2
            ' sets of 3 gives CShort(7 / 6) = 1, and since 7 > 6 the result is 2. With mSize 10,
            ' 10 / 6 already rounds to 2, and the check below adds nothing.
            If m_SetsPerStream > 0 Then
                m_Streams = CShort(mSize / (m_SetsPerStream * mSizePerSet))
                If mSize > (m_Streams * m_SetsPerStream * mSizePerSet) Then
                    m_Streams = CShort(m_Streams + 1)
                End If
                If m_Streams < 1 Then m_Streams = 1
            Else
                m_Streams = 1
            End If
            Streams = m_Streams

            ' Reading the count also resizes both per-stream arrays to upper bound m_Streams,
            ' keeping their existing entries.
            ReDim Preserve m_EnabledStream(m_Streams)
            ReDim Preserve mStatusStream(m_Streams)

        End Get

        Set(ByVal Value As Short)
            Dim i As Short

            If m_SetsPerStream > 0 Then
                If Value <> m_Streams Then
                    ' Changing the stream count resizes the whole array to streams × sets per
                    ' stream × elements per set. For example, 3 × 2 × 4 gives 24 elements.
                    SetSize(CShort(Value * m_SetsPerStream * mSizePerSet), "", False)
                    ' A count below 1 still keeps one slot in each per-stream array.
                    If Value < 1 Then
                        ReDim Preserve m_EnabledStream(0)
                        ReDim Preserve mStatusStream(0)
                    Else
                        ReDim Preserve m_EnabledStream(Value - 1)
                        ReDim Preserve mStatusStream(Value - 1)
                    End If
                    ' New streams take the array-wide mEnabled and mStatus values.
                    If Value > m_Streams Then
                        For i = CShort(m_Streams + 1) To Value
                            m_EnabledStream(i - 1) = mEnabled
                            mStatusStream(i - 1) = mStatus
                        Next i
                    End If
                    m_Streams = Value
                End If
            Else
                ' Without a sets-per-stream layout, the array always has a single stream, whatever
                ' value is written.
                m_Streams = 1
            End If
            ' A current stream beyond the new count falls back to stream 1.
            If m_CurrentStream > m_Streams Then
                m_CurrentStream = 1
            End If
        End Set
    End Property

    Property RequiredElement(ByVal iElement As Short) As Boolean
        Get
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            ' An element above mSize reads as False. The setter below writes at iElement - 1
            ' directly, so that element must already exist.
            If iElement <= mSize Then
                RequiredElement = mRequiredElement(iElement - 1)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As Boolean)
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            If mRequiredElement(iElement - 1) <> Value Then
                mRequiredElement(iElement - 1) = Value
                ' The colour change and status check run only when the array is attached to an
                ' application (mApp).
                If Not mApp Is Nothing Then
                    If Not mControl Is Nothing Then
                        mControl.ChangeColorElement(iElement, GetFieldStatusElement(iElement))
                    End If
                    CheckStatusElement(iElement)
                End If
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    Property EnabledElement(ByVal iElement As Short) As Boolean Implements IATVArray.EnabledElement
        Get

            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            ' An element above mSize reads as False.
            If iElement <= mSize Then
                EnabledElement = mEnabledElement(iElement - 1)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As Boolean)
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            ' Unlike RequiredElement, a change here re-checks status even when mApp is Nothing.
            If mEnabledElement(iElement - 1) <> Value Then
                mEnabledElement(iElement - 1) = Value
                If Not mControl Is Nothing Then
                    mControl.EnableControlElement(iElement, Value, mVName)
                End If
                CheckStatusElement(iElement)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    Property StatusElement(ByVal iElement As Short) As Short
        Get
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            ' There is no range check, so the element must lie within 1..mSize.
            StatusElement = mStatusElement(iElement - 1)
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As Short)
            Dim lCurrentNI As Integer
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            If mStatusElement(iElement - 1) <> Value Then
                mStatusElement(iElement - 1) = Value
                If Not mControl Is Nothing Then
                    ' The element's colour comes from the array-wide mStatus, not from the value
                    ' just written.
                    mControl.ChangeColorElement(iElement, mStatus)
                End If
                ' Node-index slots 1 up to the numeric value of ATVNodeIndex.EngineError are
                ' scanned, and StatusNotify is sent for each nonzero node index of the current
                ' stream.
                For lCurrentNI = 1 To CShort(ATVInterfacesVB.ATVNodeIndex.EngineError)
                    If m_CurrentStream > 0 Then
                        If mNodeIndex1(lCurrentNI, m_CurrentStream) > 0 Then
                            mApp.StatusNotify(CStr(mNodeIndex1(lCurrentNI, m_CurrentStream)))
                        End If
                    Else
                        ' forza la colorazione in stream 1 
                        If mNodeIndex1(lCurrentNI, 1) > 0 Then
                            mApp.StatusNotify(CStr(mNodeIndex1(lCurrentNI, 1)))
                        End If

                    End If
                Next
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    Property StreamNodeIndex(ByVal Stream As Short) As Short
        Get
            ' The getter returns only the first of the stream's node-index slots.
            StreamNodeIndex = mNodeIndex1(1, Stream)
        End Get
        Set(ByVal Value As Short)
            ' Fills the first empty slot among 1 to 4. For example, slots (7,0,0,0) with value 9
            ' become (7,9,0,0). When all four are filled, the value is dropped.
            If mNodeIndex1(1, Stream) = 0 Then
                mNodeIndex1(1, Stream) = Value
            ElseIf mNodeIndex1(2, Stream) = 0 Then
                mNodeIndex1(2, Stream) = Value
            ElseIf mNodeIndex1(3, Stream) = 0 Then
                mNodeIndex1(3, Stream) = Value
            ElseIf mNodeIndex1(4, Stream) = 0 Then
                mNodeIndex1(4, Stream) = Value
            End If
        End Set
    End Property
    Public Property EnabledStream(ByVal iStream As Short) As Boolean Implements IATVArray.EnabledStream
        Get
            ' Even reading a stream past the end grows m_EnabledStream so the lookup succeeds.
            If iStream - 1 > UBound(m_EnabledStream) Then
                ReDim Preserve m_EnabledStream(iStream - 1)
            End If
            EnabledStream = m_EnabledStream(iStream - 1)
        End Get
        Set(ByVal Value As Boolean)
            Dim i As Short

            If iStream - 1 > UBound(m_EnabledStream) Then
                ReDim Preserve m_EnabledStream(iStream - 1)
            End If
            m_EnabledStream(iStream - 1) = Value
            ' Makes sure mEnabledElement reaches the last element of this stream before the loop
            ' writes to it.
            If UBound(mEnabledElement) < (iStream * mSizePerSet * m_SetsPerStream) - 1 Then
                ReDim Preserve mEnabledElement((((iStream * mSizePerSet) * m_SetsPerStream) - 1))
            End If
            ' Sets every element of the stream. With 2 elements per set and 3 sets per stream,
            ' stream 2 covers zero-based indices 6 to 11.
            For i = 1 To mSizePerSet * m_SetsPerStream
                mEnabledElement(i + (((((iStream - 1) * mSizePerSet) * m_SetsPerStream)) - 1)) = Value
            Next i
            If Not mControl Is Nothing Then
                mControl.EnableControl(Value, mVName, iStream)
            End If
            ' The status check runs after the controls are enabled or disabled.
            CheckStatusStream(iStream)
        End Set
    End Property

    Public Property StatusStream(ByVal iStream As Short) As Short
        Get
            ' As with EnabledStream, reading a stream past the end grows the array.
            If iStream - 1 > UBound(mStatusStream) Then
                ReDim Preserve mStatusStream(iStream - 1)
            End If
            StatusStream = mStatusStream(iStream - 1)
        End Get
        Set(ByVal Value As Short)
            If iStream - 1 > UBound(mStatusStream) Then
                ReDim Preserve mStatusStream(iStream - 1)
            End If

            ' An unchanged status returns without sending any notification.
            If mStatusStream(iStream - 1) = Value Then Return
            mStatusStream(iStream - 1) = Value

            Dim lCurrentNI As Short
            For lCurrentNI = 1 To CShort(ATVInterfacesVB.ATVNodeIndex.EngineError)
                If iStream > 0 Then
                    ' StatusNotifyStream is sent for each nonzero node index of the stream. A
                    ' stream number of 0 or below uses stream 1's node indexes instead.
                    If mNodeIndex1(lCurrentNI, iStream) > 0 Then

                        mApp.StatusNotifyStream(iStream, CStr(mNodeIndex1(lCurrentNI, iStream)))

                    End If
                Else
                    If mNodeIndex1(lCurrentNI, 1) > 0 Then

                        mApp.StatusNotifyStream(1, CStr(mNodeIndex1(lCurrentNI, 1)))

                    End If
                End If
            Next
        End Set
    End Property

    Property EngineStatus(Optional ByVal Index As Short = 0) As ATVInterfacesVB.ATVEngineStatus Implements ATVInterfacesVB.IATVArray.EngineStatus
        Get
            Dim wasAbsIndex As Boolean
            Index = CShort(GetAbsIndex(Index, wasAbsIndex))
            ' There is no range check, so the index must lie within 1..mSize.
            EngineStatus = m_EngineStatus(Index - 1)
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As ATVInterfacesVB.ATVEngineStatus)
            Dim mSrv As ATVInterfacesVB.IATVService
            Dim wasAbsIndex As Boolean
            mSrv = mApp.ATVService

            Index = CShort(GetAbsIndex(Index, wasAbsIndex))
            ' temporaneo..
            If Index > 0 And Index <= mSize Then
                ' Indices outside 1..mSize are ignored, apart from the reset. The flags are
                ' rewritten only when the status actually changes.
                If m_EngineStatus(Index - 1) <> Value Then
                    m_EngineStatus(Index - 1) = Value
                    Select Case m_EngineStatus(Index - 1)
                        ' Each status is a fixed combination of the four flags. Empty disables the
                        ' element and clears the rest. OK enables it. ErrorGenerico, Required and
                        ' Warning enable it and set their own flag. NotUsed and ReadOnly leave the
                        ' flags as they are.
                        Case ATVInterfacesVB.ATVEngineStatus.Empty
                            With Me
                                .EnabledElement(Index) = False
                                .RequiredElement(Index) = False
                                .ErrorElement(Index) = False
                                .WarningElement(Index) = False
                            End With
                        Case ATVInterfacesVB.ATVEngineStatus.OK
                            With Me
                                .EnabledElement(Index) = True
                                .RequiredElement(Index) = False
                                .ErrorElement(Index) = False
                                .WarningElement(Index) = False
                            End With
                        Case ATVInterfacesVB.ATVEngineStatus.ErrorGenerico
                            With Me
                                .EnabledElement(Index) = True
                                .RequiredElement(Index) = False
                                .ErrorElement(Index) = True
                                .WarningElement(Index) = False
                            End With
                        Case ATVInterfacesVB.ATVEngineStatus.Required
                            With Me
                                .EnabledElement(Index) = True
                                .RequiredElement(Index) = True
                                .ErrorElement(Index) = False
                                .WarningElement(Index) = False
                            End With
                        Case ATVInterfacesVB.ATVEngineStatus.Warning
                            With Me
                                .EnabledElement(Index) = True
                                .RequiredElement(Index) = False
                                .ErrorElement(Index) = False
                                .WarningElement(Index) = True
                            End With
                        Case ATVInterfacesVB.ATVEngineStatus.NotUsed
                        Case ATVInterfacesVB.ATVEngineStatus.NotUsed
                        Case ATVInterfacesVB.ATVEngineStatus.ReadOnly
                    End Select
                    ' Controls are told the element's error flag after the four flags are set.
                    ' This is the only path in this file that shows ErrorElement changes on a
                    ' control.
                    If Not mControl Is Nothing Then mControl.ChangeEngineErrorStatusElement(mVName, Index, m_ErrorElement(Index - 1))
                End If
                ' Lega i cambiamenti
                If mSource(Index - 1) = ATVDataSource.ATVDefault And (mSrv.StartUpMode = ATVInterfacesVB.ATVStartUpMode.ATVUnitDisabled Or mSrv.StartUpMode = ATVInterfacesVB.ATVStartUpMode.ATVUnitNotUsed) Then
                    ' This check runs on every in-range write, even when the status did not
                    ' change. An element still on its default source is disabled when the service
                    ' starts with the unit disabled or not used.
                    EnabledElement(Index) = False
                End If
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    ''' <summary>
    ''' Plain stored text with no side effects.
    ''' </summary>
    Property Alias_Renamed() As String Implements ATVInterfacesVB.IATVArray.Alias_Renamed
        Get
            Alias_Renamed = m_Alias
        End Get
        Set(ByVal Value As String)
            m_Alias = Value
        End Set
    End Property

    Property ErrorElement(ByVal iElement As Short) As Boolean
        Get
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            ' An element above mSize reads as False.
            If iElement <= mSize Then
                ErrorElement = m_ErrorElement(iElement - 1)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As Boolean)
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            ' Only stores the flag. Unlike the warning and required setters, it does not update a
            ' control or re-check status.
            m_ErrorElement(iElement - 1) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    Public Overridable Property ErrorElement3(ByVal iElement As Short, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As Boolean

        Get
            Dim wasAbsIndex As Boolean
            Dim Cstmp As Integer
            ' This call is made for wasAbsIndex. Each GetAbsIndex is paired with
            ' ResetGetAbsIndex(wasAbsIndex), and the returned index is not used.
            Cstmp = GetAbsIndex(1, wasAbsIndex)
            Dim Temp As Boolean

            Temp = ErrorElement(CShort(AbsIndex(iElement, DataSet, Stream)))

            ResetGetAbsIndex(wasAbsIndex)
            Return Temp


        End Get

        Set(ByVal Value As Boolean)
            Dim wasAbsIndex As Boolean
            Dim Cstmp As Integer
            Cstmp = GetAbsIndex(1, wasAbsIndex)
            ErrorElement(CShort(AbsIndex(iElement, DataSet, Stream))) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    Public Overridable Property ErrorElement2(ByVal iElement As Short, Optional ByVal DataSet As Short = 0) As Boolean
        Get
            Dim wasAbsIndex As Boolean
            Dim Cstmp As Integer
            ' This works like ErrorElement3 without a stream, and the result of AbsIndex is
            ' converted to Short implicitly.
            Cstmp = GetAbsIndex(1, wasAbsIndex)
            Dim Temp As Boolean

            Temp = ErrorElement(AbsIndex(iElement, DataSet))

            ResetGetAbsIndex(wasAbsIndex)
            Return Temp

        End Get

        Set(ByVal Value As Boolean)
            Dim wasAbsIndex As Boolean
            Dim Cstmp As Integer
            Cstmp = GetAbsIndex(1, wasAbsIndex)
            ErrorElement(AbsIndex(iElement, DataSet)) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property


    Property WarningElement(ByVal iElement As Short) As Boolean
        Get
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            If iElement <= mSize Then
                WarningElement = m_WarningElement(iElement - 1)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Get
        Set(ByVal Value As Boolean)
            Dim wasAbsIndex As Boolean
            iElement = CShort(GetAbsIndex(iElement, wasAbsIndex))
            ' An unchanged value returns here, so controls are repainted only on a real change.
            If m_WarningElement(iElement - 1) = Value Then
                ResetGetAbsIndex(wasAbsIndex)
                Return
            End If
            m_WarningElement(iElement - 1) = Value

            ' The colour update and status check run only when the array is attached to an
            ' application.
            If Not mApp Is Nothing Then
                If Not mControl Is Nothing Then
                    mControl.ChangeColorElement(iElement, GetFieldStatusElement(iElement))
                End If

                CheckStatusElement(iElement)
            End If
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    Public Overridable Property WarningElement2(ByVal iElement As Short, Optional ByVal DataSet As Short = 0) As Boolean
        Get
            Dim wasAbsIndex As Boolean
            Dim Cstmp As Integer
            ' Index 1 is used only to get the wasAbsIndex flag, and the element is located through
            ' AbsIndex(iElement, DataSet).
            Cstmp = GetAbsIndex(1, wasAbsIndex)
            Dim Temp As Boolean

            Temp = WarningElement(AbsIndex(iElement, DataSet))
            ResetGetAbsIndex(wasAbsIndex)
            Return Temp

        End Get

        Set(ByVal Value As Boolean)
            Dim wasAbsIndex As Boolean
            Dim Cstmp As Integer
            Cstmp = GetAbsIndex(1, wasAbsIndex)
            WarningElement(AbsIndex(iElement, DataSet)) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set
    End Property

    ''' <summary>
    ''' Plot and PlotLegend are stored settings with no side effects.
    ''' </summary>
    Property Plot() As Boolean Implements ATVInterfacesVB.IATVArray.Plot
        Get
            Plot = m_Plot
        End Get
        Set(ByVal Value As Boolean)
            m_Plot = Value
        End Set
    End Property

    Property PlotLegend() As String Implements ATVInterfacesVB.IATVArray.PlotLegend
        Get
            PlotLegend = m_PlotLegend
        End Get
        Set(ByVal Value As String)
            m_PlotLegend = Value
        End Set
    End Property


    ''' <summary>
    ''' This is the same as EnabledElement under a second interface member.
    ''' </summary>
    Public Property EnabledElement2(ByVal iElement As Short) As Boolean Implements ATVInterfacesVB.IATVArray.EnabledElement2
        Get
            Return Me.EnabledElement(iElement)
        End Get
        Set(ByVal Value As Boolean)
            Me.EnabledElement(iElement) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the internal cell collections themselves, so changes made through them affect this
    ''' array.
    ''' </summary>
    Friend ReadOnly Property ExcelGearCells() As clsExcelCells
        Get
            Return mExcelGearCells
        End Get
    End Property

    Friend ReadOnly Property ExcelCells() As clsExcelCells
        Get
            Return mExcelCells
        End Get
    End Property

    Public Function IsElementEmpty(Optional ByVal Index As Short = 1) As Boolean Implements ATVInterfacesVB.IATVArray.IsElementEmpty
        Dim wasAbsIndex As Boolean
        Index = CShort(GetAbsIndex(Index, wasAbsIndex))
        ' Index 0 asks about the whole array through IsEmpty. An index past the end counts as
        ' empty.
        If Index = 0 Then
            IsElementEmpty = IsEmpty()
        ElseIf Index > mSize Then
            IsElementEmpty = True
        ElseIf mInputs(Index - 1) = "" Then
            IsElementEmpty = True
        Else
            IsElementEmpty = False
        End If
        ResetGetAbsIndex(wasAbsIndex)
    End Function

    Public Function IsElementEmpty3(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As Boolean Implements ATVInterfacesVB.IATVArray.IsElementEmpty3
        Dim wasAbsIndex As Boolean
        ' A data set or stream beyond the current counts counts as empty before any index is
        ' resolved. Reading Streams here also resizes the per-stream arrays.
        If DataSet > Sets Or Stream > Streams Then Return True
        Index = CShort(GetAbsIndex(Index, wasAbsIndex))
        IsElementEmpty3 = IsElementEmpty(AbsIndex(Index, DataSet, Stream))
        ResetGetAbsIndex(wasAbsIndex)
    End Function

    Public Sub AddControl(ByVal MyControl As Object) Implements ATVInterfacesVB.IATVArray.AddControl
        ' The control collection is created on first use, so a newly created array has mControl
        ' set to Nothing.
        If mControl Is Nothing Then
            mControl = New CControls
        End If
        mControl.Add(MyControl)
    End Sub

    Public Sub RemoveControl(ByVal MyControl As Object) Implements ATVInterfacesVB.IATVArray.RemoveControl
        If Not mControl Is Nothing Then
            mControl.Remove(MyControl)
            ' The collection is released when its last control is removed, so the Is Nothing
            ' checks elsewhere skip all control updates.
            If mControl.Count = 0 Then
                mControl = Nothing
            End If
        End If
    End Sub



End Class
