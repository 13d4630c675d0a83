' Prepares the main database file and serves cached tables and localized text for the service.
' CopyDB keeps a per-user copy of the default MDF and replaces it when its stored version differs
' from Version. In the data server process it also tests the connection and lets the user move the
' database. GetJaldeVikDataBaseTable caches whole tables in one lazily built DataSet. The
' remaining functions return list items, captions, messages, labels and error text from language
' tables. GetListCollection reads the language stored by Create, while GetList takes its language
' as an argument and reads static lists under lockObject.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ATVInterfacesVB
Imports ATVPropertiesHelper
Imports DatabaseManager
Imports BelneLia.EDR.Resources
Imports BelneLia.EDR.Components.Configuration

Partial Public Class ATVService
    Implements IATVService

    ''' <summary>
    ''' Created on first use by GetJaldeVikDataBaseTable and then kept for the life of the service;
    ''' each table is loaded once, so rows changed in the database afterwards are not seen here.
    ''' </summary>
    Private mJaldeVikDataSet As DataSet

    ''' <summary>
    ''' Makes sure the main MDF exists in the user's customized folder, copying it from DAT\MDF
    ''' under StaticPathName, and records that copy as the helper's main database path before any
    ''' check runs.
    ''' </summary>
    Private Sub CopyDB()
        Dim MainMDFDBName As String = "main_2014.mdf"
        Dim DefaultDBPath As String = StaticPathName + "DAT\MDF\"
        Dim customDBPath As String = UserCustomizedFilesPath
        Dim source As String = DefaultDBPath & MainMDFDBName
        Dim target As String = customDBPath & MainMDFDBName
        DatabaseHelper2.Instance.MainDatabasePath = target
        If Not IO.File.Exists(target) Then
            DatabaseHelper2.Instance.CopyMDFDataBase(source, target)
        Else
            Try
                ' When a copy already exists, the first VersionInfo row records which program
                ' version produced it.
                Dim TempData As DataTable = DatabaseHelper2.Instance.GetDataTable("Select * from VersionInfo", "VersionInfo", target)
                If TempData.Rows.Count > 0 Then
                    Dim TempString As String = CStr(TempData.Rows(0)("VersionNumber"))
                    ' Only the prefix of Version as long as the stored value is compared, so a
                    ' stored "12.1" matches a Version of "12.1.3", and any difference replaces the
                    ' copy.
                    If TempString <> Version.Substring(0, TempString.Length) Then
                        Dim Commands As New List(Of String)
                        ' Closing bracket characters in the path are doubled so it stays a valid
                        ' bracketed identifier; other sessions are rolled back and disconnected,
                        ' then the database is taken offline and dropped before the default file
                        ' is copied again.
                        Commands.Add("ALTER DATABASE [" & target.Replace("]", "]]") & "] Set SINGLE_USER WITH ROLLBACK IMMEDIATE;")
                        Commands.Add("ALTER DATABASE [" & target.Replace("]", "]]") & "] Set OFFLINE ;")
                        Commands.Add("DROP DATABASE [" & target.Replace("]", "]]") & "];")
                        DatabaseHelper2.Instance.PerformCommands(Commands, target)
                        DatabaseHelper2.Instance.CopyMDFDataBase(source, target)
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

        ' The connection test and the dialogs below run only when the current process name,
        ' upper-cased, contains the data server's executable name; any other host returns here.
        If Not Process.GetCurrentProcess().ProcessName.ToUpperInvariant().Contains(Localization.ATVDataServer.ExeNameUpperInvariant) Then Return
        ' If the database cannot be opened, the user may pick another folder; the chosen folder is
        ' saved as CustomizedDatabaseFolder so later runs use it, and the default file is copied
        ' there only if none exists yet.
        Select Case DatabaseHelper2.Instance.TestConnectionString(target)
            Case DatabaseHelper2.ConnectionStatus.FailingToOpen
                'Prompt user to change database location
                Dim message = String.Format(Localization.ATVDataServer.ChangeDatabaseLocation, target)
                Dim result = MessageBox.Show(message, Localization.ProgramSettings.msg_Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Error)
                If (result = System.Windows.Forms.DialogResult.Yes) Then

                    Dim locationSelection As FolderBrowserDialog = New FolderBrowserDialog
                    Dim locationResults As DialogResult
                    locationResults = locationSelection.ShowDialog()

                    If (locationResults = DialogResult.OK) Then
                        customDBPath = locationSelection.SelectedPath

                        ' A backslash is inserted here, whereas the first target joins
                        ' UserCustomizedFilesPath and the file name directly.
                        target = customDBPath & "\" & MainMDFDBName
                        DatabaseHelper2.Instance.MainDatabasePath = target
                        ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder = customDBPath
                        ConfigHelper.GetConfigHeper().Save()

                        If Not IO.File.Exists(target) Then
                            DatabaseHelper2.Instance.CopyMDFDataBase(source, target)
                        End If
                    End If

                End If
            Case DatabaseHelper2.ConnectionStatus.TimeOut
                'Prompt user to abort other program using this database
                If (DatabaseHelper2.Instance.TestConnectionString(target) = DatabaseHelper2.ConnectionStatus.TimeOut) Then
                    MessageBox.Show(String.Format(Localization.ATVDataServer.ConnectionTimeOut, "Contoso Designer"))
                End If
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' The first request for a name loads the whole table with SELECT *, and later requests return
    ''' that same DataTable, so all callers share one instance.
    ''' </summary>
    Public Function GetJaldeVikDataBaseTable(ByVal tableName As String) As DataTable Implements IATVService.GetJaldeVikDataBaseTable

        If mJaldeVikDataSet Is Nothing Then
            mJaldeVikDataSet = New DataSet("Jaldevik")
        End If

        If Not mJaldeVikDataSet.Tables.Contains(tableName) Then
            mJaldeVikDataSet.Tables.Add(DatabaseHelper2.Instance.GetDataTable("SELECT * from " & tableName, tableName, String.Empty))
        End If

        Return mJaldeVikDataSet.Tables(tableName)
    End Function

    ''' <summary>
    ''' Stores the language later read by GetListCollection and returns True boxed as Object.
    ''' </summary>
    Public Function Create(Optional ByVal PathName As String = "", Optional ByVal Lang As Short = 1, Optional ByVal bCheckLicense As Boolean = False) As Object

        mLanguage = Lang
        Return True

    End Function

    Public Function FoundAPlus() As Boolean Implements IATVService.FoundAPlus

        FoundAPlus = mFoundAPlus

    End Function

    Public Function GetTempPath()
        Return mTempPath
    End Function

    Public Function GetPath() As String Implements IATVService.GetPath
        Return mPathName
    End Function

    ''' <summary>
    ''' Returns the folder of mFullFileName with its trailing backslash, e.g. "C:\work\a.inp" gives
    ''' "C:\work\"; an empty name or one with no backslash falls back to the current directory plus
    ''' "\".
    ''' </summary>
    Public Function GetInpPath() As String
        Dim i As Integer
        If mFullFileName = "" Then
            GetInpPath = CurDir() & "\"
        Else
            i = InStrRev(mFullFileName, "\")
            If i > 0 Then
                GetInpPath = Left(mFullFileName, i)
            Else
                GetInpPath = CurDir() & "\"
            End If
        End If
    End Function

    ''' <summary>
    ''' The flag is set only after ReleaseObjects returns, so it stays unset if releasing throws;
    ''' SubCleanUp does the same work without a return value.
    ''' </summary>
    Public Function CleanUp() As Object Implements IATVService.CleanUp
        ReleaseObjects()
        WasCleanUpCalled = True
    End Function

    Public Sub SubCleanUp()
        Call ReleaseObjects()
        WasCleanUpCalled = True
    End Sub

    ''' <summary>
    ''' A blank or whitespace category returns Nothing without a lookup, and any exception from the
    ''' mUomTables lookup also yields Nothing.
    ''' </summary>
    Public Function GetUom(ByVal Category As String) As IATVUOMCls Implements IATVService.GetUom
        Try
            If String.IsNullOrWhiteSpace(Category) Then
                Return Nothing
            End If
            Return mUomTables(Category)
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills parallel lists of display text and Index values for the list in the language set by
    ''' Create, where 2 to 8 pick a language column and anything else picks English. If any row has
    ''' no text in the chosen language, both lists are cleared and the whole table is read again in
    ''' English, so one result never mixes languages. For example, with language 4 and rows "Acier"
    ''' and "", the second row forces a rerun that returns English for both rows.
    ''' </summary>
    Public Function GetListCollection(ByVal ListName As String, ByRef ListItems As List(Of String), ByRef Indeces As List(Of String)) As Boolean Implements IATVService.GetListCollection

        GetListCollection = True

        Dim lstItems As New List(Of String), indexes As New List(Of String)
        Dim dblanguage As Integer = mLanguage
        Dim lstItm As String

        Dim dt As DataTable = GetStaticListDataTable(ListName)

