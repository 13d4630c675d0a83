' Holds the state of one case behind a COM-visible interface: its input, result, recap and
' temporary scalar and array collections, the forms and browsers showing it, optional Excel and
' Word handles, and flags for dirtiness, matching, status and run control. Most properties simply
' store or return these fields. Status and IsComplete recompute the input status through
' ResetStatus on each read, which runs CheckData and ResetFieldStatus and then scans every scalar
' and array for completeness. CanRun and HasResults read the stored status codes without
' recomputing them. Setting IsDirty to True clears IsMatch, which asks every browser to redraw its
' status bitmap.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Imports ATVAspenProps
Imports ATVBEXStructure
Imports ATVBJDBFDGuids
Imports ATVBJDConst
Imports ATVConstants
Imports ATVInterfacesVB
Imports ATVPropertiesHelper
Imports ATVUnitConversion
Imports ATVVBCommon
Imports CASEUTILITYLib
Imports BJDFile_NET
Imports BelneLia.EDR.Components.Configuration

Imports BelneLia.EDR.Resources

Imports UnitConversion

<ProgId("ATVDataServer.ATVApp"),
 Guid("C974EEBD-0F32-4BBF-9716-7CAE7C0A9673"),
 ClassInterface(ClassInterfaceType.None),
 ComDefaultInterface(GetType(ATVInterfacesVB.IATVApp))>
Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence

    Implements ATVInterfacesVB.IATVApp
    Implements INotifyPropertyChanged


