' Reads per-variable metadata from tables returned by GetJaldeVikDataBaseTable.
' GetRecapDescription looks up a variable's recap text in the application's "_RESULT" table. It
' tries the requested language, then English, then GetCaption, and for an indexed name returns one
' semicolon-separated element. GetBound reads high and low bounds and a unit-of-measure index,
' first from the application table and then from "Properties". The private helpers read a typed
' cell by column name and return a default when the column is absent or the cell is DBNull.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports ATVIMDB2Exchanger
Imports System.Runtime.InteropServices

Partial Public Class ATVService
    Implements ATVInterfacesVB.IATVService

#Region "   *********** Get Descriptions ***************************************************************"
    Public Function GetRecapDescription(ByVal AppName As String, ByVal VName As String, ByVal Lang As Short) As String
        Dim RecapDesc As String
        Dim i As Short, RecapPar As String
        Dim arrayName() As String
        Dim dbTab As DataTable
        Dim appNameResult As String

        ' "Contran" shares Hetran's result table, and Hetran's captions further down.
        If AppName = "Contran" Then
            appNameResult = "Hetran_RESULT"
        Else
            appNameResult = AppName & "_RESULT"
        End If

        ' Check if it's a variable with multiple entries
        If InStr(VName, "(") Then
            ' It is multiple so find which one
            i = Val(Mid(VName, InStr(VName, "(") + 1, InStr(VName, ")") - InStr(VName, "(") - 1))
            ' An indexed name such as "Temp(3)" gives i = 3 and RecapPar = "Temp". A name without
            ' parentheses, or a non-numeric index (Val returns 0), leaves i at 0, so the whole
            ' description is returned.
            RecapPar = Mid(VName, 1, InStr(VName, "(") - 1)
        Else
            ' It is not multiple
            i = 0
            RecapPar = VName
        End If

        dbTab = GetJaldeVikDataBaseTable(appNameResult)
        Dim row As DataRow = Nothing

        ' Each mismatch resets row to Nothing, so row is Nothing after the loop unless Exit For
        ' stopped on a match. Equals makes the name match exact and case-sensitive.
        For Each row In dbTab.Rows
            If (row("Name").Equals(RecapPar)) Then
                Exit For
            Else
                row = Nothing
            End If
        Next

        If row Is Nothing Then
            RecapDesc = ""
        Else
            Select Case Lang
                Case ATVLanguages.atvGerman
                    RecapDesc = TrimNull(GetDataRowItem(row, "RecapGerman"))
                Case ATVLanguages.atvSpanish
                    RecapDesc = TrimNull(GetDataRowItem(row, "RecapSpanish"))
                Case ATVLanguages.atvFrench
                    RecapDesc = TrimNull(GetDataRowItem(row, "RecapFrench"))
                Case ATVLanguages.atvItalian
                    RecapDesc = TrimNull(GetDataRowItem(row, "RecapItalian"))
                Case ATVLanguages.atvChinese
                    RecapDesc = TrimNull(GetDataRowItem(row, "RecapChinese"))
                Case ATVLanguages.atvJapanese
                    RecapDesc = TrimNull(GetDataRowItem(row, "RecapJapanese"))
                Case ATVLanguages.atvRussian
                    RecapDesc = TrimNull(GetDataRowItem(row, "RecapRussian"))
                Case Else
                    RecapDesc = TrimNull(GetDataRowItem(row, "RecapEnglish"))
            End Select
            ' An empty localized column falls back to English. A blank or whitespace-only result
            ' then falls back to the caption text.
            If RecapDesc = "" Then RecapDesc = TrimNull(GetDataRowItem(row, "RecapEnglish"))
            If Trim(RecapDesc) = "" Then
                If AppName = "Contran" Then
                    RecapDesc = GetCaption("Hetran", RecapPar, Lang, True)
                Else
                    RecapDesc = GetCaption(AppName, RecapPar, Lang, True)
                End If
            End If
            ' The one-based index picks a zero-based element. For "Inlet;Outlet", i = 2 gives
            ' "Outlet". For i = 3 the bounds check fails and the full text is kept.
            If i > 0 Then
                arrayName = Split(RecapDesc, ";")
                If (i - 1 >= LBound(arrayName) And i - 1 <= UBound(arrayName)) Then _
                    RecapDesc = arrayName(i - 1)
            End If
        End If
        GetRecapDescription = RecapDesc
    End Function

    ' The following Sub returns the bounds values and the UOM
    Public Sub GetBound(ByRef AppName As String, ByRef VName As String, ByRef HiBound As Single, ByRef LoBound As Single, ByRef UomBound As String)
        Dim DBT As DataTable = GetJaldeVikDataBaseTable(AppName)
        ' Doubling single quotes escapes them inside the DataTable.Select filter literal.
        Dim Rows() As DataRow = DBT.Select("Name = '" & Replace(VName, "'", "''") & "'")

        ' And binds tighter than Or, so Acol's PressureReference always comes from Properties,
        ' even when the application table has it.
        If Rows.Length = 0 Or AppName = "Acol" And VName = "PressureReference" Then
            DBT = GetJaldeVikDataBaseTable("Properties")
            Rows = DBT.Select("Name = '" & Replace(VName, "'", "''") & "'")
        End If

        ' With no matching row, the ByRef outputs keep whatever values the caller passed in.
        If Rows.Length = 0 Then Exit Sub

        HiBound = TrimReal(Rows(0)("HighBound"), -1.0E+35)
        LoBound = TrimReal(Rows(0)("LowBound"), -1.0E+35)

        Dim UomColName As String = "UOMIndex"
        ' Tables without a UOMIndex column carry the unit index in a column named Index.
        If Not Rows(0).Table.Columns.Contains("UOMIndex") Then UomColName = "Index"

        UomBound = TrimNull(Rows(0)(UomColName))

    End Sub

#End Region

    ''' <summary>
    ''' The row argument defaults to the first row. A row index outside the table raises an
    ''' exception from the Rows collection, because only the column is checked.
    ''' </summary>
    Private Function _GetString(ByRef table As DataTable, colName As String, Optional row As Integer = 0) As String
        Dim ordinal As Integer
        Dim retVal As String = ""

        If table.Columns.Contains(colName) Then
            ordinal = table.Columns(colName).Ordinal

            If Not IsDBNull(table.Rows(row)(ordinal)) Then
                retVal = Convert.ToString(table.Rows(row)(ordinal))
            End If
        End If
        Return retVal

    End Function
    Private Function _GetInt(ByRef table As DataTable, colName As String, Optional row As Integer = 0) As Integer
        Dim ordinal As Integer
        Dim retVal As Integer = 0

        If table.Columns.Contains(colName) Then
            ordinal = table.Columns(colName).Ordinal

            If Not IsDBNull(table.Rows(row)(ordinal)) Then
                retVal = Convert.ToInt32(table.Rows(row)(ordinal))
            End If
        End If
        Return retVal

    End Function

    Private Function _GetBool(ByRef table As DataTable, colName As String, Optional row As Integer = 0) As Boolean
        Dim ordinal As Integer
        Dim retVal As Boolean = False

        If table.Columns.Contains(colName) Then
            ordinal = table.Columns(colName).Ordinal

            If Not IsDBNull(table.Rows(row)(ordinal)) Then
                retVal = Convert.ToBoolean(table.Rows(row)(ordinal))
            End If
        End If
        Return retVal

    End Function

End Class