StartOver:
        Try

            ' If no table was found, dt is Nothing and the loop throws, which leads to SetError
            ' and a False result.
            For Each dr As DataRow In dt.Rows
                Select Case dblanguage
                    Case 2
                        lstItm = TrimNull(GetDataRowItem(dr, "German"))
                        If lstItm = "" Then GoTo SetEnglish
                        lstItems.Add(lstItm)
                        indexes.Add(TrimNull(CStr(GetDataRowItem(dr, "Index"))))
                    Case 3
                        lstItm = TrimNull(GetDataRowItem(dr, "Spanish"))
                        If lstItm = "" Then GoTo SetEnglish
                        lstItems.Add(lstItm)
                        indexes.Add(TrimNull(CStr(GetDataRowItem(dr, "Index"))))
                    Case 4
                        lstItm = TrimNull(GetDataRowItem(dr, "French"))
                        If lstItm = "" Then GoTo SetEnglish
                        lstItems.Add(lstItm)
                        indexes.Add(TrimNull(CStr(GetDataRowItem(dr, "Index"))))
                    Case 5
                        lstItm = TrimNull(GetDataRowItem(dr, "Italian"))
                        If lstItm = "" Then GoTo SetEnglish
                        lstItems.Add(lstItm)
                        indexes.Add(TrimNull(CStr(GetDataRowItem(dr, "Index"))))
                    Case 6
                        lstItm = TrimNull(GetDataRowItem(dr, "Chinese"))
                        If lstItm = "" Then GoTo SetEnglish
                        lstItems.Add(lstItm)
                        indexes.Add(TrimNull(CStr(GetDataRowItem(dr, "Index"))))
                    Case 7
                        lstItm = TrimNull(GetDataRowItem(dr, "Japanese"))
                        If lstItm = "" Then GoTo SetEnglish
                        lstItems.Add(lstItm)
                        indexes.Add(TrimNull(CStr(GetDataRowItem(dr, "Index"))))
                    Case 8
                        lstItm = TrimNull(GetDataRowItem(dr, "Russian"))
                        If lstItm = "" Then GoTo SetEnglish
                        lstItems.Add(lstItm)
                        indexes.Add(TrimNull(CStr(GetDataRowItem(dr, "Index"))))
                    Case Else
                        lstItm = TrimNull(GetDataRowItem(dr, "English"))
                        ' In the English pass, dblanguage is 1 and empty entries are kept, so the
                        ' restart cannot repeat. A language such as 0 reaches this case too, and
                        ' an empty English entry then restarts once with 1.
                        If lstItm = "" And dblanguage <> 1 Then GoTo SetEnglish
                        lstItems.Add(lstItm)
                        indexes.Add(TrimNull(CStr(GetDataRowItem(dr, "Index"))))
                End Select
            Next

        Catch
            GoTo SetError
        End Try

        ' The ByRef arguments are assigned only on success; after an error the caller's lists are
        ' left as they were.
        ListItems = lstItems
        Indeces = indexes
        lstItems = Nothing
        indexes = Nothing
        Exit Function

