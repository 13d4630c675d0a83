Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Globalization
Imports DatabaseManager
Imports BelneLia.EDR.Components.Configuration


Partial Public Class ATVService

    '------------------- ATVService ----------------------
    '
    'ATVService was originally written as casting service
    'between the Java Client program and the old ATV 
    'Platform DLLs.
    '
    'In the .NET era a general purpose programming class
    'library - ATVPlatform - handles most of the 
    'functionalities. Some other functionality is 
    'duplicated here by design, to let the stand alone 
    'ATVDataServer project run on a remote database server.
    '
    'The client program for ACOL, PFIN, FIRE, etc. is written 
    'in .NET and directly utilizes ATVPlatform.
    '
    'The client program for HEXTRAN, HTFS+, TASC, etc. is 
    'written in Java. ATVService is still used to maintain
    'backward compatibility. It casts Java strings to the
    ' format Visual Basic recognizes, and it utilizes 
    'ATVInterfaces to perform various functions.
    '
    'Therefore ATVService is now both a remote database
    'server and a client for the Java programs.
    '



    '--- Add tube layout scalar to input ---------
    Private Sub MapTubeLayoutToInput(ByRef pApp As ATVApp)
        'THIS IS OBSOLETE and left here for backwards compatibility
        Dim mArrayIn As ATVInterfacesVB.IATVArray
        Dim mArrayOut As ATVInterfacesVB.IATVArray
        With pApp
            If .Scalars("TubeLayoutOption").Value("") = 1 Then
                '--- user input ----
                mArrayIn = .Arrays("TubeAttributes")
                mArrayOut = .ResultArrays("TubeAttributes")
                Call CopyArray(mArrayIn, mArrayOut)
            Else
                '--- data from layout ---
                .Arrays("TubeAttributes").SetSize(1, "", True)
                .ResultArrays("TubeAttributes").SetSize(1, "", True)
                mArrayOut = .ResultArrays("TieRodLocX")
                mArrayIn = .Arrays("TieRodLocX")
                Call CopyArray(mArrayOut, mArrayIn)

                mArrayIn = .ResultArrays("TieRodLocY")
                mArrayOut = .Arrays("TieRodLocY")
                Call CopyArray(mArrayIn, mArrayOut)

                mArrayOut = .ResultArrays("SealStripTks")
                mArrayIn = .Arrays("SealStripTks")
                Call CopyArray(mArrayOut, mArrayIn)

                mArrayIn = .ResultArrays("SealStripHeight")
                mArrayOut = .Arrays("SealStripHeight")
                Call CopyArray(mArrayIn, mArrayOut)

                mArrayOut = .ResultArrays("SealStripAngle")
                mArrayIn = .Arrays("SealStripAngle")
                Call CopyArray(mArrayOut, mArrayIn)

                mArrayIn = .ResultArrays("SealStripOrient")
                mArrayOut = .Arrays("SealStripOrient")
                Call CopyArray(mArrayIn, mArrayOut)
            End If
        End With
    End Sub

    Private Sub CopyArrayByName(ByRef pApp As ATVApp, ByRef sName As String)
        Dim mArrayIn As ATVArray
        Dim mArrayOut As ATVArray

        With pApp
            mArrayIn = .ResultArrays(sName)
            mArrayOut = .Arrays(sName)
            Call CopyArray(mArrayIn, mArrayOut)
        End With
    End Sub

    Private Sub LoadResultsTextFile(ByVal Filename As String, ByVal pApp As ATVApp)
        ' When the UseRTF setting is 1, no text result sections are read at all.
        If ConfigHelper.GetConfigHeper().SettingsSection.Settings.UseRTF = 1 Then ' If UseRTF then do not load the text file.
            Exit Sub
        End If
        Dim sFile, index As Short
        Dim sLine As String
        Dim ret As String
        Dim rarr As ATVArray

        ' A missing file is not an error; the result arrays keep whatever they held.
        If Len(MyDir(Filename)) = 0 Then Exit Sub

        sFile = FreeFile()
        FileOpen(sFile, Filename, OpenMode.Input, OpenAccess.Default, OpenShare.Shared)

        index = 0
        rarr = Nothing
        Do While Not EOF(sFile)
            sLine = LineInput(sFile)
            ' A header line names its target result array from character 17 on, skipping the one
            ' character after "[Section Start]". Lines outside a section, or in a section whose
            ' array is not found, are dropped.
            If Left(sLine, 15) = "[Section Start]" Then
                rarr = pApp.ResultArrays(Mid(sLine, 17))
            ElseIf Left(sLine, 13) = "[Section End]" Then
                rarr = Nothing
            ElseIf rarr Is Nothing Then

            Else
                ' Page and component break markers are stored as rows of 5 and 6 tabs, so the two
                ' kinds of break stay distinct in the array.
                index = InStr(1, sLine, "------------- Page Break -------------", CompareMethod.Text)
                If index > 0 Then
                    sLine = vbTab & vbTab & vbTab & vbTab & vbTab
                Else
                    index = InStr(1, sLine, "------------- Component Break -------------", CompareMethod.Text)
                    If index > 0 Then
                        sLine = vbTab & vbTab & vbTab & vbTab & vbTab & vbTab
                    End If
                End If
                ' Each line's characters are encoded in the installed OEM code page and converted
                ' to Unicode before being stored.
                Dim codepage As Integer = CultureInfo.InstalledUICulture.TextInfo.OEMCodePage
                Dim oemEncoding As Encoding = Encoding.GetEncoding(codepage)
                If oemEncoding IsNot Encoding.Unicode Then
                    Dim oemBytes As Byte() = oemEncoding.GetBytes(sLine)
                    Dim utf16Bytes As Byte() = Encoding.Convert(oemEncoding, Encoding.Unicode, oemBytes)
                    ret = New String(Encoding.Unicode.GetChars(utf16Bytes))
                Else
                    ret = sLine
                End If

                ' Each line goes in with an insert index of 0.
                rarr.Insert(ret, 0)
            End If
        Loop

        FileClose(sFile)
    End Sub
    '----------------------------------------------------------------
    '
    'Load the result from a file into the result vaiables
    '
    'ARGUMENT    MEANING                       TYPE   IN/OUT
    'Filename...The full path name of the result file
    '           to be edited and map into this app Document.
    '           PASSED
    'mApp.......The app Document to map the filename into
    '           PASSED
    'WARNINGS: If the file cannot be loaded then an Error will
    '          be Raised.
    '
    '------------------------------------------------------------------

    Private Sub LoadResultsFromFile(ByVal Filename As String, ByVal mApp As ATVApp,
                                    Optional ByVal OptPathItemNum As Short = 0)
        Dim fn As Short
        Dim exist As String

        ' The UI gets a chance to repaint before a possibly long read, but only when a main form
        ' has been set.
        If Not (mMainForm Is Nothing) Then Application.DoEvents()

        'if result file does not exist, then return
        If Len(MyDir(Filename)) = 0 Then Exit Sub

        '---------OPEN RESULT FILE----------
        fn = FreeFile()
        FileOpen(fn, Filename, OpenMode.Input, OpenAccess.Default, OpenShare.Shared)
        Try
            Call LoadResults(fn, mApp, mApp.ResultArrays, mApp.ResultScalars, OptPathItemNum)
        Finally
            FileClose(fn)
        End Try
        ' The drawing file sits beside the result file with the last three characters of the name
        ' replaced, e.g. "case1.RES" becomes "case1.BFD".
        exist = Left(Filename, Len(Filename) - 3) & "BFD"
        If Len(MyDir(exist)) = 0 Then
            ' An empty name makes DisplayDrawings do nothing.
            mTeamsBFDName = ""
        Else
            Dim newDocument As New BJDFile
            newDocument.OpenDocument(exist)
            mTeamsBFDName = exist
            mApp.BFDDoc = newDocument
            newDocument = Nothing
        End If
    End Sub

    '----------------------------------------------------------------
    '
    'Read and load the result values from the result file
    '
    'ARGUMENT    MEANING                      TYPE   IN/OUT
    'fn.........The file number of the result file PASSED
    'objApp.....The app Document to map the filename into
    '
    '
    'RETURNS     True if file could be loaded correctly
    '------------------------------------------------------------------
    Private Function LoadResults(ByVal fn As Short, ByRef objApp As ATVApp, ByRef objArrays As ATVArrays, ByRef objScalars As ATVScalars,
                                 Optional ByVal OptPathItemNum As Short = 0) As Boolean
        Dim sFetch As String
        Dim data As String
        Dim count As Integer
        Dim i As Short
        Dim scl As ATVScalar
        Dim atvArray2 As ATVArray
        Dim MyStr As String

        Dim FileConv As New colFileConv
        Dim ConvObj As clsFileConv
        Dim VEnum As Object = GetBJACUOM()
        Dim mAppEngUom As Short
        Dim UomIndex3 As Short
        Dim BAlgo As String
        Dim UserValue As Double
        Dim AppName As String

        mAppEngUom = objApp.EngineUom
        AppName = objApp.Name
        ' Contran shares Hetran's message array name.
        If AppName = "Contran" Then AppName = "Hetran"
        If AppName <> "Tasc" Then
            If Not objArrays(AppName & "Msg") Is Nothing Then
                objArrays(AppName & "Msg").Clear(True, False)
            End If
        End If

        ' Each record is a tag, a value and a count. When the count is above 0, that many value
        ' and BAlgo pairs follow. Every skip path still reads all the pairs, so the next tag lines
        ' up.
        LoadResults = True
        Do While Not EOF(fn)
            Input(fn, sFetch) 'Get the tag name
            Input(fn, data) 'Get the value
            Input(fn, count) 'get the number of values for the rest of the line
            If sFetch = "Message" Then
                objArrays(AppName & "Msg").Insert(data, 0)
            ElseIf sFetch = "[EndApplication]" Then
                ' The rest of this line is read and discarded, and reading stops. Anything after
                ' this marker is left for the caller to read from the same file number.
                Dim tmpLine As Object = LineInput(fn) 'Get rest of line
                Exit Do
            Else
                i = 0
                Try
                    If count = 0 Then
                        'scalar - convert and set the value
                        scl = objScalars(sFetch)
                        If scl Is Nothing Then Continue Do
                        If data = "" Then Continue Do
                        i = scl.Category
                        ' A category outside the enum's range is treated as 2.
                        If i < 0 Or i > System.Enum.GetValues(GetType(AtvDataType)).Length Then i = 2
                        With scl
                            Select Case i
                                Case AtvDataType.STR, AtvDataType.CHAR
                                    .SetField(data)
                                Case AtvDataType.REAL
                                    '--- first look for diff. engineering uoms ---
                                    UomIndex3 = .GvalUom
                                    ' The file holds the value in the engine's unit set. The unit
                                    ' is switched to that set, the number is stored, then it is
                                    ' converted back to the unit the scalar had before. MyStr must
                                    ' be captured before Uom0 changes.
                                    If UomIndex3 > 0 And data <> "" Then
                                        MyStr = .Uom
                                        ' The unit table is indexed by engine unit set plus 1 and
                                        ' by the scalar's GvalUom minus 1.
                                        .Uom0 = VEnum(mAppEngUom + 1, UomIndex3 - 1) 'Shift this scalar onto EngUom
                                        .SetField(CSingle(Val(Trim(data))))
                                        .ConvertUom(MyStr)
                                    Else
                                        If data <> "" Then .SetField(CSingle(Val(Trim(data))))
                                    End If
                                Case Else
                                    If data <> "" Then .SetField(CSingle(Val(Trim(data))))
                            End Select
                        End With
                    ElseIf count > 0 Then
                        'array - convert and set the values
                        atvArray2 = objArrays(sFetch)

                        'If no array found then return
                        If atvArray2 Is Nothing Then
                            'Jump to input carriage rturn
                            For i = 1 To count
                                Input(fn, data)
                                Input(fn, BAlgo) 'BAlgo - but here we ignored it. See BinaryResultsFile().
                            Next i
                            Continue Do
                        Else
                            With atvArray2

                                'Check if any of the items have a computed Backward
                                'Algorithm. If so, then do not read that result value.
                                Try
                                    ' Arrays without a second parameter raise RankException and
                                    ' count as having no backward algorithm.
                                    UserValue = .Param(2)
                                Catch ex As RankException
                                    UserValue = 0
                                End Try

                                ' For a path item load, arrays whose Param(2) is nonzero keep
                                ' their current values. Their pairs are read only to move past
                                ' them.
                                If OptPathItemNum > 0 And UserValue <> 0 Then
                                    'indicates a components specific tag found in UserTag
                                    'and it has a BAlgo therefor this result should not be loaded
                                    'they should be left zeroed.
                                    For i = 1 To count
                                        Input(fn, data)
                                        Input(fn, BAlgo) 'BAlgo - but here we ignored it. See BinaryResultsFile().
                                    Next i
                                    Continue Do
                                Else

                                    For i = 1 To count
                                        Input(fn, data) 'Get VALUES & NEW UOM
                                        Input(fn, BAlgo) 'BAlgo - but here we ignored it. See BinaryResultsFile().
                                        ' An empty value leaves that element and its Text
                                        ' untouched.
                                        If data <> "" Then
                                            Select Case .Category
                                                Case AtvDataType.STR, AtvDataType.CHAR
                                                    atvArray2.SetField(Trim(data), i)
                                                Case Else
                                                    atvArray2.SetField(CSingle(Val(Trim(data))), i)

                                            End Select
                                            ' The BAlgo text is kept per element in Text.
                                            atvArray2.Text(i) = Trim(BAlgo)
                                        End If
                                    Next i

                                End If
                                'now make the ATV_Array to the specified Uom
                                UomIndex3 = atvArray2.GvalUom
                                ' The values are read in the engine's units, then converted to the
                                ' array's own unit in one step after all the elements are set.
                                If UomIndex3 > 0 And atvArray2.Category = AtvDataType.REAL Then
                                    MyStr = atvArray2.Uom
                                    atvArray2.Uom0 = VEnum(mAppEngUom + 1, UomIndex3 - 1)
                                    atvArray2.ConvertUom(MyStr) 'now to ENG_UOM
                                End If
                            End With
                        End If
                    End If

                Catch
                    ' An error on one tag skips only the rest of that tag, and the loop goes on
                    ' with the next record.
                    LoadResults = False
                    For i = i + 1 To count
                        If EOF(fn) Then Exit For
                        Input(fn, data)
                        Input(fn, BAlgo)
                    Next i

                End Try

            End If
        Loop

    End Function

    '----------------------------------------------------------------
    '
    ' Copies recap info into recap objects for each recap item.
    '
    ' ARGUMENT    MEANING                        TYPE   IN/OUT
    '
    ' pApp      - The app Document  PASSED
    '
    '------------------------------------------------------------------
    Private Sub MapResultsToRecap(ByVal pApp As ATVApp, Optional ByVal OptPathItemNum As Short = 0)
        Dim recap As ATVArray
        Dim a As ATVArray
        Dim s As ATVScalar
        Dim recapSentIndex As Short
        Dim index As Integer = 0
        Dim iStorage As ATVScalar ' added for storage_object from task manager
        Dim ex As Collections.Generic.KeyNotFoundException

        Try
            iStorage = pApp.Scalars("Calc_RecapStorage")
            ' A missing Calc_RecapStorage scalar leaves index at 0, which counts as not exploring.
            If Not iStorage Is Nothing Then index = iStorage.Value("")
        Catch ex

            iStorage = Nothing

        End Try
        'Loop through the recap items in the database
        '   For each Recap name find out the corresponding
        '   array or scalar and call MapRecapItem to do the
        '   map.
        If pApp.RecapArrays.Count > 0 Then
            For Each recap In pApp.RecapArrays
                If recap.VName = "TubeType" Then
                    recapSentIndex = 1
                End If
                a = Nothing
                s = Nothing
                ' When Param(3) is 0, result arrays and scalars are searched first. If neither has
                ' the name, the input arrays and scalars are used.
                If recap.Param(3) = 0 Then
                    a = pApp.ResultArrays(recap.VName)
                    s = pApp.ResultScalars(recap.VName)
                End If
                If a Is Nothing And s Is Nothing Then
                    a = pApp.Arrays(recap.VName)
                    s = pApp.Scalars(recap.VName)
                End If
                MapRecapItem(pApp, recap, s, a, OptPathItemNum)
            Next

        End If

        a = Nothing
        s = Nothing
        ' In explore mode no recap file is written. A "<EMPTY>" entry holds the case's place so
        ' later case numbers still count up by one.
        If index = 2 Then '2="Explore"
            If pApp.RecapFileNames Is Nothing Then
                pApp.RecapFileNames = New Collections.Generic.List(Of String)
            End If
            recapSentIndex = pApp.RecapFileNames.Count
            pApp.RecapCaseNum = recapSentIndex + 1
            pApp.RecapFileNames.Add("<EMPTY>")
        Else

            'Put info into file if Storage_Option = 0,1
            '    also set the case number if not exploring
            '   then call SaveForRecap to increment Case Count
            If pApp.RecapFileNames Is Nothing Then
                ' The first case is number 1. Later cases are the number of stored recap file
                ' names plus 1.
                pApp.RecapCaseNum = 1
            Else
                recapSentIndex = pApp.RecapFileNames.Count
                pApp.RecapCaseNum = recapSentIndex + 1
            End If
            SaveFileForRecap(pApp, True)
        End If

    End Sub

    '----------------------------------------------------------------
    '
    ' Maps a recap item from the scalar to the Recap Array.
    '
    ' ARGUMENT    MEANING                        TYPE   IN/OUT
    ' recap.....  The recap to be edited         PASSED
    ' s.........  the PASSED scalar if any else nothing object
    ' a.........  the PASSED array item  it must match the scalar or arr
    '
    ' RETURNS     True if recorded, False if no item passed in
    '----------------------------------------------------------------
    Private Function MapRecapItem(ByVal pApp As ATVApp, ByRef recap As ATVArray, ByVal s As ATVScalar,
                                  ByVal a As ATVArray, Optional ByVal OptPathItemNum As Short = 0) As Boolean
        Dim low, num, j As Short

        With recap
            If Not a Is Nothing Then
                ' A source array with no non-empty entries appends nothing to the recap, but still
                ' returns True.
                low = a.GetNonEmptySize()
                If low > 0 Then
                    ' By default the last non-empty entry is used. For a path item load, an array
                    ' whose Param(2) is -1 uses the entry at the path item number instead.
                    If OptPathItemNum > 0 And a.Param(2) = -1 Then
                        low = OptPathItemNum
                    End If

                    ' When Param(2) is below -1, the first SizePerSet entries are all appended,
                    ' one per slot.
                    If recap.Param(2) < -1 Then
                        num = .SizePerSet
                        For j = 1 To num
                            Select Case .Category()
                                Case AtvDataType.REAL
                                   ' Every value is appended at GetSize() + 1, so each call adds
                                   ' one case and earlier cases are never overwritten. REAL values
                                   ' are taken in the recap's unit; other values are taken as
                                   ' stored.
                                   .SetField(a.Values(j, .Uom), .GetSize() + 1)
                                   Continue For
                            End Select
                            .SetField(a.Values(j, ""), .GetSize() + 1)
                        Next j
                    Else
                        Select Case .Category()
                            Case AtvDataType.REAL
                               .SetField(a.Values(low, .Uom), .GetSize() + 1)
                               GoTo MapRecapItemExitSub
                        End Select
                        .SetField(a.Values(low, ""), .GetSize() + 1)
