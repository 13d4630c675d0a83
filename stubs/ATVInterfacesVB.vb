' Stand-in for the outside contract libraries ATVInterfacesVB, ATVINTERFACESLib and ATVInterfaces:
' the interfaces that this project's classes implement or call, and the enumerations they name.
' Written from this project's own classes and callers.

Namespace ATVINTERFACESLib
    Public Interface IATVObject
        Function GetProperty(ByVal Name As String) As Object
        Sub SetProperty(ByVal Name As String, ByVal Value As Object)
    End Interface

    Public Interface IATVPersistence
        Sub LoadFromXMLString(ByVal XMLString As String)
        Function SaveToXMLString() As String
    End Interface

    Public Interface ATVPersistence
        Inherits IATVPersistence
    End Interface

End Namespace

Namespace ATVInterfaces
    Public Interface IMonitor
        Property ATVService() As Object
    End Interface

End Namespace

Namespace ATVInterfacesVB
    Public Enum ATVCategory
        aGroupGC = 0
    End Enum

    ' Sources fall in four kinds, as saved files name them: Default (0), User (1), Calculated (2)
    ' and Simulator (3); the other names are spellings of these.
    Public Enum ATVDataSource
        adCalculated = 2
        adDefault = 0
        adDefaultTor = 0
        adImportedTor = 3
        adInputTor = 1
        adOutputTor = 2
        adsClear = 0
        ADSDefault = 0
        adSimulator = 3
        adsMethodAssigned = 2
        ADSUser = 1
        adUser = 1
        ATVConstructor = 0
        ATVDataSource_fromInside = 2
        ATVDataSource_fromOutside = 1
        atvDataSourceBlank = 0
        atvDataSourceUser = 1
        atvDefault = 0
        ATVDS_DEFAULT = 0
        atvDSInput = 1
        atvDSNotSet = 0
        ATVEmpty = 0
        atvInput = 1
        atvModel = 2
        atvOptional = 0
        ATVPropertyDefault = 0
        atvSourceComputed = 2
        atvSourceDefault = 0
        ATVSourceNone = 0
        atvUser = 1
        atvUserDefined = 1
        ATVUserInput = 1
        dsUser = 1
        eATVLocal = 1
        eATVTransfer = 3
        SOURCE_AUTO = 0
        Source_user = 1
        SOURCE_USER_CALC = 2
    End Enum

    Public Enum ATVEngineStatus
        adEngineCalculated = 0
        adEngineDisabled = 1
        adEngineError = 2
        adEngineHidden = 3
        adEngineOptional = 4
        adEngineReadOnly = 5
        adEngineRequired = 6
        adEngineWarning = 7
        atvCOMPLETE = 8
        ATVEngineStatusDefault = 9
        atvENotAvailable = 10
        Empty = 11
        ErrorGenerico = 12
        None = 13
        NotUsed = 14
        OK = 15
        [ReadOnly] = 16
        Required = 17
        Warning = 18
    End Enum

    Public Enum ATVNodeIndex
        EngineError = 0
    End Enum

    Public Enum ATVResultStatus
        ATVResultStatusNothing = 0
    End Enum

    Public Enum ATVStartUpMode
        ATVUnitDisabled = 0
        ATVUnitNotUsed = 1
    End Enum

    Public Enum ATVStatus
        ATVAppStatusInput = 0
    End Enum

    Public Enum ATVSystemOfUnits
        CGS = 0
        CGSEnglish = 1
        EnglishExtended = 2
        Metric = 3
        MetricBar = 4
        SI = 5
        SIBar = 6
        SystemEnglish = 7
        SystemMetric = 8
    End Enum

    Public Enum ATVUomType
        SI = 9
    End Enum

    Public Enum ATVVariableCategory
        ATVVariableCategoryInput = 0
    End Enum

    ' A variable's kind as the file writers compare it with a variable's Category, whose codes
    ' follow modCommon.AtvDataType (PQ, list, numeric, string, boolean, vocabulary).
    Public Enum ATVVariableType
        VTNumeric = 0
        VTDropList = 1
        VTLongInteger = 2
        VTSingleLine = 3
        VTBoolean = 4
        VTText = 5
    End Enum

    ' The display codes ATVApp.Connect gives cells that hold no variable: caption cells 1 (input)
    ' and 2 (result), drawing cells 3 and 4, label lists 100 (down the rows) and 200 (across the
    ' columns). CT_NAME_VALUE is given by no caller here; 5 keeps it apart.
    Public Enum ExcelCellTypeENM
        CT_DRAWING = 3
        CT_DRAWINGEX = 4
        CT_LIST_NAME_VALUE = 100
        CT_LIST_VALUE_INCOLS = 200
        CT_NAME = 1
        CT_NAME_VALUE = 5
        CT_VALUE = 2
    End Enum

    Public Enum atvUOMRow
        atvUOMSI = 9
    End Enum

    Public Enum eCategory
        DUAL = 0
        INTEGER1 = 1
        LOGICAL1 = 2
        [SINGLE] = 3
        STRING1 = 4
        STRINGCONSTANT = 5
    End Enum

    ' Engine unit sets, numbered as the unit table BJACUOM's columns after the category (the
    ' .BJT writers read column set + 1): 1 for Hetran-type engines, 2 for Tasc-type engines.
    Public Enum eUOMS
        SI = 1
        Metric = 2
        English = 3
    End Enum

    Public Interface IATVApp
        Delegate Sub DataCheckedEventHandler()
        Delegate Sub ExcelSheetChangedEventHandler()
        Delegate Sub GetPropertiesEventHandler(ByRef Cancel As Boolean)
        Delegate Sub InputChangeEventHandler()
        Delegate Sub NewRunMessageEventHandler(ByVal Msg As String)
        Delegate Sub RunFinishedEventHandler()
        Delegate Sub RunStartedEventHandler()
        Delegate Sub SignalSimulatorInputChangedEventHandler()
        Delegate Sub SignalSubCleanUpStartedEventHandler()
        Delegate Sub UnitUpdatedEventHandler(ByVal Unit As Short)
        ReadOnly Property APropInterface() As Object
        Property ATVBrowser() As Object
        Sub AddBrowser(ByVal myBrowser As Object)
        ReadOnly Property Arrays() As ATVInterfacesVB.IATVArrays
        Function AsyncCheckData(Optional ByVal SuppressEvents As Boolean = False) As Integer
        Sub CCheckArrayElement(ByVal Element As Short, ByVal NumMustBeTrue As Short, ByVal Var1 As String, Optional ByVal Var2 As String = "", Optional ByVal Var3 As String = "", Optional ByVal Var4 As String = "", Optional ByVal Var5 As String = "", Optional ByVal Var6 As String = "", Optional ByVal Var7 As String = "", Optional ByVal Var8 As String = "")
        ReadOnly Property CanRun() As Boolean
        Function CheckData(Optional ByVal SuppressEvents As Boolean = False) As Integer
        Property CheckDataAction() As System.Action
        Sub ClearSheetGear(ByRef sheet As Object, ByVal sheetID As String)
        Sub ClearSheetGear(ByRef sheet As Object, ByVal sheetID As String, ByVal comments As Dictionary(Of String, String))
        Sub ClearTemp()
        Sub ConvertCellToLabel(ByRef xlRanges As Object)
        Function CopyComponentNamesAndFormulas(ByRef Stream As Short) As Integer
        Event DataChecked As ATVInterfacesVB.IATVApp.DataCheckedEventHandler
        Property DefaultPlotCategories() As String
        Sub DeleteField(ByRef xlRanges As Object)
        Property DetectInputChanges() As Boolean
        Sub DisplayDrawing(ByVal hWnd As Integer, ByVal DrawingID As Integer)
        Property DoCheck() As Boolean
        ReadOnly Property DoesAgree() As Boolean
        Sub EnableControl(ByVal formname As String, Optional ByVal ControlName As String = "", Optional ByVal TabIndex As Short = -1, Optional ByVal New_Value As Boolean = True)
        Property EnableExcel() As Boolean
        Property EnableExcelChange() As Boolean
        Sub EnablePrintForm(ByVal VBFormName As String, Optional ByVal ContainerName As String = "", Optional ByRef Value As Boolean = True)
        Property EnableRun() As Boolean
        Property Engine() As ATVInterfacesVB.IEDREngine
        Event ExcelSheetChanged As ATVInterfacesVB.IATVApp.ExcelSheetChangedEventHandler
        Function ExportToDXF(Optional ByVal DrawingID As Integer = 0, Optional ByVal DXFFileName As String = "") As Boolean
        Sub FireForeignAction(ByVal code As Integer)
        Sub FlowrateCalc(ByVal Item As Short, ByVal Side As String)
        Function GetArray(ByVal VarName As String, Optional ByVal IsScalar As Boolean = False) As ATVInterfacesVB.IATVArray
        Function GetCalculationMessage(ByVal Index As Short) As String
        Function GetCalculationMessageWithGroupname(ByVal Index As Integer, ByRef groupname As String) As String
        Function GetCaption(ByVal VarName As String, Optional ByVal bIsResult As Boolean = False) As Object
        Function GetControlEnabled(ByVal formname As String, Optional ByVal ControlName As String = "", Optional ByVal TabIndex As Short = -1) As Boolean
        Function GetDescription(ByVal VarName As String, Optional ByVal bIsResult As Boolean = False) As Object
        Function GetLabel(ByVal LabelName As String) As Object
        Function GetPreviousScalar(ByVal pApp As ATVInterfacesVB.IATVApp, ByVal VarName As String, ByVal ElementInArray As Integer) As ATVInterfacesVB.IATVScalar
        Function GetPrintableNodes() As ATVInterfacesVB.IclsPrintNodes
        Event GetProperties As ATVInterfacesVB.IATVApp.GetPropertiesEventHandler
        Function GetRecapArray(ByVal VarName As String) As ATVInterfacesVB.IATVArray
        Function GetResultArray(ByVal VarName As String, Optional ByVal IsScalar As Boolean = False) As ATVInterfacesVB.IATVArray
        Function GetResultScalar(ByVal VarName As String, Optional ByVal Element As Integer = 0) As ATVInterfacesVB.IATVScalar
        Function GetScalar(ByVal VarName As String, Optional ByVal Element As Integer = 0) As ATVInterfacesVB.IATVScalar
        ReadOnly Property HasResults() As Boolean
        Sub HideDatasetTab(ByVal formname As String, ByVal DataSet As Short, Optional ByVal ControlName As String = "", Optional ByVal TabIndex As Short = -1, Optional ByVal New_Value As Boolean = True)
        Sub HideTab(ByVal formname As String, Optional ByVal ControlName As String = "", Optional ByVal TabIndex As Short = -1, Optional ByVal New_Value As Boolean = True)
        Event InputChange As ATVInterfacesVB.IATVApp.InputChangeEventHandler
        Property IsActive() As Boolean
        ReadOnly Property IsComplete() As Boolean
        Property IsConnectedToSimulators() As Boolean
        Property IsDirty() As Boolean
        ReadOnly Property IsSaved() As Boolean
        Property IsSelectedForOpen() As Boolean?
        Property Language() As Integer
        Property LegacyAspenProperties(ByVal Index As Short) As Boolean
        Property MainForm() As Object
        Property Name() As String
        Event NewRunMessage As ATVInterfacesVB.IATVApp.NewRunMessageEventHandler
        Property NumberOfDistributors() As Integer
        Property NumberOfFinTypes() As Integer
        Property NumberOfStreams() As Short
        Sub NumberOfStreamsChanged(ByRef value As Short)
        ReadOnly Property Objects() As ATVInterfacesVB.IATVObjectsVB
        ReadOnly Property Parent() As Object
        Sub PrintDrawing(Optional ByVal DrawingID As Integer = 0, Optional ByVal PrinterAssigned As Object = Nothing)
        ReadOnly Property PrintNodes() As ATVInterfacesVB.IclsPrintNodes
        Property ProblemDefinitionAfterUpdate() As String
        Sub RaiseNewActivity(ByVal activityIdentifier As String)
        Sub RaiseNewRunMessage(ByVal Msg As String)
        Sub RaiseRunFinished()
        Sub RaiseSimulatorInputChanged()
        Sub RaiseSubCleanUpStarted()
        ReadOnly Property RecapArrays() As ATVInterfacesVB.IATVArrays
        Property RecapCaseNum() As Integer
        Property RecapFileNames() As System.Collections.Generic.List(Of String)
        Sub RemoveBrowser(ByVal myBrowser As Object)
        ReadOnly Property ResultArrays() As ATVInterfacesVB.IATVArrays
        Property ResultFormAfterRun() As String
        ReadOnly Property ResultScalars() As ATVInterfacesVB.IATVScalars
        Property ResultStatus() As Integer
        Function Run() As Integer
        Function Run2(Optional ByVal RunType As Integer = 1) As Integer
        Event RunFinished As ATVInterfacesVB.IATVApp.RunFinishedEventHandler
        Property RunID() As String
        Event RunStarted As ATVInterfacesVB.IATVApp.RunStartedEventHandler
        Sub SaveChange()
        ReadOnly Property Scalars() As ATVInterfacesVB.IATVScalars
        Sub SetAspenAppContext(ByVal objAspenApp As Object, ByVal fNameAspenApp As String, Optional ByVal vaporizerType As String = "")
        Sub SetExcelSheetGear(ByRef sheet As Object, ByVal sheetID As String, ByVal isReadOnly As Boolean, ByVal excelSheetHelper As Object, ByRef setUnitList As System.Action(Of String, Object))
        Sub SetExcelSheetGearEx(ByRef sheet As Object, ByRef commentList As Object, ByVal sheetID As String, ByVal isReadOnly As Boolean, ByVal excelSheetHelper As Object, ByRef setUnitList As System.Action(Of String, Object))
        Sub SetUom(ByVal vData As Short)
        Function ShowTab(ByRef formname As String, Optional ByRef iTab As Short = 1) As Object
        Event SignalSimulatorInputChanged As ATVInterfacesVB.IATVApp.SignalSimulatorInputChangedEventHandler
        Event SignalSubCleanUpStarted As ATVInterfacesVB.IATVApp.SignalSubCleanUpStartedEventHandler
        Property Status() As Integer
        Sub StatusNotify(ByVal VName As String)
        Sub StatusNotifyStream(ByRef iStream As Short, ByRef VName As String)
        ReadOnly Property TempArrays() As ATVInterfacesVB.IATVArrays
        ReadOnly Property TempScalars() As ATVInterfacesVB.IATVScalars
        Property ThermoInfoStatus(ByVal Index As Short) As Short
        Function TransferData() As Integer
        Function TransferResults() As Integer
        Event UnitUpdated As ATVInterfacesVB.IATVApp.UnitUpdatedEventHandler
        Property UomSet() As Short
        Sub UpdatePrevious(ByVal pApp As ATVInterfacesVB.IATVApp)
        Property VarExplorer() As Object
        Property objAspenProp(ByVal Index As Short) As Object
        Property ATVService() As Object
        Property IsMatch() As Boolean
        Sub UpdateControlsInArrays(ByVal Arrays As ATVInterfacesVB.IATVArrays)
        Sub UpdateControlsInScalars(ByVal Scalars As ATVInterfacesVB.IATVScalars)
        Sub ValidateAPFilename(ByVal Scalar As ATVInterfacesVB.IATVScalar, ByVal Stream As Short, ByVal Suffix As String)
        Sub ValidateAPFilenameForStream(ByVal Arr As ATVInterfacesVB.IATVArray, ByVal Stream As Short)
    End Interface

    Public Interface IATVArray
        Sub AddControl(ByVal MyControl As Object)
        Property Alias_Renamed() As String
        Property App() As ATVInterfacesVB.IATVApp
        Property ArrayType() As String
        Property Category() As Short
        Sub Clear(Optional ByVal ZeroSize As Boolean = True, Optional ByVal Preserve As Boolean = False)
        Property Control() As Object
        Sub ConvertUom(ByVal UomIn As String)
        Property CurrentStream() As Short
        Property Enabled() As Boolean
        Property EnabledElement2(ByVal iElement As Short) As Boolean
        Property EngineStatus(Optional ByVal Index As Short = 0) As ATVInterfacesVB.ATVEngineStatus
        ReadOnly Property GvalUom() As Integer
        Property HelpID() As Short
        Function IsElementEmpty(Optional ByVal Index As Short = 1) As Boolean
        Function IsElementEmpty3(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As Boolean
        Function IsEmpty() As Boolean
        Property NodeIndex() As Short
        ReadOnly Property PQOrListType() As String
        Property Plot() As Boolean
        Property PlotLegend() As String
        Property Properties() As Boolean
        Sub Remove(Optional ByVal Index As Short = 0, Optional ByVal nDataSet As Short = 0)
        Sub RemoveControl(ByVal MyControl As Object)
        Property Required() As Boolean
        Property Scalar() As ATVInterfacesVB.IATVScalar
        Property SetsPerStream() As Short
        Property ShowInOptPath() As Boolean
        Property Source(Optional ByVal Index As Short = 0) As ATVInterfacesVB.ATVDataSource
        Property Source2(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As ATVInterfacesVB.ATVDataSource
        Property Source3(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As ATVInterfacesVB.ATVDataSource
        Property Status() As Short
        Property Streams() As Short
        Function TrimMe(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As String
        Property VName() As String
        Property VType() As String
        Property Values(Optional ByVal Index As Short = 0, Optional ByVal UomString As String = "") As Object
        Property Values2PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As Object
        Property ValuesPureSI(Optional ByVal Index As Short = 0) As Object
        Property szInputsPureSI(Optional ByVal Index As Short = 0) As String
        Property szValues(Optional ByVal Index As Short = 0) As String
        Property CurrentSet() As Short
        Property EnabledElement(ByVal iElement As Short) As Boolean
        Property EnabledStream(ByVal iStream As Short) As Boolean
        Function GetElement(ByVal Element As Short) As ATVInterfacesVB.IATVScalar
        Function GetField(ByVal Index As Integer) As Object
        Function GetNonEmptySize() As Short
        Function GetSize() As Short
        Sub Insert(ByVal Dat As Object, Optional ByVal Index As Short = 0)
        ReadOnly Property Name() As String
        Sub RefreshExcel(Optional ByRef nIndex As Short = 0)
        Sub RefreshExcelGear(Optional ByRef nIndex As Short = 0)
        Sub SetAliasing(ByVal YesOrNo As Boolean, ByVal NoOfAliases As Integer)
        Sub SetField(ByVal Dat As String, Optional ByVal Index As Short = 1)
        Sub SetSize(ByVal Size As Short, Optional ByVal Dat As Object = "", Optional ByVal Reset_Renamed As Boolean = True)
        Property SizePerSet() As Short
        Property szValues2(Optional Index As Short = 1, Optional DataSet As Short = 0) As String
        Property szValues2PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As String
        Property szValuesPureSI(Optional ByVal Index As Short = 0) As String
        Property Text(Optional ByVal Index As Short = 0) As String
        Property Uom() As String
        WriteOnly Property Uom0() As String
    End Interface

    Public Interface IATVArrays
        Function Add(ByVal pApp As ATVInterfacesVB.IATVApp, ByVal szValue As String, ByVal nSize As Integer, ByVal VName As String, ByVal VType As String, ByVal Category As Short, Optional ByVal Uom As String = "", Optional ByVal Required As Boolean = False, Optional ByVal HelpID As Short = 0) As ATVInterfacesVB.IATVArray
        Property ArrayType() As String
        ReadOnly Property Count() As Integer
        Function GetEnumerator() As System.Collections.IEnumerator
        ReadOnly Default Property Item(ByVal vntIndexKey As String) As ATVInterfacesVB.IATVArray
        Sub Remove(ByRef vntIndexKey As String)
    End Interface

    Public Interface IATVItem
        Property Item() As String
        Property Key() As Integer
    End Interface

    Public Interface IATVList
        Function Add(ByRef Item As String, ByRef ItemKey As Integer, Optional ByRef sKey As String = "") As ATVInterfacesVB.IATVItem
        ReadOnly Property Count() As Integer
        Function GetIndexFromItem(ByVal ReqItem As String) As Integer
        Function GetListIndex(ByVal Dat As String) As Integer
        ReadOnly Default Property Item(ByVal vntIndexKey As Object) As ATVInterfacesVB.IATVItem
        ReadOnly Property Items(ByVal vntIndexKey As Object) As ATVInterfacesVB.IATVItem
        Sub Remove(ByRef vntIndexKey As Object)
    End Interface

    Public Interface IATVObjectVB
        Sub AddControl(ByVal MyControl As Object)
        Property App() As ATVInterfacesVB.IATVApp
        Property ClassID() As String
        Sub Clear()
        Property Control() As Object
        Property Enabled() As Boolean
        Function GetFieldStatus(Optional ByVal UpdateStatus As Boolean = False) As Short
        ReadOnly Property GvalUom() As Integer
        Property HelpID() As Short
        ReadOnly Property IsComplete() As Boolean
        Function IsEmpty() As Boolean
        ReadOnly Property Name() As String
        Property NodeIndex() As Short
        Property ObjectType() As String
        Property Param(Optional ByVal Index As Short = 1) As Integer
        ReadOnly Property Parent() As Object
        Sub RemoveControl(ByVal MyControl As Object)
        Property Required() As Boolean
        Property Source() As ATVInterfacesVB.ATVDataSource
        Property Status() As Short
        Property VName() As String
        Property VType() As String
        Property Value() As ATVINTERFACESLib.ATVObject
    End Interface

    Public Interface IATVObjectsVB
        Inherits System.Collections.IEnumerable
        Function Add(ByVal pApp As IATVApp, ByRef szValue As ATVINTERFACESLib.ATVObject, ByVal VName As String, ByVal VType As String, Optional ByVal Required As Boolean = False, Optional ByVal HelpID As Short = 0) As IATVObjectVB
        ReadOnly Property ObjectDictionary() As Dictionary(Of String, IATVObjectVB)
        Default ReadOnly Property Item(ByVal vntIndexKey As String) As IATVObjectVB
        Sub Remove(ByVal vntIndexKey As String)
    End Interface

    Public Interface IATVScalar
        Sub AddControl(ByVal MyControl As Object)
        Property App() As ATVInterfacesVB.IATVApp
        Property Category() As Short
        ReadOnly Property ListValue(Optional ByVal Language As Integer = 1) As ATVInterfacesVB.IATVItem
        Sub RemoveControl(ByVal MyControl As Object)
        Sub RemoveRange(ByRef sKey As String)
        Sub RemoveRangeGear(ByRef sKey As String)
        Property Required() As Boolean
        Function SetToArray() As ATVInterfacesVB.IATVArray
        Property Source() As ATVInterfacesVB.ATVDataSource
        Property Text() As String
        Property Uom() As String
        WriteOnly Property Uom0() As String
        Property VName() As String
        Property VType() As String
        Property Value(Optional ByVal UomString As String = "") As Object
        Property ValuePureSI() As Object
        Property szValue() As String
        Property szValuePureSI() As String
        Sub Clear()
        Property Enabled() As Boolean
        Property InitialValue() As String
        Function IsEmpty() As Boolean
        ReadOnly Property Name() As String
        Property NodeIndex() As Short
        Sub SetField(ByVal vData As String)
    End Interface

    Public Interface IATVScalars
        Function Add(ByVal pApp As ATVInterfacesVB.IATVApp, ByVal szValue As String, ByVal VName As String, ByVal VType As String, ByVal Category As Short, Optional ByVal Uom As String = "", Optional ByVal Required As Boolean = False, Optional ByVal HelpID As Short = 0) As ATVInterfacesVB.IATVScalar
        ReadOnly Property Count() As Integer
        Function GetEnumerator() As System.Collections.IEnumerator
        ReadOnly Default Property Item(ByVal vntIndexKey As String) As ATVInterfacesVB.IATVScalar
        Sub Remove(ByRef vntIndexKey As String)
        Function Contains(ByVal key As String) As Boolean
        Property ScalarType() As String
    End Interface

    Public Interface IATVService
        Property ASMEMatUnits() As Integer
        Property ASMEMatYear() As Integer
        Property ActiveControl() As Object
        Property ApplicationCommands() As Object
        ReadOnly Property Apps() As System.Collections.Generic.Dictionary(Of String, ATVInterfacesVB.IATVApp)
        ReadOnly Property AppsCollection() As Microsoft.VisualBasic.Collection
        Property AutoSave() As Short
        Property BjacApp() As Object
        Function CleanApps() As Integer
        Function CleanUp() As Object
        Event Close As System.EventHandler
        Sub CopyArray(ByRef Source As ATVInterfacesVB.IATVArray, ByRef Target As ATVInterfacesVB.IATVArray)
        Sub CopyScalar(ByRef Source As ATVInterfacesVB.IATVScalar, ByRef Target As ATVInterfacesVB.IATVScalar)
        Sub CopyScalarToArray(ByRef Source As ATVInterfacesVB.IATVScalar, ByRef Target As ATVInterfacesVB.IATVArray, ByVal nElem As Integer)
        Property DefaultUnits() As Short
        Sub DisplayHtmlHelpLink(Optional ByVal helpID As String = "")
        Property EnableRunButton() As Boolean
        Property ExecutionControl() As Short
        Property ExpandedBrowser() As Boolean
        Property FileDescription(Optional ByVal Filename As String = "") As String
        ReadOnly Property FileVersion(Optional ByVal Filename As String = "") As String
        Property Filename() As String
        Function FindAppPath() As String
        Property ForeignApp() As Object
        Function FoundAPlus() As Boolean
        Function GetAppLicense(ByVal AppName As String) As Boolean
        Function GetArraySectionDragDropString(ByRef objDat As ATVInterfacesVB.IATVArray, ByRef IsResult As Boolean, ByVal Orientation As Short, ByVal StartIndex As Short, ByVal EndIndex As Short, Optional ByVal DataSet As Short = -1, Optional ByVal StreamNumber As Short = -1) As String
        Sub GetAspenCompFromFile(ByRef mApp As ATVInterfacesVB.IATVApp, ByRef FName As String, ByRef Stream As Short)
        Function GetCaption(ByVal AppName As String, ByVal VarName As String, ByVal Lang As Integer, Optional ByVal IsResult As Boolean = False) As String
        Function GetComponent(ByVal AppName As String, ByVal CompID As String, ByVal Lang As Integer) As String
        Sub GetDefaultDesignLoad(ByRef pApp As ATVInterfacesVB.IATVApp)
        Sub GetDefaultOperatingLoad(ByRef pApp As ATVInterfacesVB.IATVApp)
        Function GetDescription(ByVal AppName As String, ByVal VName As String, ByVal Lang As Integer, Optional ByVal IsResult As Object = False) As String
        Function GetExecError(ByVal Errcode As Integer, ByVal ExMsg As String, ByVal Lang As Integer) As String
        Function GetFormCaption(ByVal formname As String, ByVal Lang As Integer) As String
        Function GetFullFileName() As String
        Function GetHelpID(ByVal AppName As String, ByVal formname As String, ByVal Lang As Integer) As String
        Function GetInfo(ByVal nGetInfoID As Integer) As String
        Function GetLabel(ByVal AppName As String, ByVal VarName As String, ByVal Lang As Integer) As String
        Function GetLabelWithColon(ByVal AppName As String, ByVal VarName As String, ByVal Lang As Integer) As String
        Function GetList(ByVal ListName As String, ByVal Lang As Integer, Optional ByRef bErrorMessage As Boolean = True) As ATVInterfacesVB.IATVList
        Function GetListCollection(ByVal ListName As String, ByRef ListItems As System.Collections.Generic.List(Of String), ByRef Indeces As System.Collections.Generic.List(Of String)) As Boolean
        Function GetMechDivision() As String
        Function GetMessage(ByVal AppName As String, ByVal msgName As String, ByVal Lang As Integer) As String
        Function GetMessageGroup(ByVal appname As String, ByVal msgCode As Integer) As String
        Function GetNewUom(ByVal BUomNum As Short, ByRef PQCategory As String, Optional ByRef UnitOfMeasure As Short = 1) As String
        Function GetPath() As String
        Function GetPicture(ByVal PicName As String) As String
        Function GetScriptVariable(ByVal variableName As String, ByVal isFunction As Boolean) As Object
        Function GetSuggestionList(ByVal ListName As String, ByRef Uom As String, ByRef szList As String()) As Integer
        Function GetSuggestionListEx(ByVal UnitSet As Integer, ByVal ListName As String, ByRef Uom As String, ByRef szList As Object) As Integer
        Function GetTabString(ByVal TabString As String, ByVal Lang As Integer) As String
        Function GetUom(ByVal Category As String) As ATVInterfacesVB.IATVUOMCls
        Function GetValueType(ByVal AppName As String, ByVal VName As String, Optional ByVal IsResult As Object = False) As String
        Function GetVocab(ByVal AppName As String, ByVal VarName As String, ByVal Lang As Integer) As String
        Property HTMLHelper() As BelneLia.HtmlHelp.HelpIntegration.IHtmlHelpHelper
        Event Init As System.EventHandler(Of ATVInterfacesVB.InitEventArgs)
        Sub InitializeAspenPropInfo(ByRef mApp As ATVInterfacesVB.IATVApp)
        Sub InitializeThermoInfo(ByRef objApp As ATVInterfacesVB.IATVApp)
        Property IsDirty() As Boolean
        Property Language() As Integer
        Sub LoadAppFromBjiFile(ByVal Filename As String, ByVal Lang As Integer, Optional ByVal AppName As String = "")
        Function LoadAppFromHTRIFile(ByVal Filename As String, ByVal AppName As String) As Boolean
        Function LoadAppFromTASCFile(ByVal Filename As String, ByVal AppName As String) As Boolean
        Function LoadNewApp(ByVal AppName As String, Optional ByVal Lang As Integer = 1, Optional ByVal Units As Integer = 1) As ATVInterfacesVB.IATVApp
        Property MainForm() As Object
        Property NozzleSizeSpecType() As Short
        Property PageFormat() As Integer
        ReadOnly Property ParallelRunMode() As Short
        Property PrintFontName() As String
        Property PrintHeadings() As Short
        Property PrinterName() As String
        Sub ResetJaldevikTempDatabaseConnection()
        Function ResizeArrays(ByRef objApp As ATVInterfacesVB.IATVApp, ByRef VarName As String, Optional ByRef IsResult As Boolean = False) As Integer
        Function ResizeArraysOverrideSize(ByRef objApp As ATVInterfacesVB.IATVApp, ByVal VarName As String, Optional ByVal IsResult As Boolean = False, Optional ByVal NewSize As Integer = 1) As Integer
        Sub RunApp(ByVal AppName As String, Optional ByVal OptPathItemNumIn As Short = 0)
        Event RunAppCompleted As System.EventHandler(Of ATVInterfacesVB.RunAppCompletedEventArgs)
        Function SaveApp(ByRef FileNameIn As String, Optional ByRef nSaveFunc As Short = 1) As Boolean
        Property SaveAsNonMultiStream() As Boolean
        Property SaveDefaultScalars() As Boolean
        ReadOnly Property SaveFunction() As Short
        Function SaveRecap(ByRef fileName As String) As Integer
        Property SaveWhenStarts() As Short
        Property ScriptFileName() As String
        Event SendApp As System.EventHandler(Of ATVInterfacesVB.SendAppEventArgs)
        Event SendMsg As System.EventHandler(Of ATVInterfacesVB.SendMsgEventArgs)
        Sub SetDefaultSSPress(ByRef pApp As ATVInterfacesVB.IATVApp)
        Sub SetDefaultSSTemp(ByRef pApp As ATVInterfacesVB.IATVApp)
        Sub SetDefaultTSPress(ByRef pApp As ATVInterfacesVB.IATVApp)
        Sub SetDefaultTSTemp(ByRef pApp As ATVInterfacesVB.IATVApp)
        Sub SetInfo(ByVal nSetInfoID As Integer, ByVal sInfo As String)
        Sub SetMulticaseInfo(ByRef CallingProgram As String, ByRef Key As String)
        Event Show As System.EventHandler
        Property ShowVarAttributes() As Short
        Property StartUpMode() As Short
        Function TrimNum(ByVal Dat As Double, ByVal DecimalPt As Object) As String
        Sub UpdateApp(ByRef pApp As Object)
        Property UriHtmlHelpSite() As String
        Property UserCustomizedFilesPath() As String
        Property Version() As String
        Property VersionPub() As String
        Property ConvertPQValue() As Boolean
        Function GetJaldeVikDataBaseTable(ByVal tableName As String) As DataTable
        Function GetMaterialName(ByVal JALDEVIKNo As String, ByVal nType As Short) As String
        Function GetUomString(PQType As String, UomKey As Object) As String
        Function StripChr34(ByRef szIn As String) As String
    End Interface

    Public Interface IATVUOMCls
        Property DefaultUOM(Optional ByVal indx As Short = 0) As Short
        Function ConvertUnit(ByVal Dat As Double, ByVal oldunit As Short, ByVal newunit As Short) As Double
        Function GetUom(ByVal indx As Short) As String
        Function GetUomString(ByVal Key As Object) As String
        Function GetUOMIndex(ByVal szUom As String) As Short
    End Interface

    Public Interface ICControls
        Sub Add(ByRef Control As Object)
        Sub ChangeColor(Optional ByVal NewStatus As Integer = 1)
        Sub ChangeColorElement(ByRef iElement As Short, Optional ByVal NewStatus As Integer = 1)
        Sub ChangeEngineErrorStatus(ByVal NewStatus As Boolean)
        Sub ChangeEngineErrorStatusElement(ByRef VarName As String, ByRef iElement As Short, ByVal NewStatus As Boolean)
        Sub ChangeGridColor(ByRef VarName As String, Optional ByVal Index As Short = 0, Optional ByVal NewStatus As Integer = 1)
        Function ClearControl() As Integer
        Function ClearControlElement(ByRef iElement As Short) As Integer
        ReadOnly Property Count() As Integer
        Function DecimalPoints() As Integer
        Sub EnableControl(ByVal Enabled As Boolean, Optional ByVal sVarName As String = "", Optional ByVal iStream As Short = 0)
        Sub EnableControlElement(ByRef iElement As Short, ByVal Enabled As Boolean, Optional ByVal sVarName As String = "")
        Sub Remove(ByVal Control As Object)
        Sub ResizeGrid()
        Sub SetData(Optional ByVal sVarName As String = "", Optional ByVal Index As Integer = 0)
        Sub StatusNotify(Optional ByVal NewStatus As Integer = -1)
        WriteOnly Property Text() As String
        WriteOnly Property Uom() As String
    End Interface

    Public Interface IEDREngine
        Function TransferData(ByVal Scalars As ATVInterfacesVB.IATVScalars, ByVal Arrays As ATVInterfacesVB.IATVArrays) As Integer
        Function CheckData(ByVal Scalars As ATVInterfacesVB.IATVScalars, ByVal Arrays As ATVInterfacesVB.IATVArrays) As Integer
        Function TransferResults(ByVal Scalars As ATVInterfacesVB.IATVScalars, ByVal Arrays As ATVInterfacesVB.IATVArrays) As Integer
        Sub Execute(ByVal Monitor As ATVInterfacesVB.IEDRMonitor)
        Sub GetErrorMsg(ByRef Description As String, ByRef Source As String)
        Sub ThermoInit(ByRef KeyInfo As String)
        Sub SetFileName(ByVal FileName As String)
        Sub ImportTAI(ByVal FileName As String, ByVal Monitor As ATVInterfacesVB.IEDRMonitor, ByVal Scalars As ATVInterfacesVB.IATVScalars, ByVal Arrays As ATVInterfacesVB.IATVArrays)
        ReadOnly Property TubeLayout() As ATVInterfacesVB.IEDRTubeLayout
        Sub Shutdown()
        Sub Dispose()
    End Interface

    Public Interface IEDRMonitor
        Inherits ATVInterfaces.IMonitor
        Sub ATVWinMsg(ByVal msgCode As Integer, ByVal Severity As Integer, ByVal Values As String)
        ReadOnly Property Mode() As Integer
        ReadOnly Property ParallelRunMode() As Integer
        Sub WinMon(ByVal code As String, ByVal Msg As String)
        Sub WinMsg(ByVal msgCode As Integer, ByVal Msg As String)
    End Interface

    Public Interface IEDRTubeLayout
        Property FirstRun() As Boolean
        Property RootGroup() As Object
    End Interface

    Public Interface IclsPrintNode
        Property Category() As String
        Property Container() As String
        Property Enabled() As Boolean
        Property Form() As String
        Property Heading() As Boolean
        Property LeftMargin() As Integer
        Property Node() As String
        Property Page() As Integer
        Property Repeat() As String
        Property Section() As Integer
        Property Title() As String
        Property TopMargin() As Integer
        Property Visible() As Boolean
        Property fScale() As Single
    End Interface

    Public Interface IclsPrintNodes
        ReadOnly Property Count() As Integer
        ReadOnly Property Item(ByVal vntIndexKey As Object) As ATVInterfacesVB.IclsPrintNode
        Sub Remove(ByRef vntIndexKey As Object)
        Function Add(ByRef Category As String, ByRef Page As Integer, ByRef Section As Integer, ByRef Title As String, ByRef Heading As Boolean, ByRef Form As String, ByRef Container As String, ByRef fScale As Single, ByRef LeftMargin As Integer, ByRef TopMargin As Integer, Optional ByRef sKey As String = "") As IclsPrintNode
    End Interface

End Namespace



Namespace BelneLia.DataEngineering.ATV.UOM
    ' Slot of the SI unit in a unit class's DefaultUOM list.
    Public Enum BaseUnitsUOMEnum
        SIUnits = 9
    End Enum
End Namespace

Namespace ATVIMDB2Exchanger
    ' Language numbers as the service counts them (1 is English).
    Public Enum ATVLanguages
        atvGerman = 2
        atvSpanish = 3
        atvFrench = 4
        atvItalian = 5
        atvChinese = 6
        atvJapanese = 7
        atvRussian = 8
    End Enum
End Namespace