SetEnglish:
        ' Both lists are emptied before the restart so entries from the abandoned language are not
        ' kept.
        Do While lstItems.Count > 0
            lstItems.RemoveAt(0)
        Loop
        Do While indexes.Count > 0
            indexes.RemoveAt(0)
        Loop
        dblanguage = 1
        GoTo StartOver

SetError:
        lstItems = Nothing
        indexes = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Maps a language number to a column name; 0 selects the Picture column, and every number
    ''' outside 0 and 2 to 8 falls back to English.
    ''' </summary>
    Private Function GetLanguageString(ByVal languageNumber As Integer) As String
        Dim languageString As String
        Select Case languageNumber
            Case 0 : languageString = "Picture"
            Case 2 : languageString = "German"
            Case 3 : languageString = "Spanish"
            Case 4 : languageString = "French"
            Case 5 : languageString = "Italian"
            Case 6 : languageString = "Chinese"
            Case 7 : languageString = "Japanese"
            Case 8 : languageString = "Russian"
            Case Else : languageString = "English"
        End Select
        Return languageString
    End Function

    ''' <summary>
    ''' Names beginning with DYNALIST in any case come from mDynaLists, or Nothing if unknown, and
    ''' are not rebuilt. Other lists are built fresh from the static table on each call. Unlike
    ''' GetListCollection, English fallback is decided row by row, and Lang 0 (the Picture column)
    ''' gets no fallback. Each item is added with its Index both as a number and as a string key.
    ''' </summary>
    Public Function GetList(ByVal ListName As String, ByVal Lang As Integer, Optional ByRef bErrorMessage As Boolean = True) As IATVList Implements IATVService.GetList
        Dim lst As ATVList
        Dim indx As Integer
        Dim lstItm As String = ""
        Dim languageString As String

        If Left(ListName, 8).Equals("DYNALIST", StringComparison.OrdinalIgnoreCase) Then
            If Not mDynaLists.ContainsKey(ListName) Then Return Nothing
            Return mDynaLists(ListName)
        End If

        lst = New ATVList
        SyncLock lockObject
            Dim dr As DataRow
            Dim dt As DataTable
            dt = GetStaticListDataTable(ListName)
            If dt Is Nothing Then
                If bErrorMessage Then
                    ' A missing list shows a message box only when bErrorMessage is set; the
                    ' result is Nothing either way.
                    MsgBox("Can't find List " + ListName, vbCritical + vbOKOnly)
                End If
                Return Nothing
            End If
            For Each dr In dt.Rows
                indx = CInt(dr("Index"))
                languageString = GetLanguageString(Lang)
                lstItm = ""
                If Not (dr.IsNull(languageString)) Then lstItm = CStr(dr.Item(languageString))
                If (String.IsNullOrEmpty(lstItm)) And (Lang <> 0) Then
                    If Not (dr.IsNull("English")) Then lstItm = CStr(dr.Item("English"))
                End If
                lst.Add(lstItm, indx, indx.ToString)
            Next
        End SyncLock
        Return lst
    End Function

    Public Function GetCaption(ByVal AppName As String, ByVal VarName As String, ByVal Lang As Integer, Optional ByVal IsResult As Boolean = False) As String Implements IATVService.GetCaption

        ' Contran captions are read from Hetran's strings.
        If AppName = "Contran" Then
            Return GetString("Hetran", VarName, Lang, IsResult)
        Else
            Return GetString(AppName, VarName, Lang, IsResult)
        End If
    End Function
    ''' <summary>
    ''' Routes a message to the string table for the application's group. For the thermal tools in
    ''' the third group, messages numbered 101 to 199 and 1801 to 1899 come from Properties_Message.
    ''' For Acol only, 8801 to 8899 are shifted down by 7000, so "8812" is looked up as "1812". Val
    ''' of a non-numeric name is 0, so it falls through to the application's own table.
    ''' </summary>
    Public Function GetMessage(ByVal AppName As String, ByVal msgName As String, ByVal Lang As Integer) As String Implements IATVService.GetMessage
        Dim msg As String
        Select Case AppName
            Case "Hetran", "Aerotran", "Qchex", "Props", "Plextran", "Distill", "Compump", "Contran"
                msg = GetString("Hetran_Message", msgName, Lang)
            Case "Teams", "Ensea", "Metals", "Teamsc"
                msg = GetString("Teams_Message", msgName, Lang)
            Case "Acol", "Aple", "Tasc", "Fire", "PlateFin", "CoilWound"
                If Val(msgName) > 100 And Val(msgName) < 200 Then
                    msg = GetString("Properties_Message", msgName, Lang)
                ElseIf Val(msgName) > 1800 And Val(msgName) < 1900 Then
                    msg = GetString("Properties_Message", msgName, Lang)
                ElseIf Val(msgName) > 8800 And Val(msgName) < 8900 And AppName = "Acol" Then
                    msg = GetString("Properties_Message", Format(Val(msgName) - 7000, ""), Lang)
                Else
                    msg = GetString(AppName & "_Message", msgName, Lang)
                End If
            Case Else
                msg = GetString(AppName & "_Message", msgName, Lang)
        End Select
        Return msg
    End Function

    ''' <summary>
    ''' Only Teams has a component table; for any other application no lookup is made and Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetComponent(ByVal AppName As String, ByVal CompID As String, ByVal Lang As Integer) As String Implements IATVService.GetComponent
        Dim CompName As String

        Select Case AppName
            Case "Teams" : CompName = GetString("Teams_Component", CompID, Lang)
        End Select
        Return CompName
    End Function

    ''' <summary>
    ''' The first "$" in the stored message is replaced by ExMsg, e.g. "File $ not found" with
    ''' "a.dat" gives "File a.dat not found"; InStr is 1-based, hence i - 1 and i + 1.
    ''' </summary>
    Public Function GetExecError(ByVal Errcode As Integer, ByVal ExMsg As String, ByVal Lang As Integer) As String Implements IATVService.GetExecError
        Dim msg As String
        Dim i As Short

        msg = GetString("Execution_Error_Msg", CStr(Errcode), Lang)
        i = InStr(1, msg, "$", CompareMethod.Text)
        If i > 0 Then
            GetExecError = Left(msg, i - 1) + ExMsg + Mid(msg, i + 1)
        Else
            GetExecError = msg
        End If
    End Function

    Public Function GetExecErrorNum() As Short
        GetExecErrorNum = mExecErrorNum
    End Function

    ''' <summary>
    ''' A name with no quote and no "+" goes to GetLabel0. Otherwise it is split on "+", and each
    ''' trimmed part is either looked up in the thermal, mechanical or other label table for the
    ''' application or, if it contains a quote, taken as literal text. The pieces are joined with no
    ''' separator, and a blank result returns VarName itself.
    ''' </summary>
    Public Function GetLabel(ByVal AppName As String, ByVal VarName As String, ByVal Lang As Integer) As String Implements IATVService.GetLabel
        Dim tmp As String, tmplb As String
        Dim labels As List(Of String)
        Dim indx, indxn As Short
        Dim idx As Short
        Dim lb As String

        indx = InStr(1, VarName, "'", CompareMethod.Text)
        indxn = InStr(1, VarName, "+", CompareMethod.Text)

        If indx = 0 And indxn = 0 Then
            tmplb = GetLabel0(AppName, VarName, Lang)
        Else
            labels = ParseString(VarName, "+")

            tmplb = ""
            For idx = 0 To labels.Count - 1
                tmp = Trim(labels.Item(idx))
                indx = InStr(1, tmp, "'", CompareMethod.Text)
                If indx = 0 Then
                    Select Case AppName
                        Case "Hetran", "Aerotran", "Props", "Qchex", "Plextran", "Distill", "Compump", "Tasc", "Acol", "Aple", "Fire", "PlateFin", "Contran", "CoilWound"
                            lb = GetString("Label_Thermal", tmp, Lang)
                        Case "Teams", "Ensea", "Metals", "Teamsc"
                            lb = GetString("Label_Mechanical", tmp, Lang)
                        Case Else
                            lb = GetString("Label_Other", tmp, Lang)
                    End Select
                Else
                    ' Assuming the quote is the first character, this drops it and the final
                    ' character: "'abc'" has length 5 and indx 1, giving Mid from 2 for 3
                    ' characters, "abc".
                    lb = Mid(tmp, indx + 1, Len(tmp) - 2)
                End If
                tmplb += lb
            Next
        End If
        If Len(Trim(tmplb)) > 0 Then
            GetLabel = tmplb
        Else
            GetLabel = VarName
        End If
    End Function


End Class
