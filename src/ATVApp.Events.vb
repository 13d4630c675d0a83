' Forwards tab-hiding and new-activity notices to every browser in mBrowsers, and raises
' simulator-input, run-message, clean-up and data-checked events to subscribers. It also keeps
' temporary copies of result scalars and arrays whose names carry the Previous prefix.
' GetPreviousScalar creates such a copy on first request, and UpdatePrevious later fills every
' copy from the results and refreshes bound controls, so a copy only holds data after
' UpdatePrevious has run. For the Tasc application, SetIntialValue fills empty scalars from their
' initial values and SetUndefined blanks them again. Other helpers read a working directory from
' the registry, delete side files that share a base name, and collect unique load warnings.
Imports ATVInterfacesVB
Imports ParamNames = ATVInterfacesVB.Constants.ParameterNames
Imports PropertiesHelper = ATVPropertiesHelper.PropertiesHelper
Imports ComponentNames = ATVInterfacesVB.Constants.ComponentNames
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports ATVImperial
Imports System.Windows.Forms

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVApp, INotifyPropertyChanged


#Region "Private Data"

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Each browser receives the negation of New_Value. When New_Value is False, the browser also
    ''' gets EnableControl with True for the same control and tab. If mBrowsers is unset, the call
    ''' does nothing.
    ''' </summary>
    Public Sub HideDatasetTab(ByVal formname As String, ByVal DataSet As Short, Optional ByVal ControlName As String = "", Optional ByVal TabIndex As Short = -1, Optional ByVal New_Value As Boolean = True) Implements ATVInterfacesVB.IATVApp.HideDatasetTab
        If Not mBrowsers Is Nothing Then
            For Each b In mBrowsers
                b.HideDatasetTab(formname, DataSet, ControlName, TabIndex, Not New_Value)
                If Not New_Value Then
                    b.EnableControl(formname, ControlName, TabIndex, Not New_Value)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each file is sFileName plus an extension, and Kill runs only after Dir finds that file. The
    ''' .bhis, .bter and .brep files are always removed. The other four extensions are removed only
    ''' when DestroyAll is True, which is its default.
    ''' </summary>
    Private Function DestroyUnwantedAspenPropertiesFiles(ByRef sFileName As String, Optional ByRef DestroyAll As Boolean = True) As Integer
        If Dir(sFileName & ".bhis", FileAttribute.Normal) <> vbNullString Then Kill(sFileName & ".bhis")
        If Dir(sFileName & ".bter", FileAttribute.Normal) <> vbNullString Then Kill(sFileName & ".bter")
        If Dir(sFileName & ".brep", FileAttribute.Normal) <> vbNullString Then Kill(sFileName & ".brep")
        If DestroyAll = True Then
            If Dir(sFileName & ".aprhis", FileAttribute.Normal) <> vbNullString Then Kill(sFileName & ".aprhis")
            If Dir(sFileName & ".aprpdf", FileAttribute.Normal) <> vbNullString Then Kill(sFileName & ".aprpdf")
            If Dir(sFileName & ".def", FileAttribute.Normal) <> vbNullString Then Kill(sFileName & ".def")
            If Dir(sFileName & ".aprop", FileAttribute.Normal) <> vbNullString Then Kill(sFileName & ".aprop")
        End If
    End Function

    Private Function GetPath() As String
        Dim reg As New CRegAid
        Dim sPath As String = "Software\AspenTech\B-JAC\CurVer"
        ' Reads the default value of the version key; if that is empty or missing, the fixed
        ' fallback version is used instead.
        Dim sCurrentVer As String = CStr(reg.GetRegistryValue(Microsoft.Win32.RegistryHive.LocalMachine, sPath, ""))
        If String.IsNullOrEmpty(sCurrentVer) Then
            sCurrentVer = "38.0.0.380"
        End If
        sPath = "Software\AspenTech\B-JAC\" & Left(sCurrentVer, 4) & "\BJACWIN"

        ' The result is the EDR_WorkDirA value from that versioned key, converted with CStr.
        GetPath = CStr(reg.GetRegistryValue(Microsoft.Win32.RegistryHive.LocalMachine, sPath, "EDR_WorkDirA"))
    End Function

    'This method erases all scalars with the source of data set to 'Initial Value' when they coming to
    'new activity ID from reload button in the WP
    Private Sub SetUndefined()
        ' Only the Tasc application is affected. A scalar is considered only when its Source is 0
        ' and its InitialValue is non-empty.
        If mName = "Tasc" Then
            Try
                For Each oScl As ATVScalar In mScalars
                    If oScl.Source = 0 And Not String.IsNullOrEmpty(oScl.InitialValue) Then
                        ' Input and output scalars with a non-empty ValuePureSI are blanked to an
                        ' empty string, which is the state SetIntialValue treats as needing its
                        ' initial value.
                        If oScl.Category = PropertiesHelper.GridType.InputData And Not String.IsNullOrEmpty(CStr(oScl.ValuePureSI)) Then
                            oScl.ValuePureSI = ""
                        End If
                        If oScl.Category = PropertiesHelper.GridType.OutputData And Not String.IsNullOrEmpty(CStr(oScl.ValuePureSI)) Then
                            oScl.ValuePureSI = ""
                        End If
                        If oScl.Category = PropertiesHelper.GridType.ParameterData Then
                            If oScl.ValuePureSI <> -30000S Then

                            End If
                        End If
                    End If
                Next oScl

            Catch ex As Exception
                ' An exception from any scalar ends the loop. The message is shown, and the
                ' scalars not yet visited keep their values.
                MessageBox.Show("Error in ATVApp.SetUndefined: " & ex.Message)
            End Try
        End If
    End Sub

    'This method sets all scalars with the source of data set to 'Initial Value' to their inital value when they are loading in
    'their initial state into the ATV
    Private Sub SetIntialValue()
        ' Uses the same Tasc and Source 0 filter as SetUndefined, but writes InitialValue into
        ' empty slots instead of clearing them.
        If mName = "Tasc" Then
            Try
                For Each oScl As ATVScalar In mScalars
                    If oScl.Source = 0 And Not String.IsNullOrEmpty(oScl.InitialValue) Then
                        ' Input and output values are reset only when empty; non-empty ones are
                        ' kept.
                        If oScl.Category = PropertiesHelper.GridType.InputData And String.IsNullOrEmpty(CStr(oScl.ValuePureSI)) Then
                            oScl.ValuePureSI = oScl.InitialValue
                        End If
                        If oScl.Category = PropertiesHelper.GridType.OutputData And String.IsNullOrEmpty(CStr(oScl.ValuePureSI)) Then
                            oScl.ValuePureSI = oScl.InitialValue
                        End If
                        If oScl.Category = PropertiesHelper.GridType.ParameterData Then
                            ' Parameter scalars count as unset when they hold -30000 rather than
                            ' an empty string, and only then take their initial value.
                            If oScl.ValuePureSI = -30000S Then
                                oScl.ValuePureSI = oScl.InitialValue
                            End If

                        End If
                    End If
                Next oScl

            Catch ex As Exception
                MessageBox.Show("Error in ATVApp.SetInitialValue: " & ex.Message)
            End Try
        End If
    End Sub
