' Keeps a group of parallel per-element arrays (inputs, display text, SI copies, source, initial
' value, required, enabled, status, engine status, error and warning flags) laid out flat as
' streams, then sets per stream, then elements per set, and clears, shifts, inserts and removes
' entries so that the arrays move together. Callers use 1-based indexes, and the code subtracts
' one to reach array slots. Completeness flags (1 complete, 0 missing) are computed for elements,
' streams and the current set. When the app's DoCheck is on and a flag changes, the flag is stored
' and the app is notified for each of four sheet nodes. Element-level methods map the caller's
' index through GetAbsIndex and must call ResetGetAbsIndex before leaving. SaveAsAliasArrays
' writes one XML array per alias name over consecutive index blocks.
#Region "Imports"
Imports System.Collections.Generic
Imports ATVInterfacesVB.IATVDBVB
Imports System.Windows.Forms
Imports System.Text
Imports System.Xml
Imports ATVINTERFACESLib
Imports ATVAspenProps
Imports System.Runtime.InteropServices
Imports System.IO
Imports ATVInterfacesVB

#End Region

Partial Public Class ATVArray
    Implements ATVPersistence
    Implements ATVInterfacesVB.IATVArray

#Region "Member variables"

    ' status per element
    ' added all status valriables simulaution

#End Region

    ''' <summary>
    ''' With ZeroSize (the default), all twelve arrays shrink to a single slot and mSize becomes 0.
    ''' Otherwise, if iSet and the set layout are positive, only the value arrays of that set are
    ''' blanked and their flags are kept. If not, every array is reallocated at mSize, which empties
    ''' them all.
    ''' </summary>
    Public Overridable Sub ClearSet(ByRef iSet As Short, Optional ByVal ZeroSize As Boolean = True)
        Dim I As Short
        ' An empty array returns here, so it is not marked dirty either.
        If mSize = 0 Then Exit Sub
        If ZeroSize = True Then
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
            mSource(0) = ATVDataSource.atvDefault
            m_EngineStatus(0) = ATVEngineStatus.atvENotAvailable
            mStatusElement(0) = 1
            mEnabledElement(0) = True
        Else
            If iSet > 0 And mSets > 0 And mSizePerSet > 0 Then
                Dim F As Short, L As Short

                ' Maps the set to its 1-based range. For example, mSizePerSet 5 and iSet 2 give
                ' F=6 and L=10, which clears array slots 5 to 9.
                F = (iSet - 1) * mSizePerSet + 1
                L = iSet * mSizePerSet
                ' When the set runs past mSize, the end becomes the allocated length of mInputs,
                ' so the loop still stops inside the array.
                If L > mSize Then L = mInputs.Count
                For I = F To L
                    mInputs(I - 1) = ""
                    mText(I - 1) = ""
                    mInputsPureSI(I - 1) = ""
                    mTextPureSI(I - 1) = ""
                    mSource(I - 1) = ATVDataSource.atvDefault
                    m_InitialValue(I - 1) = ""
                Next I
            Else
                ' ReDim without Preserve discards every existing value, and then the loop below
                ' gives each slot status 1, engine not available, and the array-wide mEnabled
                ' flag.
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

                For I = 0 To mSize - 1
                    m_EngineStatus(I) = ATVEngineStatus.atvENotAvailable
                    mStatusElement(I) = 1
                    mEnabledElement(I) = mEnabled
                Next I
            End If
        End If
        ' The dirty mark reaches the app only through an attached control, and only while checking
        ' is on.
        If mApp.DoCheck Then
            If mControl IsNot Nothing Then mControl.SetAppDirty(mApp)
        End If
    End Sub

    '     GetFieldStatusElement Now is Double of the activeX control function
    '     so it will be called from here and uses its arguments
    Public Sub CheckStatusElement(ByRef iElement As Short)
        Dim Status As Short
        Dim wasAbsIndex As Boolean
        ' GetAbsIndex rewrites iElement and records in wasAbsIndex what ResetGetAbsIndex needs, so
        ' both exits below call ResetGetAbsIndex.
        iElement = GetAbsIndex(iElement, wasAbsIndex)
        Status = GetFieldStatusElement(iElement)
        If mApp.DoCheck = False Then
            ResetGetAbsIndex(wasAbsIndex)
            Exit Sub
        End If
        ' this function sends the status back to the app by calling statusnotify
        ' the current Element status will be changed after sending the new status
        ' if no change happen in the status then nothing will happen
        If Status <> mStatusElement(iElement - 1) Then
            ' change the status of this element to the new status
            mStatusElement(iElement - 1) = Status
            ' for each sheet that already has this element we have to
            ' Display the new status by calling statusnotify
            For jSheet As Short = 1 To 4
                ' Node indexes are looked up in the column of the current stream, or in column 1
                ' when no stream is current. A sheet whose node index is not positive has no node
                ' and is skipped.
                If m_CurrentStream > 0 Then
                    If mNodeIndex1(jSheet, m_CurrentStream) > 0 Then
                        mApp.StatusNotify(CStr(mNodeIndex1(jSheet, m_CurrentStream)))
                    End If
                Else
                    If mNodeIndex1(jSheet, 1) > 0 Then
                        mApp.StatusNotify(CStr(mNodeIndex1(jSheet, 1)))
                    End If
                End If
            Next
        End If
        ResetGetAbsIndex(wasAbsIndex)
    End Sub

    ' here we should check if it is required or not and if the input value is filled or not and gives 0,1 as a return
    Public Function GetFieldStatusElement(ByRef iElement As Short) As Short
        Dim wasAbsIndex As Boolean
        iElement = GetAbsIndex(iElement, wasAbsIndex)

        ' Returns 0 only when the element is required, enabled and has an empty input string.
        ' Every other case counts as complete (1).
        If mRequiredElement(iElement - 1) Then
            If mEnabledElement(iElement - 1) Then
                If iElement - 1 <= mSize Then
                    ' Reads through the szInputs property using the 1-based index, not the raw
                    ' mInputs slot.
                    If Len(Me.szInputs(iElement)) > 0 Then
                        GetFieldStatusElement = 1
                    Else
                        GetFieldStatusElement = 0
                    End If
                Else
                    GetFieldStatusElement = 0
                End If
            Else
                GetFieldStatusElement = 1 ' if not enabled >>> always complete
            End If
        Else
            GetFieldStatusElement = 1 ' if not required >>> alwayscomplete
        End If
        ResetGetAbsIndex(wasAbsIndex)
    End Function

    ' <summary>
    ' The function GetValidStreamSetSize () will return the max size a set can hold. 
    ' This size can also be zero. mSize cannot be used to determine the set size,
    ' because there might be some blank rows in the middles of the arrays. 
    ' For example: 
    '   1     CCC  
    '   2     DDD   
    '   3     dgbg   
    '   4  
    '   5  4455 
    '   6       
    '   7 
    ' mSize will be set to 7, whereas the array contains just 5 entries.
    ' NOTE: This function will return the actual array set size in contrary to GetNonEmptySize() which only returns the size. 
    ' </summary>
    ''' <exclude/>
    Public Overridable Function GetValidStreamSetSize(Optional ByRef DataStream As Short = 0, Optional ByRef DataSet As Short = 0) As Short
        ' Falls back to GetNonEmptySize when no set is given, sets have no size, or the set number
        ' is above Sets.
        If DataSet = 0 Or mSizePerSet = 0 Or DataSet > Me.Sets Then
            Return GetNonEmptySize()
        ElseIf DataStream = 0 Or DataStream > m_Streams Then
            If DataStream > 1 Then
                Return GetNonEmptySize()
            End If
        End If
        Dim iElement As Short
        ' Scans the set from its last element backwards, so the first non-empty input found gives
        ' the highest filled position. That count includes any blank rows before it.
        For iElement = mSizePerSet To 1 Step -1
            ' 1-based flat position. For example, 3 sets per stream, 4 elements per set, stream 2,
            ' set 2 and element 4 give 3*4*1 + 1*4 + 4 = 20, which is array slot 19.
            Dim iPos As Short = m_SetsPerStream * mSizePerSet * (Math.Max(DataStream, CShort(1)) - 1) + (DataSet - 1) * mSizePerSet + iElement
            ' Positions beyond mSize are not filled yet and are skipped rather than read.
            If iPos > mSize Then
                Continue For
            End If
            If mInputs(iPos - 1) <> "" Then
                Return iElement
            End If
        Next
        ' No non-empty input in the set gives 0.
        Return 0
    End Function

    ' For Stream array calling this sub inside value property write
    Public Sub CheckStatusStream(ByRef iStream As Short)

        Dim dStatus As Short
        Dim jSheet As Short

        ' The status is computed even when checking is off, but it is only stored and sent when
        ' DoCheck is on.
        dStatus = GetFieldStatusStream(iStream)
        If mApp.DoCheck = False Then Exit Sub
        ' An unchanged status sends no notification.
        If dStatus = mStatusStream(iStream - 1) Then
            Exit Sub
        Else
            mStatusStream(iStream - 1) = dStatus
            ' 1 = Sheet1,...
            For jSheet = 1 To 4
                ' Each of the four sheets that has a node for this stream gets a
                ' StatusNotifyStream call carrying the stream number and the node index as text.
                If iStream > 0 Then
                    If mNodeIndex1(jSheet, iStream) > 0 Then mApp.StatusNotifyStream(iStream, CStr(mNodeIndex1(jSheet, iStream)))
                Else
                    If mNodeIndex1(jSheet, 1) > 0 Then mApp.StatusNotifyStream(1, CStr(mNodeIndex1(jSheet, 1)))
                End If
            Next jSheet
        End If
    End Sub

    '// added function to be like the element status 
    Private Function GetFieldStatusStream(ByRef iStream As Short) As Short
        ' Required comes from the array-wide mRequired flag, but enabling is checked per stream in
        ' m_EnabledStream.
        If mRequired Then
            If m_EnabledStream(iStream - 1) Then
                ' Range of the stream's 1-based positions. For example, 3 sets per stream and 4
                ' elements per set give 13 to 24 for stream 2.
                Dim nStart As Short = m_SetsPerStream * mSizePerSet * (iStream - 1) + 1
                Dim nEnd As Short = m_SetsPerStream * mSizePerSet * iStream
                If GetNonEmptyStreamSize(nStart, nEnd) > 0 Then
                    Return 1
                End If
            Else
                Return 1
            End If
        Else
            Return 1
        End If
        ' Reached only when the stream is required, enabled and has no non-empty input in its
        ' range.
        Return 0
    End Function

    ''' <summary>
    ''' Always sets the array-wide mStatus. With SetAll it also copies Dat into each element status
    ''' up to mSize and each stream status up to m_Streams. GetFieldStatusDataSet passes False so
    ''' that only mStatus changes.
    ''' </summary>
    Private Sub SetmStatus(ByRef Dat As Short, Optional ByRef SetAll As Boolean = True)
        mStatus = Dat
        If SetAll = False Then Exit Sub
        Dim I As Short
        For I = 1 To mSize
            mStatusElement(I - 1) = Dat
        Next
        For I = 1 To m_Streams
            mStatusStream(I - 1) = Dat
        Next
    End Sub
    ''' <summary>
    ''' Opens nShifts default slots starting at the 1-based nStart, and the last nShifts entries of
    ''' the arrays are dropped. For example, length 10, nStart 3 and nShifts 2 give nLast 8: slots 7
    ''' down to 2 move to 9 down to 4, and then slots 2 and 3 are reset.
    ''' </summary>
    Private Sub ShiftRight(ByVal nStart As Short, ByVal nShifts As Short)

        Dim I As Short
        Dim nLast As Short = CShort(UBound(mInputs) + 1 - nShifts)
        ' Walks backwards so that each entry is copied before the move of an earlier one
        ' overwrites it.
        For I = nLast - 1 To nStart - 1 Step -1
            mInputs(nShifts + I) = mInputs(I)
            mSource(nShifts + I) = mSource(I)
            m_InitialValue(nShifts + I) = m_InitialValue(I)
            mText(nShifts + I) = mText(I)
            mInputsPureSI(nShifts + I) = mInputsPureSI(I)
            mTextPureSI(nShifts + I) = mTextPureSI(I)
            mRequiredElement(nShifts + I) = mRequiredElement(I)
            mEnabledElement(nShifts + I) = mEnabledElement(I)
            mStatusElement(nShifts + I) = mStatusElement(I)
            m_EngineStatus(nShifts + I) = m_EngineStatus(I)
            m_ErrorElement(nShifts + I) = m_ErrorElement(I)
            m_WarningElement(nShifts + I) = m_WarningElement(I)
        Next
        ' The opened slots get the same defaults as a fresh element: empty values, default source,
        ' not required, enabled, status 1, engine not available, and no error or warning.
        For I = nStart - 1 To nStart + nShifts - 1 - 1
            mInputs(I) = ""
            mSource(I) = ATVDataSource.atvDefault
            m_InitialValue(I) = ""
            mText(I) = ""
            mInputsPureSI(I) = ""
            mTextPureSI(I) = ""
            mRequiredElement(I) = False
            mEnabledElement(I) = True
            mStatusElement(I) = 1
            m_EngineStatus(I) = ATVEngineStatus.atvENotAvailable
            m_ErrorElement(I) = False
            m_WarningElement(I) = False
        Next
    End Sub
    ''' <summary>
    ''' Writes the raw input without touching mSource. A scalar wrapper, when present, takes the
    ''' value instead of the arrays.
    ''' </summary>
    Private Sub SetFieldWithNoSourceChange(ByVal Dat As String, Optional ByVal Index As Short = 1)
        If Me.mScalar IsNot Nothing Then
            mScalar.SetField(Dat)
        Else
            ' An index past mSize grows the arrays first, so the write below stays in range.
            If Index > mSize Then SetSize(Index, "", False)
            mInputs(Index - 1) = Dat

            ' Both refresh calls run only when an app is attached.
            If Me.mApp IsNot Nothing Then
                RefreshExcel(Index)
            End If

            If mApp IsNot Nothing Then
                RefreshExcelGear(Index)
            End If

            If mApp Is Nothing Then Exit Sub
            If mApp.ATVService Is Nothing Then Exit Sub
            ' SI conversion needs the app's service. Without it, mInputsPureSI keeps its previous
            ' value.
            Dim objService As IATVService = CType(mApp.ATVService, IATVService)
            Dim Uom As ATVUOMCls = CType(objService.GetUom(mVType), ATVUOMCls)
            ' With no unit object or an empty value, the SI copy is the raw string.
            If Uom Is Nothing Or Dat = "" Then
                mInputsPureSI(Index - 1) = Dat
            Else
                ' When mConvert is off, the SI copy is left as it was.
                If Me.mConvert Then
                    With Uom
                        ' Converts the numeric input from the unit index of mUom to DefaultUOM(9)
                        ' and formats it with GetStringData for mCategory.
                        mInputsPureSI(Index - 1) = GetStringData(.ConvertUnit(CDouble(mInputs(Index - 1)), .GetUOMIndex(mUom), .DefaultUOM(9)), mCategory)
                    End With
                End If
            End If
        End If
    End Sub

    ' need to add this function for control
    Public Function ClearControlElement(ByRef iElement As Short)
        ' Blanks only the text, input and source of the element. The SI copies and the flags keep
        ' their values.
        Dim wasAbsIndex As Boolean
        iElement = GetAbsIndex(iElement, wasAbsIndex)

        mText(iElement - 1) = ""
        mInputs(iElement - 1) = ""
        mSource(iElement - 1) = ATVDataSource.atvDefault

        ' set field element [for backward compitability just in array tag]>>> will be removed
        ' activex will be responsible for its cell
        If Me.mControl IsNot Nothing Then
            ' The attached control clears its own cell for the element.
            mControl.ClearControlElement(iElement)
        End If

        ' this sub is changed 
        CheckStatusElement((iElement))
        ' CheckStatusElement was called with (iElement) in extra parentheses, which passes a copy,
        ' so its ByRef index rewrite does not reach iElement here. The colour then follows the
        ' freshly computed status.
        If Me.mControl IsNot Nothing Then
            mControl.ChangeColorElement(iElement, Me.GetFieldStatusElement(iElement))
        End If
        ResetGetAbsIndex(wasAbsIndex)
    End Function
    Public Overridable Sub EnabledDataset(ByRef iSet As Short, ByVal vData As Boolean)
        Dim I As Short
        ' Grows only mEnabledElement, with Preserve, so that set iSet fits. For example,
        ' mSizePerSet 4 and iSet 3 need upper bound 11 and write slots 8 to 11.
        If UBound(mEnabledElement) < iSet * mSizePerSet Then
            ReDim Preserve mEnabledElement(iSet * mSizePerSet - 1)
        End If
        For I = 1 To mSizePerSet
            mEnabledElement(I + (iSet - 1) * mSizePerSet - 1) = vData
        Next
    End Sub

    ''' <summary>
    ''' Each name in the semicolon-separated m_Alias owns one consecutive block of 1-based
    ''' positions: a whole stream when streams and sets per stream exist, a single set when there
    ''' are several sets, or else one element.
    ''' </summary>
    Private Function SaveAsAliasArrays() As String
        Dim I As Short
        Dim sValue As String = String.Empty
        ' add for xml 
        ' 1- saving names

        Dim sNames() As String = Split(Me.m_Alias, ";")
        Dim nEnd As Short
        Dim nStart As Short
        Dim nLastNonEmptyIndex As Short

        ' Sets the first block. For example, 2 sets per stream and 3 elements per set give 1 to 6.
        If m_Streams > 0 And m_SetsPerStream > 0 Then
            nStart = 1
            nEnd = m_SetsPerStream * mSizePerSet
            nLastNonEmptyIndex = GetLastNonEmptyIndexForStream(nStart, nEnd)
        ElseIf mSets > 1 Then
            nStart = 1
            nEnd = mSizePerSet
            nLastNonEmptyIndex = GetLastNonEmptyIndexForStream(nStart, nEnd)
        Else
            nStart = 1
            nEnd = 1
            nLastNonEmptyIndex = GetLastNonEmptyIndexForStream(nStart, nEnd)
        End If

        ' create an xml Document that is composed of a bunck of arrays sections. 

        Dim objxmlDoc As XmlDocument = New XmlDocument
        ' One array element and one uom element are created once and reused for every alias name,
        ' and SetAttribute replaces the name attribute on each pass.
        Dim objxmlArray As XmlElement = objxmlDoc.CreateElement("array")

        ' uom
        Dim objxmlUOM As XmlElement = objxmlDoc.CreateElement("uom")

        For I = LBound(sNames) To UBound(sNames)
            objxmlArray.SetAttribute("name", sNames(I))

            ' uom
            objxmlUOM.InnerText = Me.mUom
            objxmlArray.AppendChild(objxmlUOM)

            ' add all values per stream tags 
            ' the ending index will need to be shifted 
            ' set property

            If m_Streams > 0 And m_SetsPerStream > 0 Then
                ' After the first name, the block moves one stream further on. In the example
                ' above, the second name covers 7 to 12.
                If I > 0 Then
                    nStart = nEnd + 1
                    nEnd = nEnd + (m_SetsPerStream * mSizePerSet)
                    nLastNonEmptyIndex = GetLastNonEmptyIndexForStream(nStart, nEnd)
                End If
            ElseIf mSets > 1 Then
                If I > 0 Then
                    nStart = nEnd + 1
                    nEnd = nEnd + mSizePerSet
                    nLastNonEmptyIndex = GetLastNonEmptyIndexForStream(nStart, nEnd)
                End If
            Else
                If I > 0 Then
                    nStart = nEnd + 1
                    nEnd = nEnd + 1
                    nLastNonEmptyIndex = GetLastNonEmptyIndexForStream(nStart, nEnd)
                End If
            End If
            'Value

            Dim objFrag As XmlDocumentFragment = objxmlDoc.CreateDocumentFragment
            Dim objxmlValues As XmlElement

            objxmlValues = objxmlDoc.CreateElement("values")

            ' GetLastNonEmptyIndexForStream returns 0 when the block has no input, which is below
            ' nStart, so an empty block gets no values section. Otherwise, values are saved only
            ' up to the last filled position.
            If nLastNonEmptyIndex >= nStart Then
                SaveValuesSection(objxmlDoc, objxmlValues, nStart, nLastNonEmptyIndex)

                objFrag.AppendChild(objxmlValues)
                objxmlArray.AppendChild(objFrag)
            End If
            objxmlValues = Nothing
            objFrag = Nothing

            objxmlDoc.AppendChild(objxmlArray)
            sValue &= objxmlDoc.InnerXml
        Next

        'this try catch block is to check if valid Xml is created during saving
        Try
            ' Parses the finished XML with XDocument only to check that it is well formed. A parse
            ' failure shows a message box, and the string is still returned.
            Dim xmlstream As New MemoryStream(System.Text.Encoding.Unicode.GetBytes(objxmlDoc.InnerXml))
            Dim xDoc As XDocument = XDocument.Load(xmlstream)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' The returned string is the document's final InnerXml, replacing what the loop
        ' accumulated in sValue.
        sValue = objxmlDoc.InnerXml
        Return sValue
    End Function

    Public Property Properties As Boolean _
          Implements IATVArray.Properties
        Get
            Return m_Properties
        End Get
        Set(ByVal Value As Boolean)
            m_Properties = Value
        End Set
    End Property

    Public Overridable ReadOnly Property VTypes(Optional ByVal nDataSet As Short = 0) As String
        Get
            ' Without per-set types, the single mVType is returned whatever set is asked for.
            If mVTypes Is Nothing Then Return mVType

            Dim iSet As Short

            ' A request from 0 to Sets-1 is used directly, and anything else uses mCurrentSet. Set
            ' n then reads mVTypes(n-1), and 0 reads the first entry; for example, nDataSet 2
            ' reads mVTypes(1).
            If nDataSet >= 0 And nDataSet < Sets Then
                iSet = nDataSet
            Else
                iSet = mCurrentSet
            End If

            If iSet = 0 Then
                Return mVTypes(0)
            Else
                Return mVTypes(iSet - 1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the 1-based position of the last non-empty input between iStart and iEnd, or 0 when
    ''' there is none.
    ''' </summary>
    Public Function GetLastNonEmptyIndexForStream(ByVal iStart As Short, ByVal iEnd As Short) As Short
        Dim I As Short

        Dim nTmpEnd As Short = iEnd

        ' An end beyond mSize is cut back to the allocated length of mInputs.
        If nTmpEnd > mSize Then nTmpEnd = mInputs.Count

        For I = nTmpEnd To iStart Step -1
            If mInputs(I - 1) <> "" Then
                Return I
            End If
        Next I

        Return 0
    End Function

    Public Function GetFieldStatusDataSet(Optional ByVal UpdateStatus As Boolean = False) As Short
        Dim I As Short
        ' Starts complete and drops to 0 if any element in the range reports 0.
        GetFieldStatusDataSet = 1
        If m_IsAliased = True Then
            ' An aliased array checks the first SizePerSet elements. Otherwise, the current set's
            ' range is checked; for example, CurrentSet 2 and SizePerSet 5 give 6 to 10. Positions
            ' past mSize are ignored.
            For I = 1 To SizePerSet
                If I <= mSize Then
                    If GetFieldStatusElement(I) = 0 Then GetFieldStatusDataSet = 0
                End If
            Next
        Else
            For I = (CurrentSet - 1) * SizePerSet + 1 To CurrentSet * SizePerSet
                If I <= mSize Then
                    If GetFieldStatusElement(I) = 0 Then GetFieldStatusDataSet = 0
                End If
            Next
        End If
        ' Updates only mStatus, not the element or stream flags.
        If UpdateStatus = True Then SetmStatus(GetFieldStatusDataSet, False)
    End Function

    Public Overridable Sub Insert2(ByVal Dat As Object, ByVal Index As Short, ByVal DataSet As Short, Optional ByVal ChangeMovedSource As Boolean = False, Optional ByVal InitVal As Object = "")
        Dim Source As ATVDataSource
        Dim InitialVal As String
        ' ChangeMovedSource marks the inserted value as user defined, and otherwise it gets the
        ' default source.
        If ChangeMovedSource = True Then
            Source = ATVDataSource.atvUserDefined
        Else
            Source = ATVDataSource.atvDefault
        End If
        ' An empty InitVal makes the inserted value its own initial value.
        If InitVal = "" Then
            InitialVal = Dat
        Else
            InitialVal = InitVal
        End If
        ' In an empty array the value goes into slot 0, and mSize becomes 1 without the source or
        ' SI copy being set.
        If mSize = 0 Then
            mInputs(0) = Dat
            m_InitialValue(0) = InitialVal
            mSize = 1
        Else
            ' Pads the arrays to a full Sets times mSizePerSet, so that shifts inside any set stay
            ' in range.
            If mSize < Sets * mSizePerSet Then SetSize(Sets * mSizePerSet, "", False)
            Dim iInsert As Short = AbsIndex(Index, DataSet, 0)
            ' An inside position shifts the rest of its set down by one before writing. Any other
            ' position overwrites the last slot. The SI copy receives Dat unconverted, and the
            ' display text is cleared.
            If iInsert > 0 And iInsert < mSize Then
                MoveDown2(iInsert, DataSet, ChangeMovedSource)
                mInputs(iInsert - 1) = Dat
                mSource(iInsert - 1) = Source
                m_InitialValue(iInsert - 1) = InitialVal
                mInputsPureSI(iInsert - 1) = Dat
                mText(iInsert - 1) = ""
            Else
                mInputs(mSize - 1) = Dat
                mSource(mSize - 1) = Source
                m_InitialValue(mSize - 1) = InitialVal
                mInputsPureSI(mSize - 1) = Dat
                mText(mSize - 1) = ""
            End If
            If mControl IsNot Nothing Then
                mControl.SetAppDirty(mApp)
            End If
        End If
    End Sub
    Public Overridable Sub Remove2(Optional ByVal Index As Short = 0, Optional ByVal nDataSet As Short = 0, Optional ByVal lastEnabled As Boolean = True, Optional ByVal ChangeMovedSource As Boolean = False)
        If Index < 0 Then
            ' A negative index removes the whole set with that absolute number.
            DeleteSet(Math.Abs(Index))
        Else
            If mSize = 0 Then Exit Sub
            ' Cnt is the allocated length, which can be larger than mSize.
            Dim Cnt As Short = CShort(UBound(mInputs) + 1)
            If Cnt > 1 Then
                If mSets > 0 And mSizePerSet > 0 Then
                    Dim iDelete As Short = AbsIndex(Index, nDataSet, 0)
                    If iDelete > 0 And iDelete < Cnt + 1 Then
                        ' Pulls the rest of the set up over the deleted slot. MoveUp2 leaves the
                        ' set's last slot holding a copy of its old value.
                        MoveUp2(iDelete, nDataSet, ChangeMovedSource)
                        ' The slot left free at the end of the set is reset only when the
                        ' set (DataSet, or the current one outside 1..Sets) is not the last one.
                        ' lastEnabled decides whether that slot is enabled.
                        If If(nDataSet > 0 And nDataSet <= Sets, nDataSet, mCurrentSet) < Sets Then
                            ' Zero-based slot of the set's last element, reset to default values
                            ' here.
                            iDelete = AbsIndex(mSizePerSet, nDataSet, 0) - 1
                            mInputs(iDelete) = ""
                            mInputsPureSI(iDelete) = ""
                            mSource(iDelete) = ATVDataSource.atvDefault
                            m_InitialValue(iDelete) = ""
                            mText(iDelete) = ""
                            mRequiredElement(iDelete) = False
                            mEnabledElement(iDelete) = lastEnabled
                            mStatusElement(iDelete) = 1
                            m_EngineStatus(iDelete) = ATVEngineStatus.atvENotAvailable
                            m_ErrorElement(iDelete) = False
                            m_WarningElement(iDelete) = False
                        End If
                    End If
                Else
                    ' Without a set layout, removal shifts across the whole array, and the index
                    ' must be below the allocated length.
                    If Index > 0 And Index < Cnt Then
                        MoveUp2(Index, , ChangeMovedSource)
                    End If
                End If
            End If
            If mControl IsNot Nothing Then
                'Call the following line of code after moving fields to update the control cell values as well
                mControl.SetAppDirty(mApp)
            End If
        End If
    End Sub

    Private Sub MoveDown2(ByVal Index As Short, ByVal DataSet As Short, Optional ByVal ChangeMovedSource As Boolean = False)
        Dim nLast As Short
        ' The last set, or an array without sets, shifts up to the array's end. Other sets stop at
        ' their own last element, which is dropped.
        If mSizePerSet = 0 Or DataSet = Sets Then
            nLast = CShort(UBound(mInputs) + 1)
        Else
            nLast = AbsIndex(mSizePerSet, DataSet, 0)
        End If

        Dim I As Short
        ' Walks backwards from the second-to-last slot of the range, so that each entry moves
        ' before it is overwritten.
        For I = nLast - 1 - 1 To Index - 1 Step -1
            mInputs(I + 1) = mInputs(I)
            mText(I + 1) = mText(I)
            mSource(I + 1) = mSource(I)
            ' With ChangeMovedSource, an enabled entry that moves is marked user defined.
            If ChangeMovedSource And mEnabledElement(I) Then
                mSource(I + 1) = ATVDataSource.atvUserDefined
            End If
            m_InitialValue(I + 1) = m_InitialValue(I)
            mInputsPureSI(I + 1) = mInputsPureSI(I)
            mTextPureSI(I + 1) = mTextPureSI(I)

            mRequiredElement(I + 1) = mRequiredElement(I)
            mEnabledElement(I + 1) = mEnabledElement(I)
            mStatusElement(I + 1) = mStatusElement(I)
            m_EngineStatus(I + 1) = m_EngineStatus(I)
            m_ErrorElement(I + 1) = m_ErrorElement(I)
            m_WarningElement(I + 1) = m_WarningElement(I)
        Next
    End Sub

    Private Sub MoveUp2(ByVal Index As Short, Optional ByVal mCurSet As Short = Nothing, Optional ByVal ChangeMovedSource As Boolean = False)
        Dim I, nLast, iCurSet As Short
        ' mCurSet defaults to Nothing, which for Short is 0, so passing 0 is the same as omitting
        ' it and uses mCurrentSet.
        If mCurSet <> Nothing Then
            iCurSet = mCurSet
        Else
            iCurSet = mCurrentSet
        End If
        If mSizePerSet = 0 Or iCurSet = Sets Then
            nLast = CShort(UBound(mInputs) + 1)
        Else
            nLast = AbsIndex(mSizePerSet, iCurSet, 0)
        End If

        ' Walks forwards, pulling each slot from the next one. The range's last slot keeps its
        ' content, and callers must reset it.
        For I = Index - 1 To nLast - 1 - 1
            mInputs(I) = mInputs(I + 1)
            mSource(I) = mSource(I + 1)
            If ChangeMovedSource And mEnabledElement(I + 1) Then
                mSource(I) = ATVDataSource.atvUserDefined
            End If
            m_InitialValue(I) = m_InitialValue(I + 1)
            mText(I) = mText(I + 1)
            mInputsPureSI(I) = mInputsPureSI(I + 1)
            mTextPureSI(I) = mTextPureSI(I + 1)

            mRequiredElement(I) = mRequiredElement(I + 1)
            mEnabledElement(I) = mEnabledElement(I + 1)
            mStatusElement(I) = mStatusElement(I + 1)
            m_EngineStatus(I) = m_EngineStatus(I + 1)
            m_ErrorElement(I) = m_ErrorElement(I + 1)
            m_WarningElement(I) = m_WarningElement(I + 1)

        Next
    End Sub

    Public Overridable Property EnabledElement3(ByVal iElement As Short, Optional ByVal sDataSet As Short = 0) As Boolean

        Get
            ' Locates the element in the given set of stream 0 and delegates to EnabledElement.
            Return EnabledElement(AbsIndex(iElement, sDataSet, 0))
        End Get

        Set(ByVal Value As Boolean)
            EnabledElement(AbsIndex(iElement, sDataSet, 0)) = Value
        End Set

    End Property

    Public Overridable Property EnabledElement4(ByVal iElement As Short, Optional ByVal sDataSet As Short = 0, Optional ByVal sStream As Short = 0) As Boolean

        Get
            ' Same as EnabledElement3, with the stream also passed to AbsIndex.
            Return EnabledElement(AbsIndex(iElement, sDataSet, sStream))
        End Get
        Set(ByVal Value As Boolean)
            EnabledElement(AbsIndex(iElement, sDataSet, sStream)) = Value
        End Set
    End Property

    Public Overridable Property Values3PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As Object
        Get
            Dim valuePureSI As String
            Dim wasAbsIndex As Boolean

            ' Wraps ValuesPureSI in the same GetAbsIndex and ResetGetAbsIndex pairing as the
            ' element methods. The getter passes stream 0 to AbsIndex, and the setter passes
            ' Stream.
            Dim inx As Integer = GetAbsIndex(Index, wasAbsIndex)
            valuePureSI = CStr(ValuesPureSI(AbsIndex(Index, DataSet, 0)))

            ResetGetAbsIndex(wasAbsIndex)
            Return valuePureSI

        End Get
        Set(ByVal Value As Object)
            Dim wasAbsIndex As Boolean
            Dim inx As Integer = GetAbsIndex(Index, wasAbsIndex)
            ValuesPureSI(AbsIndex(Index, DataSet, Stream)) = Value
            ResetGetAbsIndex(wasAbsIndex)
        End Set

    End Property

    Public Overridable Sub ShiftSetsLeft(ByVal setNum As Short, ByVal Stream As Short)

        Dim I As Short
        ' Deletes set setNum of Stream by moving the later sets of that stream one set left and
        ' blanking its last set. For example, 3 sets per stream, 4 elements per set, stream 2 and
        ' set 2 give nStart 16, nLast 24 and nFirstNotMoved 20.
        Dim nStart As Short = m_SetsPerStream * mSizePerSet * (Stream - 1) + mSizePerSet * (setNum - 1)
        Dim nLast As Short = m_SetsPerStream * mSizePerSet * (Stream - 1) + mSizePerSet * m_SetsPerStream
        Dim nFirstNotMoved As Short = nLast - mSizePerSet

        For I = nStart To nFirstNotMoved - 1
            mInputs(I) = mInputs(I + mSizePerSet)
            mSource(I) = mSource(I + mSizePerSet)
            m_InitialValue(I) = m_InitialValue(I + mSizePerSet)
            mText(I) = mText(I + mSizePerSet)
            mInputsPureSI(I) = mInputsPureSI(I + mSizePerSet)
            mTextPureSI(I) = mTextPureSI(I + mSizePerSet)

            mRequiredElement(I) = mRequiredElement(I + mSizePerSet)
            mEnabledElement(I) = mEnabledElement(I + mSizePerSet)
            mStatusElement(I) = mStatusElement(I + mSizePerSet)
            m_EngineStatus(I) = m_EngineStatus(I + mSizePerSet)
            m_ErrorElement(I) = m_ErrorElement(I + mSizePerSet)
            m_WarningElement(I) = m_WarningElement(I + mSizePerSet)
        Next
        ' The vacated last set is blanked, but its mEnabledElement entries are left as they were.
        For I = nFirstNotMoved To nLast - 1
            mInputs(I) = ""
            mSource(I) = ATVDataSource.atvDefault
            m_InitialValue(I) = ""
            mText(I) = ""
            mInputsPureSI(I) = ""
            mTextPureSI(I) = ""

            mRequiredElement(I) = False
            mStatusElement(I) = 1
            m_EngineStatus(I) = ATVEngineStatus.atvENotAvailable
            m_ErrorElement(I) = False
            m_WarningElement(I) = False
        Next
    End Sub

    Public Sub SetTrim(ByVal trim As Boolean)
        mTrim = trim
    End Sub

End Class
