' Turns variable, form, tab, help and message names into display text. Lookups go through
' GetString and GetLabelRecord against the per-application label tables, with fallbacks to a
' "Properties" table and to English text. Most public methods choose the table from the
' application name, then read the column for the requested language. GetSuggestionListEx reads
' fixed-layout suggestion rows for a unit set, and GetDescription builds a tooltip-style
' description, optionally followed by a line of the variable's attributes.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Reflection
Imports ATVAspenProps
Imports ATVTable
Imports AtvVCDll
Imports ATVInterfacesVB
Imports PartInfoFactory
Imports System.Windows.Forms
Imports BelneLia
Imports SLM_Errors

Partial Public Class ATVService
    Implements IATVService

    Function GetLabelWithColon(ByVal AppName As String, ByVal VarName As String, ByVal Lang As Integer) As String Implements IATVService.GetLabelWithColon
        Dim i As Short
        Dim X1 As String
        Dim ls As Short
        Dim tt As String

        Dim tempStr As String
        ' Parse the variable name and get the right label
        ' QChex - Concatenation of units(British unit th- least significant number)
        i = InStr(1, VarName, "'", CompareMethod.Text)
        ls = InStr(1, VarName, "+", CompareMethod.Text)
        ' A plain name with no tick and no "+" is looked up as one label and always gets a colon
        ' appended.
        If i = 0 And ls = 0 Then
            ' this is for no tick case, in BJ 2.01
            tempStr = GetLabel0(AppName, VarName, Lang)
            X1 = tempStr & ":"
        Else
            ' Each "+" piece is either looked up as a label or, if it contains a tick, copied as
            ' literal text; the joined result gets no colon. For "A+'-'+B" the result is label(A)
            ' & "-" & label(B).
            Dim lVarName As List(Of String) = ParseString(VarName, "+")
            X1 = ""
            For ii As Short = 0 To lVarName.Count - 1
                tt = Trim(lVarName.Item(ii))
                i = InStr(1, tt, "'", CompareMethod.Text)
                If i = 0 Then
                    Select Case AppName
                        ' This app-to-table mapping is the same one GetLabel0 uses; keep the two
                        ' lists in step when adding an application.
                        Case "Hetran", "Aerotran", "Props", "Qchex", "Plextran", "Distill", "Compump", "Tasc", "Acol", "Aple", _
                               "Fire", "PlateFin", "Contran", "CoilWound"
                            tempStr = GetString("Label_Thermal", tt, Lang)
                        Case "Teams", "Ensea", "Metals", "Teamsc"
                            tempStr = GetString("Label_Mechanical", tt, Lang)
                        Case Else
                            tempStr = GetString("Label_Other", tt, Lang)
                    End Select
                Else
                    ' For a piece quoted at both ends, such as "'abc'", i is 1 and Mid(tt, 2, 3)
                    ' yields "abc".
                    tempStr = Mid(tt, i + 1, Len(tt) - 2)
                End If
                X1 = X1 & tempStr
            Next
        End If
        ' If every piece came back blank, the raw variable name is returned instead of an empty
        ' label.
        If Len(Trim(X1)) > 0 Then GetLabelWithColon = X1 Else GetLabelWithColon = VarName
    End Function
    Public Function GetVocab(ByVal AppName As String, ByVal VarName As String, ByVal Lang As Integer) As String Implements IATVService.GetVocab

        GetVocab = GetLabel(AppName, VarName, Lang)
    End Function
    ''' <summary>
    ''' Picks the thermal, mechanical or other label table from the application name; unknown
    ''' applications fall to "Label_Other".
    ''' </summary>
    Private Function GetLabel0(ByVal AppName As String, ByVal LabelName As String, ByVal Lang As Integer) As String
        ' this only service backward compatibility
        Select Case AppName
            Case "Hetran", "Aerotran", "Props", "Qchex", "Plextran", "Distill", "Compump", "Tasc", "Acol", "Aple", _
                   "Fire", "PlateFin", "Contran", "CoilWound"
                GetLabel0 = GetString("Label_Thermal", LabelName, Lang)
            Case "Teams", "Ensea", "Metals", "Teamsc"
                GetLabel0 = GetString("Label_Mechanical", LabelName, Lang)
            Case Else
                GetLabel0 = GetString("Label_Other", LabelName, Lang)
        End Select
    End Function
    Public Function GetTabString(ByVal TabString As String, ByVal Lang As Integer) As String Implements IATVService.GetTabString
        GetTabString = GetString("TabString", TabString, Lang)
    End Function
    Public Function GetFormCaption(ByVal formname As String, ByVal Lang As Integer) As String Implements IATVService.GetFormCaption
        GetFormCaption = GetString("OcxFormString", formname, Lang)
    End Function
    ''' <summary>
    ''' Only the six applications listed have a help table; every other application gets a single
    ''' space rather than an empty string.
    ''' </summary>
    Public Function GetHelpID(ByVal AppName As String, ByVal formname As String, ByVal Lang As Integer) As String Implements IATVService.GetHelpID
        Select Case AppName
            Case "Acol"
                GetHelpID = GetString("ACOL", formname, Lang)
            Case "Aple"
                GetHelpID = GetString("Aple", formname, Lang)
            Case "Ensea"
                GetHelpID = GetString("ENSEA", formname, Lang)
            Case "Fire"
                GetHelpID = GetString("Fire", formname, Lang)
            Case "PlateFin"
                GetHelpID = GetString("PlateFin", formname, Lang)
            Case "Tasc"
                GetHelpID = GetString("TASC", formname, Lang)
            Case Else
                GetHelpID = " "
        End Select
    End Function
    Public Function GetPicture(ByVal PicName As String) As String Implements IATVService.GetPicture

        Dim rs As DataTable
        ' Embedded double quotes in the name are doubled so the name stays inside the quoted
        ' literal; only the first matching row's Picture column is returned, and no match returns
        ' "".
        rs = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("select * from PictureList where name = """ & Replace(PicName, """", """""") & """", "PictureList", "")

        If rs.Rows.Count = 0 Then
            GetPicture = ""
        Else
            GetPicture = _GetString(rs, "Picture", 0)
        End If

    End Function

    ''' <summary>
    ''' Finds the row whose Name equals LabelName after its leading spaces are trimmed. Empty table
    ''' or label names return Nothing. With isDirect set, only that exact lookup is tried, which
    ''' also stops the recursive calls below from recursing again.
    ''' </summary>
    Private Function GetLabelRecord(ByVal rsName As String, ByVal LabelName As String, Optional ByVal isDirect As Boolean = False) As DataRow
        Dim rsLabel As DataTable
        Dim bFound As Boolean
        Dim rtrecord As DataRow
        Dim firstTryLabel As String = String.Empty

        bFound = False
        If LabelName = "" Or rsName = "" Then
            GetLabelRecord = Nothing
            Exit Function
        End If
        ' Any failure while loading or scanning the table is swallowed, so the code below decides
        ' from bFound alone.
        Try
            rsLabel = GetJaldeVikDataBaseTable(rsName)
            For Each rtrecord In rsLabel.Rows
                If rtrecord("Name").ToString.Equals(LTrim(LabelName)) Then
                    bFound = True
                    Exit For
                End If
            Next rtrecord

        Catch
        End Try
        If isDirect Then
            If bFound Then
                GetLabelRecord = rtrecord
            Else
                GetLabelRecord = Nothing
            End If
        Else
            If bFound Then
                GetLabelRecord = rtrecord
            Else
                ' we peek the arrays list for the variable name
                ' we clear out the quotes in pointer array
                Try
                    ' The alternate name comes from the application's Arrays entry for this label,
                    ' if the application is registered in Apps; any exception leaves it empty.
                    If Apps.ContainsKey(rsName) Then

                        If Apps(rsName).Arrays(LabelName) IsNot Nothing Then
                            firstTryLabel = Apps(rsName).Arrays(LabelName).Name

                        End If
                    Else
                        firstTryLabel = ""
                    End If

                Catch
                    firstTryLabel = ""
                End Try

                If Not String.IsNullOrEmpty(firstTryLabel) Then
                    ' Order of fallbacks: alternate name in the same table, then the original name
                    ' in "Properties", then the alternate name in "Properties". The first
                    ' non-Nothing row wins.
                    GetLabelRecord = GetLabelRecord(rsName, firstTryLabel, True)
                End If

                If GetLabelRecord Is Nothing Then

                    GetLabelRecord = GetLabelRecord("Properties", LabelName, True)

                    If Not String.IsNullOrEmpty(firstTryLabel) AndAlso GetLabelRecord Is Nothing _
                        Then
                        GetLabelRecord = GetLabelRecord("Properties", firstTryLabel, True)
                    End If
                End If

            End If
        End If


    End Function


    Public Function GetMessageGroup(ByVal appname As String, ByVal msgCode As Integer) As String Implements IATVService.GetMessageGroup

        Dim rsLabel As DataTable
        Dim rtrecord As DataRow
        Dim msggroupname As Integer

        ' Message rows live in "<appname>_Message"; the matching row's MessageGroup number is used
        ' again as a label name in that same table.
        rsLabel = GetJaldeVikDataBaseTable(appname + "_Message")
        GetMessageGroup = ""
        For Each rtrecord In rsLabel.Rows
            ' Name is compared as text, like GetLabelRecord reads it. There is no Exit For, so the
            ' last matching row wins.
            If rtrecord("Name").ToString.Equals(msgCode.ToString) Then
                msggroupname = CInt(rtrecord("MessageGroup"))
                ' The group text uses the service's current mLanguage, not a language passed in,
                ' because this method takes none.
                GetMessageGroup = GetString(appname & "_Message", msggroupname.ToString, mLanguage)
            End If
        Next rtrecord

    End Function

    ''' <summary>
    ''' Returns the text for LabelName in the column named for Lang. IsResult switches to the
    ''' "&lt;rsName&gt;_RESULT" table.
    ''' </summary>
    Private Function GetString(ByVal rsName As String, ByVal LabelName1 As String, ByVal Lang As Integer, Optional ByVal IsResult As Boolean = False) As String
        Dim rtrecord As DataRow
        Dim strtext As String

        strtext = ""

        If IsResult = True Then
            rsName = rsName & "_RESULT"
        End If

        rtrecord = GetLabelRecord(rsName, LabelName1)
        ' When no row is found, the label name itself is returned, so callers show the raw name
        ' rather than nothing.
        If rtrecord Is Nothing Then
            GetString = LabelName1
            Exit Function
        End If
        Try

            If rtrecord.IsNull(Me.GetLanguageString(Lang)) Then
                strtext = ""
            Else
                strtext = CStr(rtrecord.Item(GetLanguageString(Lang)))
            End If
            ' An empty or null entry in a non-English column falls back to the English column. A
            ' row with both empty gives "", as does any exception while reading.
            If strtext = "" And GetLanguageString(Lang) <> "English" Then
                If rtrecord.IsNull("English") Then
                    strtext = ""
                Else
                    strtext = CStr(rtrecord.Item("English"))
                End If
            End If
        Catch
            strtext = ""
        End Try

        Return strtext

    End Function

    Public Function GetSuggestionListEx(ByVal UnitSet As Integer, ByVal ListName As String, ByRef Uom As String, ByRef szList As Object) As Integer Implements IATVService.GetSuggestionListEx
        ' try to get suggestion by unit set
        Dim rsListName As String
        Dim rs As DataTable
        Dim rtrecord As DataRow
        Dim NoItem As Short
        Dim ti As Short
        Dim Type As String
        Dim Vunit As String
        Dim InstantValue As String

        ' Unit sets map to suggestion tables: 3, 6 and 8 to Metric, 2, 5 and 9 to SI, and 1, 4 and
        ' 7 to US. Any other value returns 0 without touching Uom or szList.
        Select Case UnitSet
            Case 3, 6, 8
                rsListName = "SuggestionListMetric"
            Case 2, 5, 9
                rsListName = "SuggestionListSI"
            Case 1, 4, 7
                rsListName = "SuggestionListUS"
            Case Else
                GoTo Box2
        End Select

        rs = GetStaticListDataTable(rsListName)

        ' Find out List Name
        rtrecord = Nothing
        ' rtrecord is reset to Nothing at the end of each non-matching pass, so after the loop it
        ' is either the matching row or Nothing.
        For Each rtrecord In rs.Rows
            If rtrecord("Name").Equals(ListName) Then
                Exit For
            End If
            rtrecord = Nothing
        Next rtrecord

        If rtrecord Is Nothing Then
            GetSuggestionListEx = 0
            Exit Function
        End If

        Try
            ' The item count is capped at 20. A count below 1 returns 0 and leaves szList and Uom
            ' untouched.
            NoItem = CShort(rtrecord("Number of Items"))
            If NoItem < 1 Then

                GetSuggestionListEx = 0
                Exit Function
            End If
            If NoItem > 20 Then
                NoItem = 20
            End If
            ' The array has NoItem + 1 slots and index 0 stays unused. Items come from columns 4
            ' through 3 + NoItem into slots 1 through NoItem; for NoItem = 3, columns 4, 5 and 6
            ' fill szList(1..3).
            szList = New String(NoItem) {}
            Type = CStr(rtrecord("Type"))
            ' For "PQ" and "Numeric" lists, each value is passed through the culture conversion
            ' before it is stored; other types are stored as read.
            If Type = "PQ" Or Type = "Numeric" Then
                For ti = 4 To 3 + NoItem
                    InstantValue = ""
                    Vunit = TrimNull(rtrecord.Item(ti), InstantValue)
                    szList(ti - 3) = CIntlSafeConversion.CConvertStringCulture(Vunit)
                Next ti
            Else
                For ti = 4 To 3 + NoItem
                    InstantValue = ""
                    szList(ti - 3) = TrimNull(rtrecord.Item(ti), InstantValue)
                Next ti
            End If

            GetSuggestionListEx = NoItem

            InstantValue = ""
            ' Uom is set only after the items are filled, from column 2 of the same row; any
            ' exception in this block makes the result 0.
            Uom = TrimNull(rtrecord.Item(2), InstantValue)
        Catch
            GoTo Box2
        End Try
        Exit Function

Box2:
        GetSuggestionListEx = 0
        Exit Function
    End Function
    Public Function GetSuggestionList(ByVal ListName As String, ByRef Uom As String, ByRef szList() As String) As Integer Implements IATVService.GetSuggestionList

        ' Uses the service's default unit set, so the table chosen follows mDefaultUnits.
        GetSuggestionList = GetSuggestionListEx(mDefaultUnits, ListName, Uom, szList)
    End Function

    ''' <summary>
    ''' Returns the variable's description in the requested language, with an attributes line
    ''' appended when mShowVarAttributes is set. Returns "" if no row is found.
    ''' </summary>
    Function GetDescription(ByVal AppName As String, ByVal VName As String, ByVal Lang As Integer, Optional ByVal IsResult As Object = False) As String Implements IATVService.GetDescription
        Dim rtrecord As DataRow
        Dim str As String
        Dim typ As String
        Dim gltitle As String
        Dim Title As String
        Dim rslabel As DataTable
        Dim rstable As String
        Dim vname1 As String
        Dim appname1 As String

        If Not VName Is Nothing Then
            ' "Previous" and "Recent" are removed anywhere in the name, so "PreviousDuty" is
            ' looked up as "Duty".
            vname1 = VName.Replace("Previous", "").Replace("Recent", "")
        Else
            vname1 = String.Empty
        End If
        'Contran is derived from Hetran app and the databases are same for contran and Hetran.
        If AppName = "Contran" Then
            appname1 = "Hetran"
        Else
            appname1 = AppName
        End If

        ' Result variables are read only from "<app>_RESULT"; the "Properties" redirect below
        ' applies only to inputs.
        If CBool(IsResult) Then
            rstable = appname1 & "_RESULT"
        Else
            rstable = appname1

            ' Get rid of things like A' or ' in some variable name.
            ' This check is to take only variables from DB2 in case of props
            rslabel = GetJaldeVikDataBaseTable(rstable)
            Dim rtrecord6 As DataRow = Nothing
            For Each rtrecord6 In rslabel.Rows
                If rtrecord6("Name").Equals(vname1) Then
                    Exit For
                Else
                    rtrecord6 = Nothing
                End If
            Next rtrecord6
            'TasaProp props variable are PendingEnhancement from Dec2002 release . PRops DB2 documents has to be updated.So temporary Fix to resolve
            If appname1 = "Acol" And vname1 = "PressureReference" OrElse rtrecord6 Is Nothing Then

                If AppName = "Tasc" Or AppName = "Aple" Or AppName = "Acol" Or AppName = "Fire" Or _
                    AppName = "PlateFin" Or AppName = "CoilWound" Then
                    rstable = "Properties"

                End If
            End If
        End If
        rslabel = GetJaldeVikDataBaseTable(rstable)

        rtrecord = Nothing

        For Each rtrecord In rslabel.Rows
            If rtrecord("Name").Equals(vname1) Then
                Exit For
            Else
                rtrecord = Nothing
            End If

        Next rtrecord

        ' this code allow mars to run.

        If rtrecord Is Nothing Then
            ' Second pass: for Tasc and Acol, a row matches when its alias column contains the
            ' name as a substring. The first such row wins, and for other applications every row
            ' is cleared to Nothing.
            For Each rtrecord In rslabel.Rows
                ' The original AppName is tested here, so Contran, mapped to Hetran, never uses an
                ' alias column.
                If AppName = "Tasc" Then
                    If rtrecord("AliasTasc").ToString.Contains(vname1) Then
                        Exit For
                    End If
                ElseIf AppName = "Acol" Then
                    If rtrecord("AliasAcol").ToString.Contains(vname1) Then
                        Exit For
                    End If
                End If
                rtrecord = Nothing
            Next rtrecord
        End If
        If (rtrecord Is Nothing) Then
            GetDescription = ""
            Exit Function
        End If

        If CBool(IsResult) Then
            gltitle = GetLabel("Other", "Result", Lang)
        Else
            gltitle = GetLabel("Other", "Input", Lang)
        End If

        Title = GetLabel("Other", "Attributes", Lang)
        Dim TrimNu2 As String = ""
        typ = TrimNull(rtrecord.Item("VariableType"), TrimNu2)

        TrimNu2 = ""
        ' The attributes line reads, for example, "Attributes: Duty->Input->Double->Thermal", with
        ' "->" and VariableType added when that type is not blank.
        Title = Title & ": " & VName & "->" & gltitle & "->" + rtrecord.Item("DataType") + "->" + TrimNull(rtrecord.Item("VariableCategory"), TrimNu2)
        If typ <> "" Then
            TrimNu2 = ""
            Title = Title & "->" & TrimNull(rtrecord.Item("VariableType"), TrimNu2)
        End If

        str = ""
        ' Language codes 2 to 8 choose German, Spanish, French, Italian, Chinese, Japanese and
        ' Russian; any other code uses English. GetDataRowItem yields Nothing when a table lacks
        ' that column.
        Select Case Lang
            Case 2
                TrimNu2 = ""
                str = TrimNull(Me.GetDataRowItem(rtrecord, "DescGerman"), TrimNu2)
            Case 3
                TrimNu2 = ""
                str = TrimNull(Me.GetDataRowItem(rtrecord, "DescSpanish"), TrimNu2)
            Case 4
                TrimNu2 = ""
                str = TrimNull(Me.GetDataRowItem(rtrecord, "DescFrench"), TrimNu2)
            Case 5
                TrimNu2 = ""
                str = TrimNull(Me.GetDataRowItem(rtrecord, "DescItalian"), TrimNu2)
            Case 6
                TrimNu2 = ""
                str = TrimNull(Me.GetDataRowItem(rtrecord, "DescChinese"), TrimNu2)
            Case 7
                TrimNu2 = ""
                str = TrimNull(Me.GetDataRowItem(rtrecord, "DescJapanese"), TrimNu2)
            Case 8
                TrimNu2 = ""
                str = TrimNull(Me.GetDataRowItem(rtrecord, "DescRussian"), TrimNu2)
            Case Else
                TrimNu2 = ""
                str = TrimNull(Me.GetDataRowItem(rtrecord, "DescEnglish"), TrimNu2)
        End Select

        If str = "" Then
            ' if null, set to English, build safety #...
            TrimNu2 = ""
            str = TrimNull(Me.GetDataRowItem(rtrecord, "DescEnglish"), TrimNu2)

        End If

        ' When both the language and English descriptions are blank, the caption for the variable
        ' is used instead, looked up with the mapped application name.
        If str = "" Then
            str = GetCaption(appname1, vname1, Lang, CBool(IsResult))
        End If

        If mShowVarAttributes Then
            If str <> "" Then
                ' The description and the attributes line are separated by one blank line; with no
                ' description, only the attributes line is returned.
                GetDescription = str & vbCrLf & vbCrLf & Title
            Else
                GetDescription = Title
            End If
        Else
            GetDescription = str
        End If


    End Function


    ''' <summary>
    ''' Same name cleanup, Contran mapping and exact-name search as GetDescription, but with no
    ''' "Properties" redirect or alias search. Returns the row's VariableCategory, or "" when not
    ''' found.
    ''' </summary>
    Public Function GetValueType(ByVal AppName As String, ByVal VName As String, Optional ByVal IsResult As Object = False) As String Implements IATVService.GetValueType
        Dim rslabel As DataTable

        Dim rstable As String
        Dim vname1 As String
        Dim appname1 As String

        If Not VName Is Nothing Then
            vname1 = VName.Replace("Previous", "").Replace("Recent", "")
        Else
            vname1 = String.Empty
        End If
        'Contran is derived from Hetran app and the databases are same for contran and Hetran.
        If AppName = "Contran" Then
            appname1 = "Hetran"
        Else
            appname1 = AppName
        End If

        If CBool(IsResult) Then
            rstable = appname1 & "_RESULT"

        Else
            rstable = appname1
        End If
        rslabel = GetJaldeVikDataBaseTable(rstable)
        Dim rtrecord As DataRow = Nothing

        For Each rtrecord In rslabel.Rows
            If rtrecord("Name").Equals(vname1) Then
                Exit For
            End If
            rtrecord = Nothing
        Next rtrecord
        Dim tmp As String = ""
        If rtrecord Is Nothing Then
            Return String.Empty
        Else
            Return TrimNull(rtrecord.Item("VariableCategory"), tmp)
        End If
    End Function

    ''' <summary>
    ''' Lets callers ask for columns that only some tables have. A missing column gives Nothing
    ''' instead of an exception.
    ''' </summary>
    Public Function GetDataRowItem(ByVal dtr As DataRow, ByVal itemName As String)


        If dtr.Table.Columns.Contains(itemName) Then
            Return dtr.Item(itemName)
        Else
            Return Nothing
        End If


    End Function

End Class
