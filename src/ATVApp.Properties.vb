' Exposes the app's data collections, settings and per-index arrays through the interface
' properties, and creates the calculation engine on first use by reflection over WrapperDLL. The
' Teams and Teamsc apps share one engine instance. Browser commands are passed on to each object
' in mBrowsers by late-bound calls, and the calls do nothing when no browser list exists. Excel
' drops run from ConnectExcelCells to ConnectExcelRange, which uses up the service's pending drop
' count and walks the cells, to AddThisCell, which checks each cell's text, replaces its comment
' and hands it to AddCell. Drawing names are stored under keys built from their IDs and read back
' with a prefix taken from the app name.
Imports ATVInterfacesVB
Imports System.Windows.Forms
Imports System.IO
Imports ATVInterfaces
Imports System.Reflection
Imports Microsoft.VisualBasic.Collection
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVApp
    Implements INotifyPropertyChanged

#Region "Variables"

#End Region

    ''' <summary>
    ''' These collection properties have no setter, so their backing fields can only be replaced
    ''' from inside the class.
    ''' </summary>
    Public ReadOnly Property TempArrays As IATVArrays Implements IATVApp.TempArrays
        Get
            Return mTempArrays
        End Get
    End Property
    Public ReadOnly Property TempScalars As IATVScalars Implements IATVApp.TempScalars
        Get
            Return mTempScalars
        End Get
    End Property
    Public ReadOnly Property RecapArrays As IATVArrays Implements IATVApp.RecapArrays
        Get
            Return mRecapArrays
        End Get
    End Property

    Public Property RecapCaseNum() As Integer Implements IATVApp.RecapCaseNum
        Get
            Return mRecapCaseNum
        End Get
        Set(ByVal Value As Integer)
            mRecapCaseNum = Value
        End Set
    End Property

    Public ReadOnly Property Objects As IATVObjectsVB Implements IATVApp.Objects
        Get
            Return mObjects
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' When no argument is passed, CallerMemberName fills propertyName with the calling member's
    ''' name, so a property that calls NotifyPropertyChanged() raises the event under its own name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Maps an app name to a wrapper type name and looks that type up in WrapperDLL. An unlisted
    ''' name, or a type the assembly lacks, gives Nothing. "Teams" and "Teamsc" map to the same
    ''' wrapper.
    ''' </summary>
    Private Function GetEngineApplicationType(ByVal typeName As String) As System.Type
        Try
            Select Case typeName
                Case "Tasc"
                    Return WrapperDLL.GetType("UnmanagedEngineWrapper.AspenShellTubeEngineWrapper")
                Case "Acol"
                    Return WrapperDLL.GetType("UnmanagedEngineWrapper.AspenAircooledEngineWrapper")
                Case "Aple"
                    Return WrapperDLL.GetType("UnmanagedEngineWrapper.AspenPlateEngineWrapper")
                Case "Fire"
                    Return WrapperDLL.GetType("UnmanagedEngineWrapper.AspenFiredHeaterEngineWrapper")
                Case "PlateFin"
                    Return WrapperDLL.GetType("UnmanagedEngineWrapper.AspenPlateFinEngineWrapper")
                Case "CoilWound"
                    Return WrapperDLL.GetType("UnmanagedEngineWrapper.AspenCoilWoundEngineWrapper")
                Case "Teams", "Teamsc"
                    Return WrapperDLL.GetType("UnmanagedEngineWrapper.AspenSTMechEngineWrapper")
            End Select
        Catch ex As Exception
            ' After showing the message, the full exception text is written to a timestamped log
            ' file in the user's Personal folder, its path is shown, and the function falls
            ' through to return Nothing.
            MessageBox.Show("Error in creating Engine:" & ex.Message)
            Dim postfix = DateTime.Now.ToString("yyyMMdd.hhmmss.fff")
            Dim logfolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Dim filename = logfolder & "\\AspenEDRLogger" & postfix & ".log"
            Dim logWriter As New IO.StreamWriter(filename)
            logWriter.WriteLine("Additional Information:")
            logWriter.WriteLine(ex.ToString())
            MessageBox.Show("Additional Information can be found at: " & filename)
            logWriter.Close()
        End Try
        Return Nothing
    End Function

    Public Property Engine As IEDREngine Implements ATVInterfacesVB.IATVApp.Engine
        Get
            ' The engine is created on the first read and cached in m_Engine. If creation yields
            ' Nothing, the next read tries again.
            If m_Engine Is Nothing Then
                ' Teams and Teamsc share one engine. If the partner app is already loaded with an
                ' engine, that engine is reused and no new instance is created.
                Dim partner As ATVApp = Nothing
                If Name = "Teams" Then partner = CType(mService.GetAppByName("Teamsc"), ATVApp)
                If Name = "Teamsc" Then partner = CType(mService.GetAppByName("Teams"), ATVApp)
                If partner IsNot Nothing AndAlso partner.m_Engine IsNot Nothing Then
                    m_Engine = partner.m_Engine
                    Return m_Engine
                End If
                ' The resolver is attached only around CreateInstance, so assemblies needed while
                ' the wrapper is built can be found beside the executing assembly. It is then
                ' detached so that later assembly loads in the AppDomain are not routed through
                ' it.
                AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Me.edr_AssemblyResolve
                Dim addType As Type = GetEngineApplicationType(mName)
                If addType IsNot Nothing Then
                    ' DirectCast throws if the created wrapper does not implement IEDREngine.
                    m_Engine = DirectCast(Activator.CreateInstance(addType), ATVInterfacesVB.IEDREngine)
                End If
                RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Me.edr_AssemblyResolve
            End If
            Return m_Engine
        End Get
        Set(ByVal Value As IEDREngine)
            ' Assigning the engine raises no PropertyChanged event. A value set here is returned
            ' by the getter without any lazy creation.
            m_Engine = Value
        End Set
    End Property

    Private Function edr_AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
        Dim assemblyName As String = args.Name

        If args.Name.IndexOf(",") <> -1 Then
            assemblyName = args.Name.Substring(0, args.Name.IndexOf(","))
        End If

        If Not String.IsNullOrEmpty(assemblyName) Then
            ' Get the directory this file is running from. In our case, the AppDomain BaseDirectory is based there
            Dim directoryName As String = IO.Directory.GetParent(Assembly.GetExecutingAssembly().Location).FullName

            If IO.File.Exists(IO.Path.Combine(directoryName, assemblyName) & ".dll") Then
                Return Assembly.LoadFile(IO.Path.Combine(directoryName, assemblyName) & ".dll")
            End If
        End If

        Return Nothing
    End Function

    Public Property NumberOfStreams As Short Implements ATVInterfacesVB.IATVApp.NumberOfStreams
        Get
            Return m_NumberOfStreams
        End Get
        Set(ByVal Value As Short)
            m_NumberOfStreams = Value
        End Set
    End Property

    Public Property ResultFormAfterRun As String Implements ATVInterfacesVB.IATVApp.ResultFormAfterRun
        Get
            Return m_ResultFormAfterRun
        End Get
        Set(ByVal Value As String)
            m_ResultFormAfterRun = Value
        End Set
    End Property

    Public Property ProblemDefinitionAfterUpdate As String Implements ATVInterfacesVB.IATVApp.ProblemDefinitionAfterUpdate
        Get
            Return m_ProblemDefinitionAfterUpdate
        End Get
        Set(ByVal Value As String)
            m_ProblemDefinitionAfterUpdate = Value
        End Set
    End Property

    Public Property DefaultPlotCategories As String Implements ATVInterfacesVB.IATVApp.DefaultPlotCategories
        Get
            Return Me.mDefaultPlotCategories
        End Get
        Set(ByVal Value As String)
            Me.mDefaultPlotCategories = Value
        End Set
    End Property
    ''' <summary>
    ''' The index goes straight to the backing array, so an index outside its bounds throws.
    ''' </summary>
    Public Property objAspenProp(ByVal Index As Short) As Object Implements ATVInterfacesVB.IATVApp.objAspenProp
        Get
            Return mObjAspenProp(Index)
        End Get
        Set(ByVal Value As Object)
            mObjAspenProp(Index) = Value
        End Set
    End Property


    Public Property ThermoInfoStatus(ByVal Index As Short) As Short Implements ATVInterfacesVB.IATVApp.ThermoInfoStatus
        Get
            Return mThermoInfoStatus(Index)
        End Get
        Set(ByVal Value As Short)
            mThermoInfoStatus(Index) = Value
        End Set
    End Property

    Public ReadOnly Property APropInterface As Object Implements ATVInterfacesVB.IATVApp.APropInterface
        Get
            Return m_APropInterface
        End Get
    End Property


    Public Property LegacyAspenProperties(ByVal Index As Short) As Boolean Implements ATVInterfacesVB.IATVApp.LegacyAspenProperties
        Get
            Return m_LegacyAspenProperties(Index)
        End Get
        Set(ByVal Value As Boolean)
            m_LegacyAspenProperties(Index) = Value
        End Set
    End Property


    ''' <summary>
    ''' These Friend raisers let other code in the assembly raise this class's events, which can
    ''' only be raised from inside the class.
    ''' </summary>
    Friend Sub FireRunStarted()
        RaiseEvent RunStarted()
    End Sub

    Friend Sub FireUnitUpdated(ByVal unit As Short)
        RaiseEvent UnitUpdated(unit)
    End Sub
    ''' <summary>
    ''' When DoCheck is set, ATVBrowser.CCCheck runs before every browser's run button is enabled.
    ''' </summary>
    Public Sub EnableRunButton()
        If mBrowsers Is Nothing Then Exit Sub
        If DoCheck Then
            ATVBrowser.CCCheck()
        End If
        Dim objBrowser As Object
        ' objBrowser is typed Object, so the call is resolved at run time. Each browser object
        ' must expose a matching method, or the call throws.
        For Each objBrowser In mBrowsers
            objBrowser.EnableRunButton()
        Next
        ' In Isolation start-up mode each call flips mIsolationMode, so two calls in a row restore
        ' its earlier value.
        If mService.StartUpMode = StartUpModes.Isolation Then mIsolationMode = Not (mIsolationMode)
    End Sub

    Public Sub CCCheck()
        If mBrowsers Is Nothing Then Exit Sub
        Dim objBrowser As Object
        For Each objBrowser In mBrowsers
            objBrowser.CCCheck()
        Next
    End Sub

    Friend Sub RefreshOnCalculation()
        If mBrowsers Is Nothing Then Exit Sub
        Dim objBrowser As Object
        For Each objBrowser In mBrowsers
            objBrowser.RefreshOnCalculation()
        Next
    End Sub

    Friend Sub StatusMessage(ByVal Msg As String)
        If mBrowsers Is Nothing Then Exit Sub
        Dim objBrowser As Object
        For Each objBrowser In mBrowsers
            objBrowser.StatusMessage(Msg, "")
        Next
    End Sub

    Public Sub ReplaceNodes()
        ' A status of -100 stops the node replacement before any browser is touched.
        If Me.mStatus = -100 Then Exit Sub
        If mBrowsers Is Nothing Then Exit Sub
        Dim objBrowser As Object
        For Each objBrowser In mBrowsers
            objBrowser.ReplaceNodes()
        Next
    End Sub

    Friend Sub LoadConvertIcon()
        If mBrowsers Is Nothing Then Exit Sub
        Dim objBrowser As Object
        For Each objBrowser In mBrowsers
            objBrowser.LoadConvertIcon()
        Next
    End Sub

    Public Sub RefreshData()
        If mBrowsers Is Nothing Then Exit Sub
        Dim objBrowser As Object
        For Each objBrowser In mBrowsers
            objBrowser.SetData()
        Next
        'The following operation create equalities between Recycle guesses and recalculated Streams if needed.
        If mBrowsers.Count > 0 Then
            ' The check runs once, on one browser, after every browser has reloaded its data.
            mBrowsers.Item(1).CCCheck()
        End If
    End Sub
    Friend Sub AddDrawingName(ByVal DrawingName As String, ByVal ID As Integer)
        ' The ID is padded to three digits in front of the name, so ID 7 with "Plan" gives the value
        ' "007Plan" under the key "D7". The same name can then be stored under different IDs, but
        ' Dictionary.Add throws on a repeated ID.
        mDrawingNames.Add("D" + CStr(ID), Format(ID, "000") + DrawingName) 'keep duplicate viewname in order
    End Sub

    ''' <summary>
    ''' Friend, yet reachable by outside callers through the IATVApp interface it implements.
    ''' </summary>
    Friend Sub RaiseRunFinished() Implements IATVApp.RaiseRunFinished
        RaiseEvent RunFinished()
    End Sub

    ''' <summary>
    ''' Returns an Object that holds a String.
    ''' </summary>
    Public Function GetDrawingName(ByVal ID As Integer) As Object
        ' The result is an empty string when the ID has no drawing name.
        GetDrawingName = ""
        If Not mDrawingNames Is Nothing AndAlso mDrawingNames.ContainsKey("D" + CStr(ID)) Then
            ' Mid from position 4 drops the three padded digits. For example, ID 7 stored as
            ' "007Plan" in an app named "Teams" gives "TEAMS_Plan".
            GetDrawingName = UCase(mName) + "_" + Mid(mDrawingNames("D" + CStr(ID)), 4)
        End If
    End Function

    Public Sub ConnectExcelCells(Optional ByVal scalar As IATVScalar = Nothing)
        ' The link starts at Excel's active cell. Without an attached Excel application nothing
        ' happens.
        If mExcelApp Is Nothing Then Exit Sub
        With mExcelApp
            Call ConnectExcelRange(.ActiveCell, scalar)
        End With
    End Sub

    Private Sub ConnectExcelRange(ByRef xlRange As Object, Optional ByVal scalar As ATVScalar = Nothing)

        Dim newRange As Object
        Dim rngcell As Object
        Dim counter As Short
        Dim iend As Short
        Dim range_name As String = New String("") 'just to avoid warning.
        Dim eVartype As ExcelVarType = New ExcelVarType
        Dim tStart As Short
        Dim fStatus As Short
        ' The pending count is read and reset to 0 before any cell work, so a repeated call with
        ' no new drop returns at once. A count of 0 means there is nothing to link.
        Dim excelDropCount As Short = mService.ExcelDropCount
        If excelDropCount = 0 Then Exit Sub
        mService.ExcelDropCount = 0

        fStatus = mStatus
        ' mStatus holds 200 while the cells are linked and gets its earlier value back afterwards.
        ' Errors inside the Try are swallowed, so the restore is still reached.
        mStatus = 200
        ' Mid is 1-based, so this takes the 20th character of the cell text, the third of the type.
        ' "V" lays the linked cells down the rows, and anything else lays them across the columns.
        If xlRange.Text.ToString.Length > 20 Then 'Pick the direction of linked cells from excel cell name.
            range_name = Mid(xlRange.Text, 20, 1)
        End If

        Try

            ' Counts above 10000 mark a drop in which each cell is linked together with its
            ' right-hand neighbour. Removing 10000 gives the number of cells, so 10003 becomes 3.
            If excelDropCount > 10000 Then 'Drop varibale and multiply
                excelDropCount = excelDropCount - 10000

                Select Case mService.VarDragDropType
                    ' Type 3 links the dropped cell itself, which counts as the first cell, and
                    ' the loop goes on from the next cell.
                    Case 3
                        ' For 10003 with type 3, the dropped cell is linked alone. The start moves
                        ' one step, the count drops to 2, and the loop links two more cells, each
                        ' with its neighbour.
                        Call AddThisCell(xlRange.Offset(0, 0), scalar)
                        If range_name = "V" Then
                            newRange = xlRange.Offset(1, 0)
                        Else
                            newRange = xlRange.Offset(0, 1)
                        End If
                        tStart = 0
                        excelDropCount = excelDropCount - 1
                    Case 0, 1, 2
                        ' For types 0 to 2 the loop starts at the dropped cell itself, so a count
                        ' of 3 links three cells and their neighbours. Any other type leaves the
                        ' Try with nothing linked.
                        newRange = xlRange.Offset(0, 0)
                        tStart = 0
                    Case Else
                        Exit Try
                End Select

                ' The direction picked from the cell text sets the step between linked cells, but
                ' the paired cell is always the one to the right, even when cells run down the
                ' rows.
                For counter = tStart To (excelDropCount - 1)
                    If range_name = "V" Then
                        rngcell = newRange.Offset(counter, 0)
                    Else
                        rngcell = newRange.Offset(0, counter)
                    End If
                    Call AddThisCell(rngcell, scalar)
                    Call AddThisCell(rngcell.Offset(0, 1), scalar) 'need to add the LHV stored
                Next
            Else
                ' A plain drop links excelDropCount cells starting at the dropped cell. A count of
                ' 4 across the columns links the dropped cell and the three to its right.
                For counter = 0 To excelDropCount - 1
                    If range_name = "V" Then
                        rngcell = xlRange.Offset(counter, 0)
                    Else
                        rngcell = xlRange.Offset(0, counter)
                    End If
                    Call AddThisCell(rngcell, scalar)
                Next
            End If
        Catch ex As System.Exception
            'just exit this sub with no drops.
        End Try

        mStatus = fStatus

    End Sub
    ''' <summary>
    ''' Only cells whose text passes IsJALDEVIKVar are changed or added, and other cells are left
    ''' untouched.
    ''' </summary>
    Private Sub AddThisCell(ByRef cell As Object, Optional ByVal scalar As ATVScalar = Nothing)
        Dim textCell As String
        Dim eVartype As ExcelVarType = New ExcelVarType
        Dim commentCell As Object
        textCell = cell.Text
        If (IsJALDEVIKVar(textCell, eVartype)) Then

            ' This flag stays False while the comment is rewritten and the cell is added. It is
            ' set back to True when AddCell returns or any step throws.
            mEnableExcelChange = False
            Try

                'remove unit list info in comment, if exists
                commentCell = cell.comment
                If commentCell IsNot Nothing Then
                    Dim comment As String = commentCell.Text
                    ' Unit-list text found in the old comment is cleared from the cell through
                    ' ClearUnitListCell before that comment is deleted.
                    If Not String.IsNullOrEmpty(comment) And UnitCommentReg.IsMatch(comment) Then
                        ClearUnitListCell(cell, comment)
                    End If

                    commentCell.Delete()
                End If

                ' The cell's new comment is its own text, written before the cell is registered
                ' through AddCell.
                cell.AddComment(textCell)

                AddCell(cell, scalar)
            Finally
                mEnableExcelChange = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Used by ATVGearChannel to add variable to gear
    ''' </summary>
    ''' <param name="sheetID"></param>
    ''' <param name="cell"></param>
    ''' <param name="setUnitList"></param>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Sub AddThisCellGear(ByVal sheetID As String, ByRef cell As Object, ByRef setUnitList As Action(Of String, Object), Optional ByVal preCompositeUnitComment As String = "")
        'Only specified sheet should be accepted from Gear
        If Not mGearSheets.Contains(cell.Sheet) Then
            ' Cells whose sheet is not in mGearSheets are ignored, and neither the unit list is
            ' cleared nor the cell added.
            Exit Sub
        End If

        'clear unit list attched to cell comment, if exists
        If Not String.IsNullOrEmpty(preCompositeUnitComment) And UnitCommentReg.IsMatch(preCompositeUnitComment) _
        Then
            ' Unlike AddThisCell, the unit comment comes from the caller rather than from the
            ' cell. The empty default skips the clearing step.
            ClearUnitListCellGear(sheetID, cell, preCompositeUnitComment)
        End If

        ' setUnitList is passed on to AddCellGear unchanged, along with the sheet ID and cell.
        AddCellGear(sheetID, cell, setUnitList)
    End Sub
End Class
