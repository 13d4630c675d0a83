' Persists an array of string values to and from XML, together with its unit of measure and its
' layout in streams and sets, and offers element access, swapping, unit conversion and Excel cell
' binding over the same state. Load reads a "uom" node and "values" or "stream" sections and
' places each section at a one-based start index derived from the stream number, m_SetsPerStream
' and mSizePerSet. Save walks the same index ranges in reverse and writes only up to the last
' non-empty element of each range. Every method shares mInputs and its parallel per-element
' arrays, mSize, mUom and the set/stream sizes, so unit conversion and swaps must keep those
' arrays in step.
Imports System.Windows.Forms

Partial Class ATVArray
  Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVArray

#Region "Variables"
    ''' <summary>
    ''' Fixed 5 by 21 table of Short; the ReadOnly reference cannot be replaced, but its cells are
    ''' rewritten by Class_Initialize_Renamed.
    ''' </summary>
    Private ReadOnly mNodeIndex1(4, 20) As Short

    Private mTrim As Boolean = False
    Private ReadOnly lockObject As New Object
#End Region

    Private Sub TrimAll(ByVal nSize As Short)
        Dim i As Short
        Dim uomIndex As Short
        Dim oUom As ATVUOMCls
        Dim oSERVICE As ATVInterfacesVB.IATVService
        Dim j As Short
        Dim nIndex As Short

        ' Out-of-range sizes leave mBuf untouched; otherwise mBuf is rebuilt with exactly nSize
        ' entries.
        If nSize < 1 Or nSize > mSize Then Exit Sub
        ReDim mBuf(nSize - 1)

        ' Physical quantities are trimmed in the current unit, plain numbers to two decimals, and
        ' other categories are copied raw. Non-numeric entries in the first two cases become empty
        ' strings.
        Select Case mCategory
            Case AtvDataType.adPQ
                oSERVICE = mApp.ATVService
                oUom = oSERVICE.GetUom(mVType)
                ' The unit index is looked up once from mUom, so every element is trimmed against
                ' the same unit.
                uomIndex = oUom.GetUOMIndex(mUom)
                For i = 0 To nSize - 1
                    If IsNum(mInputs(i)) Then
                        ' mInputs is tested at index i while szInputs is read at i + 1, pairing
                        ' zero-based and one-based views of the same element.
                        mBuf(i) = oUom.Trim_Renamed(CDouble(szInputs(i + 1)), uomIndex, False)
                    Else
                        mBuf(i) = ""
                    End If
                Next
            Case AtvDataType.adNumeric
                For i = 0 To nSize - 1
                    If IsNum(mInputs(i)) Then
                        mBuf(i) = TrimDecimal(CDouble(szInputs(i + 1)), 2)
                    Else
                        mBuf(i) = ""
                    End If
                Next
            Case Else
                For i = 0 To nSize - 1
                    mBuf(i) = mInputs(i)
                Next
        End Select

        oUom = Nothing
    End Sub

