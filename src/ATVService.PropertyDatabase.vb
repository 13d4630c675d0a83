' Manages the per-app property-database selection variables ("DBToBeUsed…") and Aspen filename
' variables held in an ATVApp's Scalars and Arrays, and loads array-type property variables from a
' DataTable. Apps named "Tasc" and "Acol" keep these settings in paired scalars, while other apps
' keep them per stream in the "DBToBeUsed" and "AspenFileName" arrays indexed from 1.
' SetDefaultPropertyDatabase marks values with the ATVPropertyDefault source.
' SetPropertyDatabaseIfDefault later overwrites only entries still carrying that source and flips
' them to ATVUserInput, so each default is replaced at most once. ClearAspenFilenameVariables and
' ResetAspenFilenameVariables move the "AspenPropertySelection" scalar between the values 2 and 1.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ATVINTERFACESLib
Imports ATVTable
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Linq
Imports System.Data.SqlClient
Imports ATVPropertiesHelper
Imports BelneLia.EDR.Components.Configuration
Imports System.Resources
Imports BelneLia.EDR.Resources
Imports System.Reflection
Imports HTFSpsfGenerator.NET
Imports BelneLia.HtmlHelp.HelpIntegration
Imports System.Data
Imports System.Data.SqlTypes

Partial Public Class ATVService
    Implements ATVInterfacesVB.IATVService

#Region " ReadData "


#End Region

#Region " Property section "

#End Region