#Region " Member Variables "
    ''' <summary>
    ''' Input collections are exposed through Scalars and Arrays, and ResetStatus walks them. The
    ''' result collections are exposed through ResultScalars and ResultArrays.
    ''' </summary>
    Private mObjects As ATVObjects
    Private mScalars As ATVScalars
    Private mArrays As ATVArrays
    Private mResultScalars As ATVScalars
    Private mResultArrays As ATVArrays
    Private mRecapArrays As ATVArrays
    Private mTempScalars As ATVScalars
    Private mTempArrays As ATVArrays
    Private mBFDDoc As BJDFile
    Private mRecapFileNames As List(Of String)
    Private mDrawingNames As Dictionary(Of String, String)

    ''' <summary>
    ''' The browser the user is working in; when it is Nothing, ATVBrowser falls back to the first
    ''' entry of mBrowsers.
    ''' </summary>
    Private mCrntBrowser As Object
    ''' <summary>
    ''' A one-based VB Collection of browsers; the IsMatch setter calls ShowStatusBitmap on each of
    ''' its items.
    ''' </summary>
    Private mBrowsers As Microsoft.VisualBasic.Collection
    Private mMDIForm As Object
    Private mMainForm As Object
    Private mVarExplorer As Object
    Private mLoadWarningList As List(Of String)

    ''' <summary>
    ''' While this is set, ResetStatus returns without recomputing, and EnableExcel reports
    ''' mEnableExcel; when it is Nothing, EnableExcel always reads False.
    ''' </summary>
    Private mExcelApp As Object
    Private mEnableExcel As Boolean
    Private mExcelCells As clsExcelCells

    ' this is needed to prevent the unwanted sheet change running the engine
    Private mEnableExcelChange As Boolean
    Private mExcelSheetHelper As Object
    Private mExcelGearCells As clsExcelCells

    Private mPrintNodes As clsPrintNodes

    Private mService As ATVService
    Private mEnableRun As Boolean

    ' Flag to signify the ATVApp has been destroyed, like when the engine crashes
    ' to prevent clean-up procedures on the Form from raising errors trying to clean it up...
    Private mIsDestroyed As Boolean

    ''' <summary>
    ''' When True, the IsDirty setter ignores every assignment.
    ''' </summary>
    Private mIsolationMode As Boolean
    Private mWordApp As Object
    Private mWordCells As clsExcelCells

    Private mRecapCaseNum As Integer
    Private mRunID As String
    Private mName As String
    Private mLanguage As Integer
    Private mUomSet As Short
    Private mIsDirty As Boolean
    Private mIsMatch As Boolean
    Private mIsActive As Boolean
    Private mIsSelectedForOpen As System.Nullable(Of Boolean)
    Private mWidthNav As Integer
    Private mHeightMessage As Integer
    Private mDoCheck As Boolean
    Private mLicensed As Boolean
    ''' <summary>
    ''' Input status code: ResetStatus sets 1 when every scalar and array is complete and 0
    ''' otherwise, and CanRun treats 1 as runnable.
    ''' </summary>
    Private mStatus As Integer
    ''' <summary>
    ''' Result status code; HasResults is True only when this equals 1.
    ''' </summary>
    Private mResultStatus As Integer
    Private mEngineUom As Integer

    Public Event RunStarted As IATVApp.RunStartedEventHandler Implements IATVApp.RunStarted
    Public Event RunFinished As IATVApp.RunFinishedEventHandler Implements IATVApp.RunFinished
    Public Event GetProperties As IATVApp.GetPropertiesEventHandler Implements IATVApp.GetProperties
    Public Event NewRunMessage As IATVApp.NewRunMessageEventHandler Implements IATVApp.NewRunMessage
    Public Event UnitUpdated As IATVApp.UnitUpdatedEventHandler Implements IATVApp.UnitUpdated
    Public Event ExcelSheetChanged As IATVApp.ExcelSheetChangedEventHandler Implements IATVApp.ExcelSheetChanged

    ''' <summary>
    ''' Captures two digit runs joined by a hyphen, so "12-34" yields groups "12" and "34".
    ''' </summary>
    Private Shared ReadOnly CommentElemReg As New Regex("(\d+)-(\d+)")
    ''' <summary>
    ''' Matches a comma, with optional surrounding spaces, followed by "JALDEVIKVariable" and any single
    ''' character, because the trailing "." is not escaped.
    ''' </summary>
    Private Shared ReadOnly UnitCommentReg As New Regex("\s*,\s*JALDEVIKVariable.")
    Private Shared ReadOnly AUTONUMBERVAR As String = "__AUTO__"
    Private Shared ReadOnly UnitCommentSeparator As String = ","
    ''' <summary>
    ''' The executing assembly's folder with a trailing separator, so file names can be appended
    ''' directly.
    ''' </summary>
    Private Shared ReadOnly dllPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & Path.DirectorySeparatorChar
    ''' <summary>
    ''' Loaded during type initialization; if the file cannot be loaded, the first use of ATVApp
    ''' fails with a TypeInitializationException.
    ''' </summary>
    Private Shared ReadOnly WrapperDLL As Assembly = Assembly.LoadFile(dllPath & "UnmanagedEngineWrapper.dll")

    Public Property CheckDataAction As Action Implements IATVApp.CheckDataAction


    Private m_Engine As IEDREngine
    ''' <summary>
    ''' When True, the IsDirty setter ignores assignments, just as isolation mode does.
    ''' </summary>
    Private m_IgnoreIsDirty As Boolean
    Private savedIgnoreIsDirty As Boolean
    Private m_NumberOfStreams As Short
    Private m_NumberOfFinTypes As Integer
    Private m_NumberOfDistributors As Integer
    Private m_ResultFormAfterRun As String
    Private m_ProblemDefinitionAfterUpdate As String
    Private mDefaultPlotCategories As String
    Private m_APropInterface As AspenProperties

    Public ForeignAction As Action(Of Integer)
#End Region