#Region "ATVPersistence"

    Private Sub ATVPersistence_LoadFromXMLString(ByVal XMLString As String) Implements ATVINTERFACESLib.ATVPersistence.LoadFromXMLString
        'Read value into XElement
        Dim Xdoc As XElement
        ' Malformed XML makes XElement.Parse throw. There is no handler here, so the exception
        ' reaches the caller.
        Xdoc = XElement.Parse(XMLString)
        If Xdoc IsNot Nothing Then
            LoadFromXElement(Xdoc)
        End If
    End Sub
    Public Sub LoadFromXElement(ByVal Xdoc As XElement)
        Dim xNode As XElement
        Dim nStream As Short
        Dim nSizePerSet As Integer
        Dim iPreviousStreamsCount As Short
        nStream = 0
        iPreviousStreamsCount = 1
        With Xdoc
            'If the user tries to copy an array to a MultiStream application but
            'the SizePerSet value for the application is 25 or 50 or 100
            'then the following message appear
            'This file was saved using a newer version of Aspen Exchanger Design and Rating.
            'The array data Nozzle2NomScheduleList" can not be loaded.
            'For EDR 2011 versions, earlier approach will not be followed for this check, that 
            'approach was given to fix this reported issue, where we declare the SizePerSet value 
            'in EDR file, since vista 8. but customers who have old version of EDR(2010 and before)
            'all those arrays pass SizePerSet as 0, that is not giving expected results for 2011 version users
            'so the SizePerSet is given as an attribute itself to the method LoadFromXElement
            Try
                ' A missing or unparsable attribute leaves nSizePerSet at 0, which skips the
                ' compatibility check entirely.
                Integer.TryParse(Xdoc.Attribute("SizePerSet"), nSizePerSet)
                If nSizePerSet <> 0 Then
                    mOldSizePerSet = nSizePerSet
                    ' A file whose per-set size is larger than this array's cannot be mapped onto
                    ' it. The message and early exit happen only while MsgAlreadyDisplayed is
                    ' False, and they return before any node is read.
                    If mSizePerSet < mOldSizePerSet And Not MsgAlreadyDisplayed And Not IgnoreMismatchSizePerSet(App, VName) Then
                        MessageBox.Show("This file has been saved using a newer version of Aspen Exchanger Design and Rating" & vbLf & "The following array data [" & mVName & "] can not be loaded.")
                        MsgAlreadyDisplayed = True
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                ' Failures in the check are reported but do not stop loading; the value sections
                ' below are still read.
                MessageBox.Show("Error in ATVArray.ATVPersistence_LoadFromXMLString: " & ex.Message)
            End Try

            For Each xNode In .Nodes.OfType(Of XElement)()
                With xNode
                    Select Case .Name
                        Case "uom"
                            ' Line breaks and padding inside the node text are removed before the
                            ' unit is normalised against the variable type.
                            Dim sUom As String = .Value.Replace(Environment.NewLine, "").Trim
                            sUom = CorrectUnit(mApp.ATVService, sUom, mVType)
                            ' Unit handling applies only to physical quantities with a non-empty
                            ' file unit that differs from the current one.
                            If mCategory = AtvDataType.adPQ And Not String.IsNullOrEmpty(sUom) And mUom <> sUom Then
                                If Not String.IsNullOrEmpty(mUom) AndAlso Not String.IsNullOrEmpty(sUom) AndAlso Not mUom.Equals("-") Then
                                    Dim oUom = CType(mApp.ATVService.GetUom(mVType), ATVUOMCls)
                                    Dim isKnownUom = False
                                    Dim coef As Object(,) = CType(oUom.Coef, Object(,))
                                    For i = 0 To oUom.Count - 1
                                        ' Column 1 of the unit table's coefficient array holds the
                                        ' unit names. The match ignores case and surrounding
                                        ' spaces.
                                        If DirectCast(coef(1, i), String).Trim.Equals(sUom.Trim, StringComparison.OrdinalIgnoreCase) Then
                                            isKnownUom = True
                                        End If
                                    Next
                                    ' For one specific application and variable pair,
                                    ' CheckTeamsUOM decides instead of the table scan.
                                    If App.Name = "Teams" AndAlso VName = "PartUnitCost" Then
                                        isKnownUom = CheckTeamsUOM(VName, sUom)
                                    End If
                                    ' An unknown unit is only recorded as a load warning; the unit
                                    ' is still adopted below.
                                    If Not isKnownUom Then
                                        mApp.AddLoadWarning(String.Format(BelneLia.EDR.Resources.Localization.ATVDataServer.UOMMissing, sUom, mVType, mVName))
                                    End If
                                End If
                                ' For aliased arrays that already hold data, existing values are
                                ' converted into the file's unit before that unit is adopted.
                                If m_IsAliased And mUom <> sUom And Not IsEmpty() Then
                                    ConvertUom(sUom)
                                End If
                                Uom0 = sUom      'this line has to be the last to block int_renfresh from happening again
                            End If
                        Case "stream"
                            ' Stream elements without a streamnumber attribute are numbered by
                            ' order of appearance. With the attribute, gaps left by skipped empty
                            ' streams on save are honoured.
                            If .Attribute("streamnumber") Is Nothing Then
                                nStream = nStream + 1
                            Else
                                nStream = Val(.Attribute("streamnumber").Value)
                            End If
                            ' When the file holds more streams than the application has, the
                            ' application is grown and reloaded, and the form navigator is
                            ' refreshed, before the values are placed.
                            If nStream > mApp.NumberOfStreams Then
                                With mApp.ATVService
                                    mApp.NumberOfStreams = nStream
                                    .ReLoadAppForMultiStreams(mApp, nStream)
                                    If Not mApp.ATVBrowser Is Nothing Then
                                        mApp.ATVBrowser.ReloadFormNavigator(nStream)
                                    End If
                                End With
                            End If
                            ' Start index of the stream's block. For example, with 2 sets per
                            ' stream and 10 per set, stream 3 starts at (3 - 1) * 2 * 10 + 1 = 41.
                            ' When mSizePerSet is 0, every stream starts at 1.
                            iPreviousStreamsCount = (nStream - 1) * m_SetsPerStream * mSizePerSet + 1
                            Dim xValueNode As XElement = .Element("values")
                            If xValueNode IsNot Nothing Then
                                LoadValuesSection(xValueNode, iPreviousStreamsCount)
                            End If
                        Case "values"
                            ' A bare values section is placed relative to the currently selected
                            ' stream. For example, with stream 2, 3 sets per stream and 5 per set,
                            ' it starts at 15 + 1 = 16.
                            If m_CurrentStream > 1 Then
                                iPreviousStreamsCount = (m_CurrentStream - 1) * m_SetsPerStream * mSizePerSet + iPreviousStreamsCount
                            Else
                                ' Without a current stream offset, aliased arrays are offset by
                                ' the current set. For example, set 3 with 5 per set starts at 10
                                ' + 1 = 11.
                                If mCurrentSet > 1 And m_IsAliased Then
                                    iPreviousStreamsCount = (mCurrentSet - 1) * mSizePerSet + iPreviousStreamsCount
                                End If
                            End If
                            LoadValuesSection(xNode, iPreviousStreamsCount)
                    End Select
                End With
            Next
        End With
    End Sub