MapRecapItemExitSub:
                    End If
                End If
                Return True

            ElseIf Not s Is Nothing Then
                Select Case .Category()
                    Case AtvDataType.REAL
                        .SetField(s.Value(.Uom), .GetSize() + 1)
                        Return True
                End Select
                .SetField(s.szValue, .GetSize() + 1)
                Return True

            Else
                Return False

            End If
        End With

    End Function

    '----------------------------------------------------------------
    '
    ' The user control has been moved to  a new left
    ' accorting to offset moved from its original Left
    '
    ' ARGUMENT    MEANING                      TYPE   IN/OUT
    '
    ' ctl........The control ( of form or frame)PASSED
    ' XDir.......If True then X direction movedPASSED
    ' YDir.......If True then Y direction movedPASSED
    ' wCur.......New Left  or Width            PASSED
    ' hCur.......New Top  or Height            PASSED
    ' wPre.......The Old Left  or Width        PASSED/OUT
    ' hPre.......The Old Top or Height         PAASED/OUT
    '
    ' RETURNS     None
    '----------------------------------------------------------------
    <Obsolete("This should not be used. ")>
    Public Sub ControlMove(ByVal objControl As Object, ByVal XDir As Boolean, ByVal YDir As Boolean,
                           ByVal wCur As Integer, ByVal hCur As Integer, ByRef wPre As Integer,
                           ByRef hPre As Integer)
        Dim xOld As Integer
        Dim yOld As Integer

        'set default if control
        'size is too small
        If wPre = 0 Then wPre = 6200
        If hPre = 0 Then hPre = 4200

        ' The control moves by the change in size, e.g. wPre 6200 and wCur 6500 move it 300 to the
        ' right.
        If XDir Then xOld = wCur - wPre Else xOld = 0

        If YDir Then yOld = hCur - hPre Else yOld = 0

        Debug.Print(objControl.Name)
        objControl.Left = objControl.Left + xOld
        objControl.Top = objControl.Top + yOld
        ' The new size becomes the previous size, so the next call measures from here.
        wPre = wCur
        hPre = hCur

    End Sub

    '----------------------------------------------------------------
    '
    ' Returns a unique name based upon the preSz name by
    ' replaceing non alpha numeric characters in the preSz
    ' with an underscore and appending an x1,x2,x3 if
    ' more than one etc...
    '
    ' ARGUMENT    MEANING                         TYPE   IN/OUT
    ' preSz......the name to base the unique name on
    '
    ' RETURNS     The unique name.
    '
    ' Purpose: This function is called usually when the user
    '   wants to make a new create a item in the Study Document
    '   with a underscore for a certain control or menu item.
    '
    '----------------------------------------------------------------
    Public Function GetUniqueName(ByVal preSz As Object) As String
        Return modCommon.GetUniqueName(preSz)

    End Function

    '----------------------------------------------------------------
    '
    ' Deletes all the temporary files in the DAT/PTH direcory.
    '
    ' ARGUMENT    MEANING                      TYPE   IN/OUT
    ' pApp.......The app whose temp files are deleted  PASSED
    '
    '----------------------------------------------------------------
    Public Sub DeleteTempFiles(ByVal pApp As ATVInterfacesVB.IATVApp)
        ' An empty RunID would turn the pattern into every file in the temp folder.
        If pApp.RunID() = "" Then Exit Sub
        Dim a As String = mTempPath & pApp.RunID() & "*.*"
        Try
            ' Errors while deleting are ignored, so files that are in use are simply left.
            If MyDir(a) <> "" Then Kill(a)
        Catch e As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Turns a 1-based number into column letters, e.g. 1 gives "A", 26 gives "Z", 27 gives "AA"
    ''' and 53 gives "BA". A value of 0 gives "@".
    ''' </summary>
    Public Function ConvToAlpha(ByVal n As Integer) As String
        Dim ind As Short
        ConvToAlpha = Chr(65 + ((n - 1) Mod (26)))
        ind = Int((n - 1) / 26)
        If ind > 0 Then
            ConvToAlpha = ConvToAlpha(ind) & ConvToAlpha
        End If
    End Function

    '----------------------------------------------------------------
    '
    ' Shells off a back ground process to display drawings
    ' If any are available.  Control is returned immediately.
    '
    ' ARGUMENT    MEANING                      TYPE   IN/OUT
    '
    ' AppName....The name of the app as "HTS" or "FIN" PASSED
    '
    ' RETURNS     Nothing
    '
    '----------------------------------------------------------------
    Public Sub DisplayDrawings(ByVal AppName As String)
        Dim ret As Integer
        Dim fname1 As String
        Dim fname2 As String

        'If No SRC file return
        If mTeamsBFDName = "" Then Exit Sub

        'shell off the WDRAW ABOUT form and SRC file only
        If mMainForm Is Nothing Then
            fname1 = ""
        Else
            ' Both file paths are wrapped in quotes so that paths containing spaces reach WDRAW as
            ' one argument.
            fname1 = " /FILE1=" & """" & mMainForm.GetFileName & """"c
        End If
        fname2 = " /FILE2=""" & mTeamsBFDName & """"

        ret = Shell(mPathName & "XEQ\WDRAW.EXE /T /APP=" & AppName & fname1 & fname2, AppWinStyle.NormalFocus)
        ' Shell returns 0 when no process started, and AppActivate is only called for a real
        ' process id.
        If ret Then AppActivate(ret)

    End Sub

    '---------------------------------------------------------------
    '
    ' Loads the printing information for an app
    '
    ' ARGUMENT    MEANING                         TYPE   IN/OUT
    ' pApp       The URL to my app documents    PASSED
    '---------------------------------------------------------------
    Private Sub LoadPrintInfo(ByVal pApp As ATVApp)
        Dim row, page, SubPage As Integer
        Dim tableName As String
        If pApp.Name = "Contran" Then
            tableName = "Hetran"
        Else
            tableName = pApp.Name
        End If
        ' The table name is built into the SQL text, so any name that has a character other than a
        ' letter or digit stops the load.
        If tableName IsNot Nothing AndAlso Not tableName.All(AddressOf Char.IsLetterOrDigit) Then Exit Sub

        Dim dt As DataTable = DatabaseHelper2.Instance.GetDataTable("select * from " & tableName & "_PRINT ORDER BY Page", tableName & "_PRINT", "")
        For row = 0 To dt.Rows.Count - 1
            ' The Page value times 100 splits into a page number and a sub-page in the last two
            ' digits, e.g. 3.02 gives page 3, sub-page 2. A sub-page of 0 becomes 1.
            page = Val(Convert.ToString(dt.Rows(row)("Page"), CultureInfo.InvariantCulture)) * 100
            SubPage = page Mod 100
            If SubPage = 0 Then SubPage = 1
            page = Fix(page / 100.0F)
            Dim node As clsPrintNode = CType(pApp.PrintNodes.Add(_GetString(dt, "Category", row),
                                                                 page,
                                                                 SubPage,
                                                                 _GetString(dt, "Title", row),
                                                                 _GetBool(dt, "Heading", row),
                                                                 _GetString(dt, "Form", row),
                                                                 _GetString(dt, "Container", row),
                                                                 TrimReal(_GetString(dt, "Scale", row), 1.0),
                                                                 _GetInt(dt, "LeftMargin", row),
                                                                 _GetInt(dt, "TopMargin", row),
                                                                 _GetString(dt, "Form", row) & "." & _GetString(dt, "Container", row)),
                                              clsPrintNode)
            node.Node = _GetString(dt, "Node", row)

            ' Only these apps read the Repeat column.
            If pApp.Name = "Tasc" Or pApp.Name = "Aple" Or pApp.Name = "Acol" Or pApp.Name = "Fire" Or pApp.Name = "PlateFin" Then
                'read repeat vaules
                node.Repeat = _GetString(dt, "Repeat", row)
            End If
        Next row

    End Sub

    '----------------------------------------------------------------
    '
    ' This function loads the unique ID's from the material databases
    ' so that the EnFigureID's can be mapped into names for the user.
    '
    ' ARGUMENT    MEANING                         TYPE   IN/OUT
    ' pApp      The App Document               PASSED
    '
    '----------------------------------------------------------------
    Private Sub MapMaterialNames(ByVal pApp As ATVApp)
        'Loop through the scalars
        '  for each material scalar use the Value as the unique ID
        '  and get the name from the list and set the Text property
        '  of the scalar to that name.

        Dim nType As Short
        Dim s As ATVScalar

        For Each s In pApp.Scalars
            Select Case s.VType
                Case "MatGeneric", "MatGenericNoTeams", "HTFSMatGeneric", "HTFSMatGenericNoTeams"
                    nType = 1
                Case "GasketMtl", "HTFSGasketMtl"
                    nType = 2
                Case Else
                    nType = -1
            End Select

            ' Names are looked up for material and gasket scalars only. All other scalars keep
            ' their Text.
            If nType = 1 Or nType = 2 Then s.Text = GetMaterialName(s.szValue, nType)
        Next

    End Sub

    Public Function GetASMEMatYears() As Integer()
        Dim MatPath As String
        MatPath = mPathName & "DAT\PDA\"
        Dim ASMEDirs = Directory.EnumerateDirectories(MatPath, "ASME*")
        Dim dirCount = ASMEDirs.Count
        ' The array has one slot more than there are ASME folders. Slot 0 is always 0, and folders
        ' without MASTER.PDA leave 0 entries at the end.
        Dim MatYears As Integer() = New Integer(dirCount) {}
        Dim DirYear As Integer

        mNewestASMEMatYear = 0
        Dim index = 1
        MatYears(0) = 0
        For Each d As String In ASMEDirs
            If File.Exists(d & "\MASTER.PDA") Then
                ' The year is the part of the folder name after "ASME". A folder whose remaining
                ' name is not an integer throws FormatException.
                DirYear = Integer.Parse(Path.GetFileName(d).Substring(4))
                ' As a side effect, mNewestASMEMatYear is left at the highest year found, or 0 if
                ' there is none.
                If DirYear > mNewestASMEMatYear Then mNewestASMEMatYear = DirYear
                MatYears(index) = DirYear
                index += 1
            End If
        Next
        GetASMEMatYears = MatYears
        MatYears = Nothing

    End Function

    Public Function CurrentASMEMatYearHasMetric() As Boolean
        Dim MatPath As String
        MatPath = mPathName & "DAT\PDA\ASME" & mAsmeMatYear.ToString
        If File.Exists(MatPath & "\MASTERMETRIC.PDA") Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub MaterialUpdated()
        ' A year of -100 never matches mAsmeMatYear, so the next GetMaterialName call rebuilds
        ' both lists.
        mPreAsmeMatYear = -100
        mPreAsmeMatYear = -100
    End Sub

    '----------------------------------------------------------------
    '
    ' This function loads the unique ID's from the material databases
    ' so that the EnFigureID's can be mapped into names for the user.
    '
    ' ARGUMENT    MEANING                         TYPE   IN/OUT
    ' JALDEVIKNo    The unique number for the material to look up the material name for.
    '
    ' RETURNS     The name for the material
    '
    '----------------------------------------------------------------
    Public Function GetMaterialName(ByVal JALDEVIKNo As String, ByVal nType As Short) As String Implements ATVInterfacesVB.IATVService.GetMaterialName
        Dim sValue As String
        Dim BFound As Boolean = False

        'First set value to default of empty string
        GetMaterialName = ""

        'Then if value can be converted to a number,
        'Then attempt to look up material name,
        'Else value is an existing material
        If Not IsNum(JALDEVIKNo) Then Exit Function

        'If value is a number then look up material name
        If CInt(JALDEVIKNo) < 1000 Then Exit Function
        ' Only ids from 1000 to 30000 are looked up. Anything else, or a non-number, gives "".
        If CInt(JALDEVIKNo) > 30000 Then Exit Function

        Try
            'New list of materials or new list of gaskets - so rebuild
            If (mcolMat Is Nothing Or mAsmeMatYear <> mPreAsmeMatYear) Or mPreASMEMatUnits <> mASMEMatUnits Then
                mcolMat = Nothing
                mcolGask = Nothing
                mcolMat = New SortedList(Of String, String)
                mcolGask = New SortedList(Of String, String)

                Dim dbIndexFilePath As String
                dbIndexFilePath = IO.Path.Combine(ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder, "MaterialDBIndex.mdf")

                ' On first use the index database is copied from the install's DAT\MDF folder into
                ' the customized database folder.
                If Not File.Exists(dbIndexFilePath) Then
                    Dim path As String = mPathName & "DAT\MDF\MaterialDBIndex.mdf"
                    DatabaseHelper2.Instance.CopyMDFDataBase(path, dbIndexFilePath)
                End If

                ' A set ASME year loads ASME materials from that year's folder. Otherwise they
                ' come from the index database.
                If mAsmeMatYear > 0 Then
                    AddASMEMat()
                Else
                   AddMatl(dbIndexFilePath, "ASME")
                End If

                AddMatl(dbIndexFilePath, "ADM")
                AddMatl(dbIndexFilePath, "CODAP")
                AddMatl(dbIndexFilePath, "Aspen")
                AddMatl(dbIndexFilePath, "[USER]")
                AddJISMat()
                AddENMat()
                mPreAsmeMatYear = mAsmeMatYear
                mPreASMEMatUnits = mASMEMatUnits
            End If
        Catch e As Exception
            ' The emptied lists are dropped, so a load that throws is tried again on the next call.
            mcolMat = Nothing
            GetMaterialName = ""
            Exit Function
        End Try

        Select Case nType
            Case 1
                ' Lookup uses the id string exactly as passed, not its number. Material scalars
                ' try the material list first and then the gasket list.
                BFound = mcolMat.ContainsKey(JALDEVIKNo)
                If Not BFound Then
                    BFound = mcolGask.ContainsKey(JALDEVIKNo)
                    If BFound Then
                        sValue = mcolGask.Item(JALDEVIKNo)
                    End If
                Else
                    sValue = mcolMat.Item(JALDEVIKNo)
                End If
                If sValue Is Nothing Then
                    GetMaterialName = ""
                Else
                    GetMaterialName = sValue
                End If
            Case 2
                ' Gasket scalars try the gasket list first and then the material list.
                BFound = mcolGask.ContainsKey(JALDEVIKNo)
                If Not BFound Then
                    BFound = mcolMat.ContainsKey(JALDEVIKNo)
                    If BFound Then
                        sValue = mcolMat.Item(JALDEVIKNo)
                    End If
                Else
                    sValue = mcolGask.Item(JALDEVIKNo)
                End If
                If sValue Is Nothing Then
                    GetMaterialName = ""
                Else
                    GetMaterialName = sValue
                End If
            Case Else
                GetMaterialName = ""
        End Select

    End Function

    Public Function GetMatList() As SortedList(Of String, String)
        ' Returns Nothing when the list has not been built yet or is empty.
        If Not mcolMat Is Nothing Then
            If mcolMat.Count > 0 Then
                GetMatList = mcolMat
            Else
                GetMatList = Nothing
            End If
        End If
    End Function

    Public Function GetGaskMatList() As SortedList(Of String, String)
        ' Returns Nothing when the list has not been built yet or is empty.
        If Not mcolGask Is Nothing Then
            If mcolGask.Count > 0 Then
                GetGaskMatList = mcolGask
            Else
                GetGaskMatList = Nothing
            End If
        End If
    End Function

End Class