#Region " Public Properties "

    Private mAspenContextObject As Object

    Private mAspenContextFname As String

    Private mVaporizerType As String

    ''' <summary>
    ''' Quickly check if Connected to Aspen Simulators
    ''' </summary>
    Public Property IsConnectedToSimulators As Boolean Implements ATVInterfacesVB.IATVApp.IsConnectedToSimulators
        Get
            ' The stored flag is reported only when the service's StartUpMode is 3 or 4; any other
            ' mode reads False. ATVService is typed Object, so StartUpMode is resolved late-bound
            ' under Option Strict Off.
            If Not ATVService.StartUpMode = 3 And Not ATVService.StartUpMode = 4 Then
                Return False
            End If
            Return m_IsConnectedToSimulators
        End Get
        Set(ByVal Value As Boolean)
            ' The setter stores the value in every mode and raises PropertyChanged, so a later
            ' switch to mode 3 or 4 exposes it.
            m_IsConnectedToSimulators = Value
            NotifyPropertyChanged("IsConnectedToSimulators")
        End Set
    End Property

    Public Function GetHTFSTubeLayout() As Integer
    End Function
#End Region

#Region " Member Methods "
    Friend Property Licensed As Boolean
        Get
            Return mLicensed
        End Get
        Set(ByVal Value As Boolean)
            mLicensed = Value
        End Set
    End Property

    Public ReadOnly Property IsDestroyed As Boolean
        Get
            Return mIsDestroyed
        End Get
    End Property

    Public ReadOnly Property Parent As Object Implements IATVApp.Parent
        Get
            Return mService
        End Get
    End Property

    ''' <summary>
    ''' Check if the Current Unit Data Agrees with the Displayed Data
    ''' </summary>
    Public ReadOnly Property DoesAgree As Boolean Implements IATVApp.DoesAgree
        Get
            Return mIsMatch
        End Get
    End Property

    ''' <summary>
    ''' Check if Current Data up to Date and Error Free
    ''' </summary>
    Public ReadOnly Property IsComplete As Boolean Implements IATVApp.IsComplete
        Get
            ' The MDI form is loaded before the status is recomputed. Then a status of 0 means
            ' incomplete, and any other value counts as complete.
            LoadMDIForm()

            ResetStatus()
            If mStatus = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Get selection value for opening or simulation
    ''' </summary>
    Public Property IsSelectedForOpen As System.Nullable(Of Boolean) Implements ATVInterfacesVB.IATVApp.IsSelectedForOpen
        Get
            ' An unset selection reads as True, so cases are selected by default until a value is
            ' assigned.
            If mIsSelectedForOpen.HasValue Then
                Return mIsSelectedForOpen
            End If
            Return True
        End Get
        Set(ByVal Value As System.Nullable(Of Boolean))
            mIsSelectedForOpen = Value
        End Set
    End Property

    Public ReadOnly Property CanRun As Boolean Implements IATVApp.CanRun
        Get
            ' A case the service no longer knows by mName can never run, whatever its status.
            If mService.DoesAppExist(mName) = False Then
                ' this shouldn't be in the list
                Return False
            End If

            ' This reads the last computed mStatus without calling ResetStatus. An
            ' ExecutionControl of 0 allows the run even when the status is 0.
            If mStatus = 1 Or mService.ExecutionControl = 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property HasResults() As Boolean Implements IATVApp.HasResults
        Get
            ' Check for uptodate result
            If mResultStatus = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsSaved() As Boolean Implements IATVApp.IsSaved
        Get
            Return Not mIsDirty
        End Get
    End Property

    Public Property EnableExcel() As Boolean Implements IATVApp.EnableExcel
        Get
            ' Without an Excel application, this reads False even if mEnableExcel was set to True.
            If mExcelApp Is Nothing Then
                Return False
            Else
                Return mEnableExcel
            End If
        End Get
        Set(ByVal Value As Boolean)
            mEnableExcel = Value
        End Set
    End Property

    Public Property EnableExcelChange As Boolean Implements IATVApp.EnableExcelChange
        Get
            Return mEnableExcelChange
        End Get
        Set(ByVal Value As Boolean)
            mEnableExcelChange = Value
        End Set
    End Property

    Public Property EnableRun As Boolean Implements IATVApp.EnableRun
        Get
            Return mEnableRun
        End Get
        Set(ByVal Value As Boolean)
            mEnableRun = Value
        End Set
    End Property

    Public Property ResultStatus As Integer Implements IATVApp.ResultStatus
        Get
            Return mResultStatus
        End Get
        Set(ByVal Value As Integer)
            mResultStatus = Value
        End Set
    End Property

    Public Property EngineUom As Integer
        Get
            Return mEngineUom
        End Get
        Set(ByVal Value As Integer)
            mEngineUom = Value
        End Set
    End Property

    Public Property Status As Integer Implements IATVApp.Status
        Get
            ' Each read recomputes the status. A value assigned through the setter therefore lasts
            ' only until the next read, and only if ResetStatus returns early.
            ResetStatus()

            Return mStatus
        End Get
        Set(ByVal Value As Integer)
            mStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Leaves mStatus unchanged when there is no service, when Excel is attached, when StartUpMode
    ''' is not 1, or when both Aspen context fields are set. Otherwise it validates the data and
    ''' sets mStatus to 1 or 0.
    ''' </summary>
    Private Sub ResetStatus()
        If ATVService Is Nothing Then
            Exit Sub
        End If

        If mExcelApp IsNot Nothing Then Exit Sub


        ' Converts the Object-typed ATVService property to the concrete ATVService type so
        ' StartUpMode is read directly.
        Dim svc As ATVService = ATVService
        If svc.StartUpMode <> 1 Then Return

        If mAspenContextFname IsNot Nothing AndAlso mAspenContextObject IsNot Nothing Then
            'this is an Aspen Hydraulics file
            Return
        End If
        ' this sub being called before every run is inefficient
        CheckData(False)
        ResetFieldStatus()

        ' The status is optimistic and is lowered on the first incomplete item. For example, if
        ' all scalars are complete but the second array is not, the scan stops there and leaves 0.
        mStatus = 1    '  changes status from 0 to 1 if everything is OK

        Try
            For Each aScalar As ATVScalar In Scalars
                ' If field status >= 2 the data is in error
                If Not aScalar.IsComplete Then
                    mStatus = 0
                    Exit Sub
                End If
            Next


            For Each anArray As ATVArray In Arrays
                If Not anArray.IsComplete Then
                    mStatus = 0
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            ExceptionHelper.Log(ex,
                                "Aspen EDR",
                                "Error in ResetStatus",
                                True)
        End Try
    End Sub

    ''' <summary>
    ''' Get the main Form
    ''' </summary>
    ''' <remarks>Contains the toolbar, menu and mdi children</remarks>
    Public Property MDIForm() As Object
        Get
            Return mMDIForm
        End Get
        Set(ByVal Value As Object)
            mMDIForm = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the app's Recap file names
    ''' </summary>
    Public Property RecapFileNames As List(Of String) Implements IATVApp.RecapFileNames
        Get
            Return mRecapFileNames
        End Get
        Set(ByVal Value As List(Of String))
            mRecapFileNames = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from COM clients even though the class itself is COM-visible.
    ''' </summary>
    <ComVisible(False)>
    Public Property BFDDoc() As BJDFile
        Get
            Return mBFDDoc
        End Get
        Set(ByVal Value As BJDFile)
            mBFDDoc = Value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the Main Form for the case
    ''' </summary>
    ''' <remarks>Only contains the mdi children, not the toolbar or menubar
    ''' The browser that the user is working in is the active form on the MainForm</remarks>
    Public Property MainForm() As Object Implements IATVApp.MainForm
        Get
            Return mMainForm
        End Get
        Set(ByVal Value As Object)
            mMainForm = Value
        End Set
    End Property

    Public Property IsActive() As Boolean Implements IATVApp.IsActive
        Get
            Return mIsActive
        End Get
        Set(ByVal Value As Boolean)
            mIsActive = Value
        End Set
    End Property

    Public Property DoCheck() As Boolean Implements IATVApp.DoCheck
        Get
            Return mDoCheck
        End Get
        Set(ByVal Value As Boolean)
            mDoCheck = Value
        End Set
    End Property

    Public Property IsDirty() As Boolean Implements IATVApp.IsDirty
        Get
            Return mIsDirty
        End Get
        Set(ByVal Value As Boolean)
            ' Both guards make the assignment a no-op. Setting True also clears IsMatch and raises
            ' InputChange when mDoCheck is set; setting False leaves IsMatch alone.
            If mIsolationMode Then Exit Property
            If m_IgnoreIsDirty Then Exit Property

            mIsDirty = Value
            If mIsDirty Then
                IsMatch = False
                If mDoCheck Then RaiseEvent InputChange()
            End If
        End Set
    End Property

    Public Property IsMatch() As Boolean Implements IATVApp.IsMatch
        Get
            Return mIsMatch
        End Get
        Set(ByVal Value As Boolean)
            ' The value is stored before the browser check, so it takes effect even when no
            ' browsers exist yet.
            mIsMatch = Value

            If mBrowsers Is Nothing Then Exit Property

            Dim aBrowser As Object
            For Each aBrowser In mBrowsers
                ' Late-bound call on each browser object, relying on Option Strict Off.
                aBrowser.ShowStatusBitmap()
            Next aBrowser
        End Set
    End Property

    Public Property ATVService() As Object Implements IATVApp.ATVService
        Get
            Return mService
        End Get
        Set(ByVal Value As Object)
            mService = Value
        End Set
    End Property

    Public Property ATVBrowser() As Object Implements IATVApp.ATVBrowser
        Get
            Dim aBrowser As Object = Nothing
            If mCrntBrowser Is Nothing Then
                If mBrowsers Is Nothing Then Return Nothing
                ' VB Collections are one-based, so this is the first browser added.
                aBrowser = mBrowsers.Item(1)
            Else
                aBrowser = mCrntBrowser
            End If
            Return aBrowser
        End Get
        Set(ByVal Value As Object)
            mCrntBrowser = Value
        End Set
    End Property

    Public Property VarExplorer() As Object Implements IATVApp.VarExplorer
        Get
            Return mVarExplorer
        End Get
        Set(ByVal Value As Object)
            mVarExplorer = Value
        End Set
    End Property

    Public Property UomSet() As Short Implements IATVApp.UomSet
        Get
            Return mUomSet
        End Get
        Set(ByVal Value As Short)
            ' A negative value stores its absolute value without calling SetUom, so -2 stores 2
            ' directly. Zero and positive values go through SetUom. Math.Abs on Short.MinValue
            ' throws OverflowException.
            If Value < 0 Then
                mUomSet = CShort(Math.Abs(Value))
            Else
                SetUom(Value)
            End If
        End Set
    End Property

    Public Property Language() As Integer Implements IATVApp.Language
        Get
            Return mLanguage
        End Get
        Set(ByVal Value As Integer)
            ' Values below 1 are raised to 1, so 0 or -5 store 1.
            mLanguage = Value
            If mLanguage < 1 Then mLanguage = 1
        End Set
    End Property

    Public Property Name() As String Implements IATVApp.Name
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property RunID() As String Implements IATVApp.RunID
        Get
            Return mRunID
        End Get
        Set(ByVal Value As String)
            mRunID = Value
        End Set
    End Property

    Public Property WidthNav() As Integer
        Get
            Return mWidthNav
        End Get
        Set(ByVal Value As Integer)
            mWidthNav = Value
        End Set
    End Property

    Public Property HeightMessage() As Integer
        Get
            Return mHeightMessage
        End Get
        Set(ByVal Value As Integer)
            mHeightMessage = Value
        End Set
    End Property

    Public ReadOnly Property PrintNodes() As ATVInterfacesVB.IclsPrintNodes Implements IATVApp.PrintNodes
        Get
            Return mPrintNodes
        End Get
    End Property


    Public ReadOnly Property Arrays() As IATVArrays Implements IATVApp.Arrays
        Get
            Return mArrays
        End Get
    End Property

    Public ReadOnly Property Scalars() As IATVScalars Implements IATVApp.Scalars
        Get
            Return mScalars
        End Get
    End Property

    Public ReadOnly Property ResultArrays() As IATVArrays Implements IATVApp.ResultArrays
        Get
            Return mResultArrays
        End Get
    End Property

    Public ReadOnly Property ResultScalars() As IATVScalars Implements IATVApp.ResultScalars
        Get
            Return mResultScalars
        End Get
    End Property


#End Region

#Region " Variables to support asynchronous data checking "

    ''' <summary>
    ''' The thread of the running background check; other callers of CheckData wait for it
    ''' </summary>
    Private AsyncCheckThread As Threading.Thread

#End Region

End Class
