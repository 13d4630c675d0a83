' Handles an application's drawings, its registered browser windows, engine shutdown at logout,
' lookups into its input, result, recap and temporary variable collections, and XML save and load.
' Drawing display and DXF export both turn an ID into a sheet name by joining the upper-cased
' application name, an underscore and the stored drawing name minus its first three characters.
' Calls about status, control enabling and saving go to every browser in mBrowsers, which exists
' only while at least one browser is registered. SaveToXMLString writes tagged sections and a
' coded result value that LoadFromXMLString reads back.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Threading
Imports System.Xml.Linq
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports ATVINTERFACESLib
Imports ATVInterfacesVB

Partial Public Class ATVApp
    Implements ATVPersistence
    Implements IATVApp
    Implements INotifyPropertyChanged

#Region " Private/Public Variables "

    'These are needed because we save the cells from the grid array that they are in and we're only setting them while the sheet is unprotected, so that's only a a single line at a time and every line would overwrite the same saved cells.
    Private ReadOnly mGearSheets As New List(Of Object)
    Private ReadOnly mReadOnlyGearSheets As New List(Of String)
    Private mIsSheetsLocked As Boolean = True


    ' Create the AspenProperties object and have
    ' a reference on it.
    Private ReadOnly mObjAspenProp(20) As Object
    ''' <summary>
    ''' VB array bounds are upper bounds, so each of these three arrays has 21 slots, indices 0 to
    ''' 20; Class_Initialize_Renamed sets only slots 1 and 2 of the legacy flags.
    ''' </summary>
    Private ReadOnly mThermoInfoStatus(20) As Short
    Private ReadOnly m_LegacyAspenProperties(20) As Boolean

    ' Flag used to know if we are connected to the simulator/s
    Private m_IsConnectedToSimulators As Boolean = True