#Region " Methods Section "

    ''' <summary>
    ''' Empties Aspen filename entries whose LegacyAspenProperties flag is False and returns True
    ''' only when AspenPropertySelection was 2, after changing it to 1. A selection of 3 returns
    ''' False before anything is cleared. Any exception returns False, possibly after some entries
    ''' were already emptied.
    ''' </summary>
    Private Function ClearAspenFilenameVariables(ByRef pApp As ATVApp) As Boolean
        Try

            ' "Is Nothing = False" is a not-Nothing test; apps without this scalar skip the early
            ' exit.
            If pApp.Scalars("AspenPropertySelection") Is Nothing = False Then
                If pApp.Scalars("AspenPropertySelection").Value("") = 3 Then Return False
            End If

            Select Case pApp.Name
                Case "Tasc"
                    If pApp.LegacyAspenProperties(1) = False Then
                        If pApp.Scalars("AspenFileNameHS").szValue <> "" Then
                            pApp.Scalars("AspenFileNameHS").szValue = ""
                        End If
                    End If
                    If pApp.LegacyAspenProperties(2) = False Then
                        If pApp.Scalars("AspenFileNameCS").szValue <> "" Then
                            pApp.Scalars("AspenFileNameCS").szValue = ""
                        End If
                    End If
                Case "Acol"
                    If pApp.LegacyAspenProperties(1) = False Then
                        If pApp.Scalars("AspenFileNameTS").szValue <> "" Then
                            pApp.Scalars("AspenFileNameTS").szValue = ""
                        End If
                    End If
                    If pApp.LegacyAspenProperties(2) = False Then
                        If pApp.Scalars("AspenFileNameOT").szValue <> "" Then
                            pApp.Scalars("AspenFileNameOT").szValue = ""
                        End If
                    End If
                ' These apps store one filename per stream. Only indices 1 through GetNonEmptySize
                ' are visited, so entries beyond that size keep their text.
                Case "Aple", "Fire", "PlateFin", "CoilWound"
                    For i As Short = 1 To pApp.Arrays("AspenFileName").GetNonEmptySize()
                        If pApp.LegacyAspenProperties(i) = False Then
                            If pApp.Arrays("AspenFileName").szValues(i) <> "" Then
                                pApp.Arrays("AspenFileName").szValues(i) = ""
                            End If
                        End If
                    Next
            End Select

            ' Converting 2 to 1 pairs with ResetAspenFilenameVariables, which sets the selection
            ' back to 2 when asked.
            If pApp.Scalars("AspenPropertySelection") Is Nothing = False Then
                If pApp.Scalars("AspenPropertySelection").Value("") = 2 Then
                    pApp.Scalars("AspenPropertySelection").Value("") = 1
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the Filename of each object whose name contains "AspenProperties" into the app's
    ''' Aspen filename variables. The primary slot is filled only when empty. A secondary slot is
    ''' filled only when its database selection parses to 2. No value is assigned to the Integer
    ''' result, so callers receive 0.
    ''' </summary>
    Private Function ResetAspenFilenameVariables(ByRef pApp As ATVApp, ByRef ResetSelection As Boolean) As Integer
        Try
            Dim [Object] As ATVObject

            For Each [Object] In pApp.Objects

                ' Every failure below is swallowed: the outer Catch covers the loop, and the inner
                ' Try skips one object at a time.
                If [Object] Is Nothing Then Continue For

                If InStr([Object].Name, "AspenProperties") <> 0 Then
                    Try
                        ' Objects with an empty Filename contribute nothing. With several matching
                        ' objects, the first non-empty filename fills the empty primary slot.
                        If CType([Object].Value, ATVINTERFACESLib.IATVObject).GetProperty("Filename") = "" Then Continue For
                        Select Case pApp.Name
                            Case "Tasc"
                                If pApp.Scalars("AspenFileNameHS").szValue = "" Then pApp.Scalars("AspenFileNameHS").szValue = CType([Object].Value, ATVINTERFACESLib.IATVObject).GetProperty("Filename")
                                Dim nValue As Short
                                ' Unlike the HS slot, CS is overwritten even when it already holds
                                ' a name. A later matching object therefore replaces an earlier
                                ' one here. A non-numeric DBToBeUsedCS makes TryParse fail and
                                ' leaves CS unchanged.
                                If Short.TryParse(pApp.Scalars("DBToBeUsedCS").szValue, nValue) AndAlso nValue = 2 Then pApp.Scalars("AspenFileNameCS").szValue = CType([Object].Value, ATVINTERFACESLib.IATVObject).GetProperty("Filename")
                            Case "Acol"
                                If pApp.Scalars("AspenFileNameTS").szValue = "" Then pApp.Scalars("AspenFileNameTS").szValue = CType([Object].Value, ATVINTERFACESLib.IATVObject).GetProperty("Filename")
                                Dim nValue As Short
                                If Short.TryParse(pApp.Scalars("DBToBeUsedOT").szValue, nValue) AndAlso nValue = 2 Then pApp.Scalars("AspenFileNameOT").szValue = CType([Object].Value, ATVINTERFACESLib.IATVObject).GetProperty("Filename")
                            Case "Aple", "Fire", "PlateFin", "CoilWound"
                                If pApp.Arrays("AspenFileName").szValues(1) = "" Then pApp.Arrays("AspenFileName").szValues(1) = CType([Object].Value, ATVINTERFACESLib.IATVObject).GetProperty("Filename")
                                ' Stream 1 was handled above. Streams 2 to NumberOfStreams take
                                ' the filename only when DBToBeUsed(i) is 2 and their own entry is
                                ' still empty.
                                For i As Short = 2 To pApp.NumberOfStreams
                                    Dim nValue As Short
                                    If Short.TryParse(pApp.Arrays("DBToBeUsed").szValues(i), nValue) AndAlso nValue = 2 Then
                                        If pApp.Arrays("AspenFileName").szValues(i) = "" Then pApp.Arrays("AspenFileName").szValues(i) = CType([Object].Value, ATVINTERFACESLib.IATVObject).GetProperty("Filename")
                                    End If
                                Next
                        End Select
                    Catch ex As Exception
                    End Try
                End If
            Next

            ' Sets the selection to 2 only after the filenames are restored, so a later
            ' ClearAspenFilenameVariables call can report True.
            If ResetSelection Then
                If pApp.Scalars("AspenPropertySelection") Is Nothing = False Then pApp.Scalars("AspenPropertySelection").Value("") = 2
            End If

        Catch ex As Exception

        End Try
    End Function



    ''' <summary>
    ''' Has two modes. With bAfterRead False, it writes Database as the value, and for the scalars
    ''' also as the InitialValue, and tags each entry ATVPropertyDefault. With bAfterRead True, it
    ''' keeps data that was read in: default-tagged entries are retagged ATVUserInput, and only
    ''' empty values receive Database. No result is ever assigned.
    ''' </summary>
    Private Function SetDefaultPropertyDatabase(ByRef pApp As ATVApp, Optional ByRef bAfterRead As Boolean = False, Optional ByRef Database As Integer = 1)
        If bAfterRead Then
            Select Case pApp.Name
                Case "Tasc"
                    If pApp.Scalars("DBToBeUsedHS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then pApp.Scalars("DBToBeUsedHS").Source = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    ' An empty szValue means the read supplied nothing, so the default database
                    ' number fills it. Existing values are left as read.
                    If pApp.Scalars("DBToBeUsedHS").szValue = "" Then pApp.Scalars("DBToBeUsedHS").Value("") = Database
                    If pApp.Scalars("DBToBeUsedCS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then pApp.Scalars("DBToBeUsedCS").Source = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    If pApp.Scalars("DBToBeUsedCS").szValue = "" Then pApp.Scalars("DBToBeUsedCS").Value("") = Database
                Case "Acol"
                    If pApp.Scalars("DBToBeUsedTS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then pApp.Scalars("DBToBeUsedTS").Source = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    If pApp.Scalars("DBToBeUsedTS").szValue = "" Then pApp.Scalars("DBToBeUsedTS").Value("") = Database
                    If pApp.Scalars("DBToBeUsedOT").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then pApp.Scalars("DBToBeUsedOT").Source = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    If pApp.Scalars("DBToBeUsedOT").szValue = "" Then pApp.Scalars("DBToBeUsedOT").Value("") = Database
            End Select

            ' Runs for every app that has a DBToBeUsed array, including Tasc and Acol, which also
            ' went through the scalar cases above.
            If pApp.Arrays("DBToBeUsed") Is Nothing = False Then
                For i As Short = 1 To pApp.NumberOfStreams
                    If pApp.Arrays("DBToBeUsed").Source(i) = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then pApp.Arrays("DBToBeUsed").Source(i) = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    If pApp.Arrays("DBToBeUsed").szValues(i) = "" Then pApp.Arrays("DBToBeUsed").Values(i, "") = Database
                Next
            End If
        Else
            Select Case pApp.Name
                Case "Tasc"
                    pApp.Scalars("DBToBeUsedHS").Value("") = Database
                    pApp.Scalars("DBToBeUsedCS").Value("") = Database
                    pApp.Scalars("DBToBeUsedHS").InitialValue = Database
                    pApp.Scalars("DBToBeUsedCS").InitialValue = Database
                    ' Tagging the source as ATVPropertyDefault lets SetPropertyDatabaseIfDefault
                    ' recognise these entries as replaceable.
                    pApp.Scalars("DBToBeUsedHS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault
                    pApp.Scalars("DBToBeUsedCS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault
                Case "Acol"
                    pApp.Scalars("DBToBeUsedTS").Value("") = Database
                    pApp.Scalars("DBToBeUsedOT").Value("") = Database
                    pApp.Scalars("DBToBeUsedTS").InitialValue = Database
                    pApp.Scalars("DBToBeUsedOT").InitialValue = Database
                    pApp.Scalars("DBToBeUsedTS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault
                    pApp.Scalars("DBToBeUsedOT").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault
            End Select

            If pApp.Arrays("DBToBeUsed") Is Nothing = False Then
                For i As Short = 1 To pApp.NumberOfStreams
                    pApp.Arrays("DBToBeUsed").Values(i, "") = Database
                    pApp.Arrays("DBToBeUsed").Source(i) = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Replaces only entries still tagged ATVPropertyDefault and retags them ATVUserInput, so
    ''' repeated calls change each entry once. Example: after SetDefaultPropertyDatabase writes 1,
    ''' calling this with 2 sets HS to 2. A following call with 3 leaves HS at 2 because its source
    ''' is now ATVUserInput.
    ''' </summary>
    Public Sub SetPropertyDatabaseIfDefault(ByRef pApp As ATVInterfacesVB.IATVApp, ByVal Database As Integer)
        Dim i As Short

        Select Case pApp.Name
            Case "Tasc"
                If pApp.Scalars("DBToBeUsedHS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then
                    pApp.Scalars("DBToBeUsedHS").Source = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    pApp.Scalars("DBToBeUsedHS").Value("") = Database
                End If
                If pApp.Scalars("DBToBeUsedCS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then
                    pApp.Scalars("DBToBeUsedCS").Source = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    pApp.Scalars("DBToBeUsedCS").Value("") = Database
                End If
            Case "Acol"
                If pApp.Scalars("DBToBeUsedTS").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then
                    pApp.Scalars("DBToBeUsedTS").Source = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    pApp.Scalars("DBToBeUsedTS").Value("") = Database
                End If
                ' OT changes only when ApplTypeOT is also 3. "And" evaluates both operands, so
                ' ApplTypeOT is read even when the source test fails.
                If pApp.Scalars("DBToBeUsedOT").Source = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault And pApp.Scalars("ApplTypeOT").Value("") = 3 Then
                    pApp.Scalars("DBToBeUsedOT").Source = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    pApp.Scalars("DBToBeUsedOT").Value("") = Database
                End If
        End Select

        ' Per-stream entries 1 to NumberOfStreams follow the same replace-once rule, one index at
        ' a time.
        If pApp.Arrays("DBToBeUsed") Is Nothing = False Then
            For i = 1 To pApp.NumberOfStreams
                If pApp.Arrays("DBToBeUsed").Source(i) = ATVInterfacesVB.ATVDataSource.ATVPropertyDefault Then
                    pApp.Arrays("DBToBeUsed").Source(i) = ATVInterfacesVB.ATVDataSource.ATVUserInput
                    pApp.Arrays("DBToBeUsed").Values(i, "") = Database
                End If
            Next i
        End If

    End Sub

    ''' <summary>
    ''' Linear search over mcolApp. It returns the first app whose Name equals appName. It returns
    ''' Nothing when the service is destroyed or no app matches, and it skips null entries.
    ''' </summary>
    Public Function GetAppByName(ByVal appName As String) As ATVInterfacesVB.IATVApp
        If IsDestroyed Then Return Nothing
        For Each item As ATVApp In mcolApp.Values
            If item Is Nothing Then Continue For
            If item.Name = appName Then
                Return item
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Plain accessor over mSaveAsNonMultiStream, with no validation or side effects.
    ''' </summary>
    Public Property SaveAsNonMultiStream As Boolean Implements ATVInterfacesVB.IATVService.SaveAsNonMultiStream
        Get
            SaveAsNonMultiStream = mSaveAsNonMultiStream
        End Get
        Set(ByVal Value As Boolean)
            mSaveAsNonMultiStream = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates one ATVArray on objApp for each row whose DataType is "Array", "Array2" or "Array3".
    ''' Rows of any other type are ignored. Each created array is flagged with Properties = True. No
    ''' result is assigned.
    ''' </summary>
    Private Function LoadPropertiesVariables(ByRef objApp As ATVApp, ByRef dt As System.Data.DataTable)
        Dim VariableInitialValue As String
        Dim VariableDimension As Integer
        Dim ATVVariableType As String
        Dim VariableUOMIndex As String
        Dim VariableCategory As Short
        Dim objArr As ATVArray
        Dim Sets As Short
        Dim Alias_Renamed As String
        Dim bValue As Boolean
        Dim szValue As String

        ' Add the variables to the list. Note most of this came directly out of ATVInputData.
        For Each objRow As DataRow In dt.Rows

            Select Case GetDataRowItem(objRow, "DataType")
                Case "Array", "Array2", "Array3"
                    VariableInitialValue = modCommon.TrimNull(GetDataRowItem(objRow, "InitialValue"))
                    VariableDimension = GetDataRowItem(objRow, "Dimension")
                    Sets = 0
                    ' Sets is reset per row so that a DBNull SetsPerStream does not inherit the
                    ' previous row's count. An Array3 row with DBNull therefore gets a size of
                    ' Dimension * 0 = 0.
                    If TypeOf GetDataRowItem(objRow, "SetsPerStream") Is System.DBNull = False Then Sets = CShort(GetDataRowItem(objRow, "SetsPerStream"))
                    ATVVariableType = ""

                    'fetch VariableType, priority is : ProcessType 1-VariableType,  ProcessType 2-VariableType, then VariableType
                    Dim sProcessTypeCol As String = objApp.Name & "VariableType"
                    ' When the "<app>VariableType" column exists, the "<app>-VariableType" column
                    ' is never consulted, even if the value found is empty. Example: app "Tasc"
                    ' with an empty TascVariableType cell falls back directly to VariableType.
                    If dt.Columns.Contains(sProcessTypeCol) Then
                        ATVVariableType = modCommon.TrimNull(GetDataRowItem(objRow, sProcessTypeCol))
                    Else
                        sProcessTypeCol = objApp.Name & "-VariableType"
                        If dt.Columns.Contains(sProcessTypeCol) Then
                            ATVVariableType = modCommon.TrimNull(GetDataRowItem(objRow, sProcessTypeCol))
                        End If
                    End If
                    If ATVVariableType = "" Then
                        ATVVariableType = modCommon.TrimNull(GetDataRowItem(objRow, "VariableType"))
                    End If
                    VariableCategory = modCommon.GetCategory(modCommon.TrimNull(GetDataRowItem(objRow, "VariableCategory")))
                    ' Only category-0 rows go through SetInitialValue, which receives the row's
                    ' UOMIndex text together with the initial value and type. Other categories get
                    ' an empty UOM index.
                    If VariableCategory = 0 Then
                        SetInitialValue(objApp, VariableInitialValue, VariableUOMIndex, ATVVariableType, modCommon.TrimNull(GetDataRowItem(objRow, "UOMIndex")))
                    Else
                        VariableUOMIndex = ""
                    End If
                    If GetDataRowItem(objRow, "DataType") = "Array3" Then
                        ' Array3 is sized as Dimension times SetsPerStream. Example: Dimension 4
                        ' and SetsPerStream 3 give 12 elements, with SizePerSet 4 and
                        ' SetsPerStream 3 set below. The parentheses pass VariableUOMIndex by
                        ' value, so Add cannot change the local.
                        objArr = objApp.Arrays.Add(objApp, VariableInitialValue, VariableDimension * Sets, GetDataRowItem(objRow, "Name"), ATVVariableType, VariableCategory, (VariableUOMIndex), GetDataRowItem(objRow, "RequiredInput"), modCommon.TrimInt(GetDataRowItem(objRow, "HelpID"), 0))
                    Else
                        objArr = objApp.Arrays.Add(objApp, VariableInitialValue, VariableDimension, GetDataRowItem(objRow, "Name"), ATVVariableType, VariableCategory, (VariableUOMIndex), GetDataRowItem(objRow, "RequiredInput"), modCommon.TrimInt(GetDataRowItem(objRow, "HelpID"), 0))
                    End If
                    If GetDataRowItem(objRow, "DataType") = "Array2" Or GetDataRowItem(objRow, "DataType") = "Array3" Then
                        objArr.SizePerSet = VariableDimension
                    End If

                    If GetDataRowItem(objRow, "DataType") = "Array3" Then
                        objArr.SetsPerStream = Sets
                        ' Streams is set only when the app already has streams; otherwise the
                        ' array keeps what Add gave it.
                        If objApp.NumberOfStreams > 0 Then
                            objArr.Streams = objApp.NumberOfStreams
                        End If
                    End If

                    ' Only Tasc and Acol read an alias column; every other app stores an empty
                    ' alias.
                    Alias_Renamed = ""
                    If objApp.Name = "Tasc" Then
                        Alias_Renamed = modCommon.TrimNull(GetDataRowItem(objRow, "AliasTasc"))
                    ElseIf objApp.Name = "Acol" Then
                        Alias_Renamed = modCommon.TrimNull(GetDataRowItem(objRow, "AliasAcol"))
                    End If
                    objArr.Alias_Renamed = Alias_Renamed

                    bValue = False
                    bValue = GetDataRowItem(objRow, "Plot")
                    objArr.Plot = bValue

                    szValue = ""
                    ' A DBNull legend becomes an empty string rather than being assigned directly.
                    If TypeOf GetDataRowItem(objRow, "PlotLegend") Is System.DBNull = False Then
                        szValue = GetDataRowItem(objRow, "PlotLegend")
                    End If
                    objArr.PlotLegend = szValue

                    objArr.Properties = True
            End Select
        Next
        ' After loading, Tasc and Acol mark DBToBeUsed as not required. This line expects that
        ' array to exist for those apps.
        If objApp.Name = "Tasc" Or objApp.Name = "Acol" Then
            objApp.Arrays("DBToBeUsed").Required = False
        End If
    End Function

#End Region

End Class