#End Region


#Region "IATVApp"


    Public Property NumberOfDistributors() As Integer Implements IATVApp.NumberOfDistributors
        Get
            Return m_NumberOfDistributors
        End Get
        Set(ByVal vNewValue As Integer)
            m_NumberOfDistributors = vNewValue
        End Set
    End Property

    Public Property NumberOfFinTypes() As Integer Implements IATVApp.NumberOfFinTypes
        Get
            Return m_NumberOfFinTypes
        End Get
        Set(ByVal vNewValue As Integer)
            m_NumberOfFinTypes = vNewValue
        End Set
    End Property

    ''' <summary>
    ''' Stores the caller's object, file name and vaporizer type in fields without checking them.
    ''' Omitting vaporizerType stores an empty string.
    ''' </summary>
    Public Sub SetAspenAppContext(ByVal objAspenApp As Object, _
       ByVal fNameAspenApp As String, _
       Optional ByVal vaporizerType As String = "") Implements IATVApp.SetAspenAppContext
        mAspenContextFname = fNameAspenApp
        mAspenContextObject = objAspenApp
        mVaporizerType = vaporizerType
    End Sub

    ''' <summary>
    ''' Passes the identifier to each browser in collection order. If there are no browsers, nothing
    ''' happens.
    ''' </summary>
    Public Sub RaiseNewActivity(ByVal activityIdentifier As String) Implements IATVApp.RaiseNewActivity
        If Not (mBrowsers Is Nothing) Then
            For Each appBrowser In mBrowsers
                appBrowser.RaiseNewActivity(activityIdentifier)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Relays a monitor message through the same NewRunMessage event that RaiseNewRunMessage uses.
    ''' </summary>
    Private Sub TascMon_NewMsg(ByVal Msg As String)
        RaiseEvent NewRunMessage(Msg)
    End Sub

#End Region

#Region "Events"

    Public Property DetectInputChanges() As Boolean Implements ATVInterfacesVB.IATVApp.DetectInputChanges
        Get
            ' The flag is stored inverted as mIsolationMode. Setting DetectInputChanges to False
            ' turns isolation on, and reading it returns the negation back.
            DetectInputChanges = Not mIsolationMode
        End Get
        Set(ByVal vNewValue As Boolean)
            mIsolationMode = Not vNewValue
        End Set
    End Property

#End Region

#Region "Persisted Events"

    Public Event InputChange As IATVApp.InputChangeEventHandler Implements IATVApp.InputChange

    Public Sub NumberOfStreamsChanged(ByRef value As Short) Implements ATVInterfacesVB.IATVApp.NumberOfStreamsChanged
        ' NumberOfStreams is assigned first, so the property already holds the new count when the
        ' service receives Me to rebuild thermo information and reload for multiple streams.
        NumberOfStreams = value
        Me.ATVService.InitializeThermoInfo(Me)
        Me.ATVService.ReLoadAppForMultiStreams(Me, value)
    End Sub

    'Raised by a Bhf file to ATVScalar
    'Persisted to ATVSys.Bhf project file
    'Raised by ATVScalar to ATVApp to Browsers
    Public Event SignalSimulatorInputChanged As IATVApp.SignalSimulatorInputChangedEventHandler Implements IATVApp.SignalSimulatorInputChanged

    Public Sub RaiseSimulatorInputChanged() Implements ATVInterfacesVB.IATVApp.RaiseSimulatorInputChanged
        ' While an asynchronous data check is running, the event is not raised. Only
        ' _DelaySimNotifyForAsyncCheckData is set, to record the suppressed notice.
        If _AsyncCheckIsRunning Then
            _DelaySimNotifyForAsyncCheckData = True
            Return
        End If
        RaiseEvent SignalSimulatorInputChanged()
    End Sub

    Public Sub RaiseNewRunMessage(ByVal Msg As String) Implements ATVInterfacesVB.IATVApp.RaiseNewRunMessage
        RaiseEvent NewRunMessage(Msg)
    End Sub

    Public Event SignalSubCleanUpStarted As IATVApp.SignalSubCleanUpStartedEventHandler Implements IATVApp.SignalSubCleanUpStarted

    Public Sub RaiseSubCleanUpStarted() Implements IATVApp.RaiseSubCleanUpStarted
        RaiseEvent SignalSubCleanUpStarted()
    End Sub

    'Raised by the ATVSolver.CheckData method to any subscribers
    Public Event DataChecked As IATVApp.DataCheckedEventHandler Implements IATVApp.DataChecked

    ''' <summary>
    ''' An event can only be raised inside its declaring class, so this Friend wrapper lets other
    ''' code in the assembly trigger DataChecked.
    ''' </summary>
    Friend Sub FireDataChecked()
        RaiseEvent DataChecked()
    End Sub

    Sub FireForeignAction(ByVal code As Integer) Implements IATVApp.FireForeignAction
        ' The Nothing check means the call is skipped when no ForeignAction is assigned.
        If ForeignAction IsNot Nothing Then
            ForeignAction(code)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Works on the passed pApp, not on Me. An ElementInArray of 0 selects the scalar path. For
    ''' VarName Pressure, it looks for the temp scalar PreviousPressure and the result scalar
    ''' Pressure. The result is Nothing when neither of them exists.
    ''' </summary>
    Public Function GetPreviousScalar(ByVal pApp As IATVApp, ByVal VarName As String, ByVal ElementInArray As Integer) As IATVScalar Implements ATVInterfacesVB.IATVApp.GetPreviousScalar
        Dim PREVIOUS_PREFIX As String = "Previous"
        GetPreviousScalar = Nothing
        Dim PreviousName As String = PREVIOUS_PREFIX & VarName
        If ElementInArray = 0 Then
            Dim oTempScalar As IATVScalar = pApp.TempScalars.Item(PreviousName)
            Dim oResultScalar As IATVScalar = pApp.ResultScalars.Item(VarName)
            If oTempScalar Is Nothing AndAlso oResultScalar IsNot Nothing Then
                ' The new temp scalar copies only the result's type, category and unit. Its values
                ' are supplied later by the CopyScalar call in UpdatePrevious.
                GetPreviousScalar = pApp.TempScalars.Add(pApp, "", PreviousName, oResultScalar.VType, oResultScalar.Category, oResultScalar.Uom, False, 0)
            ElseIf oTempScalar IsNot Nothing Then
                GetPreviousScalar = oTempScalar
            End If
        Else
            ' Any non-zero ElementInArray takes the array path. CShort throws OverflowException
            ' for indexes outside the Short range, such as 40000.
            Dim oTempArrayObject As IATVArray = pApp.TempArrays.Item(PreviousName)
            Dim oResultArrayObject As IATVArray = pApp.ResultArrays.Item(VarName)
            If oTempArrayObject Is Nothing AndAlso oResultArrayObject IsNot Nothing Then
                Dim intArraySize As Integer = oResultArrayObject.GetSize
                ' The temp array is created with the same size as the result array, so the same
                ' element indexes are valid in both.
                oTempArrayObject = pApp.TempArrays.Add(pApp, "", intArraySize, PreviousName, oResultArrayObject.VType, oResultArrayObject.Category, oResultArrayObject.Uom, False, 0)
                GetPreviousScalar = oTempArrayObject.GetElement(CShort(ElementInArray))
            ElseIf oTempArrayObject IsNot Nothing Then
                GetPreviousScalar = oTempArrayObject.GetElement(CShort(ElementInArray))
            End If
        End If
    End Function

    ''' <summary>
    ''' Pairs every Previous-prefixed temp entry with the result entry named by the rest of its
    ''' name, so PreviousPressure pairs with Pressure. The service then copies each result into its
    ''' temp entry. Temp entries without a matching result keep their old contents.
    ''' </summary>
    Public Sub UpdatePrevious(ByVal pApp As IATVApp) Implements ATVInterfacesVB.IATVApp.UpdatePrevious
        Dim PREVIOUS_PREFIX As String = "Previous"

        Dim Temp As IATVScalar
        Dim varScalar As IATVScalar
        Dim varTemp As IATVScalar
        For Each Temp In pApp.TempScalars
            If Temp.Name.StartsWith("Previous") Then
                varScalar = pApp.ResultScalars.Item(Temp.Name.Substring(PREVIOUS_PREFIX.Length))
                varTemp = pApp.TempScalars.Item(Temp.Name)

                If Not varScalar Is Nothing Then
                    Call CType(pApp.ATVService, IATVService).CopyScalar(varScalar, varTemp)
                End If
            End If
        Next

        Dim Temp2 As IATVArray
        Dim varScalar2 As IATVArray
        Dim varTemp2 As IATVArray
        For Each Temp2 In pApp.TempArrays
            If Temp2.Name.StartsWith(PREVIOUS_PREFIX) Then
                varScalar2 = pApp.ResultArrays.Item(Temp2.Name.Substring(PREVIOUS_PREFIX.Length))
                varTemp2 = pApp.TempArrays.Item(Temp2.Name)

                If Not varScalar2 Is Nothing Then
                    Call CType(pApp.ATVService, IATVService).CopyArray(varScalar2, varTemp2)
                End If
            End If
        Next

        ' Runs only after both copy loops, so the controls bound to temp scalars and arrays are
        ' refreshed once, with all values already updated.
        pApp.UpdateControlsInScalars(pApp.TempScalars)
        pApp.UpdateControlsInArrays(pApp.TempArrays)
    End Sub



#Region "Friend Subs"

    'This method add one item to the mLoadWarningList
    Friend Function AddLoadWarning(ByVal s As String) As Boolean
        ' Keeps mLoadWarningList free of duplicates. The function returns True only for a warning
        ' not seen before, so a caller can tell a first occurrence from a repeat.
        If Not mLoadWarningList.Contains(s) Then
            mLoadWarningList.Add(s)
            Return True
        Else
            Return False
        End If
    End Function


#End Region

End Class