#End Region

    ''' <summary>
    ''' Friend, so only code in this assembly can create an instance; every collection is built by
    ''' Class_Initialize_Renamed before any other member can run.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Runs only when a main form exists and no MDI form has been made yet. The form is shown
    ''' minimized and then hidden so that ActiveApp runs on a loaded form without appearing on
    ''' screen. The window state is saved before minimizing and put back afterwards.
    ''' </summary>
    Friend Sub LoadMDIForm()
        If mMainForm IsNot Nothing And mMDIForm Is Nothing Then
            Dim tempForm As Object = mMainForm
            Dim wndState As Integer = tempForm.WindowState
            tempForm.WindowState = System.Windows.Forms.FormWindowState.Minimized
            tempForm.Show()
            tempForm.ActiveApp(mName)
            tempForm.Hide()
            tempForm.WindowState = wndState
            tempForm = Nothing
        End If
    End Sub

    Public Sub DisplayDrawing(ByVal hWnd As Integer, ByVal DrawingID As Integer) Implements IATVApp.DisplayDrawing
        ' The key is "D" followed by the ID. The dictionary indexer throws for an unknown ID, and
        ' that happens before the Try. The first three characters of the stored name are dropped.
        ' For example, application "Tasc" with value "001Pic" gives "TASC_Pic".
        Dim ShName As String = mDrawingNames($"D{DrawingID}")
        ShName = UCase(mName) & "_" & Mid(ShName, 4)
        Try
            ' Any exception from drawing, including one from a document that was never set, is
            ' swallowed, so the window simply stays undrawn.
            mBFDDoc.OnDraw(hWnd, ShName)
        Catch ex As Exception
            'Just eat it for now
        End Try
    End Sub

    Public Sub PrintDrawing(Optional ByVal DrawingID As Integer = 0, Optional ByVal PrinterAssigned As Object = Nothing) Implements IATVApp.PrintDrawing
    End Sub

    Private Sub PrintDrawing0(ByRef DrawName As String)
    End Sub

    ''' <summary>
    ''' Case-insensitive linear search over the document's names, indices 0 to GetSize - 1; an empty
    ''' document gives False.
    ''' </summary>
    Private Function DrawingExists0(ByRef DrawName As String) As Boolean

        Dim I As Integer
        For I = 0 To mBFDDoc.GetSize() - 1
            If UCase(DrawName) = UCase(mBFDDoc.GetName(I)) Then
                Return True
            End If
        Next I
        Return False
    End Function

    ''' <summary>
    ''' Returns True only if every attempted export succeeds; any exception gives False. A nonzero
    ''' DrawingID exports one drawing, while zero exports every stored drawing next to the same base
    ''' path.
    ''' </summary>
    Public Function ExportToDXF(Optional ByVal DrawingID As Integer = 0, Optional ByVal DXFFileName As String = "") As Boolean Implements IATVApp.ExportToDXF
        Dim ShName As String
        Dim InpName As String
        Dim NewName As String
        Dim SuccessFlag As Boolean

        If DXFFileName = "" Then
            NewName = mService.GetFullFileName
            ' The last four characters, taken as the extension with its dot, are dropped, so
            ' "job.abc" becomes "job".
            InpName = VB.Left(NewName, Len(NewName) - 4)
        Else
            InpName = DXFFileName
        End If
        ' A ".DXF" suffix in any case is removed so that it is not doubled when the sheet part and
        ' ".DXF" are appended.
        If UCase(VB.Right(InpName, 4)) = ".DXF" Then
            NewName = VB.Left(InpName, Len(InpName) - 4)
        Else
            NewName = InpName
        End If

        Try
            SuccessFlag = True
            ShName = UCase(mName) & "_"
            If DrawingID <> 0 Then

                ' The drawing is looked up by its key "D" & ID; an unknown ID exports nothing.
                mDrawingNames.TryGetValue("D" & DrawingID, InpName)
                ' TryGetValue leaves InpName as Nothing for an unknown ID, and VB treats Nothing
                ' as equal to "", so nothing is exported and True is returned.
                If InpName <> "" Then
                    ' ShName already ends with "_", so the file gets a double underscore while the
                    ' sheet name gets a single one. For example, base "job", application "Tasc"
                    ' and name "001Pic" give "job-TASC__Pic.DXF" and sheet "TASC_Pic".
                    NewName = NewName & "-" & ShName & "_" & VB.Mid(InpName, 4) & ".DXF"
                    ' Delete the DXF file if it already
                    ' exists.
                    If MyDir(NewName, FileAttribute.Normal) <> "" Then
                        Kill(NewName)
                    End If
                    ' For a single drawing, the export result alone becomes the return value.
                    SuccessFlag = mBFDDoc.Export2DXF(ShName & VB.Mid(InpName, 4), NewName)
                End If
            Else
                ' Export all drawings to DXF.
                If mDrawingNames.Count > 0 Then
                    ' The loop variable walks the dictionary's values, the stored drawing names,
                    ' and not its keys.
                    For Each key In mDrawingNames.Values
                        InpName = NewName & "-" & ShName & "_" & VB.Mid(key, 4) & ".DXF"
                        ' Delete the DXF file if it already
                        ' exists.
                        If MyDir(InpName, FileAttribute.Normal) <> "" Then
                            Kill(InpName)
                        End If
                        ' A failed export clears the flag, but the loop goes on, so the remaining
                        ' drawings are still written.
                        If mBFDDoc.Export2DXF(ShName & VB.Mid(key, 4), InpName) = False Then
                            SuccessFlag = False
                        End If
                    Next key
                End If
            End If
            Return SuccessFlag
        Catch
            ' Files written before the exception stay on disk even though False is returned.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Each registered browser saves its own pending changes; with no browsers nothing happens.
    ''' </summary>
    Public Sub SaveChange() Implements IATVApp.SaveChange
        If mBrowsers IsNot Nothing Then
            For Each b As Object In mBrowsers
                b.SaveChange()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Names containing "IsDirty" switch the ignore flag instead of being passed on. An "Ignore"
    ''' message saves the current flag and sets it, and any other IsDirty message restores the saved
    ''' value. There is only one saved slot, so two Ignore messages in a row save True, and the
    ''' restore then leaves the flag set.
    ''' </summary>
    Public Sub StatusNotify(ByVal VName As String) Implements IATVApp.StatusNotify
        If InStr(1, VName, "IsDirty") > 0 Then
            If InStr(1, VName, "Ignore") > 0 Then
                savedIgnoreIsDirty = m_IgnoreIsDirty
                m_IgnoreIsDirty = True
            Else
                m_IgnoreIsDirty = savedIgnoreIsDirty
            End If
        Else
            If mBrowsers IsNot Nothing Then
                Dim browserWin As Object
                For Each browserWin In mBrowsers
                    ' Every other name goes to each browser with the fixed arguments 1 and True.
                    browserWin.StatusNotify(1, VName, True)
                Next browserWin
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the request unchanged to every registered browser so that they all stay in step.
    ''' </summary>
    Public Sub EnableControl(ByVal formname As String, Optional ByVal ControlName As String = "", Optional ByVal TabIndex As Short = -1, Optional ByVal New_Value As Boolean = True) Implements IATVApp.EnableControl
        If mBrowsers IsNot Nothing Then
            Dim browserWin As Object
            For Each browserWin In mBrowsers
                browserWin.EnableControl(formname, ControlName, TabIndex, New_Value)
            Next browserWin
        End If
    End Sub

    ''' <summary>
    ''' Only the first browser is asked, because Collection indices start at 1. With no browsers the
    ''' answer is True.
    ''' </summary>
    Public Function GetControlEnabled(ByVal formname As String, Optional ByVal ControlName As String = "", Optional ByVal TabIndex As Short = -1) As Boolean Implements IATVApp.GetControlEnabled
        Dim ctrlEnabled As Boolean = True
        If mBrowsers Is Nothing Then Return ctrlEnabled
        Dim browser As Object = mBrowsers.Item(1)
        ctrlEnabled = browser.GetControlEnabled(formname, ControlName, TabIndex)
        Return ctrlEnabled
    End Function

    ''' <summary>
    ''' A browser that is already registered, matched by reference with Is, is not added a second
    ''' time.
    ''' </summary>
    Public Sub AddBrowser(ByVal myBrowser As Object) Implements IATVApp.AddBrowser
        If mBrowsers Is Nothing Then
            mBrowsers = New Collection
        End If

        Dim count As Integer = mBrowsers.Count
        For i As Integer = 1 To count
            If mBrowsers.Item(i) Is myBrowser Then
                Exit Sub
            End If
        Next
        mBrowsers.Add(myBrowser)
    End Sub

    ''' <summary>
    ''' Expects the collection to exist, which means AddBrowser has run first. Only the first match
    ''' is removed, and the loop exits at once because removal shifts the later indices. An emptied
    ''' collection is set to Nothing, which the other methods treat as having no browsers.
    ''' </summary>
    Public Sub RemoveBrowser(ByVal myBrowser As Object) Implements IATVApp.RemoveBrowser
        Dim count As Integer = mBrowsers.Count
        For i As Integer = 1 To count
            If mBrowsers.Item(i) Is myBrowser Then
                mBrowsers.Remove(i)
                Exit For
            End If
        Next
        If mBrowsers.Count = 0 Then
            mBrowsers = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Engine-based applications shut the engine down and dispose it, then clear it and drop the
    ''' license flag. Other applications call AppLogout with their own number. ResearchNetwork and
    ''' any unlisted name do nothing.
    ''' </summary>
    Private Sub LogoutApp()
        Select Case Me.Name
        Case "Tasc"

            If m_Engine IsNot Nothing Then
                m_Engine.Shutdown()
                m_Engine.Dispose()
            End If
            m_Engine = Nothing
            mLicensed = False

        Case "Hetran"
            AppLogout(2)
        Case "Aerotran"
            AppLogout(3)

        Case "ResearchNetwork"
        Case "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
            If m_Engine IsNot Nothing Then
                m_Engine.Shutdown()
                m_Engine.Dispose()
            End If
            m_Engine = Nothing
            mLicensed = False
        Case "Teams", "Teamsc"
            ' This local holds the sibling application's name. Teams and
            ' Teamsc share the engine, so it is shut down only when the sibling is not open.
            Dim siblingName As String
            If mService IsNot Nothing Then
                If Me.Name = "Teamsc" Then
                    siblingName = "Teams"
                Else
                    siblingName = "Teamsc"
                End If
                If mService.GetAppByName(siblingName) IsNot Nothing Then
                    ' Returns while the sibling is still open, so the shared engine and the
                    ' license flag are left as they are.
                    Return
                End If
            End If
            If m_Engine IsNot Nothing Then
                m_Engine.Shutdown()
                m_Engine.Dispose()
            End If
            m_Engine = Nothing
            mLicensed = False
        Case "Props"
            AppLogout(5)
        Case "Qchex"
            AppLogout(6)
        Case "Ensea"
            AppLogout(7)
        Case "Metals"
            AppLogout(8)
        End Select
    End Sub

    ''' <summary>
    ''' For a scalar, the result is the scalar wrapped by SetToArray; a Nothing lookup returns
    ''' Nothing before SetToArray is called.
    ''' </summary>
    Public Function GetArray(ByVal VarName As String, Optional ByVal IsScalar As Boolean = False) As IATVArray Implements IATVApp.GetArray
        If IsScalar Then
            Dim myScalar As ATVScalar = mScalars(VarName)
            If myScalar Is Nothing Then Return Nothing
            Return myScalar.SetToArray
        Else
            Return mArrays(VarName)
        End If
    End Function

    ''' <summary>
    ''' An Element greater than zero reads that element of the named array and copies the array's
    ''' NodeIndex onto it. Zero or a negative value returns the named scalar instead. The function
    ''' name doubles as the return variable.
    ''' </summary>
    Public Function GetScalar(ByVal VarName As String, Optional ByVal Element As Integer = 0) As IATVScalar Implements IATVApp.GetScalar
        If Element > 0 Then
            Dim myArray As ATVArray = mArrays(VarName)
            If myArray Is Nothing Then
                Return Nothing
            Else
                GetScalar = myArray.GetElement(Element)
                If GetScalar IsNot Nothing Then GetScalar.NodeIndex = myArray.NodeIndex
            End If
        Else
            GetScalar = mScalars(VarName)
        End If
    End Function

    Public Function GetResultArray(ByVal VarName As String, Optional ByVal IsScalar As Boolean = False) As IATVArray Implements IATVApp.GetResultArray
        If IsScalar Then
            Dim myScalar As ATVScalar = mResultScalars(VarName)
            If myScalar Is Nothing Then Return Nothing
            Return myScalar.SetToArray
        Else
            Return mResultArrays(VarName)
        End If
    End Function

    ''' <summary>
    ''' Unlike GetScalar, this grows the result array when needed. For example, asking for element 5
    ''' of a 3-element array calls SetSize(5) and then returns element 5. NodeIndex is not copied.
    ''' </summary>
    Public Function GetResultScalar(ByVal VarName As String, Optional ByVal Element As Integer = 0) As IATVScalar Implements IATVApp.GetResultScalar
        If Element > 0 Then
            Dim myArray As ATVArray = mResultArrays(VarName)
            If myArray Is Nothing Then
                Return Nothing
            Else
                If myArray.GetSize < Element Then myArray.SetSize(Element, "", False)
                Return mResultArrays(VarName).GetElement(Element)
            End If
        Else
            GetResultScalar = mResultScalars(VarName)
        End If
    End Function

    Public Function GetRecapArray(ByVal VarName As String) As IATVArray Implements IATVApp.GetRecapArray
        Return mRecapArrays(VarName)
    End Function

    ''' <summary>
    ''' New instances replace the old collections, so any reference held elsewhere still sees the
    ''' old contents.
    ''' </summary>
    Public Sub ClearTemp() Implements IATVApp.ClearTemp
        ' The temporary collections are emptied, so later unit switches still walk them.
        mTempArrays = New ATVArrays
        mTempScalars = New ATVScalars
    End Sub

    ''' <summary>
    ''' For Tasc, the tube layout's FirstRun is set before parsing. Each child element is handled by
    ''' its name, and unknown names are ignored. Warnings gathered during the load are shown in one
    ''' message box at the end.
    ''' </summary>
    Private Sub IATVPersistence_LoadFromXMLString(XMLString As String) Implements IATVPersistence.LoadFromXMLString

        If mName = "Tasc" Then
            Dim layout As IEDRTubeLayout = Engine.TubeLayout
            If layout IsNot Nothing Then
                layout.FirstRun = True
            End If
            layout = Nothing
        End If
        Dim xd = XElement.Parse(XMLString)
        Dim iNode As XElement
        Dim scalarsStr As String
        Dim persist As ATVPersistence

        For Each iNode In xd.Nodes.OfType(Of XElement)()
            Select Case iNode.Name
                Case "match"
                    ' Only the exact text "true", after trimming, sets the match flag; anything
                    ' else clears it.
                    If iNode.Value.Trim = "true" Then mIsMatch = True Else mIsMatch = False

                Case "result"
                    ' Decodes the value that SaveToXMLString writes. For example, 103 gives
                    ' ResultStatus 3 and sets mStatus to -1, while 3 gives 3 and leaves mStatus
                    ' unchanged. Text that is not numeric reads as 0.
                    ResultStatus = CInt(Val(iNode.Value)) Mod 100
                    If CType(Val(iNode.Value), Integer) > 99 Then
                        mStatus = -1
                    End If

                Case "uomset"
                    UomSet = CShort(Val(iNode.Value))

                Case "engineuomset"
                    ' Only Teams and Teamsc keep the stored engine unit set; every other
                    ' application is forced to 1.
                    If mName = "Teams" Or mName = "Teamsc" Then EngineUom = Val(iNode.Value) Else EngineUom = 1

                Case "scalars"
                    ' Anything other than "input", including a missing type attribute, goes to the
                    ' result collection.
                    scalarsStr = iNode.Attribute("type")
                    If scalarsStr = "input" Then
                        persist = Scalars
                    Else
                        persist = ResultScalars
                    End If
                    ' The whole element, tags included, is handed to the collection's own loader.
                    persist.LoadFromXMLString(iNode.ToString)

                Case "arrays"
                    scalarsStr = iNode.Attribute("type")
                    If scalarsStr = "input" Then
                        persist = Arrays
                        ' ArrayType is set from the attribute before loading, so result arrays get
                        ' whatever the attribute says, such as "results".
                        Arrays.ArrayType = scalarsStr
                    Else
                        persist = ResultArrays
                        ResultArrays.ArrayType = scalarsStr
                    End If
                    persist.LoadFromXMLString(iNode.ToString)

                Case "objects"
                    persist = Objects
                    persist.LoadFromXMLString(iNode.ToString)

            End Select
        Next
        If mLoadWarningList.Count > 0 Then
            Dim messageText As String = "The following warnings were triggered on loading the file." & Environment.NewLine & Environment.NewLine
            For Each warning As String In mLoadWarningList
                messageText &= "- " & warning & Environment.NewLine
            Next
            System.Windows.MessageBox.Show(messageText, "Load Warning")
        End If
    End Sub

    ''' <summary>
    ''' Builds the XML by string concatenation, and the name is inserted unescaped. The result is
    ''' written plainly when there is no service, when an MDI form exists or when SaveFunction is 2.
    ''' Otherwise 100 is added, so status 2 is stored as "102", which the loader turns back into 2
    ''' with mStatus set to -1.
    ''' </summary>
    Private Function IATVPersistence_SaveToXMLString() As String Implements IATVPersistence.SaveToXMLString
        Dim xmlStr As String = "<application name=" & ControlChars.Quote & mName & ControlChars.Quote & ">"
        If mIsMatch Then
            xmlStr &= "<match>true</match>"
        Else
            xmlStr &= "<match>false</match>"
        End If
        If mService Is Nothing Then
            xmlStr &= "<result>" & Trim(Str(ResultStatus)) & "</result>"
        ElseIf MDIForm IsNot Nothing Or mService.SaveFunction = 2 Then
            xmlStr &= "<result>" & Trim(Str(ResultStatus)) & "</result>"
        Else
            xmlStr &= "<result>" & Trim(Str(100 + ResultStatus)) & "</result>"
        End If

        xmlStr &= "<uomset>" & Trim(Str(UomSet)) & "</uomset>"
        ' Unit sets pair up as 1 and 4 to 1, 2 and 5 to 2, and 3 and 6 to 3. Any other value
        ' writes no element, and the loader then leaves EngineUom unchanged.
        Select Case UomSet
            Case 1, 4
                xmlStr &= "<engineuomset>1</engineuomset>"
            Case 2, 5
                xmlStr &= "<engineuomset>2</engineuomset>"
            Case 3, 6
                xmlStr &= "<engineuomset>3</engineuomset>"
        End Select

        Dim persist As ATVPersistence
        ' Each section's type tag is set just before it is saved, because the loader sends "input"
        ' sections to the input collections and everything else to the results.
        If Scalars IsNot Nothing Then
            persist = Scalars
            Scalars.ScalarType = "input"
            xmlStr &= persist.SaveToXMLString
        End If
        If Arrays IsNot Nothing Then
            persist = Arrays
            Arrays.ArrayType = "input"
            xmlStr &= persist.SaveToXMLString
        End If
        If ResultScalars IsNot Nothing Then
            persist = ResultScalars
            ResultScalars.ScalarType = "results"
            xmlStr &= persist.SaveToXMLString
        End If
        If ResultArrays IsNot Nothing Then
            persist = ResultArrays
            ResultArrays.ArrayType = "results"
            xmlStr &= persist.SaveToXMLString
        End If
        If Objects IsNot Nothing Then
            persist = Objects
            xmlStr &= persist.SaveToXMLString
        End If
        xmlStr &= "</application>"
        Return xmlStr
    End Function

    ''' <summary>
    ''' Every variable collection is created here, so lookups never meet a Nothing collection.
    ''' External handles start as Nothing and state flags start cleared.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        mPrintNodes = New clsPrintNodes
        mScalars = New ATVScalars
        mArrays = New ATVArrays
        mResultScalars = New ATVScalars
        mResultArrays = New ATVArrays
        mTempArrays = New ATVArrays
        mTempScalars = New ATVScalars
        mRecapArrays = New ATVArrays
        mExcelCells = New clsExcelCells
        mExcelGearCells = New clsExcelCells
        mDrawingNames = New Dictionary(Of String, String)
        mWordCells = New clsExcelCells
        mObjects = New ATVObjects

        mLoadWarningList = New List(Of String)

        mWordApp = Nothing
        mBFDDoc = Nothing
        mBrowsers = Nothing
        mCrntBrowser = Nothing
        mExcelApp = Nothing
        mVarExplorer = Nothing
        mIsDirty = False
        mIsActive = False
        mMDIForm = Nothing
        mStatus = 0
        mRunID = ""
        mRecapFileNames = Nothing
        mRecapCaseNum = 0

        mDoCheck = False
        mEnableExcel = False
        mEnableRun = False
        mIsDestroyed = False
        m_IgnoreIsDirty = False

        m_APropInterface = New ATVPropertiesHelper.AspenProperties
        m_LegacyAspenProperties(1) = False
        m_LegacyAspenProperties(2) = False

    End Sub

#Region "Locking Sheet Changes"
    ''' <summary>
    ''' ReadOnly, so every lock taken on it uses the same instance.
    ''' </summary>
    Private ReadOnly excelLockObject As New Object()

#End Region
#Region " Variables for async collection of Check Data "
    Private _RecallAsyncCheckData As Boolean = False
    Private _AsyncCheckIsRunning As Boolean = False
    Private _DelaySimNotifyForAsyncCheckData As Boolean = False

#End Region

End Class