#Region "Save"

    Private Function ATVPersistence_SaveToXMLString() As String Implements ATVINTERFACESLib.ATVPersistence.SaveToXMLString
        Dim oXmlDocument As Xml.XmlDocument
        Dim xRoot As Xml.XmlElement
        Dim xData As Xml.XmlElement
        Dim xUom As Xml.XmlElement
        Dim iLast As Short
        Dim iCurr As Short
        Dim iPrev As Short
        Dim iNext As Short
        Dim iStream As Short
        Dim iStreams As Short
        Dim iStartElement As Short
        Dim iLastElement As Short
        Dim xFragments As Xml.XmlDocumentFragment
        Dim xValueFragment As Xml.XmlElement
        Dim xStreamFragments As Xml.XmlDocumentFragment = Nothing
        Dim xStreamFragment As Xml.XmlElement = Nothing
        Dim oSERVICE As ATVInterfacesVB.IATVService
        oSERVICE = mApp.ATVService
        ' Aliased arrays are written through SaveAsAliasArrays when the service asks for
        ' non-multistream output, bypassing the stream layout below.
        If Not String.IsNullOrEmpty(m_Alias) And oSERVICE.SaveAsNonMultiStream Then
            Return SaveAsAliasArrays()
        End If
        oXmlDocument = New Xml.XmlDocument
        xRoot = oXmlDocument.CreateElement("array")
        xData = oXmlDocument.CreateElement("text")
        xUom = oXmlDocument.CreateElement("uom")
        xRoot.SetAttribute("name", mVName)
        ' SizePerSet is written only when positive, so files from arrays without a set layout skip
        ' the loader's size check.
        If mSizePerSet > 0 Then
            xRoot.SetAttribute("SizePerSet", mSizePerSet)
        End If

        xUom.InnerText = mUom
        xRoot.AppendChild(xUom)

        ' With a stream layout, each stream owns m_SetsPerStream * mSizePerSet elements. For
        ' example, with 2 and 10, stream 1 covers 1 to 20 and stream 2 covers 21 to 40.
        If m_Streams > 0 And m_SetsPerStream > 0 Then
            iStreams = m_Streams
            iStartElement = 1
            iLastElement = m_SetsPerStream * mSizePerSet
            iLast = GetLastNonEmptyIndexForStream(iStartElement, iLastElement)
        Else
            iStreams = 1
            iStartElement = 1
            ' Without streams, trailing empty elements are dropped. An empty array gives iLast =
            ' 0, so only the uom node is written.
            iLast = GetNonEmptySize()
        End If
        For iStream = 1 To iStreams
            xFragments = oXmlDocument.CreateDocumentFragment()
            xValueFragment = oXmlDocument.CreateElement("values")
            ' Each later stream's range starts right after the previous stream's range.
            If iStream > 1 Then
                iStartElement = iLastElement + 1
                iLastElement = iLastElement + m_SetsPerStream * mSizePerSet
                iLast = GetLastNonEmptyIndexForStream(iStartElement, iLastElement)
            End If
            ' Streams with no non-empty element write nothing; the explicit streamnumber attribute
            ' lets the loader skip the gap.
            If iLast >= iStartElement Then
                If iStreams > 1 Then
                    ' When the first stream holding data is not stream 1, empty stream elements
                    ' numbered 1 to iStream - 1 are emitted first so the loader's stream count
                    ' lines up.
                    If iStream > 1 And xStreamFragments Is Nothing Then
                        xStreamFragments = oXmlDocument.CreateDocumentFragment()
                        For iNext = 1 To iStream - 1
                            xStreamFragment = oXmlDocument.CreateElement("stream")
                            xStreamFragment.SetAttribute("streamnumber", iNext)
                            xStreamFragments.AppendChild(xStreamFragment)
                            xRoot.AppendChild(xStreamFragments)
                        Next
                        xStreamFragment = oXmlDocument.CreateElement("stream")
                        xStreamFragment.SetAttribute("streamnumber", iStream)
                    Else
                        xStreamFragments = oXmlDocument.CreateDocumentFragment()
                        xStreamFragment = oXmlDocument.CreateElement("stream")
                        xStreamFragment.SetAttribute("streamnumber", iStream)
                    End If
                End If
                SaveValuesSection(oXmlDocument, xValueFragment, iStartElement, iLast)


                ' Multistream output nests values inside a stream element; single-stream output
                ' puts values directly under the root.
                If xStreamFragments IsNot Nothing Then
                    xStreamFragment.AppendChild(xValueFragment)
                    xStreamFragments.AppendChild(xStreamFragment)
                    xRoot.AppendChild(xStreamFragments)
                Else
                    xFragments.AppendChild(xValueFragment)
                    xRoot.AppendChild(xFragments)
                End If
            End If
        Next

        oXmlDocument.AppendChild(xRoot)
        Try
            ' The finished XML is re-parsed as a check. A parse failure is only shown to the user,
            ' and the XML is returned regardless.
            Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream(System.Text.Encoding.Unicode.GetBytes(oXmlDocument.InnerXml))
            System.Xml.Linq.XDocument.Load(stream)
        Catch exception As Exception
            MsgBox(exception.Message, MsgBoxStyle.Critical, "Aspen EDR")
        End Try
        Return oXmlDocument.InnerXml
    End Function


