' Holds the session state of a COM-visible service object: the open applications keyed by name,
' cached lookup tables, file names and user preferences. It raises the service's events through
' overridable On methods. Preference setters that touch the user interface (StartUpMode,
' EnableRunButton, ConvertPQValue) return early when the value is unchanged; otherwise they walk
' the open applications so each one refreshes itself. Default plots go through an XML file.
' LoadDefaultPlots pulls the stored objects of one application into it. SaveDefaultPlots writes
' the user-marked plots of the open applications back and keeps the entries of applications that
' are not open.
Option Strict Off
Option Explicit On

Imports ATVINTERFACESLib
Imports ATVInterfacesVB
Imports System.Collections.Generic
Imports System.Text

<System.Runtime.InteropServices.ProgId("ATVDataServer.ATVService")>
<System.Runtime.InteropServices.Guid("EE91635F-94F2-11D2-89F9-00E029078590")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ATVInterfacesVB.IATVService))>
Partial Public Class ATVService
    Implements ATVInterfacesVB.IATVService

    Const cNumApp As Short = 13

    ''' <summary>
    ''' Open applications keyed by name, for example "Teams". SaveDefaultPlots skips entries that
    ''' are Nothing.
    ''' </summary>
    Private mcolApp As Dictionary(Of String, ATVInterfacesVB.IATVApp)
    Private mUomTables As ATVUOMs
    Private mcolMat As SortedList(Of String, String)
    Private mcolGask As SortedList(Of String, String)
    Private mPreAsmeMatYear As Integer
    Private mAsmeMatYear As Integer
    Private mNewestASMEMatYear As Integer
    Private mASMEMatUnits As Integer
    Private mPreASMEMatUnits As Integer
    Private mBJacDataSet As DataSet
    Private mStaticListDataSet As DataSet
    Private mPathName As String
    Private mInpPath As String

    Private mLanguage As Integer
    Private mMainForm As Object 'ATVMainform
    Private mTeamsBFDName As String
    Private mFileName As String
    Private mScriptFileName As String
    Private mScriptScope As Object
    Private mFullFileName As String
    Private mFileDescription As String
    Private mIsDirty As Boolean
    Private mFoundAPlus As Boolean
    Private mTempPath As String
    Private mUserDBPath As String 'User database file path

    ''' <summary>
    ''' Shared by every instance in the process, unlike the per-instance mTempPath and mPathName.
    ''' </summary>
    Private Shared StaticTempPath As String
    Private Shared StaticPathName As String


    ' These are the user preferences
    Private mStartUpMode As Short
    Private mPageFormat As Integer
    Private mAutoSave As Short
    Private mShowVarAttributes As Short
    Private mHideOpenAppSelection As Short
    Private mSaveWhenStarts As Short
    Private mDefaultUnits As Short
    Private mExecutionControl As Short
    Private mPrintFontName As String
    Private mPrintHeadings As Short
    Private mNozzleSizeSpecType As Short

    Private mExpandedBrowser As Boolean
    Private mVarDragDropType As Short
    Private mExcelDropCount As Short

    Private mExecErrorNum As Short
    Private mBjacApp As Object

    Private mIsDestroyed As Boolean
    Private mIsResult As Boolean
    Private mVersion As String
    Private mVersion0 As String
    Private pubVersion As String
    Private mPrinterName As String
    Private mConvertPQValue As Boolean
    Private mShowStatusWindow As Boolean
    Private mForeignApp As Object
    Private mFileLockNum As Short
    Private mEnableRunButton As Boolean

    Public Event Init As EventHandler(Of InitEventArgs) Implements ATVInterfacesVB.IATVService.Init
    Public Event Show As EventHandler Implements ATVInterfacesVB.IATVService.Show
    Public Event SendApp As EventHandler(Of SendAppEventArgs) Implements ATVInterfacesVB.IATVService.SendApp
    Public Event SendMsg As EventHandler(Of SendMsgEventArgs) Implements ATVInterfacesVB.IATVService.SendMsg
    Public Event RunAppCompleted As EventHandler(Of RunAppCompletedEventArgs) Implements ATVInterfacesVB.IATVService.RunAppCompleted
    Public Event Close As EventHandler Implements ATVInterfacesVB.IATVService.Close

    Private Function GetStaticListDataTable(ByVal tableName As String) As DataTable
        If mStaticListDataSet Is Nothing Then mStaticListDataSet = New DataSet("StaticListDataSet")
        ' Doubling "]" keeps the table name inside the bracketed identifier. Each table is read
        ' once and then served from the cache, so later database changes are not seen. A table
        ' that cannot be read gives Nothing.
        Try
            If Not mStaticListDataSet.Tables.Contains(tableName) Then mStaticListDataSet.Tables.Add(DatabaseManager.DatabaseHelper2.Instance.GetDataTable("Select * FROM [" & Replace(tableName, "]", "]]") & "]", tableName, ""))
        Catch
            Return Nothing
        End Try
        Return mStaticListDataSet.Tables(tableName)
    End Function

    ''' <summary>
    ''' Each On method raises its event with this object as sender, so a derived class can override
    ''' one to act before raising or in place of raising.
    ''' </summary>
    Protected Overridable Sub OnInit(ByVal e As InitEventArgs)
        RaiseEvent Init(Me, e)
    End Sub
    Protected Overridable Sub OnShow(ByVal e As EventArgs)
        RaiseEvent Show(Me, e)
    End Sub
    Protected Overridable Sub OnSendApp(ByVal e As SendAppEventArgs)
        RaiseEvent SendApp(Me, e)
    End Sub
    Protected Overridable Sub OnSendMsg(ByVal e As SendMsgEventArgs)
        RaiseEvent SendMsg(Me, e)
    End Sub
    Protected Overridable Sub OnRunAppCompleted(ByVal e As RunAppCompletedEventArgs)
        RaiseEvent RunAppCompleted(Me, e)
    End Sub

    Protected Overridable Sub OnClose(ByVal e As EventArgs)
        RaiseEvent Close(Me, e)
    End Sub


    ''' <summary>
    ''' Lets callers outside the class raise SendMsg, since the event itself can only be raised from
    ''' inside the class.
    ''' </summary>
    Public Sub RaiseSendMsgEvent(ByVal msg As String)
        OnSendMsg(New SendMsgEventArgs(msg))
    End Sub

    Private Function LoadDefaultPlots(ByRef sFileName As String, ByRef pApp As ATVApp) As Integer

        Try
            ' An empty result from MyDir ends the call before any load, leaving pApp's objects as
            ' they were.
            If MyDir(sFileName, FileAttribute.Normal) = "" Then
                Exit Function
            End If

            Dim aDoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(sFileName)

            If Not aDoc Is Nothing Then
                ' Every application element whose name attribute equals pApp.Name is applied in
                ' document order, so a later duplicate overwrites what an earlier one loaded. If
                ' an element has no objects child, ToString on Nothing throws, and the Catch ends
                ' the loop silently. The same happens for unreadable XML or a missing name
                ' attribute.
                For Each aXElement As Xml.Linq.XElement In aDoc.Root.Elements(System.Xml.Linq.XName.Get("application", ""))
                    Dim sAppName As String = aXElement.Attribute("name").Value
                    If sAppName = pApp.Name Then
                        ' pApp.Objects must be usable as ATVPersistence; if the cast fails, the
                        ' exception is absorbed by the Catch below.
                        Dim tmpObj As ATVINTERFACESLib.ATVPersistence = CType(pApp.Objects, ATVINTERFACESLib.ATVPersistence)
                        tmpObj.LoadFromXMLString(aXElement.Elements(System.Xml.Linq.XName.Get("objects", "")).ElementAtOrDefault(0).ToString())
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Rewrites the whole file from the open applications plus the stored entries of applications
    ''' that are not open. Returns False without writing when the name is empty; a missing file is
    ''' created.
    ''' </summary>
    Public Function SaveDefaultPlots(ByRef fileName As String) As Boolean
        If String.IsNullOrEmpty(fileName) Then
            Return False
        End If
        Dim appStr As String = ""
        Dim objStr As String

        ' Each open application other than UTILITIES gets an application element even when none of
        ' its plots qualify, for example <application name="X"><objects></objects></application>.
        ' That element replaces whatever the file held for that name.
        For Each pApp As ATVApp In mcolApp.Values
            'Skip UTILITIES - no need to save defaults for UTILITIES as it is user defined plot now
            If Not pApp Is Nothing Then
                If pApp.Name <> "UTILITIES" Then
                    ' SecurityElement.Escape turns quotes, ampersands and angle brackets into
                    ' entities, so a name such as A"B cannot end the attribute early.
                    appStr = appStr & "<application name=""" & System.Security.SecurityElement.Escape(pApp.Name) & """>"
                    appStr = appStr & "<objects>"

                    For Each Obj As ATVObject In pApp.Objects
                        Dim bObj As ATVINTERFACESLib.ATVObject = Obj.Value
                        If Obj.VType = "ATVPlotObject.ATVPlot" Then
                            'set default to false for the prop. Properties "USER" then "DEFAULT" as User is not set to continue the code.
                            If bObj.GetProperty("Default") And bObj.GetProperty("User") Then
                                ' Default is cleared before serialization so the stored XML
                                ' records it as False, and it is set back to True right after, so
                                ' the live object keeps its flag.
                                bObj.SetProperty("Default", False)
                                Dim tmpObj As ATVINTERFACESLib.ATVPersistence = bObj
                                objStr = "<object name=""" & System.Security.SecurityElement.Escape(Obj.VName) & """>"
                                objStr = objStr & tmpObj.SaveToXMLString
                                ' The fourth argument of Replace is the start position, not a
                                ' count, so every "plot>" from the first character on is renamed.
                                ' For example, <plot>...</plot> becomes
                                ' <userdefaultplot>...</userdefaultplot>.
                                objStr = Replace(objStr, "plot>", "userdefaultplot>", 1)
                                objStr = objStr & "</object>"
                                appStr = appStr & objStr
                                bObj.SetProperty("Default", True)   'Should set the default value back to original on Defaultplots.xml will not wipe out the user defined
                            End If
                        End If
                    Next
                    appStr = appStr & "</objects>"
                    appStr = appStr & "</application>"
                End If
            End If
        Next

        Dim aDoc As System.Xml.Linq.XDocument = Nothing

        ' A missing or unreadable file leaves aDoc as Nothing. The file then gets only the open
        ' applications, which is how a first save creates it.
        Try
            aDoc = System.Xml.Linq.XDocument.Load(fileName)
        Catch ex As Exception

        End Try

        If Not aDoc Is Nothing Then
            Dim openedAppNames As New List(Of String)()
            For Each pApp As ATVApp In mcolApp.Values
                If Not pApp Is Nothing Then
                    openedAppNames.Add(pApp.Name)
                End If
            Next

            For Each aXElement As Xml.Linq.XElement In aDoc.Root.Elements(System.Xml.Linq.XName.Get("application", ""))
                Dim sAppName As String = aXElement.Attribute("name").Value
                ' Entries for applications that are not open are copied over unchanged. Entries
                ' for open ones are dropped, because their fresh copies were built above.
                If (Not openedAppNames.Contains(sAppName)) Then
                    appStr &= aXElement.ToString()
                End If
            Next
        End If

        Dim allStr As String
        allStr = "<defaultplots>" & appStr & "</defaultplots>"

        Try
            ' Load content from a stream and save to a file.
            Dim stream As New System.IO.MemoryStream(Encoding.Unicode.GetBytes(allStr))
            aDoc = System.Xml.Linq.XDocument.Load(stream)
            aDoc.Save(fileName)


        Catch ex As Exception

            ' The exception text is shown to the user and the method reports failure through
            ' False.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Aspen EDR")
            Return False
        End Try

        Return True

    End Function


    Private mDynaLists As SortedList(Of String, ATVList)
    Private mSaveFunction As Short
    Private mFileVersion As String
    Private mUserCustomizedFilesPath As String

    Public Function CreateDynaList(ByRef ListName As String) As ATVInterfacesVB.IATVList
        ' A name already present is replaced by a new empty list. Any reference to the old list
        ' keeps working but is no longer the stored entry.
        If mDynaLists.ContainsKey(ListName) Then
            mDynaLists.Remove(ListName)
        End If

        Dim pList As ATVList
        pList = New ATVList

        mDynaLists.Add(ListName, pList)

        CreateDynaList = pList

    End Function

    Public Property ForeignApp() As Object Implements ATVInterfacesVB.IATVService.ForeignApp
        Get
            ForeignApp = mForeignApp
        End Get
        Set(ByVal Value As Object)
            mForeignApp = Value
        End Set
    End Property


    Friend Property ShowStatusWindow() As Boolean
        Get
            ShowStatusWindow = mShowStatusWindow
        End Get
        Set(ByVal value As Boolean)
            mShowStatusWindow = value
        End Set
    End Property

    Public Property FileDescription(Optional ByVal Filename As String = "") As String Implements ATVInterfacesVB.IATVService.FileDescription
        Get
            ' With no file name, the open document's stored description goes through ConvertDesc
            ' from "\n" to vbCrLf, the reverse of the setter's call.
            If String.IsNullOrEmpty(Filename) Then
                FileDescription = ConvertDesc(mFileDescription, "\n", vbCrLf)
            Else
                ' The test is on the last three characters, upper-cased, so "plant.edr" and
                ' "PLANT.EDT" both take the XML path.
                If UCase(Right$(Filename, 3)) = "EDR" Or UCase(Right$(Filename, 3)) = "EDT" Then
                    'look into XML format
                    Try
                        Dim aDoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(Filename)
                        ' If the root lacks the FileDescription attribute, CStr gives Nothing
                        ' rather than failing. If the file cannot be loaded, the Catch returns the
                        ' open document's own description.
                        FileDescription = ConvertDesc(CStr(aDoc.Root.Attribute("FileDescription")), "\n", vbCrLf)

                    Catch ex As Exception
                        FileDescription = ConvertDesc(mFileDescription, "\n", vbCrLf)

                    End Try
                Else
                    ' Every other extension is handled by GetFileDesc.
                    FileDescription = GetFileDesc(Filename)
                End If
            End If
        End Get
        Set(ByVal Value As String)
            ' ConvertDesc is called with vbCrLf and "\n", the reverse order of the getter's calls,
            ' so a value read back goes through the opposite conversion.
            mFileDescription = ConvertDesc(Value, vbCrLf, "\n")
        End Set
    End Property

    Public Property ConvertPQValue() As Boolean Implements ATVInterfacesVB.IATVService.ConvertPQValue
        Get
            ConvertPQValue = mConvertPQValue
        End Get
        Set(ByVal Value As Boolean)
            ' Leaving on an unchanged value avoids a registry write and an icon reload for every
            ' open application.
            If mConvertPQValue = Value Then Exit Property
            Dim obj As New CRegAid

            If Value Then
                ' Only True is written to the registry, as "1". Setting False changes the
                ' in-memory flag alone, so a later session can still find "1" stored.
                obj.SetBjacString("Settings", "ConvertPQValue", "1")
            Else
                'Don't need to remove the option from registry, since it serves as a switch between EDR and non EDR version
            End If
            mConvertPQValue = Value
            Dim pApp As ATVApp
            ' Only applications whose DoCheck is true reload their convert icon after the new
            ' value is stored.
            For Each pApp In mcolApp.Values
                If pApp.DoCheck Then
                    pApp.LoadConvertIcon()
                End If
            Next pApp

        End Set
    End Property

    Public ReadOnly Property IsDestroyed() As Boolean
        Get
            Return mIsDestroyed
        End Get
    End Property

    Public Property ExcelDropCount() As Integer
        Get
            ExcelDropCount = mExcelDropCount
        End Get
        Set(ByVal Value As Integer)
            ' The backing field is a Short, so a value outside -32768 to 32767 raises an overflow
            ' when it is assigned.
            mExcelDropCount = Value
        End Set
    End Property

    Public Property PageFormat() As Integer Implements ATVInterfacesVB.IATVService.PageFormat
        Get
            PageFormat = mPageFormat
        End Get
        Set(ByVal Value As Integer)
            mPageFormat = Value
        End Set
    End Property

    Public Property NozzleSizeSpecType() As Short Implements ATVInterfacesVB.IATVService.NozzleSizeSpecType
        Get
            NozzleSizeSpecType = mNozzleSizeSpecType
        End Get
        Set(ByVal Value As Short)
            mNozzleSizeSpecType = Value
        End Set
    End Property

    Public Property AutoSave() As Short Implements ATVInterfacesVB.IATVService.AutoSave
        Get
            AutoSave = mAutoSave
        End Get
        Set(ByVal Value As Short)
            mAutoSave = Value
        End Set
    End Property

    Public Property PrintHeadings() As Short Implements ATVInterfacesVB.IATVService.PrintHeadings
        Get
            PrintHeadings = mPrintHeadings
        End Get
        Set(ByVal Value As Short)
            mPrintHeadings = Value
        End Set
    End Property

    Public Property StartUpMode() As Short Implements ATVInterfacesVB.IATVService.StartUpMode
        Get
            StartUpMode = mStartUpMode
        End Get
        Set(ByVal Value As Short)

            If mStartUpMode = Value Then Exit Property
            mStartUpMode = Value
            ' Any mode above 1 turns the status window off. Going back to 0 or 1 later does not
            ' turn it on again.
            If mStartUpMode > 1 Then
                mShowStatusWindow = False
            End If
            Dim pApp As ATVApp
            ' Modes 3 and 13 make every open application re-evaluate its run button. Other modes
            ' leave the buttons as they are.
            Select Case mStartUpMode
                Case 3, 13
                    For Each pApp In mcolApp.Values
                        pApp.EnableRunButton()
                    Next
            End Select
        End Set
    End Property

    Public Property EnableRunButton() As Boolean Implements ATVInterfacesVB.IATVService.EnableRunButton
        Get
            EnableRunButton = mEnableRunButton
        End Get
        Set(ByVal Value As Boolean)
            ' An unchanged value returns at once. A change makes each open application re-evaluate
            ' its run button after the field holds the new value.
            If mEnableRunButton = Value Then Exit Property
            mEnableRunButton = Value
            Dim pApp As ATVApp
            For Each pApp In mcolApp.Values
                pApp.EnableRunButton()
            Next

        End Set
    End Property

    Public Property ExecutionControl() As Short Implements ATVInterfacesVB.IATVService.ExecutionControl
        Get
            ExecutionControl = mExecutionControl
        End Get
        Set(ByVal Value As Short)
            mExecutionControl = Value
        End Set
    End Property

    Public Property SaveWhenStarts() As Short Implements ATVInterfacesVB.IATVService.SaveWhenStarts
        Get
            SaveWhenStarts = mSaveWhenStarts
        End Get
        Set(ByVal Value As Short)
            mSaveWhenStarts = Value
        End Set
    End Property

    Public Property DefaultUnits() As Short Implements ATVInterfacesVB.IATVService.DefaultUnits
        Get
            DefaultUnits = mDefaultUnits
        End Get
        Set(ByVal Value As Short)
            mDefaultUnits = Value
        End Set
    End Property

    Public Property ShowVarAttributes() As Short Implements ATVInterfacesVB.IATVService.ShowVarAttributes
        Get
            ShowVarAttributes = mShowVarAttributes
        End Get
        Set(ByVal Value As Short)
            mShowVarAttributes = Value
        End Set
    End Property

    Public Property HideOpenAppSelection() As Short
        Get
            HideOpenAppSelection = mHideOpenAppSelection
        End Get
        Set(ByVal Value As Short)
            mHideOpenAppSelection = Value
        End Set
    End Property


    Public Property VarDragDropType() As Short
        Get
            VarDragDropType = mVarDragDropType
        End Get
        Set(ByVal Value As Short)
            mVarDragDropType = Value
        End Set
    End Property


    Public Property Filename() As String Implements ATVInterfacesVB.IATVService.Filename
        Get
            Filename = mFileName
        End Get
        Set(ByVal Value As String)
            Dim pApp As ATVApp
            Try
                ' An empty name unlocks the current file before anything else runs.
                If Value = "" Then UnlockFile()
                ' The Teams application is told about the rename only when an earlier name exists.
                ' GetDefaultDrawingNumber receives both the old and the new name while mFileName
                ' still holds the old one.
                If mFileName <> "" And mcolApp.ContainsKey("Teams") Then

                    pApp = mcolApp("Teams")
                    GetDefaultDrawingNumber(pApp, mFileName, Value)
                End If
            Catch ex As Exception
            End Try

            ' Errors above are ignored, so the new name is always stored.
            mFileName = Value
        End Set
    End Property


    Private mSaveAsNonMultiStream As Boolean

    Private mOpenedAsMultiStream As Boolean
    Public psfFileGen As Object

    Private mBjacUOM As Object

    ' Define object for access to help
    ' To connect with HHPro double-click on the BelneLia.HtmlHelp.HelpIntegration project node, 
    ' select Build, and then press the Compute Code button on the “Integration with Html Help Pro Tool” panel.
    Private mJIsDataSet As DataSet
    Private mENDataSet As DataSet

End Class
