' Imports a heat-exchanger input file into an application and fills in the thermo source,
' component and composition keywords for each stream. LoadHTFSFile picks the application and its
' keyword names from the file extension and lets the engine import the file. It then reads each
' stream's thermo source from an XML ThermalData section when the file has one. Streams the XML
' leaves unsettled, or every stream for a plain-text file, are filled from the text input deck.
' ParseInputForUnits, ParseInputForNEL40 and ParseInputForComposition scan that deck by
' three-digit section numbers, while GetZenrevikIDandMW, GetMWForCompound and
' BJACComponentFromNEL40 supply component IDs, weights and names.
Option Strict Off
Option Explicit On

Imports ATVInterfacesVB
Imports ATVINTERFACESLib
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Linq
Imports System.Linq
Imports ATVData
Imports BelneLia.EDR.ATVBoxerOneClick
Imports BelneLia.EDR.ATVThermoInfo

Module modHTFSLoadFile

    Public MsgAlreadyDisplayed As Boolean ' used to see if any bad input messages were raised during LoadHTFS file
    ''' <summary>
    ''' Streams are counted from 1, so arrays dimensioned with this constant run 0 to 20 and the
    ''' loops in this module use only slots 1 to 20.
    ''' </summary>
    Private Const G_NUM_STREAMS As Short = 20
    Private Const GI_MAXNUMOFCOMPONENTS As Short = 20
    Public Const sTitle As String = "Heat Exchanger Suite"


    ''' <summary>
    ''' Loads sFileName into the matching application of myService and returns that application, or
    ''' Nothing when the extension is not one of TAI, ACI, API, FHI or MUI. Engine import comes
    ''' first, then stream-count fixes per application, then XML thermo data, then the text-deck
    ''' pass for flagged streams, then the unit set and CheckData. Each later step overwrites or
    ''' adds to what the earlier steps wrote.
    ''' </summary>
    Public Function LoadHTFSFile(ByRef myService As ATVService, ByRef sFileName As String) As ATVApp
        Dim myApp As ATVApp
        Dim myMonitor As TascMonitor
        Dim sMessageName, sNEL40ArrayCompSpec As String
        Dim sNEL40ArrayKeywords As String
        Dim sAcolNEL40ArrayKeywords, sAcolCompSpcName As String
        Dim dbObject As ATVPersistence
        Dim sBJACCompDBKey, sBJACSymbolDBKey, sThermoDefArrayName, sTDADBSym As String
        Dim sThermoDefArrayBasis, sThermoDefArrayMW As String
        Dim sCOMThermoCookieCollectionKey As String
        Dim sCOMThermoInfoHS, sCOMThermoInfoCS As String
        Dim sThermoDBID, sThermoDBMW As String
        Dim iChannel As Short
        Dim iCase As Short
        ' The stream slot written by the XML pass. It starts at 0 so the first Stream element
        ' becomes slot 1. When streams were swapped it starts at 3 and counts down, so the first
        ' Stream element goes to slot 2 and the second to slot 1.
        Dim iDBCase As Object = 0
        Dim iEqpCase As Long
        Dim thermoSourcesVisited As Object
        Dim iIndex As Short
        Dim sFileExten As String

        Dim FailBackToInpFile As Boolean
        ' Flags, indexed by stream slot, that mark streams whose source must still come from the
        ' text input deck.
        Dim DBNeedsUpdate(G_NUM_STREAMS) As Boolean
        Dim bStreamWasSwapped As Boolean = False
        Dim parseLog As String
        Dim sTAICompName As String
        Dim sComposition As String
        Dim lngI As Short
        Dim anyStreamNeedsTextInput As Boolean

        Dim xDoc As XDocument
        Dim thermalElem As XElement
        Dim exchangerElem As XElement
        Dim sExchanger As String

        Dim sAcolKeywordDB, sAcolQuantityDB As String
        Dim iq As ATVINTERFACESLib.ATVObject
        Dim inputString As String

        ' The last three characters, upper-cased, pick the branch, so "job.tai" and "JOB.TAI" both
        ' give "TAI".
        sFileExten = Microsoft.VisualBasic.Right(sFileName, 3).ToUpperInvariant()
        ' Each branch reuses an application of that name if one is already loaded, or loads a new
        ' one, and sets the keyword names used later. TAI and ACI use separate scalars for the
        ' first two streams; API, FHI and MUI use arrays indexed by stream slot.
        Select Case sFileExten
            Case "TAI" 'ACOL or TASC
                If myService.Apps.ContainsKey("Tasc") Then
                    myApp = myService.Apps("Tasc")
                Else
                    myApp = myService.LoadNewApp("Tasc", 1, 1)
                End If
                sMessageName = "TascMsg"
                sAcolKeywordDB = "DBToBeUsedHS"
                sAcolQuantityDB = "DBToBeUsedCS"
                sAcolNEL40ArrayKeywords = "CompSpcHS"
                sAcolCompSpcName = "CompSpcCS"
                sBJACCompDBKey = "BJacDBComposition"
                sBJACSymbolDBKey = "BJacDBSymbol"
                sThermoDefArrayName = "ComThermoDBComposition"
                sTDADBSym = "ComThermoDBSymbols"
                sCOMThermoCookieCollectionKey = "COMThermoInfo"
                sCOMThermoInfoHS = "COMThermoInfoHS"
                sCOMThermoInfoCS = "COMThermoInfoCS"
                sThermoDefArrayBasis = "ComThermoDBHypID"
                sThermoDefArrayMW = "ComThermoDBHypMW"

            Case "ACI" 'ACOL
                If myService.Apps.ContainsKey("Acol") Then
                    myApp = myService.Apps("Acol")
                Else
                    myApp = myService.LoadNewApp("Acol", 1, 1)
                End If
                sMessageName = "AcolMsg"
                sAcolKeywordDB = "DBToBeUsedTS"
                sAcolQuantityDB = "DBToBeUsedOT"
                sAcolNEL40ArrayKeywords = "CompSpcTS"
                sAcolCompSpcName = "CompSpcOT"
                sBJACCompDBKey = "BJacDBComposition"
                sBJACSymbolDBKey = "BJacDBSymbol"
                sThermoDefArrayName = "ComThermoDBComposition"
                sTDADBSym = "ComThermoDBSymbols"
                sCOMThermoCookieCollectionKey = "COMThermoInfo"
                sCOMThermoInfoHS = "COMThermoInfoTS"
                sCOMThermoInfoCS = "COMThermoInfoOT"
                sThermoDefArrayBasis = "ComThermoDBHypID"
                sThermoDefArrayMW = "ComThermoDBHypMW"
            Case "API" 'APLE
                If myService.Apps.ContainsKey("Aple") Then
                    myApp = myService.Apps("Aple")
                Else
                    myApp = myService.LoadNewApp("Aple", 1, 1)
                End If
                sMessageName = "ApleMsg"
                sNEL40ArrayKeywords = "DBToBeUsed"
                sBJACCompDBKey = "BJacDBComposition"
                sBJACSymbolDBKey = "BJacDBSymbol"
                sThermoDefArrayName = "ComThermoDBComposition"
                sTDADBSym = "ComThermoDBSymbols"
                sCOMThermoCookieCollectionKey = "COMThermoInfo"
                sCOMThermoInfoHS = "COMThermoInfo1"
                sCOMThermoInfoCS = "COMThermoInfo2"
                sThermoDefArrayBasis = "ComThermoDBHypID"
                sThermoDefArrayMW = "ComThermoDBHypMW"
                sNEL40ArrayCompSpec = "CompositionSpecification"
            Case "FHI" ' Fire
                If myService.Apps.ContainsKey("Fire") Then
                    myApp = myService.Apps("Fire")
                Else
                    myApp = myService.LoadNewApp("Fire", 1, 1)
                End If
                sMessageName = "FireMsg"
                sNEL40ArrayKeywords = "DBToBeUsed"
                sBJACCompDBKey = "BJacDBComposition"
                sBJACSymbolDBKey = "BJacDBSymbol"
                sThermoDefArrayName = "ComThermoDBComposition"
                sTDADBSym = "ComThermoDBSymbols"
                sCOMThermoCookieCollectionKey = "COMThermoInfo"
                sCOMThermoInfoHS = "COMThermoInfo1"
                sCOMThermoInfoCS = "COMThermoInfo2"
                sThermoDefArrayBasis = "ComThermoDBHypID"
                sThermoDefArrayMW = "ComThermoDBHypMW"
                sNEL40ArrayCompSpec = "CompositionSpecification"
            Case "MUI" ' PlateFinMain
                If myService.Apps.ContainsKey("PlateFin") Then
                    myApp = myService.Apps("PlateFin")
                Else
                    myApp = myService.LoadNewApp("PlateFin", 1, 1)
                End If
                sMessageName = "PlateFinMsg"
                sNEL40ArrayKeywords = "DBToBeUsed"
                sBJACCompDBKey = "BJacDBComposition"
                sBJACSymbolDBKey = "BJacDBSymbol"
                sThermoDefArrayName = "ComThermoDBComposition"
                sTDADBSym = "ComThermoDBSymbols"
                sCOMThermoCookieCollectionKey = "COMThermoInfo"
                sCOMThermoInfoHS = "COMThermoInfo1"
                sCOMThermoInfoCS = "COMThermoInfo2"
                sThermoDefArrayBasis = "ComThermoDBHypID"
                sThermoDefArrayMW = "ComThermoDBHypMW"
                sNEL40ArrayCompSpec = "CompositionSpecification"
            Case Else
                ' Jumping to SimpleExit skips the assignment of the function result, so the caller
                ' gets Nothing and no application is touched.
                GoTo SimpleExit
        End Select

        myMonitor = New TascMonitor
        ' The message array is created on first use and cleared on every load, so the monitor only
        ' ever holds messages from this import.
        If myApp.ResultArrays(sMessageName) Is Nothing Then
            myApp.ResultArrays.Add(myApp, "", 0, sMessageName, "", 6, "", False, 0)
        End If
        myApp.ResultArrays(sMessageName).Clear(True, False)
        myMonitor.MessageArray = myApp.ResultArrays(sMessageName)
        myMonitor.ATVService = myService
        myMonitor.App = myApp

        'Modify this next section for PLATEFIN to give it our input file path
        If myApp.Name = "PlateFin" Then
            Dim PFFilePath As String
            PFFilePath = myService.GetFullFileName() 'Method to return the path+filename of the loaded .mui file
            ' Slot 1 gets a fixed data file under the service path and slot 2 the loaded file's
            ' full name. Slots 3 and 4 drop the last four characters and add a new extension, so
            ' "job.mui" gives "job.psf" and "job.mui".
            myApp.Arrays("PFFileName").szValues(2) = PFFilePath
            myApp.Arrays("PFFileName").szValues(1) = myService.GetPath() & "XEQ\Findata.txt"
            If Len(PFFilePath) > 0 Then
                myApp.Arrays("PFFileName").szValues(3) = Left$(PFFilePath, Len(PFFilePath) - 4) & ".psf"
                myApp.Arrays("PFFileName").szValues(4) = Left$(PFFilePath, Len(PFFilePath) - 4) & ".mui"
            End If
        End If

        ' The engine fills the application's scalars and arrays straight from the file. Everything
        ' below reads those values, such as StreamWasSwapped and the stream counts, or overwrites
        ' them.
        myApp.Engine.ImportTAI(sFileName, myMonitor, myApp.Scalars, myApp.Arrays)

        'Note that if the convert program determined reverse flow  for APLE, a "1"
        'is placed in the StreamWasSwapped keyword.  This causes the properties on
        'the two sides to be reversed.
        If myApp.Name = "Aple" Then
            ' With the swap flag set, iDBCase is preset to 3 so that the decrement at the top of
            ' the stream loop yields 2 and then 1.
            If myApp.Scalars("StreamWasSwapped").szValue = "1" Then
                bStreamWasSwapped = True
                iDBCase = 3
            End If
        ElseIf myApp.Name = "PlateFin" Then
            If Not myApp.Scalars("Exch_NumStreams") Is Nothing Then
                Dim NumStr As Short
                ' NumberOfStreamsChanged is called only when the imported count parses as a Short;
                ' otherwise the application keeps its current stream count.
                If Short.TryParse(myApp.Scalars("Exch_NumStreams").ValuePureSI, NumStr) Then
                    myApp.NumberOfStreamsChanged(NumStr)
                End If
            End If
        ElseIf myApp.Name = "Fire" Then
            'If the total number of streams changes when importing, update the app manually

            If Not myApp.Scalars("CalcType_NumProcStreams") Is Nothing Then 'check to see if the file is fire type
                Dim NumStr As Short
                Dim NumGasStr As Short
                Dim SteamLocation As Short
                Dim CombinedSteam As Short

                ' The count is the process streams plus one for a gas pseudostream, plus one more
                ' when injected steam sits past stream 1 and is combined with another stream. For
                ' example, 3 process streams with both options give 5.
                If Short.TryParse(myApp.Scalars("CalcType_NumProcStreams").ValuePureSI, NumStr) Then
                    If Short.TryParse(myApp.Scalars("CalcType_GasPropAsStream").ValuePureSI, NumGasStr) Then
                        If NumGasStr = 1 Then 'Gas Pseudostream
                            NumStr = CShort(NumStr + 1)
                        End If
                    End If
                    If Short.TryParse(myApp.Scalars("InjSteam_Location50").ValuePureSI, SteamLocation) Then
                        If SteamLocation > 1 Then 'steam injection not in stream 1
                            If Short.TryParse(myApp.Scalars("InjSteam_CombinedStreamProps").ValuePureSI, CombinedSteam) Then
                                If CombinedSteam = 2 Then 'Steam stream is combined with another stream
                                    NumStr = CShort(NumStr + 1) 'so add 1 to the stream array
                                End If
                            End If
                        End If
                    End If
                    myApp.NumberOfStreamsChanged(NumStr)
                End If
            End If

        End If
        ' The monitor is only needed for the engine import above; its message array stays attached
        ' to the application.
        myMonitor = Nothing

        FailBackToInpFile = False

        ' A file that is not XML makes Load throw, and XML without ThermalData and, below it,
        ' ThermoDataConfiguration is put aside. xDoc then stays Nothing and the load falls back
        ' to reading the file as plain text.
        Try
            xDoc = XDocument.Load(sFileName)
            If Not xDoc.Root.Elements().Any(Function(t) t.Name.LocalName = "ThermalData" AndAlso t.Elements().Any(Function(c) c.Name.LocalName = "ThermoDataConfiguration")) Then xDoc = Nothing
        Catch e As Exception

        End Try

        If Not xDoc Is Nothing Then
            Dim thermoData = _
                From elem In xDoc.Root.Elements() _
                Where elem.Name.LocalName = "ThermalData" _
                Select elem

            ' First cannot fail here because the check above already kept xDoc only when a
            ' ThermalData element with a ThermoDataConfiguration child exists.
            thermalElem = thermoData.First()

            Dim thermoConfigElements = _
                From elem In thermalElem.Elements() _
                 Where elem.Name.LocalName = "ThermoDataConfiguration" _
                 Select elem

            Dim thermoConfigElem = thermoConfigElements.First()

            Dim streamElements = _
                From elem In thermoConfigElem.Elements() _
                Where elem.Name.LocalName = "Stream" _
                Select elem


            Dim thermoDataSourceElements = _
                    From elem In thermoConfigElem.Elements() _
                    Where elem.Name.LocalName = "ThermoDataSource" _
                    Select elem

            Dim thermoDefinitionsElements = _
               From elem In thermoConfigElem.Elements() _
               Where elem.Name.LocalName = "ThermoDefinitions" _
               Select elem


            Dim thermoDefinitionElem As Object

            iEqpCase = 0
            thermoSourcesVisited = 0
            thermoDefinitionElem = 0
            ' Every slot starts as settled by the XML; only Not Set Here sources and the no-stream
            ' case below flag slots for the text pass.
            For iChannel = 1 To G_NUM_STREAMS
                DBNeedsUpdate(iChannel) = False
            Next iChannel

            For Each streamElem In streamElements

                ' iEqpCase counts Stream elements and is only read after the loop to detect a
                ' configuration with no streams.
                iEqpCase = iEqpCase + 1
                If bStreamWasSwapped Then
                    iDBCase = iDBCase - 1
                Else
                    iDBCase = iDBCase + 1
                End If

                Dim sStreamSource As String

                Dim streamDataSource = _
                        From elem In streamElem.Elements() _
                        Where elem.Name.LocalName = "StreamDataSource" _
                        Select elem

                ' Each Stream element needs a StreamDataSource child; First throws if one is
                ' missing.
                Dim streamDataSourceElem = streamDataSource.First()
                sStreamSource = streamDataSourceElem.Attribute("value").Value

                ' Source names are compared exactly, angle brackets and case included. Water and
                ' Air set source code 1, direct input sets 4, any unlisted name sets 3 and is
                ' treated as the name of a mixed thermo source.
                If sStreamSource = "<Water (NEL40)>" Then
                    If myApp.Name = "Tasc" Or myApp.Name = "Acol" Then
                        ' For Tasc and Acol only slots 1 and 2 have source scalars, so a stream in
                        ' a higher slot sets no source keyword in these branches.
                        If iDBCase = 1 Then
                            myApp.Scalars(sAcolKeywordDB).Value("") = 1
                        ElseIf iDBCase = 2 Then
                            myApp.Scalars(sAcolQuantityDB).Value("") = 1
                        End If
                    Else
                        myApp.Arrays(sNEL40ArrayKeywords).Values(iDBCase, "") = 1
                    End If

                    ' CurrentSet selects the stream before szValues2 writes to it, so these
                    ' two lines must stay in this order.
                    myApp.Arrays(sBJACSymbolDBKey).CurrentSet = iDBCase
                    myApp.Arrays(sBJACSymbolDBKey).szValues2(1, 0) = "Water"

                ElseIf sStreamSource = "<Air (NEL40)>" Then
                    If myApp.Name = "Tasc" Or myApp.Name = "Acol" Then
                        If iDBCase = 1 Then
                            myApp.Scalars(sAcolKeywordDB).Value("") = 1
                        ElseIf iDBCase = 2 Then
                            myApp.Scalars(sAcolQuantityDB).Value("") = 1
                        End If
                    Else
                        myApp.Arrays(sNEL40ArrayKeywords).Values(iDBCase, "") = 1
                    End If

                    myApp.Arrays(sBJACSymbolDBKey).CurrentSet = iDBCase
                    myApp.Arrays(sBJACSymbolDBKey).szValues2(1, 0) = "Air"
                ElseIf sStreamSource = "<Direct Input>" Or sStreamSource = "Input Directly" Then
                    If myApp.Name = "Tasc" Or myApp.Name = "Acol" Then
                        If iDBCase = 1 Then
                            myApp.Scalars(sAcolKeywordDB).Value("") = 4
                        ElseIf iDBCase = 2 Then
                            myApp.Scalars(sAcolQuantityDB).Value("") = 4
                        End If
                    Else
                        myApp.Arrays(sNEL40ArrayKeywords).Values(iDBCase, "") = 4
                    End If

                ElseIf sStreamSource = "<Not Set Here>" Then
                    ' Nothing is written for this stream now; the text-deck pass below fills it
                    ' from the input records.
                    DBNeedsUpdate(iDBCase) = True
                Else 'this stream has the mixed option
                    If myApp.Name = "Tasc" Or myApp.Name = "Acol" Then
                        If iDBCase = 1 Then
                            myApp.Scalars(sAcolKeywordDB).Value("") = 3
                        ElseIf iDBCase = 2 Then
                            myApp.Scalars(sAcolQuantityDB).Value("") = 3
                        End If
                    Else
                        myApp.Arrays(sNEL40ArrayKeywords).Values(iDBCase, "") = 3
                    End If

                    Dim componentCollection = _
                            From elem In streamElem.Elements() _
                            Where elem.Name.LocalName = "Component" _
                            Select elem

                    sStreamSource = streamDataSourceElem.Attribute("value").Value

                    iIndex = 0
                    ' iIndex numbers the stream's components from 1 and is the row written in each
                    ' per-stream array. CurrentSet is set before every szValues2 write so the row
                    ' lands in this stream's set.
                    For Each componentElem In componentCollection
                        iIndex += 1

                        Dim componentName = _
                           From elem In componentElem.Elements() _
                           Where elem.Name.LocalName = "ComponentName" _
                           Select elem

                        ' The name and composition come from the first attribute of each child
                        ' element, whatever that attribute is called.
                        sTAICompName = componentName.First().Attributes().First().Value

                        myApp.Arrays(sTDADBSym).CurrentSet = CShort(iDBCase)
                        myApp.Arrays(sTDADBSym).szValues2(iIndex, 0) = sTAICompName
                        myApp.Arrays(sThermoDefArrayName).CurrentSet = CShort(iDBCase)

                        Dim compositionElements = _
                        From elem In componentElem.Elements() _
                        Where elem.Name.LocalName = "Composition" _
                        Select elem

                        sComposition = compositionElements.First().Attributes().First().Value
                        ' The composition text is parsed with CIntlSafeDbl and written back as a
                        ' string, so the array holds the number as this process formats it rather
                        ' than the raw attribute text.
                        myApp.Arrays(sThermoDefArrayName).szValues2(iIndex, 0) = CStr(CIntlSafeConversion.CIntlSafeDbl(sComposition))

                        'Once a component is found we want to look up approriate components IDs and MWs.
                        'Initially, Com Thermo Packages do not have IDs for alternate components.
                        'Hence we need to go to the database and look this up.
                        'It is possible that the user use a calculated hypo with a large number of compoents.  If these
                        'calculated components already exist in the database( i.e.HC20) then they can be found, but if they were
                        'calculated using interpolation(user specified)  then they will not be found. 
                        If GetZenrevikIDandMW(sTAICompName, thermalElem, sThermoDBID, sThermoDBMW, sStreamSource) Then
                            ' Both ID and weight sets are selected before writing. When the lookup
                            ' returns False, this component gets no ID or weight row.
                            myApp.Arrays(sThermoDefArrayBasis).CurrentSet = CShort(iDBCase)
                            myApp.Arrays(sThermoDefArrayMW).CurrentSet = CShort(iDBCase)
                            myApp.Arrays(sThermoDefArrayBasis).szValues2(iIndex, 0) = sThermoDBID
                            myApp.Arrays(sThermoDefArrayMW).szValues2(iIndex, 0) = CIntlSafeConversion.CIntlSafeDbl(sThermoDBMW).ToString()
                        End If
                    Next

                    ' thermoSourcesVisited is never reset between streams. Once any ThermoDataSource element has
                    ' been visited for an earlier stream, the ThermoDefinitions path at the end of
                    ' this loop is skipped for every later stream.
                    For Each thermoSourceElem In thermoDataSourceElements
                        thermoSourcesVisited = thermoSourcesVisited + 1
                        Dim sTDSName As String = thermoSourceElem.Attribute("Name").Value
                        'Finds the Correct Section
                        If sTDSName = sStreamSource Then

                            Dim elemThermoPackage As XElement = Nothing
                            Try
                                Dim thermoElem = _
                                      From elem In thermoSourceElem.Elements() _
                                      Where elem.Name.LocalName = "COMThermoPackage" _
                                      Select elem
                                ' First throws when the source has no COMThermoPackage child. The
                                ' empty Catch then leaves elemThermoPackage as Nothing, which
                                ' selects the default text below.
                                elemThermoPackage = thermoElem.First()
                            Catch e As Exception

                            End Try

                            'Rewrites the thermodefs object with EACH case
                            If elemThermoPackage Is Nothing Then
                                'Write Default string to object
                                iq = New ATVInfoContainer
                                ' The default text wraps the whole ThermoDataConfiguration
                                ' element, not just this source, inside a COMThermoPackage
                                ' element.
                                inputString = "<object><COMThermoPackage>" & thermoConfigElem.ToString() & "</COMThermoPackage></object>"

                                ' Slot 1 uses the first per-side object name and slot 2 the
                                ' second. Any other slot appends its number to the base key, so
                                ' slot 3 gives COMThermoInfo3; each object is created on first use
                                ' and then loaded.
                                If iDBCase = 1 Then
                                    dbObject = myApp.Objects(sCOMThermoInfoHS)

                                    If dbObject Is Nothing Then
                                        myApp.Objects.Add(myApp, iq, sCOMThermoInfoHS, "ATVThermoInfo.ATVInfoContainer", False, 0)
                                        dbObject = myApp.Objects(sCOMThermoInfoHS)
                                    End If
                                    dbObject.LoadFromXMLString(inputString)
                                ElseIf iDBCase = 2 Then
                                    dbObject = myApp.Objects(sCOMThermoInfoCS)

                                    If dbObject Is Nothing Then
                                        myApp.Objects.Add(myApp, iq, sCOMThermoInfoCS, "ATVThermoInfo.ATVInfoContainer", False, 0)
                                        dbObject = myApp.Objects(sCOMThermoInfoCS)
                                    End If
                                    dbObject.LoadFromXMLString(inputString)
                                Else
                                    dbObject = myApp.Objects(sCOMThermoCookieCollectionKey & Format(iDBCase))

                                    If dbObject Is Nothing Then
                                        myApp.Objects.Add(myApp, iq, sCOMThermoCookieCollectionKey & Format(iDBCase), "ATVThermoInfo.ATVInfoContainer", False, 0)
                                        dbObject = myApp.Objects(sCOMThermoCookieCollectionKey & Format(iDBCase))
                                    End If
                                    dbObject.LoadFromXMLString(inputString)
                                End If
                            Else
                                Dim thermoDefElems = _
                                   From elem In thermalElem.Descendants() _
                                   Where elem.Name.LocalName = "MainRoot" _
                                   Select elem

                                Dim thermoDefElem = thermoDefElems.First()
                                ' CASES tells how many children named Case0, Case1 and so on to
                                ' check; CASES 3 checks Case0 to Case2, and First throws if one of
                                ' them is missing.
                                Dim caseNum As Short = CShort(thermoDefElem.Attribute("CASES").Value)

                                For iCase = 0 To caseNum - 1
                                    Dim thermoDefCases = _
                                    From elem In thermoDefElem.Elements() _
                                    Where elem.Name.LocalName = "Case" + Format(iCase) _
                                    Select elem

                                    Dim thermoDefCaseElem = thermoDefCases.First()
                                    Dim thermoDefCaseName As String = thermoDefCaseElem.Attribute("NAME").Value
                                    If (thermoDefCaseName = sStreamSource) Then
                                        Dim vaporModelElems = _
                                        From elem In thermoDefCaseElem.Elements() _
                                        Where elem.Name.LocalName = "Model" _
                                        Select elem

                                        ' The matched case's first Model element is serialized,
                                        ' then inserted in front of each <VaporModel tag found in
                                        ' the package text.
                                        Dim CaseModel As String = vaporModelElems.First().ToString()

                                        Dim thermoPackageVal As String = elemThermoPackage.ToString()
                                        'add information into the HYPO
                                        thermoPackageVal = Replace(thermoPackageVal, "<VaporModel", CaseModel & "<VaporModel")
                                        ' The package goes to this stream's object, keyed as in the
                                        ' branch above, which is made if it is missing.
                                        Dim sObjectKey As String = If(iDBCase = 1, sCOMThermoInfoHS, If(iDBCase = 2, sCOMThermoInfoCS, sCOMThermoCookieCollectionKey & Format(iDBCase)))
                                        dbObject = myApp.Objects(sObjectKey)
                                        If dbObject Is Nothing Then
                                            myApp.Objects.Add(myApp, New ATVInfoContainer, sObjectKey, "ATVThermoInfo.ATVInfoContainer", False, 0)
                                            dbObject = myApp.Objects(sObjectKey)
                                        End If
                                        If Not dbObject Is Nothing Then
                                            dbObject.LoadFromXMLString("<object>" & thermoPackageVal & "</object>")
                                        End If
                                        ' Only the first case whose NAME matches is applied; later
                                        ' cases with the same name are ignored.
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Leaving after the matching source means thermoSourcesVisited counts
                            ' only the sources checked up to and including the match.
                            Exit For
                        End If

                    Next thermoSourceElem

                    If thermoSourcesVisited = 0 Then
                        ' This branch searches every ThermoDefinitions element for a case named
                        ' like the stream source and builds the package text from that case alone.
                        For Each thermoDefinitionsElem In thermoDefinitionsElements
                            Dim thermoDefElems = _
                               From elem In thermoDefinitionsElem.Descendants() _
                               Where elem.Name.LocalName = "MainRoot" _
                               Select elem

                            Dim thermoDefElem = thermoDefElems.First()
                            Dim caseNum As Short = CShort(thermoDefElem.Attribute("CASES").Value)

                            For iCase = 0 To caseNum - 1
                                Dim thermoDefCases = _
                                From elem In thermoDefElem.Elements() _
                                Where elem.Name.LocalName = "Case" + Format(iCase) _
                                Select elem

                                Dim thermoDefCaseElem = thermoDefCases.First()
                                Dim thermoDefCaseName As String = thermoDefCaseElem.Attribute("NAME").Value
                                If (thermoDefCaseName = sStreamSource) Then
                                    iq = New ATVInfoContainer

                                    Dim vaporModelElems = _
                                    From elem In thermoDefCaseElem.Elements() _
                                    Where elem.Name.LocalName = "Model" _
                                    Select elem

                                    Dim CaseModel As String = vaporModelElems.First().ToString()
                                    Dim thermoPackageVal As String = CaseModel
                                    thermoPackageVal = Replace(thermoPackageVal, "<VaporModel", CaseModel & "<VaporModel")

                                    Dim compoundCollElems = _
                                    From elem In thermoDefCaseElem.Elements() _
                                    Where elem.Name.LocalName = "CompoundCollection" _
                                    Select elem

                                    Dim sCompounds As String = compoundCollElems.First().ToString()

                                    Dim propManagerElems = _
                                    From elem In thermoDefCaseElem.Elements() _
                                    Where elem.Name.LocalName = "PropManagerSettings" _
                                    Select elem

                                    ' CompoundCollection and PropManagerSettings are serialized
                                    ' from the same case and placed after the model text. First
                                    ' throws if either element is absent.
                                    CaseModel = sCompounds & propManagerElems.First().ToString()
                                    inputString = "<object><COMThermoPackage>" & thermoPackageVal & CaseModel & "</COMThermoPackage></object>"

                                    If iDBCase = 1 Then
                                        dbObject = myApp.Objects(sCOMThermoInfoHS)

                                        If dbObject Is Nothing Then
                                            myApp.Objects.Add(myApp, iq, sCOMThermoInfoHS, "ATVThermoInfo.ATVInfoContainer", False, 0)
                                            dbObject = myApp.Objects(sCOMThermoInfoHS)
                                        End If
                                        dbObject.LoadFromXMLString(inputString)
                                    ElseIf iDBCase = 2 Then
                                        dbObject = myApp.Objects(sCOMThermoInfoCS)

                                        If dbObject Is Nothing Then
                                            myApp.Objects.Add(myApp, iq, sCOMThermoInfoCS, "ATVThermoInfo.ATVInfoContainer", False, 0)
                                            dbObject = myApp.Objects(sCOMThermoInfoCS)
                                        End If
                                        dbObject.LoadFromXMLString(inputString)
                                    Else
                                        dbObject = myApp.Objects(sCOMThermoCookieCollectionKey & Format(iDBCase))
                                        If dbObject Is Nothing Then
                                            myApp.Objects.Add(myApp, iq, sCOMThermoCookieCollectionKey & Format(iDBCase), "ATVThermoInfo.ATVInfoContainer", False, 0)
                                            dbObject = myApp.Objects(sCOMThermoCookieCollectionKey & Format(iDBCase))
                                        End If
                                        dbObject.LoadFromXMLString(inputString)
                                    End If
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                End If
            Next

            ' A configuration without Stream elements settles nothing, so all 20 slots are flagged
            ' for the text pass.
            If iEqpCase = 0 Then
                For iChannel = 1 To G_NUM_STREAMS
                    DBNeedsUpdate(iChannel) = True
                Next iChannel
            End If

            Try
                Dim exchangerElems = _
                    From elem In xDoc.Root.Elements() _
                    Where elem.Name.LocalName = "Exchanger" _
                    Select elem
                ' First throws when the root has no Exchanger element; the empty Catch leaves
                ' exchangerElem unset so the layout step is skipped.
                exchangerElem = exchangerElems.First()
            Catch e As Exception

            End Try

            If Not exchangerElem Is Nothing Then
                dbObject = myApp.Objects("TubeLayout")
                sExchanger = exchangerElem.ToString()
                ' Only the leading letter of the two head-type element names changes, so these
                ' tags get an upper-case first letter.
                sExchanger = Replace(sExchanger, "<frontHeadType", "<FrontHeadType")
                sExchanger = Replace(sExchanger, "<rearHeadType", "<RearHeadType")
                ' Only the first layout name found, in the order tested, is rotated: pltSingle
                ' becomes pltHBanded, pltDouble becomes pltSingle, pltHBanded becomes pltDouble.
                If InStr(sExchanger, "pltSingle") <> 0 Then
                    sExchanger = Replace(sExchanger, "pltSingle", "pltHBanded")
                ElseIf InStr(sExchanger, "pltDouble") <> 0 Then
                    sExchanger = Replace(sExchanger, "pltDouble", "pltSingle")
                ElseIf InStr(sExchanger, "pltHBanded") <> 0 Then
                    sExchanger = Replace(sExchanger, "pltHBanded", "pltDouble")
                End If
                ' The TubeLayout object is expected to exist already; it is reloaded from the
                ' edited Exchanger XML wrapped in an object element.
                dbObject.LoadFromXMLString("<object>" & sExchanger & "</object>")
            End If

        Else
            ' Without usable XML every slot is flagged, and the file itself is read as the text
            ' input deck below.
            FailBackToInpFile = True
            'No ThermoDataConfiguration then no streams then pre FSPSF File so read from original file for the number of
            'streams to use.
            For iChannel = 1 To G_NUM_STREAMS
                DBNeedsUpdate(iChannel) = True
            Next
        End If

        Dim sFID As Short
        Dim sFileRecord As String
        Dim sThermalInput As String
        Dim inputLines() As String
        Dim inputList As New List(Of String)


        If FailBackToInpFile Then
            sFID = FreeFile()
            ' Every non-blank line of the file is kept in order; the parsers rely on that order to
            ' pair section records.
            FileOpen(sFID, sFileName, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

            Do While Not EOF(sFID)
                sFileRecord = LineInput(sFID)
                If Len(Trim(sFileRecord)) > 0 Then
                    inputList.Add(sFileRecord)
                End If
            Loop
            FileClose(sFID)
        Else
            Dim thermalInputElems = _
                From elem In thermalElem.Elements() _
                Where elem.Name.LocalName = "ThermalInput" _
                Select elem

            ' CStr on the element gives its text content. That text is split only when it contains
            ' a line feed; otherwise inputList stays empty and the parsers find no records.
            sThermalInput = CStr(thermalInputElems.First())
            If InStr(sThermalInput, vbLf) <> 0 Then
                inputLines = Split(sThermalInput, vbLf)
                For iChannel = LBound(inputLines) To UBound(inputLines)
                    If Len(Trim(inputLines(iChannel))) > 0 Then
                        inputList.Add(inputLines(iChannel))
                    End If
                Next
            End If
        End If

        Dim temp1 As Double

        Dim colComponents(G_NUM_STREAMS) As List(Of String)
        Dim colCompositions(G_NUM_STREAMS) As List(Of Object)
        Dim sFlowUnitFromInput(G_NUM_STREAMS) As String
        Dim iMassMoleFlag(G_NUM_STREAMS) As Short

        Dim sProgramName As String = myApp.Name
        Dim sUOMFromGeomInput As String
        ' The geometry unit letter is parsed for every load, whether or not any stream needs text
        ' input.
        Dim hw = ParseInputForUnits(sProgramName, inputList, sUOMFromGeomInput)

        anyStreamNeedsTextInput = False
        For iChannel = 1 To G_NUM_STREAMS
            If DBNeedsUpdate(iChannel) Then
                anyStreamNeedsTextInput = True
                Exit For
            End If
        Next iChannel

        ' Both parsers run over the whole deck even when only one slot is flagged; their results
        ' are then used only for the flagged slots.
        If anyStreamNeedsTextInput Then
            hw = ParseInputForNEL40(sProgramName, inputList, parseLog, colComponents)
            hw = ParseInputForComposition(sProgramName, inputList, parseLog, colCompositions, sFlowUnitFromInput, iMassMoleFlag)
            For iCase = 1 To G_NUM_STREAMS
                If DBNeedsUpdate(iCase) Then
                    ' With swapped streams, slot 1 reads stream 2 of the deck and every other slot
                    ' reads stream 1; without the swap, each slot reads its own stream.
                    lngI = iCase
                    If bStreamWasSwapped Then
                        If iCase = 1 Then
                            lngI = 2
                        Else
                            lngI = 1
                        End If
                    End If
                    'BJACDB ARRAY
                    iChannel = 0
                    ' Each component found in the deck sets the stream's source code to 1 and
                    ' writes its name into the next row of the stream's symbol set.
                    For Each currentCompName In colComponents(lngI)
                        iChannel += 1
                        If myApp.Name = "Tasc" Or myApp.Name = "Acol" Then
                            If lngI = 1 Then
                                myApp.Scalars(sAcolKeywordDB).Value("") = 1
                            ElseIf lngI = 2 Then
                                myApp.Scalars(sAcolQuantityDB).Value("") = 1
                            End If
                        Else
                            myApp.Arrays(sNEL40ArrayKeywords).Values(lngI, "") = 1
                        End If

                        myApp.Arrays(sBJACSymbolDBKey).CurrentSet = lngI
                        myApp.Arrays(sBJACSymbolDBKey).szValues2(iChannel, 0) = CStr(currentCompName)
                    Next

                    ' A stream with no recognised components in the deck is set to source code 4
                    ' instead.
                    If iChannel = 0 Then
                        If myApp.Name = "Tasc" Or myApp.Name = "Acol" Then
                            If lngI = 1 Then
                                myApp.Scalars(sAcolKeywordDB).Value("") = 4
                            ElseIf lngI = 2 Then
                                myApp.Scalars(sAcolQuantityDB).Value("") = 4
                            End If
                        Else
                            myApp.Arrays(sNEL40ArrayKeywords).Values(lngI, "") = 4
                        End If
                    End If

                    'Composition ARRAY
                    iChannel = 0
                    ' temp1 totals the composition values, which Acol then uses as a flow rate.
                    temp1 = 0
                    For Each currComposition In colCompositions(lngI)
                        iChannel += 1
                        myApp.Arrays(sBJACCompDBKey).CurrentSet = lngI
                        myApp.Arrays(sBJACCompDBKey).szValues2(iChannel, 0) = CStr(currComposition)
                        temp1 += CDbl(currComposition)
                    Next
                    ' For Acol, a blank flow-rate scalar is set to the composition total, in kg/h
                    ' for S or M units and lb/h for B. For example, compositions 60 and 40 give
                    ' 100. Slot 1 goes to the tube-side rate and any other slot to the air-side
                    ' rate.
                    If sProgramName = "Acol" Then
                        If lngI = 1 Then
                            If myApp.Scalars("FlRaTS").szValue = "" Then
                                Select Case sFlowUnitFromInput(lngI)
                                    Case "S", "M"
                                        myApp.Scalars("FlRaTS").Value("kg/h") = temp1
                                    Case "B"
                                        myApp.Scalars("FlRaTS").Value("lb/h") = temp1
                                End Select
                            End If
                        Else
                            If myApp.Scalars("FlRaAirSide").szValue = "" Then
                                Select Case sFlowUnitFromInput(lngI)
                                    Case "S", "M"
                                        myApp.Scalars("FlRaAirSide").Value("kg/h") = temp1
                                    Case "B"
                                        myApp.Scalars("FlRaAirSide").Value("lb/h") = temp1
                                End Select
                            End If
                        End If
                    End If


                    ' The flag read from columns 45 to 54 of the 202 record goes to the per-stream
                    ' array for Aple, Fire and PlateFin. For Tasc and Acol it goes to the scalar
                    ' for slot 1 or the scalar for every other slot.
                    If myApp.Name = "Aple" Or myApp.Name = "Fire" Or myApp.Name = "PlateFin" Then
                        myApp.Arrays(sNEL40ArrayCompSpec).Values(lngI, "") = iMassMoleFlag(lngI)
                    Else
                        If lngI = 1 Then
                            myApp.Scalars(sAcolNEL40ArrayKeywords).Value("") = iMassMoleFlag(lngI)
                        Else
                            myApp.Scalars(sAcolCompSpcName).Value("") = iMassMoleFlag(lngI)
                        End If
                    End If
                End If
            Next
        End If

        ' Only the first letter of the geometry unit text counts: S selects unit set 2, B set 1, M
        ' set 3. Any other letter leaves the unit set unchanged, and SetUom is skipped when the
        ' set already matches.
        Select Case Mid(sUOMFromGeomInput, 1, 1)
            Case "S"
                If myApp.UomSet <> 2 Then
                    myApp.SetUom(2)
                End If
            Case "B"
                If myApp.UomSet <> 1 Then
                    myApp.SetUom(1)
                End If
            Case "M"
                If myApp.UomSet <> 3 Then
                    myApp.SetUom(3)
                End If
        End Select
        ' CheckData runs after all keyword writes and the unit change, so it sees the final
        ' imported values.
        myApp.CheckData(False)

        LoadHTFSFile = myApp
        ' The result was already assigned, so clearing the local variable does not affect what the
        ' caller receives.
        myApp = Nothing

SimpleExit:
    End Function

    ''' <summary>
    ''' Finds the compound named Symb under the case whose NAME equals streamSource in the first
    ''' MainRoot below thermalElem. On a match it sets HypID from the compound's ZenrevikID
    ''' attribute and MW from GetMWForCompound, then returns True. It returns False, leaving HypID
    ''' and MW unchanged, when there is no MainRoot, no such case, no CompoundCollection or no
    ''' matching compound.
    ''' </summary>
    Private Function GetZenrevikIDandMW(ByRef Symb As String, ByRef thermalElem As XElement, ByRef HypID As String, ByRef MW As String, ByRef streamSource As String) As Boolean

        Dim tName As String
        Dim thermoDefElem As XElement
        Dim caseNum As Short
        Dim iCase As Short

        'Loops through the COMThermoCompound Database
        Try
            Dim thermoDefElems = _
                From elem In thermalElem.Descendants() _
                Where elem.Name.LocalName = "MainRoot" _
                Select elem

            ' First throws when no MainRoot exists; the empty Catch leaves thermoDefElem as
            ' Nothing and the function returns False.
            thermoDefElem = thermoDefElems.First()
        Catch e As Exception

        End Try

        If Not thermoDefElem Is Nothing Then
            caseNum = CShort(thermoDefElem.Attribute("CASES").Value)

            ' Cases are named Case0 up to CASES minus 1, and each one must exist or First throws.
            For iCase = 0 To caseNum - 1
                Dim thermoDefCases = _
                From elem In thermoDefElem.Elements() _
                Where elem.Name.LocalName = "Case" + Format(iCase) _
                Select elem

                Dim thermoDefCaseElem = thermoDefCases.First()
                Dim thermoDefCaseName As String = thermoDefCaseElem.Attribute("NAME").Value
                If thermoDefCaseName = streamSource Then

                    Dim compoundCollection As XElement = Nothing

                    Try
                        Dim thermoCompCollElems = _
                         From elem In thermoDefCaseElem.Elements() _
                         Where elem.Name.LocalName = "CompoundCollection" _
                         Select elem

                        ' A matching case without a CompoundCollection is skipped, and the search
                        ' moves on to later cases.
                        compoundCollection = thermoCompCollElems.First()
                    Catch e As Exception

                    End Try


                    If compoundCollection Is Nothing = False Then
                        Dim compoundElems = _
                          From elem In compoundCollection.Elements() _
                          Where elem.Name.LocalName = "Compound" _
                          Select elem


                        For Each compoundElem In compoundElems
                            tName = compoundElem.Attribute("Name").Value

                            ' Names are compared exactly, so a symbol differing only in case is
                            ' not found.
                            If tName = Symb Then
                                HypID = compoundElem.Attribute("ZenrevikID").Value
                                MW = GetMWForCompound(compoundElem)
                                Return True
                            End If
                        Next

                    End If
                End If
            Next
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the weight from the PropertyContent CONTENT attribute of the first FixedProperty
    ''' whose NAME is MW, reformatted through CIntlSafeDbl. If the compound has no such property,
    ''' the loop ends without a Return and the result is Nothing.
    ''' </summary>
    Private Function GetMWForCompound(ByRef CompoundElem As XElement) As String
        Dim mw As String
        Dim fixedPropElems = _
     From elem In CompoundElem.Elements() _
     Where elem.Name.LocalName = "FixedProperty" _
     Select elem

        For Each fixedPropElem In fixedPropElems
            Dim fixedPropName = fixedPropElem.Attribute("NAME").Value


            If (fixedPropName = "MW") Then
                Dim propertyContentElems = _
                      From elem In fixedPropElem.Elements() _
                      Where elem.Name.LocalName = "PropertyContent" _
                      Select elem


                Dim propertyContentAttr = propertyContentElems.First().Attribute("CONTENT")
                mw = propertyContentAttr.Value 'need to strip off the MolWt so e+2 string is preserved


                ' The slice drops the first six and the last two characters; a 14-character
                ' CONTENT keeps the six characters from position 7.
                mw = Mid$(mw, 7, Len(mw) - 8)

                Return CIntlSafeConversion.CIntlSafeDbl(mw).ToString()

            End If

        Next
    End Function
    ''' <summary>
    ''' For iNEL40 from 1 to 40, returns the name at that position in the fixed list. Both callers
    ''' in this module check that range before calling.
    ''' </summary>
    Public Function BJACComponentFromNEL40(ByRef iNEL40 As Short) As String
        Dim MyComps(40), FindItem As String

        MyComps(1) = "Water"
        MyComps(2) = "Air"
        MyComps(3) = "Hydrogen"
        MyComps(4) = "Helium-4"
        MyComps(5) = "Nitrogen"
        MyComps(6) = "Oxygen"
        MyComps(7) = "Chlorine"
        MyComps(8) = "Argon"
        MyComps(9) = "Ammonia"
        MyComps(10) = "Hydrogen chloride"
        MyComps(11) = "Hydrogen sulfide"
        MyComps(12) = "Carbon monoxide"
        MyComps(13) = "Carbon dioxide"
        MyComps(14) = "Sulfur dioxide"
        MyComps(15) = "Methane"
        MyComps(16) = "Ethane"
        MyComps(17) = "Propane"
        MyComps(18) = "n-Butane"
        MyComps(19) = "Isobutane"
        MyComps(20) = "n-Pentane"
        MyComps(21) = "n-Hexane"
        MyComps(22) = "n-Heptane"
        MyComps(23) = "n-Octane"
        MyComps(24) = "n-Nonane"
        MyComps(25) = "n-Decane"
        MyComps(26) = "Ethylene"
        MyComps(27) = "Propylene"
        MyComps(28) = "1-Butene"
        MyComps(29) = "1,3-Butadiene"
        MyComps(30) = "Cyclohexane"
        MyComps(31) = "Benzene"
        MyComps(32) = "Toluene"
        MyComps(33) = "Methanol"
        MyComps(34) = "Ethanol"
        MyComps(35) = "Ethylene glycol"
        MyComps(36) = "Refrigerant 12"
        MyComps(37) = "Refrigerant 13"
        MyComps(38) = "Refrigerant 22"
        MyComps(39) = "Refrigerant 113"
        MyComps(40) = "Refrigerant 114"

        ' Only positive numbers index the list; a number above 40 would be outside the array.
        If iNEL40 > 0 Then
            FindItem = MyComps(iNEL40)
        Else
            Select Case FindItem
                Case "H2O", "WATER", "STEAM"
                    FindItem = MyComps(1)
                Case "LUFT", "AIR"
                    FindItem = MyComps(2)
                Case "H2", "HYDROgen"
                    FindItem = MyComps(3)
                Case "HE", "HELIUm"
                    FindItem = MyComps(4)
                Case "N2", "NITROgen"
                    FindItem = MyComps(5)
                Case "O2", "OXYGEn"
                    FindItem = MyComps(6)
                Case "CL2", "CHLORine"
                    FindItem = MyComps(7)
                Case "AR", "ARGON"
                    FindItem = MyComps(8)
                Case "NH3", "AMMONia"
                    FindItem = MyComps(9)
                Case "HCL", "HCHLOride"
                    FindItem = MyComps(10)
                Case "H2S", "HSULPhide"
                    FindItem = MyComps(11)
                Case "CO", "CMONOxide"
                    FindItem = MyComps(12)
                Case "CO2", "CDIOXide"
                    FindItem = MyComps(13)
                Case "SO2", "SDIOXide "
                    FindItem = MyComps(14)
                Case "CH4", "METHAne"
                    FindItem = MyComps(15)
                Case "C2H6", "ETHANe"
                    FindItem = MyComps(16)
                Case "C3H8", "PROPAne"
                    FindItem = MyComps(17)
                Case "C4H10", "BUTANe"
                    FindItem = MyComps(18)
                Case "CH(CH3)3", "ISOBUtane"
                    FindItem = MyComps(19)
                Case "C5H12", "PENTAne"
                    FindItem = MyComps(20)
                Case "C6H14", "HEXANe"
                    FindItem = MyComps(21)
                Case "C7H16", "HEPTANe"
                    FindItem = MyComps(22)
                Case "C8H18", "OCTANe"
                    FindItem = MyComps(23)
                Case "C9H20", "NONANe"
                    FindItem = MyComps(24)
                Case "C10H22", "DECANe"
                    FindItem = MyComps(25)
                Case "C2H4", "ETHYLene", "ETHENe"
                    FindItem = MyComps(26)
                Case "C3H6", "PROPEne", "PROPYlene"
                    FindItem = MyComps(27)
                Case "C4H8", "BUTENe", "BUT-1-ene"
                    FindItem = MyComps(28)
                Case "C4H6", "BUTADiene", "BUTA-1,3-diene"
                    FindItem = MyComps(29)
                Case "C6H12", "CYCLOhexane", "C-HEXane"
                    FindItem = MyComps(30)
                Case "C6H6", "BENZEne"
                    FindItem = MyComps(31)
                Case "C7H8", "TOLUEne"
                    FindItem = MyComps(32)
                Case "CH3OHMEOH", "METHOl"
                    FindItem = MyComps(33)
                Case "C2H5OHETOH", "ETHOL", "ALCOHol"
                    FindItem = MyComps(34)
                Case "C2H6O2", "ETHGLycol", "GLYCOl"
                    FindItem = MyComps(35)
                Case "CCL2F2", "R12"
                    FindItem = MyComps(36)
                Case "CCLF3", "R13"
                    FindItem = MyComps(37)
                Case "CCLF2H", "R22"
                    FindItem = MyComps(38)
                Case "C2CL3F3", "R113"
                    FindItem = MyComps(39)
                Case "C2CL2F4", "R114"
                    FindItem = MyComps(40)
                Case Else
                    FindItem = ""
            End Select
        End If
        BJACComponentFromNEL40 = FindItem
    End Function

    ''' <summary>
    ''' Scans the deck's 200-series records and fills, for each stream number, the composition
    ''' values, the flow-unit text and the mass or mole flag. A 201 record starts a data section, a
    ''' 202 record names the stream, and 203 records carry the values. Scanning stops at the first
    ''' FINI, CHAN or EXEC record. sCompList receives only a heading string.
    ''' </summary>
    Public Function ParseInputForComposition(ByVal sProgramName As String, ByRef colInputFile As List(Of String), _
                                             ByRef sCompList As String, ByRef colCompositions() As List(Of Object), _
                                             ByRef sFlowUnit() As String, ByRef iMassMolar() As Short) As Integer
        sProgramName = sProgramName.ToUpperInvariant()

        Dim sRecord As String
        Dim counter As Short
        Dim iSectionNum As Short
        Dim InputStr, sFluidType As String
        Dim trStartFound, DataSectionFound As Boolean
        Dim AcolType As Short
        Dim iTrainSectionNum As Short
        Dim k As Short
        Dim iStream As Short
        Dim tokens1() As String

        ' Each stream gets a fresh list, so the caller can loop over all 20 even when the deck
        ' names fewer streams.
        For iStream = 1 To G_NUM_STREAMS
            colCompositions(iStream) = New List(Of Object)
        Next
        sCompList = "PROCESSING CDATA for Composition"
        For counter = 0 To colInputFile.Count - 1
            sRecord = colInputFile.Item(counter)

            ' Comment lines starting with an asterisk, and lines starting with two spaces, set the
            ' section to -1 so they match none of the cases below.
            If (Mid$(Trim$(sRecord), 1, 1) = "*") Or (Mid$(sRecord, 1, 2) = "  ") Then
                iSectionNum = -1

            ElseIf Mid$(Trim$(sRecord), 1, 5) = "START" Then
                iSectionNum = 0
                iTrainSectionNum = -1
                ' The code here uses IndexOf instead of checking for End of line, that way we can capture the start fix
                ' correctly.
                If sRecord.IndexOf("FIX", StringComparison.OrdinalIgnoreCase) < 0 Then
                    ' Once set, this stays True for the rest of the scan and makes 202 records
                    ' read the stream number from column 5 alone rather than columns 5 to 14.
                    trStartFound = True
                End If

            ElseIf (Mid$(Trim$(sRecord), 1, 4) = "FINI") Or (Mid$(Trim$(sRecord), 1, 4) = "CHAN") Or (Mid$(Trim$(sRecord), 1, 4) = "EXEC") Then

                Exit For
            Else
                sRecord = Trim$(sRecord)
                ' Val reads the leading section number, so "203  0.5 0.5" gives 203. A record
                ' without a leading number gives 0, which becomes -1 and is ignored.
                iSectionNum = Val(Mid$(sRecord, 1, 3))
                If iSectionNum = 0 Then
                    iSectionNum = -1
                End If
            End If
            If iSectionNum < 300 Then
                Select Case iSectionNum
                    Case 201
                        ' The 201 record is kept because the flow-unit text following PROC is read
                        ' from it when the 202 record arrives.
                        InputStr = sRecord
                        DataSectionFound = True
                    Case 202


                        If sProgramName = "ACOL" Then
                            If trStartFound Then
                                ' Acol letters T and X map to streams 1 and 2. The Mid$ statement
                                ' rewrites only the local copy of the record.
                                If Trim(Mid$(sRecord, 5, 1)) = "T" Then    'the older files as per the input manual
                                    AcolType = 1
                                    Mid$(sRecord, 5, 1) = "1"
                                ElseIf Trim(Mid$(sRecord, 5, 1)) = "X" Then    'the older files as per the input manual
                                    AcolType = 2
                                    Mid$(sRecord, 5, 1) = "2"
                                Else
                                    AcolType = Val(Trim(Mid$(sRecord, 5, 1))) 'the newer files
                                End If

                            Else
                                If Trim(Mid$(sRecord, 5, 10)) = "T" Then    'the older files as per the input manual
                                    AcolType = 1
                                    Mid$(sRecord, 5, 10) = "1         "
                                ElseIf Trim(Mid$(sRecord, 5, 10)) = "X" Then    'the older files as per the input manual
                                    AcolType = 2
                                    Mid$(sRecord, 5, 10) = "2         "
                                Else
                                    AcolType = Val(Trim(Mid$(sRecord, 5, 10))) 'the newer files
                                End If
                            End If

                        ElseIf sProgramName = "FRAN" Then
                            AcolType = 1
                        Else

                            If trStartFound Then
                                AcolType = Val(Trim(Mid$(sRecord, 5, 1)))

                            Else
                                AcolType = Val(Trim(Mid$(sRecord, 5, 10)))
                            End If
                            Select Case sProgramName
                                Case "PIPE"
                                ' A stream number above 2 for these programs, or above 20 for
                                ' PlateFin and Fire, clears DataSectionFound so the 203 records
                                ' that follow are skipped.
                                Case "ACOL", "FRAN", "TASC", "MECHX"
                                    If AcolType > 2 Then DataSectionFound = False
                                Case "PLATEFIN", "FIRE"
                                    If AcolType > 20 Then DataSectionFound = False
                            End Select

                        End If


                        'Next section handles Properties, MWs and/or Flashing Stream Composition
                        '   for multiple streams inside a section
                        k = InStr(UCase(InputStr), "PROC")
                        ' k is where PROC starts in the 201 record, and the unit text begins five
                        ' characters later. For example, "201 PROC S" gives "S".
                        sFluidType = Trim(Mid(InputStr, k + 5))
                        ' A stream number of 0 or less records no unit or flag; it also blocks the
                        ' 203 records, which require a positive stream.
                        If AcolType > 0 Then
                            sFlowUnit(AcolType) = sFluidType
                            iMassMolar(AcolType) = Val(Trim$(Mid$(sRecord, 45, 10)))   '1=mass flow, 2=Mole flow
                        End If

                    Case 203
                        If DataSectionFound And AcolType > 0 Then
                            sRecord = Trim$(sRecord)
                            ' The replacements shrink runs of spaces so that one space separates
                            ' tokens; "203    1.5  2" becomes "203 1.5 2".
                            sRecord = Replace(sRecord, "    ", " ")
                            sRecord = Replace(sRecord, "   ", " ")
                            sRecord = Replace(sRecord, "  ", " ")
                            sRecord = Replace(sRecord, "  ", " ")
                            tokens1 = Split(sRecord, " ")
                            ' Starting at index 1 skips the section number in token 0. Only
                            ' numeric tokens are added, as strings, to the current stream's list.
                            For iStream = 1 To UBound(tokens1)
                                If IsNumeric(tokens1(iStream)) Then colCompositions(AcolType).Add(tokens1(iStream))
                            Next
                        End If
                End Select
            End If
        Next
    End Function

    ''' <summary>
    ''' Scans the deck's 300-series and 400-series records and collects component names per stream,
    ''' built from component numbers through BJACComponentFromNEL40. Each recognised component and
    ''' each unrecognised lookup add a line to sCompList. Scanning stops at the first FINI, CHAN or
    ''' EXEC record, and records with other section numbers are ignored.
    ''' </summary>
    Public Function ParseInputForNEL40(ByVal sProgramName As String, ByRef colInputFile As List(Of String), _
                                       ByRef sCompList As String, ByRef colComponents() As List(Of String)) As Integer
        Dim sRecord As String
        Dim counter As Short
        Dim iSectionNum As Short
        Dim InputStr As String
        Dim trStartFound, DataSectionFound As Boolean
        Dim AcolType As Short
        Dim iTrainSectionNum, iStartPos As Short
        Dim bStreamHasComponents As Boolean

        Dim iStream, iTrainNum As Short
        Dim iCompCount, iSectCompCount As Short
        Dim iNEL40 As Short

        Dim iCompNumTotal(G_NUM_STREAMS) As Short
        Dim iCompNumbrInSect(G_NUM_STREAMS) As Short
        Dim iSectionNumbrInSect(G_NUM_STREAMS) As Short
        Dim errMsg As String

        sProgramName = sProgramName.ToUpperInvariant()

        ' Fresh lists for every stream let the caller loop over all 20 slots even when only some
        ' appear in the deck.
        For iStream = 1 To G_NUM_STREAMS
            colComponents(iStream) = New List(Of String)
        Next
        sCompList = "PROCESSING CDATA"
        For counter = 0 To colInputFile.Count - 1
            sRecord = colInputFile.Item(counter)

            If (Mid$(Trim$(sRecord), 1, 1) = "*") Or (Mid$(sRecord, 1, 2) = "  ") Then
                iSectionNum = -1

            ElseIf Mid$(Trim$(sRecord), 1, 5) = "START" Then
                iSectionNum = 0
                iTrainSectionNum = -1
                ' The code here uses IndexOf instead of checking for End of line, that way we can capture the start fix
                ' correctly.
                If sRecord.IndexOf("FIX", StringComparison.OrdinalIgnoreCase) < 0 Then
                    trStartFound = True
                End If

            ElseIf (Mid$(Trim$(sRecord), 1, 4) = "FINI") Or (Mid$(Trim$(sRecord), 1, 4) = "CHAN") Or (Mid$(Trim$(sRecord), 1, 4) = "EXEC") Then

                Exit For
            Else
                sRecord = Trim$(sRecord)
                iSectionNum = Val(Mid$(sRecord, 1, 3))
                If iSectionNum = 0 Then
                    iSectionNum = -1
                End If

            End If


            If iSectionNum < 300 Then
            ElseIf iSectionNum < 307 Then 'init case data to no data
                Select Case iSectionNum
                    Case 301
                        InputStr = sRecord
                        ' A 301 record opens a component data section, and the 302 records after
                        ' it name the stream and may carry a component.
                        DataSectionFound = True
                        iCompCount = 0
                        iSectCompCount = 0


                    Case 302
                        If sProgramName = "ACOL" Then
                            ' Acol letters T and G map to streams 1 and 2; any other value is read
                            ' as a stream number.
                            If Trim(Mid$(sRecord, 5, 10)) = "T" Then
                                AcolType = 1
                                Mid$(sRecord, 5, 10) = "         1"
                            ElseIf Trim(Mid$(sRecord, 5, 10)) = "G" Then
                                AcolType = 2
                                Mid$(sRecord, 5, 10) = "         2"
                            Else
                                AcolType = Val(Trim(Mid$(sRecord, 5, 10)))
                            End If

                        Else
                            AcolType = Val(Trim(Mid$(sRecord, 5, 10)))
                            ' For PIPE the section is skipped beyond stream 1, or when COMP or
                            ' MIXT appears in the first ten characters of the 301 record.
                            Select Case sProgramName
                                Case "PIPE"
                                    If AcolType > 1 Then DataSectionFound = False
                                    If InStr(Mid(InputStr, 1, 10), "COMP") > 0 Then DataSectionFound = False
                                    If InStr(Mid(InputStr, 1, 10), "MIXT") > 0 Then DataSectionFound = False
                                Case "ACOL", "FRAN", "TASC", "MECHX"
                                    If AcolType > 2 Then DataSectionFound = False
                                Case "PLATEFIN", "FIRE"
                                    If AcolType > 20 Then DataSectionFound = False
                            End Select

                        End If
                        If DataSectionFound And AcolType > 0 Then

                            ' Only the first 302 record seen for each stream across the whole deck
                            ' is checked for a component.
                            iSectionNumbrInSect(AcolType) = iSectionNumbrInSect(AcolType) + 1
                            If iSectionNumbrInSect(AcolType) = 1 Then
                                ' A value of 3 in columns 35 to 44 marks a component record, and
                                ' columns 45 to 54 hold its number; numbers outside 1 to 40 only
                                ' add a lookup line to sCompList.
                                If Val(LTrim$(RTrim$(Mid$(sRecord, 35, 10)))) = 3 Then 'found a component...
                                    iNEL40 = Val(LTrim$(RTrim$(Mid$(sRecord, 45, 10))))
                                    'test to see if found component is in the bjac databases
                                    If iNEL40 >= 1 And iNEL40 <= 40 Then
                                        errMsg = "Found " & BJACComponentFromNEL40(iNEL40) & " in stream " & CStr(AcolType)
                                        sCompList = sCompList & vbCrLf & errMsg
                                        colComponents(AcolType).Add(BJACComponentFromNEL40(iNEL40))
                                    Else
                                        errMsg = "Looking for components in component data for stream " & CStr(AcolType)
                                        sCompList = sCompList & vbCrLf & errMsg
                                    End If
                                End If
                            End If
                        End If
                End Select
            ElseIf iSectionNum < 350 Then
            ElseIf iSectionNum < 400 Then
            ElseIf iSectionNum < 405 Then
                Select Case iSectionNum
                    Case 401
                        InputStr = sRecord
                        ' Each 401 record starts the next train, numbered from 1, and re-arms
                        ' InputStr so that the first 402 record after it is examined.
                        iTrainNum = iTrainNum + 1
                        iStartPos = iTrainNum
                        iCompNumbrInSect(iTrainNum) = 0
                        bStreamHasComponents = True
                    Case 402
                        iCompNumbrInSect(iTrainNum) = iCompNumbrInSect(iTrainNum) + 1

                        'AcolType is really the stream numbr in the section
                        If sProgramName = "ACOL" Then
                            If Trim(Mid$(sRecord, 5, 10)) = "T" Then
                                AcolType = 1
                                Mid$(sRecord, 5, 10) = "         1"
                            ElseIf Trim(Mid$(sRecord, 5, 10)) = "G" Then
                                AcolType = 2
                                Mid$(sRecord, 5, 10) = "         2"
                            Else
                                AcolType = Val(Trim(Mid$(sRecord, 5, 10)))
                            End If

                        Else
                            AcolType = Val(LTrim$(RTrim$(Mid$(sRecord, 5, 10))))
                            If AcolType > 20 Or AcolType < 1 Then
                                ' A non-Acol stream number outside 1 to 20 blocks the following
                                ' 402 records until the next 401 record.
                                bStreamHasComponents = False

                            End If
                        End If

                        If bStreamHasComponents Then
                            iCompNumTotal(AcolType) = iCompNumTotal(AcolType) + 1
                            ' Clearing InputStr after the first 402 record means each 401 record
                            ' yields at most one component.
                            If InputStr <> "" Then 'found beginning composition record
                                'check for the component data
                                If Val(LTrim$(RTrim$(Mid$(sRecord, 35, 10)))) = 3 Then 'found a component...
                                    iNEL40 = Val(LTrim$(RTrim$(Mid$(sRecord, 45, 10))))

                                    ' As in the 302 records, numbers outside 1 to 40 are not added.
                                    If iNEL40 >= 1 And iNEL40 <= 40 Then
                                        errMsg = "Found " & BJACComponentFromNEL40(iNEL40) & " in stream " & CStr(AcolType)
                                        sCompList = sCompList & vbCrLf & errMsg
                                        colComponents(AcolType).Add(BJACComponentFromNEL40(iNEL40))
                                    End If
                                End If
                                InputStr = ""
                            End If
                        End If
                End Select
            ElseIf iSectionNum < 500 Then
            End If

        Next

    End Function
    ''' <summary>
    ''' Sets sGeomUnits from the first 101 record, taking the text five characters after the start
    ''' of GEOM. Scanning stops at that record or at the first FINI, CHAN or EXEC record, and
    ''' sGeomUnits is untouched if no 101 record comes first.
    ''' </summary>
    Public Function ParseInputForUnits(ByVal sProgramName As String, ByRef colInputFile As List(Of String), _
                                       ByRef sGeomUnits As String) As Integer
        sProgramName = sProgramName.ToUpperInvariant()
        Dim sRecord As String
        Dim j As Short

        Dim counter As Short
        Dim iSectionNum As Short
        Dim iTrainSectionNum As Short
        Dim trStartFound As Boolean
        Dim sFluidType As String

        For counter = 0 To colInputFile.Count - 1
            sRecord = colInputFile.Item(counter)

            If (Mid$(Trim$(sRecord), 1, 1) = "*") Or (Mid$(sRecord, 1, 2) = "  ") Then
                iSectionNum = -1

            ElseIf Mid$(Trim$(sRecord), 1, 5) = "START" Then
                iSectionNum = 0
                iTrainSectionNum = -1

                'The code here uses IndexOf instead of checking for End of line, that way we can capture the start fix correctly.
                If sRecord.IndexOf("FIX", StringComparison.OrdinalIgnoreCase) < 0 Then
                    trStartFound = True
                End If

            ElseIf (Mid$(Trim$(sRecord), 1, 4) = "FINI") Or (Mid$(Trim$(sRecord), 1, 4) = "CHAN") Or (Mid$(Trim$(sRecord), 1, 4) = "EXEC") Then

                Exit For
            Else
                sRecord = Trim$(sRecord)
                iSectionNum = Val(Mid$(sRecord, 1, 3))
                If iSectionNum = 0 Then
                    iSectionNum = -1
                End If
            End If
            If iSectionNum = 101 Then
                j = InStr(UCase(sRecord), "GEOM")
                ' For "101 GEOM S", GEOM starts at position 5, so the unit text starts at position
                ' 10 and is "S".
                sFluidType = Trim(Mid(sRecord, j + 5))
                sGeomUnits = sFluidType
                Exit For
            End If
        Next

    End Function

End Module