#End Region

#End Region

#Region "Initialize"

    Private Sub Class_Initialize_Renamed()
        ' Every per-element array starts with a single slot at index 0, and its defaults are set
        ' further down.
        ReDim mInputs(0)
        ReDim mText(0)
        ReDim mInputsPureSI(0)
        ReDim mTextPureSI(0)
        ReDim mSource(0)
        ReDim m_InitialValue(0)
        ReDim mRequiredElement(0)
        ReDim mEnabledElement(0)
        ReDim mStatusElement(0)
        ReDim m_EnabledStream(0)
        ReDim mStatusStream(0)
        ReDim m_EngineStatus(0)
        ReDim m_ErrorElement(0)
        ReDim m_WarningElement(0)

        MsgAlreadyDisplayed = False

        mCategory = -1
        mControl = Nothing
        mEnabled = True
        mScalar = Nothing
        mSize = 0
        mUom = ""
        mStatus = 1
        mNodeIndex = 0

        Dim row As Short
        Dim col As Short
        ' Clears rows 1 to 15 of columns 1 to 4 in mNodeIndex1.
        For row = 1 To 15
            For col = 1 To 4
                mNodeIndex1(col, row) = 0
            Next
        Next

        mExcelCells = New clsExcelCells
        mExcelGearCells = New clsExcelCells

        ReDim mParam(0)

        mSets = 1
        mCurrentSet = 1
        'Sets per stream option set for an array.
        'Changed default value of mSizePerSet to zero as EDR application will be updated for every version after modifying arrays with multistream set values .
        'Values set to the array while modifying through EDR will be saved in the file and loaded from saved file into the array. The array value setting during load is based on the sizeperset value.
        'The default value is used for arrays which were not updated for multistream set values. This default is set to not get values for arrays which are not updated
        mSizePerSet = 0
        mSource(0) = 0
        mConvert = True

        m_SetsPerStream = 0
        m_CurrentStream = 1

        mEnabledElement(0) = True
        mStatusElement(0) = 1
        m_EnabledStream(0) = True
        mStatusStream(0) = 1
        m_EngineStatus(0) = ATVInterfacesVB.ATVEngineStatus.None
        m_ErrorElement(0) = False
        m_WarningElement(0) = False

        m_Alias = ""
        m_Plot = False
        m_Properties = False

    End Sub

