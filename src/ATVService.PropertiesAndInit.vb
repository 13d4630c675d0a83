' Holds the service-level state shared by every loaded app, and the startup sequence that fills
' it. The constructor runs Class_Initialize_Renamed. That locates the install folder, creates the
' app dictionary, unit tables and list store, runs ClassInit, and ends with GetProgSettings, which
' overrides several defaults from configuration. Some properties push a value out to each app in
' mcolApp, such as Language and clearing IsDirty, while the IsDirty getter pulls the flag up from
' the apps. ASME material year and units live in the registry under a key built from the first two
' dot-separated parts of the version, so the value of Version decides which registry entries are
' read and written.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports ATVPropertiesHelper
Imports ATVInterfacesVB
Imports BelneLia.EDR.Components.Configuration

'''''The ATVService object contains a collection of ATVApp objects
'''''It also stores the following information related to 'app'
''''''Language
'''''''path to the .MDB file etc.
'''''''ASME MAT Year etc
'''''''Persistable Properties finally...
Partial Public Class ATVService
    Implements IATVService

    ''' <summary>
    ''' Holds 13 flags, indexes 0 through 12; ReadOnly fixes the array reference, not the values of
    ''' its elements.
    ''' </summary>
    Private ReadOnly mLicense(12) As Boolean

    'V8: This flag keeps track of whether CleanUp has been called or not. Used to avoid repetitive calls to CleanUp
    '    becuse it could cause application did not shutdown correctly in memory analysis.
    Private WasCleanUpCalled As Boolean = False


    'V8: To be able to access this info when class_terminate as an instance prop is destrpyed


    'Startup Options
    Private mSaveDefaultScalars As Boolean = False
    'Functional options

    Public Property PrintFontName() As String Implements IATVService.PrintFontName
        Get
            PrintFontName = mPrintFontName
        End Get
        Set(ByVal Value As String)
            mPrintFontName = Value
        End Set
    End Property


    Public Property Version() As String Implements IATVService.Version
        Get
            If mVersion = "" Then
                mVersion = "38.0.0.380"
            End If

            Version = mVersion
        End Get
        Set(ByVal Value As String)
            Dim p As Integer
            Dim sSettings As String
            Dim reg As New CRegAid

            'save the current version
            mVersion = Value
            mVersion0 = "13.1"
            sSettings = "13.1\BJACWIN\Settings"

            'find the first "." after the first two digits
            p = InStr(1, mVersion, ".")
            If p > 0 Then
                'find the second "."
                p = InStr(p + 1, mVersion, ".")

                If p = 0 Then  'e.g. mVersion = "03.00"
                    sSettings = mVersion & "\BJACWIN\Settings"
                    mVersion0 = mVersion

                Else
                    'e.g. mVersion = "03.00.00.00"
                    sSettings = Left(mVersion, p - 1) & "\BJACWIN\Settings"
                    mVersion0 = Left(mVersion, p - 1)

                End If

            End If

        End Set
    End Property

    ''' <summary>
    ''' An empty value is replaced by "V12" and kept, so later reads return it without re-checking.
    ''' </summary>
    Public Property VersionPub() As String Implements IATVService.VersionPub
        Get
            If pubVersion = "" Then pubVersion = "V12"
            VersionPub = pubVersion
        End Get
        Set(ByVal Value As String)
            pubVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter is sticky. Once any app other than UTILITIES reports dirty, mIsDirty becomes True
    ''' and stays True until the setter is given False. The scan stops at the first dirty app, and a
    ''' missing dictionary simply returns the stored flag.
    ''' </summary>
    Public Property IsDirty() As Boolean Implements IATVService.IsDirty
        Get

            Dim oapp As ATVApp


            If Not mIsDirty Then
                If Not (mcolApp Is Nothing) Then

                    For Each oapp In mcolApp.Values
                        With oapp
                            ' do not worry about utilities
                            If .Name = "UTILITIES" Then
                            Else
                                If .IsDirty Then
                                    mIsDirty = True
                                    Exit For
                                End If
                            End If

                        End With
                    Next
                End If
            End If
            IsDirty = mIsDirty

        End Get
        Set(ByVal Value As Boolean)
            ' Setting False also clears every app's flag, otherwise the next getter call would
            ' raise mIsDirty again from a still-dirty app. Setting True touches no app. Unlike the
            ' getter, this loop expects mcolApp to exist.
            Dim oapp As ATVApp
            Dim s As String
            mIsDirty = Value
            'If False, we need to reset all apps
            If Not mIsDirty Then
                For Each oapp In mcolApp.Values
                    With oapp
                        s = .Name
                        .IsDirty = False
                    End With
                Next
            End If

        End Set
    End Property

    ''' <summary>
    ''' Stored values below 1 become 1 on the service; every app in mcolApp is then given the
    ''' assigned value.
    ''' </summary>
    Public Property Language() As Integer Implements IATVService.Language
        Get

            Language = mLanguage

        End Get
        Set(ByVal Value As Integer)
            Dim oatvapp As ATVApp

            mLanguage = Value
            If mLanguage < 1 Then mLanguage = 1
            For Each oatvapp In mcolApp.Values

                With oatvapp

                    .Language = Value
                End With

            Next

        End Set
    End Property

    Public Property MainForm() As Object Implements IATVService.MainForm
        Get
            MainForm = mMainForm
        End Get
        Set(ByVal Value As Object)
            mMainForm = Value
        End Set
    End Property
    Public Property BjacApp() As Object Implements IATVService.BjacApp
        Get
            BjacApp = mBjacApp
        End Get
        Set(ByVal Value As Object)
            mBjacApp = Value
        End Set
    End Property
    ''' <summary>
    ''' Both accessors go through the main form by late binding, allowed by Option Strict Off. With
    ''' no main form the getter returns Nothing and the setter does nothing; a Nothing value is also
    ''' ignored by the setter.
    ''' </summary>
    Public Property ActiveControl() As Object Implements IATVService.ActiveControl
        Get
            If mMainForm Is Nothing Then Return Nothing
            ActiveControl = mMainForm.GetATVActiveControl()
        End Get
        Set(ByVal Value As Object)

            If mMainForm Is Nothing Then Exit Property
            If Value Is Nothing Then Exit Property
            mMainForm.SetATVActiveControl(Value)
        End Set
    End Property

    ''' <summary>
    ''' Same delegation as ActiveControl, except that the setter passes Nothing on to the main form
    ''' instead of ignoring it.
    ''' </summary>
    Public Property ActiveContainedControl() As Object
        Get
            If mMainForm Is Nothing Then Return Nothing
            ActiveContainedControl = mMainForm.GetATVActiveContainedControl
        End Get

        Set(ByVal Value As Object)
            If mMainForm Is Nothing Then Exit Property
            mMainForm.SetATVActiveContainedControl(Value)
        End Set
    End Property
    ''' <summary>
    ''' Returns the live dictionary itself, so callers that add or remove apps change the service's
    ''' own set; keys match ignoring case.
    ''' </summary>
    Public ReadOnly Property Apps() As Dictionary(Of String, IATVApp) Implements IATVService.Apps
        Get
            Apps = mcolApp
        End Get
    End Property

    ''' <summary>
    ''' Builds a new Collection on every call, holding the apps in dictionary enumeration order.
    ''' Adding to or removing from it does not affect mcolApp.
    ''' </summary>
    Public ReadOnly Property AppsCollection As Collection Implements IATVService.AppsCollection
        Get
            Dim returnCollection As New Collection
            Dim mEnum As IDictionaryEnumerator = CType(mcolApp.GetEnumerator(), IDictionaryEnumerator)
            While mEnum.MoveNext()
                returnCollection.Add(mEnum.Value)
            End While

            Return returnCollection
        End Get
    End Property

    ''' <summary>
    ''' Rereads the registry on every access rather than trusting mAsmeMatYear. A missing entry
    ''' reads as "1", which is kept only if 1 is among GetASMEMatYears; any year not in that list is
    ''' replaced by mNewestASMEMatYear. That replacement is returned but not written back to the
    ''' registry.
    ''' </summary>
    Public Property ASMEMatYear() As Integer Implements IATVService.ASMEMatYear
        Get
            Dim reg As New CRegAid
            Dim subver As String = String.Empty
            If Not Version Is Nothing Then
                Dim versions As String() = mVersion.Split(New Char() {"."c})
                Dim shortVersion = String.Join(".", versions(0), versions(1))
                subver = shortVersion & "\BJACWIN\Settings"
            End If

            mAsmeMatYear = reg.ReadValue(subver, "AsmeMatDB", "1")

            'Check whether mAsmeMatYear is in asmeMatDbYears
            Dim asmeMatDbYears() As Integer = GetASMEMatYears()

            Dim existed As Boolean
            For Each number As Integer In asmeMatDbYears
                If number = mAsmeMatYear Then
                    existed = True
                    Exit For
                End If
            Next

            'if not existed, then set mAsmeMatYear to default which is the newest
            If Not existed Then
                mAsmeMatYear = mNewestASMEMatYear
            End If

            ASMEMatYear = mAsmeMatYear

        End Get
        Set(ByVal Value As Integer)
            Dim reg As New CRegAid
            Dim timer1 As Date
            Dim subver As String

            ' With no version yet, mVersion itself becomes "38.0", the first four characters of
            ' the default. Later Version reads then return "38.0" rather than the full default,
            ' and mVersion0 is left unchanged.
            If mVersion = "" Then
                mVersion = Mid("38.0.0.380", 1, 4)
                subver = mVersion & "\BJACWIN\Settings"
            Else
                Dim versions As String() = mVersion.Split(New Char() {"."c})
                Dim shortVersion = String.Join(".", versions(0), versions(1))
                subver = shortVersion & "\BJACWIN\Settings"
            End If

            timer1 = Now

            ' Debug.Print only produces output in debug builds; this first reading is taken right
            ' after the timer starts.
            Debug.Print("Setting ASMEMatYear = " & (Now - timer1).TotalSeconds)

            reg.WriteValue(subver, "AsmeMatDB", CStr(Value))

            mAsmeMatYear = Value

            'cannot specify an ASME Materials Database that doesn't support mettic units if the database is using metric units
            If mASMEMatUnits = 2 Then
                If Not CurrentASMEMatYearHasMetric() Then
                    ASMEMatUnits = 1
                End If
            End If

            Debug.Print("Setting ASMEMatYear. Total time = " & (Now - timer1).TotalSeconds)
        End Set
    End Property
    ''' <summary>
    ''' Like the year getter, rereads the registry each time. A missing entry gives 1. A stored 2 is
    ''' reported as 1 when the current year has no metric data, but the registry keeps the 2.
    ''' </summary>
    Public Property ASMEMatUnits() As Integer Implements IATVService.ASMEMatUnits

        Get
            Dim reg As New CRegAid, subver As String = String.Empty
            Dim shortVersion As String
            Dim versions As String()

            If Not Version Is Nothing Then
                versions = mVersion.Split(New Char() {"."c})
                shortVersion = String.Join(".", versions(0), versions(1))
                subver = shortVersion & "\BJACWIN\Settings"
            End If

            mASMEMatUnits = reg.ReadValue(subver, "AsmeMatDBUnits", "1")
            'ASMEMatUnits property can only be set to anything other than U.S. Customary (mASMEMatUnits = 1) 
            'if CurrentASMEMatYearHasMetric() has a return value of TRUE
            'i.e. the ASMEMat year has both units
            If mASMEMatUnits = 2 Then 'metric
                If Not CurrentASMEMatYearHasMetric() Then
                    'reset ASMEMatUnits to U.S. Customary
                    mASMEMatUnits = 1
                End If
            End If

            ASMEMatUnits = mASMEMatUnits
        End Get
        Set(ByVal value As Integer)
            Dim reg As New CRegAid
            Dim subver As String
            Dim versions As String()
            Dim shortVersion As String

            ' Same fallback as the year setter: an empty mVersion is replaced by "38.0" before the
            ' key is built.
            If mVersion = "" Then
                mVersion = Mid("38.0.0.380", 1, 4)
                subver = mVersion & "\BJACWIN\Settings"
            Else
                versions = mVersion.Split(New Char() {"."c})
                shortVersion = String.Join(".", versions(0), versions(1))
                subver = shortVersion & "\BJACWIN\Settings"
            End If

            reg.WriteValue(subver, "AsmeMatDBUnits", CStr(value))
            mASMEMatUnits = value
        End Set

    End Property
    Public Property PrinterName() As String Implements IATVService.PrinterName
        Get
            PrinterName = mPrinterName
        End Get
        Set(ByVal Value As String)
            mPrinterName = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter serializes through SaveXML with an empty path and discards any error message. The
    ''' setter clears the apps first and then loads from the string. A result of -1 from LoadXML
    ''' triggers a second CleanUpApps, this time with True.
    ''' </summary>
    Public Property XMLApp() As String
        Get
            Dim TMPFilePath As String = ""
            Dim errorMsg As String = ""
            Dim strXML As String = SaveXML(TMPFilePath, errorMsg)
            Return strXML
        End Get
        Set(value As String)
            Dim bAskForRestOptions As Boolean
            Dim iLanguage As Integer
            CleanUpApps(False)

            bAskForRestOptions = False
            ' The current language is passed by variable, so LoadXML works on this copy rather
            ' than on mLanguage directly.
            iLanguage = mLanguage
            Dim ret As Integer = LoadXML("", iLanguage, bAskForRestOptions, value)
            If ret = -1 Then
                CleanUpApps(True)
            End If
        End Set
    End Property

    Public ReadOnly Property SaveFunction() As Short Implements IATVService.SaveFunction
        Get
            SaveFunction = mSaveFunction
        End Get
    End Property

    Public Property ExpandedBrowser() As Boolean Implements IATVService.ExpandedBrowser
        Get
            ExpandedBrowser = mExpandedBrowser
        End Get
        Set(ByVal Value As Boolean)
            mExpandedBrowser = Value
        End Set
    End Property

    ''' <summary>
    ''' With no name, returns the cached mFileVersion. Otherwise the version is read from the file
    ''' itself, as XML or as text depending on the name's ending.
    ''' </summary>
    Public ReadOnly Property FileVersion(Optional ByVal Filename As String = "") As String Implements IATVService.FileVersion
        Get
            Dim FF As Short      ' file free number
            Dim fv As String     ' file Id value.

            If String.IsNullOrEmpty(Filename) Then
                FileVersion = mFileVersion
            Else

                ' Only the last three characters are compared, ignoring case, so "a.edr" and
                ' "aedt" both take the XML path.
                If UCase(Right(Filename, 3)) = "EDR" Or UCase(Right(Filename, 3)) = "EDT" Then

                    ' The whole document is parsed. Any failure, including a root without a
                    ' FileSignature attribute, yields an empty string rather than an exception.
                    Try
                        'a faster way using XDocument
                        Dim xEDRDoc As XDocument = XDocument.Load(Filename)
                        FileVersion = xEDRDoc.Root.Attribute("FileSignature").Value
                    Catch ex As Exception
                        FileVersion = String.Empty
                    End Try
                Else
                    ' For other files the second text line is the version. A file with fewer than
                    ' two lines makes LineInput throw; the file is closed and the error passed on.
                    FF = FreeFile()
                    FileOpen(FF, Filename, OpenMode.Input)
                    Try
                        fv = LineInput(FF)
                        fv = LineInput(FF)
                    Finally
                        FileClose(FF)
                    End Try
                    FileVersion = fv
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Filled lazily from configuration and given a trailing backslash. If the configured folder is
    ''' empty the field stays "" and configuration is queried again on the next read. Setting ""
    ''' re-enables that lookup.
    ''' </summary>
    Public Property UserCustomizedFilesPath() As String Implements IATVService.UserCustomizedFilesPath
        Get
            If mUserCustomizedFilesPath = "" Then
                Dim customizedFolder As String = ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder
                If Not String.IsNullOrEmpty(customizedFolder) Then
                    mUserCustomizedFilesPath = customizedFolder & "\"
                End If
            End If

            UserCustomizedFilesPath = mUserCustomizedFilesPath
        End Get
        Set(ByVal value As String)
            mUserCustomizedFilesPath = value
        End Set
    End Property
    'Priviate method for updating that app assoiated with the service object. All code is from the UpdateForeignApplication 
    Private Function GetProperties(pApp As ATVApp) As Boolean
        Dim s As New PropertiesHelper

        With s
            Select Case pApp.Name
                Case "Tasc"
                    .Temperature(1) = "TempHS"
                    .Temperature(2) = "TempCS"
                    .TemperatureRangeOption(1) = "TempRangeOptHS"
                    .TemperatureRangeOption(2) = "TempRangeOptCS"
                    .Variables(1) = "TempHS,DensLiqHS,SpHtLiqHS,ViscLiqHS,ThCoLiqHS,SuTeLiqHS,MolWtLiqHS,HtLdEnthHS,VapFrcHS,DensVapHS,SpHtVapHS,ViscVapHS,ThCoVapHS,MolWtVapHS,Liq2FrcHS,DensLiq2HS,SpHtLiq2HS,ViscLiq2HS,ThCoLiq2HS,SuTeLiq2HS,MolWtLiq2HS"
                    .Variables(2) = "TempCS,DensLiqCS,SpHtLiqCS,ViscLiqCS,ThCoLiqCS,SuTeLiqCS,MolWtLiqCS,HtLdEnthCS,VapFrcCS,DensVapCS,SpHtVapCS,ViscVapCS,ThCoVapCS,MolWtVapCS,Liq2FrcCS,DensLiq2CS,SpHtLiq2CS,ViscLiq2CS,ThCoLiq2CS,SuTeLiq2CS,MolWtLiq2CS"
                    .OverwriteProperties(1) = "OverwritePropertiesHS"
                    .OverwriteProperties(2) = "OverwritePropertiesCS"
                Case "Acol"
                    .Temperature(1) = "TempTS"
                    .Temperature(2) = "TempOT"
                    .TemperatureRangeOption(1) = "TempRangeOptTS"
                    .TemperatureRangeOption(2) = "TempRangeOptOT"
                    .Variables(1) = "TempTS,DensLiqTS,SpHtLiqTS,ViscLiqTS,ThCoLiqTS,SuTeLiqTS,MolWtLiqTS,HtLdEnthTS,VapFrcTS,DensVapTS,SpHtVapTS,ViscVapTS,ThCoVapTS,MolWtVapTS,Liq2FrcTS,DensLiq2TS,SpHtLiq2TS,ViscLiq2TS,ThCoLiq2TS,SuTeLiq2TS,MolWtLiq2TS"
                    .Variables(2) = "TempOT,DensLiqOT,SpHtLiqOT,ViscLiqOT,ThCoLiqOT,SuTeLiqOT,MolWtLiqOT,HtLdEnthOT,VapFrcOT,DensVapOT,SpHtVapOT,ViscVapOT,ThCoVapOT,MolWtVapOT,Liq2FrcOT,DensLiq2OT,SpHtLiq2OT,ViscLiq2OT,ThCoLiq2OT,SuTeLiq2OT,MolWtLiq2OT"
                    .OverwriteProperties(1) = "OverwritePropertiesTS"
                    .OverwriteProperties(2) = "OverwritePropertiesOT"
                Case "Aple"
                    .Temperature(1) = "Temperature"
                    .TemperatureRangeOption(1) = "TemperatureRangeOption"
                    .Variables(1) = "Temperature,LiquidDensity,LiquidSpecificHeat,LiquidViscosity,LiquidThermalConductivity,LiquidSurfaceTension,LiquidMolecularWeight,SpecificEnthalpy,NonNewtonianFlowKValue,NonNewtonianFlownValue,VaporMassFraction,VaporDensity,VaporSpecificHeat,VaporViscosity,VaporThermalConductivity,VaporMolecularWeight,Liquid2MassFraction,Liquid2Density,Liquid2SpecificHeat,Liquid2Viscosity,Liquid2ThermalConductivity,Liquid2SurfaceTension,Liquid2MolecularWeight"
                    .OverwriteProperties(1) = "OverwriteProperties"
                Case Else
                    .Temperature(1) = "Temperature"
                    .TemperatureRangeOption(1) = "TemperatureRangeOption"
                    .Variables(1) = "Temperature,LiquidDensity,LiquidSpecificHeat,LiquidViscosity,LiquidThermalConductivity,LiquidSurfaceTension,LiquidMolecularWeight,SpecificEnthalpy,VaporMassFraction,VaporDensity,VaporSpecificHeat,VaporViscosity,VaporThermalConductivity,VaporMolecularWeight,Liquid2MassFraction,Liquid2Density,Liquid2SpecificHeat,Liquid2Viscosity,Liquid2ThermalConductivity,Liquid2SurfaceTension,Liquid2MolecularWeight"
                    .OverwriteProperties(1) = "OverwriteProperties"
            End Select
        End With

        GetProperties = s.GetProperties(pApp, 0)

        ' Only in StartUpMode 2, and only when the app has a PressureReference array, its current
        ' set is moved to 1 after the properties are loaded.
        If StartUpMode = 2 Then
            If Not IsNothing(pApp.Arrays("PressureReference")) Then
                pApp.Arrays("PressureReference").CurrentSet = 1
            End If
        End If

        'Check to see if on Acol unit is checked that the corresponding CC is also checked.
        If Not (pApp.ATVBrowser Is Nothing) Then
            pApp.ATVBrowser.CCCheck()
        End If
        ' Releasing the helper here only drops this reference; the result was already taken on the
        ' line above.
        s = Nothing
    End Function

    ''' <summary>
    ''' Single-stream counterpart of GetProperties. The caller's temperature, range option and
    ''' variable list always go into slot 1. For Tasc and Acol, any Stream other than 1 is treated
    ''' as the second stream, which also fills slot 2 with that side's overwrite name and range
    ''' option. Example: Tasc with Stream 2 uses OverwritePropertiesCS in both slots and later
    ''' checks DBToBeUsedCS.
    ''' </summary>
    Public Function GetStreamProperties(mApp As IATVApp, Stream As Integer, strTemp As String, strTempRange As String, strVariables As String) As Boolean
        Dim s As New PropertiesHelper
        With s
            .Temperature(1) = strTemp
            .TemperatureRangeOption(1) = strTempRange
            .Variables(1) = strVariables
            Select Case mApp.Name
                Case "Tasc"
                    If Stream = 1 Then
                        .OverwriteProperties(1) = "OverwritePropertiesHS"
                    Else
                        .OverwriteProperties(1) = "OverwritePropertiesCS"
                        .OverwriteProperties(2) = "OverwritePropertiesCS"
                        .TemperatureRangeOption(2) = strTempRange
                    End If

                Case "Acol"
                    If Stream = 1 Then
                        .OverwriteProperties(1) = "OverwritePropertiesTS"
                    Else
                        .OverwriteProperties(1) = "OverwritePropertiesOT"
                        .OverwriteProperties(2) = "OverwritePropertiesOT"
                        .TemperatureRangeOption(2) = strTempRange
                    End If

                ' Aple takes this default branch here, unlike in GetProperties.
                Case Else
                    .OverwriteProperties(1) = "OverwriteProperties"
            End Select

            GetStreamProperties = .GetProperties(mApp, Stream)

            'Check to see if on Acol unit is checked that the corresponding CC is also checked.
            If Not (mApp.ATVBrowser Is Nothing) Then
                mApp.ATVBrowser.CCCheck()
            End If

            ' After loading, the stream's DBToBeUsed array is checked against the variables just
            ' used. The last argument is True only for apps other than Tasc and Acol.
            Select Case mApp.Name
                Case "Tasc"
                    If Stream = 1 Then
                        CCheckPropertyArrays(mApp, "DBToBeUsedHS", .Variables(1), Stream, False)
                    Else
                        CCheckPropertyArrays(mApp, "DBToBeUsedCS", .Variables(1), Stream, False)
                    End If
                Case "Acol"
                    If Stream = 1 Then
                        CCheckPropertyArrays(mApp, "DBToBeUsedTS", .Variables(1), Stream, False)
                    Else
                        CCheckPropertyArrays(mApp, "DBToBeUsedOT", .Variables(1), Stream, False)
                    End If
                Case Else
                    CCheckPropertyArrays(mApp, "DBToBeUsed", .Variables(1), Stream, True)
            End Select
        End With
        s = Nothing

    End Function

    Public Function GetFullFileName() As String Implements IATVService.GetFullFileName
        GetFullFileName = mFullFileName
    End Function

    ''' <summary>
    ''' Only ID 100 is handled. It reads a registry value under the mVersion0 key, with a default of
    ''' "0", and passes it through CShort, so it must be numeric and fit in a Short. Any other ID
    ''' returns Nothing because the result is never assigned.
    ''' </summary>
    Public Function GetInfo(ByVal nGetInfoID As Integer) As String Implements IATVService.GetInfo
        Dim reg As New CRegAid
        Select Case nGetInfoID
            Case 100
                GetInfo = CStr(CShort(reg.ReadValue(mVersion0 & "\BJACWIN\Settings", "TeamsCodeCalc", "0")))
        End Select

    End Function

    ''' <summary>
    ''' No IDs are handled, so every call returns without effect.
    ''' </summary>
    Public Sub SetInfo(ByVal nSetInfoID As Integer, ByVal sInfo As String) Implements IATVService.SetInfo
        Select Case nSetInfoID
        End Select
    End Sub

    ''' <summary>
    ''' An app counts as licensed exactly when DoesAppExist reports it.
    ''' </summary>
    Public Function GetAppLicense(ByVal AppName As String) As Boolean Implements IATVService.GetAppLicense
        GetAppLicense = DoesAppExist(AppName)
    End Function

    Public Function TrimNum(ByVal Dat As Double, ByVal DecimalPt As Object) As String Implements IATVService.TrimNum
        TrimNum = TrimDecimal(Dat, DecimalPt)
    End Function

    ''' <summary>
    ''' Derives the install root by trimming a fixed number of characters from the executing
    ''' assembly's folder: 28 when the path contains \GUI\, otherwise 3. Example: "C:\X\bin" has 8
    ''' characters; removing 3 gives "C:\X\", so the XEQ folder becomes "C:\X\XEQ". The result keeps
    ''' the trailing backslash that later code concatenates onto.
    ''' </summary>
    Public Function FindAppPath() As String Implements IATVService.FindAppPath
        Dim appPath As String
        Dim strPath As String
        Dim XeqPath As String 'for SLM etc.
        Dim p As Integer
        Dim asmDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        appPath = asmDir


        'Allow running the installed dlls in either x\Gui directory or x directory

        ' converted to ucase as it sometimes compared case sensitive.
        p = InStr(UCase(appPath), "\GUI\")


        If p > 0 Then
            appPath = Left(appPath, Len(appPath) - 28)
        Else
            appPath = Left(appPath, Len(appPath) - 3)
        End If

        'make sure the PATH variable of Windows contains
        'the location where SLM.DLL is located
        XeqPath = UCase(appPath & "XEQ")
        strPath = Environment.GetEnvironmentVariable("PATH")
        'for PNP only - SLM.DLL is in ATEv7/XEQ sub-directory
        If InStr(1, strPath, XeqPath, CompareMethod.Binary) = 0 Then
            strPath = XeqPath & ";" & strPath
            Environment.SetEnvironmentVariable("PATH", strPath)
        End If

        Return appPath
    End Function

    ''' <summary>
    ''' The order matters. mPathName must be set before ClassInit, because LoadUOMTable reads it.
    ''' mVersion is still empty during ClassInit, so the ASME reads there use the default version's
    ''' key. GetProgSettings runs last and overrides mPageFormat and mDefaultUnits assigned below.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()


        mPathName = FindAppPath()
        ' SetBJACPath receives a separate string instance with the same text as mPathName.
        Dim temp = New String(mPathName.ToCharArray())
        SetBJACPath(temp)
        CIntlSafeConversion.CIntlSetup()

        mMainForm = Nothing
        mBjacApp = Nothing

        'V8: Simplify StringComparer.CurrentCultureIgnoreCase to StringComparer.OrdinalIgnoreCase
        mcolApp = New Dictionary(Of String, IATVApp)(StringComparer.OrdinalIgnoreCase)
        mUomTables = New ATVUOMs
        mDynaLists = New SortedList(Of String, ATVList)(StringComparer.OrdinalIgnoreCase)

        mTeamsBFDName = ""
        mLanguage = 1
        mPageFormat = 1
        mIsDirty = False

        mStartUpMode = 0

        'V8: This option is not available in V8
        mParallelRunMode = 0

        mIsDestroyed = False
        mFileName = ""
        mDefaultUnits = 1

        mFullFileName = ""
        mShowStatusWindow = True

        mFileLockNum = 0
        mSaveFunction = 0
        mSaveAsNonMultiStream = False
        mOpenedAsMultiStream = True
        mForeignApp = Nothing
        ' ClassInit runs after the defaults above, so anything it reads through properties sees
        ' them already in place.
        ClassInit()
        mConvertPQValue = True
        psfFileGen = Nothing



        mBjacUOM = Nothing

        GetProgSettings()

    End Sub

    ''' <summary>
    ''' Each numeric setting goes through CShort, so a configured value outside the Short range
    ''' throws during construction. Any nonzero ExpandedBrowser value counts as True.
    ''' </summary>
    Private Sub GetProgSettings()

        Dim cps As ProgSettingsConfigSection = ConfigHelper.GetConfigHeper().SettingsSection
        mPageFormat = cps.Settings.PageFormat
        mDefaultUnits = CShort(cps.Settings.DefaultUnits)
        mAutoSave = CShort(cps.Settings.AutoSave)
        mSaveWhenStarts = CShort(cps.Settings.SaveWhenStarts)
        mExecutionControl = CShort(cps.Settings.ExecutionControl)
        mShowVarAttributes = CShort(cps.Settings.ShowVariableAttributes)
        mPrintFontName = cps.Settings.PrintFontName
        mVarDragDropType = CShort(cps.Settings.VarDragDropType)
        mPrintHeadings = CShort(cps.Settings.PrintHeadings)
        mNozzleSizeSpecType = CShort(cps.Settings.NozzleSizeSpecType)
        mExpandedBrowser = cps.Settings.ExpandedBrowser <> 0
    End Sub
    ''' <summary>
    ''' All setup goes through Class_Initialize_Renamed, so constructing the service already touches
    ''' the file system, the registry, configuration and the PATH variable.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Sets up the temp path, then copies databases and loads unit tables before reading the ASME
    ''' settings. Reading those settings through the properties, rather than the fields, means the
    ''' registry values are fetched and validated the same way as on later access.
    ''' </summary>
    Private Sub ClassInit()
        StaticPathName = FindAppPath()
        mTempPath = GetBjacTempPath()
        StaticTempPath = mTempPath

        CopyDB()
        LoadUOMTable(mPathName)
        ' Any positive result sets mFoundAPlus; zero or a negative result clears it.
        If CHECKASPENPLUS() > 0 Then
            mFoundAPlus = True
        Else
            mFoundAPlus = False
        End If

        mASMEMatUnits = Me.ASMEMatUnits
        mAsmeMatYear = Me.ASMEMatYear

        mPreAsmeMatYear = -100
        mPreASMEMatUnits = -100
    End Sub

    Private ReadOnly lockObject As New Object
    Private _updatingApp As Boolean = False
    Private _transferringApp As Boolean = False


End Class