#End Region

#Region "General"

    Friend Sub New()
        ' The Friend constructor limits creation to this assembly, and every instance starts from
        ' the defaults above.
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Element is one-based. The returned scalar is a new object filled with this element's value,
    ''' text and flags, and SetArray links it back to this array and position.
    ''' </summary>
    Public Overloads Function GetElement(ByVal Element As Short) As ATVInterfacesVB.IATVScalar Implements ATVInterfacesVB.IATVArray.GetElement
        GetElement = Nothing
        Dim elementScalar As New ATVScalar
        With elementScalar
            .VType = VTypes(0)
            .VName = mVName
            .Uom0 = mUom
            .Category = mCategory
            .App = mApp
            ' Outside 0 to mSize, the scalar gets empty field and text and the array is resized to
            ' Element through SetSize.
            If Element < 0 Or Element > mSize Then
                .SetField("")
                .Text = ""
                SetSize(Element, "", False)
            Else
                .SetField(mInputs(Element - 1))
                .Text = mText(Element - 1)
            End If
            .EngineStatus = m_EngineStatus(Element - 1)
            .Enabled = mEnabledElement(Element - 1)
            .Source = mSource(Element - 1)
            .Required = mRequiredElement(Element - 1)
            .Status = mStatusElement(Element - 1)
            .Error_Renamed = m_ErrorElement(Element - 1)
            .Warning = m_WarningElement(Element - 1)
            .SetArray(Me, Element)
        End With
        GetElement = elementScalar
        elementScalar = Nothing

    End Function

    Private Sub SwitchElements(ByVal Element1 As Integer, ByVal Element2 As Integer)
        Dim sInput As String
        Dim sInputSI As String
        Dim sText As String
        Dim bActive As Boolean
        Dim formula As ATVInterfacesVB.ATVDataSource
        Dim bRequired As Boolean
        Dim status As ATVInterfacesVB.ATVEngineStatus
        Dim bError As Boolean
        Dim bWarning As Boolean

        ' Indices here address the arrays directly from 0. Both must lie in 0 to mSize - 1, or
        ' nothing is swapped.
        If Element1 < 0 Or Element1 >= (mSize) Then Exit Sub
        ' The nine parallel per-element arrays are exchanged together, so input, SI input, text,
        ' source and flags stay attached to the same element.
        If Element2 < 0 Or Element2 >= (mSize) Then Exit Sub

        sInput = mInputs(Element1)
        sInputSI = mInputsPureSI(Element1)
        sText = mText(Element1)
        bActive = mEnabledElement(Element1)
        formula = mSource(Element1)
        bRequired = mRequiredElement(Element1)
        status = m_EngineStatus(Element1)
        bError = m_ErrorElement(Element1)
        bWarning = m_WarningElement(Element1)

        mInputs(Element1) = mInputs(Element2)
        mInputsPureSI(Element1) = mInputsPureSI(Element2)
        mText(Element1) = mText(Element2)
        mEnabledElement(Element1) = mEnabledElement(Element2)
        mSource(Element1) = mSource(Element2)
        mRequiredElement(Element1) = mRequiredElement(Element2)
        m_EngineStatus(Element1) = m_EngineStatus(Element2)
        m_ErrorElement(Element1) = m_ErrorElement(Element2)
        m_WarningElement(Element1) = m_WarningElement(Element2)

        mInputs(Element2) = sInput
        mInputsPureSI(Element2) = sInputSI
        mText(Element2) = sText
        mEnabledElement(Element2) = bActive
        mSource(Element2) = formula
        mRequiredElement(Element2) = bRequired
        m_EngineStatus(Element2) = status
        m_ErrorElement(Element2) = bError
        m_WarningElement(Element2) = bWarning
    End Sub

    Public Sub SwitchStreams(ByVal Stream1 As Integer, ByVal Stream2 As Integer, ByVal ArrayDims As Integer)
        Dim iShift As Integer
        Dim iLast As Integer
        Dim iCurr As Integer
        Dim iStart As Integer
        Dim iEnd As Integer
        ' ArrayDims sets the block owned by one stream: one element, one set of mSizePerSet, or
        ' m_SetsPerStream sets. For example, with ArrayDims 2, mSizePerSet 5 and streams 1 and 3,
        ' indices 0 to 4 are swapped with 10 to 14.
        If Stream1 = Stream2 Then Return
        If ArrayDims = 1 Then
            iShift = Stream2 - Stream1
            iStart = Stream1 - 1
            iEnd = Stream1 - 1
        ElseIf ArrayDims = 2 Then
            iShift = (Stream2 - Stream1) * mSizePerSet
            iStart = (Stream1 - 1) * mSizePerSet
            iEnd = (Stream1 * mSizePerSet) - 1
        ElseIf ArrayDims = 3 Then
            iShift = (Stream2 - Stream1) * m_SetsPerStream * mSizePerSet
            iStart = (Stream1 - 1) * m_SetsPerStream * mSizePerSet
            iEnd = (Stream1 * m_SetsPerStream * mSizePerSet) - 1
        Else
            Exit Sub
        End If
        ' Only a forward shift can push the target block past the source block's end.
        If iShift > 0 Then
            iLast = iEnd + iShift
        Else
            iLast = iEnd
        End If
        ' When the target block reaches past mSize, the larger stream number is assigned through
        ' SetSize, Sets or Streams before swapping. SwitchElements silently skips any pair still
        ' out of range.
        If Not iLast < mSize Then
            If ArrayDims = 1 Then
                SetSize(iLast, "", False)
            ElseIf ArrayDims = 2 Then
                If Stream1 > Stream2 Then
                    Sets = Stream1
                Else
                    Sets = Stream2
                End If
            ElseIf ArrayDims = 3 Then
                If Stream1 > Stream2 Then
                    Streams = Stream1
                Else
                    Streams = Stream2
                End If
            End If
        End If
        For iCurr = iStart To iEnd
            SwitchElements(iCurr, iCurr + iShift)
        Next iCurr
    End Sub

    Public Sub ConvertUom(ByVal UomIn As String) Implements ATVInterfacesVB.IATVArray.ConvertUom
        Dim oUom As ATVUOMCls
        Dim sValue As String
        Dim i As Short
        ' The unit is normalised and then mapped to the service's spelling. An unknown unit falls
        ' back to mUom, which turns the call into a no-op.
        UomIn = SpecialCharacterHelper.ReplaceUnitSpecialCode(UomIn, True)
        If mCategory = AtvDataType.adPQ And Len(UomIn) Then
            Dim sNewUom As String = GetValidUom(UomIn)
            If UCase(sNewUom) <> UCase(mUom) Then
                With mApp.ATVService
                    oUom = .GetUom(mVType)
                    If oUom Is Nothing Then
                        Exit Sub
                    End If
                End With
                ' mConvert is cleared while the values are rewritten and restored afterwards. mUom
                ' changes only after the loop, because GetUOMIndex(mUom) must still name the old
                ' unit for each conversion.
                mConvert = False
                For i = 1 To mSize
                    ' Only numeric entries are converted; text and empty entries keep their
                    ' content.
                    If IsNum(szInputs(i)) Then
                        With oUom
                            sValue = .ConvertUnit(CDouble(szInputs(i)), .GetUOMIndex(mUom), .GetUOMIndex(sNewUom))
                        End With
                        SetFieldWithNoSourceChange(sValue, i)
                    End If
                Next
                mConvert = True
                mUom = sNewUom
                If Not mScalar Is Nothing Then mScalar.Uom0 = mUom
                If Not mControl Is Nothing Then
                    ' The control is updated on the WPF dispatcher thread, synchronously through
                    ' Invoke when called from another thread.
                    If Windows.Application.Current.Dispatcher.CheckAccess() Then
                        mControl.SetData(mVName, 0)
                    Else
                        Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                          mControl.SetData(mVName, 0)
                                                                      End Sub)
                    End If
                End If
                If Not mControl Is Nothing Then mControl.Uom = sNewUom
                If Not mApp Is Nothing Then RefreshExcel(0)
                If Not mApp Is Nothing Then RefreshExcelGearEx(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the service's canonical spelling of NewUom for this variable type, or the current
    ''' unit when the service returns an empty string.
    ''' </summary>
    Private Function GetValidUom(ByVal NewUom As String) As String
        Dim sNewUom As String
        With mApp.ATVService
            sNewUom = .GetUomString(mVType, NewUom)
            If sNewUom = "" Then
                GetValidUom = mUom
            Else
                GetValidUom = sNewUom
            End If
        End With
    End Function

    Public Function IsEmpty() As Boolean Implements ATVInterfacesVB.IATVArray.IsEmpty
        If GetNonEmptySize() = 0 Then
            IsEmpty = True
        Else
            IsEmpty = False
        End If
    End Function

    ''' <summary>
    ''' Scans from the end and returns the one-based position of the last non-empty input, so
    ''' interior blanks are counted. For example, inputs "", "3", "" give 2, and an all-empty array
    ''' gives 0.
    ''' </summary>
    Public Function GetNonEmptySize() As Short Implements ATVInterfacesVB.IATVArray.GetNonEmptySize
        Dim X As Short
        For X = mSize To 1 Step -1
            If mInputs(X - 1) <> "" Then
                GetNonEmptySize = X
                Exit Function
            End If
        Next X
        GetNonEmptySize = 0
    End Function

    Public Function GetValidSize(Optional ByRef DataSet As Short = 0) As Short
        Dim X As Short
        ' A DataSet of 0, a zero set size or a set beyond mSets falls back to the whole-array
        ' count.
        If DataSet = 0 Or mSizePerSet = 0 Or DataSet > mSets Then
            GetValidSize = GetNonEmptySize()
        Else
            ' Scans the set's slice from its end. For example, with mSizePerSet 4 and DataSet 2,
            ' indices 7 down to 4 are checked, and any index at or past mSize is skipped. A value
            ' at index 5 with index 4 empty gives 2.
            For X = mSizePerSet - 1 To 0 Step -1
                If (DataSet - 1) * mSizePerSet + X <= mSize - 1 Then
                    If mInputs((DataSet - 1) * mSizePerSet + X) <> "" Then
                        GetValidSize = X + 1
                        Exit Function
                    End If
                End If
            Next
            GetValidSize = 0
        End If
    End Function

    Private Sub Class_Terminate_Renamed()
        'leak: prevent this object from being saved
        If Not mControl Is Nothing Then
            mControl = Nothing
        End If

        'leak: prevent this object from being saved
        If Not mScalar Is Nothing Then
            mScalar = Nothing
        End If

        If Not mApp Is Nothing Then
            mApp = Nothing
        End If

        If Not mExcelCells Is Nothing Then
            mExcelCells = Nothing
        End If

        If Not mExcelGearCells Is Nothing Then
            mExcelGearCells = Nothing
        End If
    End Sub

#End Region

#Region "ExcelInterface"

    Public Sub AddToExcelCells(ByRef xlCell As Object, ByRef DisplayType As Short, ByRef Element As Short)
        Dim oExcelCell As clsExcelCell
        Dim sKey As String
        Dim vKey As Object

        If mApp Is Nothing Then Exit Sub

        With xlCell
            ' The key joins the sheet index, column and row at fixed widths. For example, sheet 3,
            ' column 2, row 15 gives "0300020015". A cell bound again replaces its earlier entry.
            sKey = Format(.Parent.Index, "00") & Format(.Column, "0000") & Format(.Row, "0000")
        End With

        oExcelCell = mExcelCells.Item(sKey)
        If Not oExcelCell Is Nothing Then
            Call mExcelCells.Remove(sKey)
        End If
        oExcelCell = mExcelCells.Add(xlCell, "", DisplayType, Element, 0, 0, sKey, "", Nothing)

        If mApp.Status = 200 Then               'continue mode
            With oExcelCell
                ' Only the last two digits of DisplayType select the border style. For example,
                ' 211 is handled as 11, and list-category arrays get no border for that type.
                Select Case DisplayType Mod 100
                    Case 11
                        If mCategory <> AtvDataType.adList Then
                            .xlCell.BorderAround(ColorIndex:=5)
                        End If
                    Case 13
                        .xlCell.BorderAround(ColorIndex:=5)
                End Select
            End With
        ElseIf mApp.Status = 100 Then     'compute mode
            ' In compute mode the cell's current content is read back into the array as soon as
            ' the binding is made.
            Call GetValueFromExcel(oExcelCell)
        End If

        ' Display is skipped when Excel output is disabled, but the binding itself is kept.
        If mApp.EnableExcel = False Then
            Exit Sub
        End If

        Call DisplayExcel(oExcelCell)
    End Sub

    Public Sub AddToExcelCellsGear(sheetID As String, ByRef xlCell As Object, ByRef DisplayType As Short, ByRef Element As Short, Optional elemStart As Integer = 0, Optional elemEnd As Integer = 0, Optional compositeUnitComment As String = "")
        Dim oExcelCell As clsExcelCell
        Dim sKey As String
        Dim vKey As Object

        If mApp Is Nothing Then Exit Sub
        With xlCell
            ' Gear cells are keyed by the caller's sheet ID instead of a sheet index, and they
            ' carry an element range and a unit comment.
            sKey = sheetID & Format(.Column, "0000") & Format(.Row, "0000")
        End With

        oExcelCell = mExcelGearCells.Item(sKey)
        If Not oExcelCell Is Nothing Then
            Call mExcelGearCells.Remove(sKey)
        End If
        oExcelCell = mExcelGearCells.Add(xlCell, "", DisplayType, Element, elemStart, elemEnd, sKey, compositeUnitComment, Nothing)

        If mApp.Status = 200 Then               'continue mode
            With oExcelCell
                Select Case DisplayType Mod 100
                    Case 11
                        If mCategory <> AtvDataType.adList Then
                            .xlCell.BorderAround(ColorIndex:=5)
                        End If
                    Case 13
                        .xlCell.BorderAround(ColorIndex:=5)
                End Select
            End With
        ElseIf mApp.Status = 100 Then     'compute mode
            Call GetValueFromExcel(oExcelCell)
        End If

        ' Unlike AddToExcelCells, this display does not depend on mApp.EnableExcel.
        Call DisplayExcelGear(oExcelCell)
    End Sub

#End Region
End Class
