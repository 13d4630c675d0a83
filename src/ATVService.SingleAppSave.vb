' Writes one application's inputs and, optionally, its results to the already open file number fn
' as a block that opens with a [BeginApplication] record and closes with an [EndApplication]
' record. It first derives a unit-system code from the application's UomSet and an engine unit
' code from its name. It then builds a colFileConv lookup from database table rows. Only input
' variables found in that lookup are written, and numeric ones also get a value converted through
' the Uconv table. nSaveFunc controls whether results are written, whether the dirty flag is
' cleared and how the status is encoded.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ATVInterfacesVB
Imports ATVPropertyImport

Partial Public Class ATVService
	Implements ATVInterfacesVB.IATVService

    ''' <summary>
    ''' nSaveFunc 0 writes inputs only and labels Contran as Hetran. Any positive value also writes
    ''' results and clears IsDirty. A value of 2 also forces the raw status even without an MDI
    ''' form. SaveDefaults False drops scalars whose Source is ATVEmpty.
    ''' </summary>
    Private Sub SaveSingleApp(ByVal fn As Short, ByVal mApp As ATVApp, Optional ByRef nSaveFunc As Short = 0, Optional ByRef SaveDefaults As Boolean = True)
        Dim o As ATVScalar, s As ATVArray, v As colFileConv, x As clsFileConv
        Dim i As Object, n As Object, Uconv As Object, l As Short
        Dim j As Integer
        Dim tf As String, sAppName As String
        Dim dt As System.Data.DataTable
        Dim dr As DataRow

        ' Lets pending window messages run during a save, but only when a main form exists.
        If Not mMainForm Is Nothing Then System.Windows.Forms.Application.DoEvents()

        ' l is 1 for the English family, 2 for metric/SI and 3 for the bar-based sets. Any other
        ' UomSet leaves l at 0. l is written into the [BeginApplication] record and becomes the
        ' engine unit code for applications not listed below.
        Select Case mApp.UomSet
            Case ATVSystemOfUnits.SystemEnglish, ATVSystemOfUnits.EnglishExtended, ATVSystemOfUnits.CGSEnglish
                l = 1
            Case ATVSystemOfUnits.SystemMetric, ATVSystemOfUnits.Metric, ATVSystemOfUnits.CGS, ATVSystemOfUnits.SI
                l = 2
            Case ATVSystemOfUnits.MetricBar, ATVSystemOfUnits.SIBar
                l = 3
        End Select

        'Determine the engine UOM
        Select Case mApp.Name
            ' j is fixed at 1 or 2 for the named applications and otherwise follows l. It is
            ' stored as EngineUom and selects row j+1 of Uconv.
            Case "Hetran", "Aerotran", "Props", "Metals", "Qchex", "Plextran", "Distill", "Compump", "Contran"
                j = 1
            Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                j = 2
            Case "Teams", "Teamsc"
                j = l
                ' Set before the input scalars are written so the current language goes out with
                ' them, provided Language is in the conversion lookup.
                mApp.Scalars("Language").SetField(mApp.Language) 'this is always saved with .trf file
            Case Else
                j = l
        End Select

		mApp.EngineUom = j

		' Uconv is indexed as (j+1, GvalUom-1) to get a unit name. For example, j=2 and GvalUom=3
		' read Uconv(3, 2).
		Uconv = GetBJACUOM

        ' The dirty flag is cleared only when nSaveFunc is positive, so a save with nSaveFunc 0
        ' leaves the application marked as changed.
        If nSaveFunc > 0 Then
            mApp.IsDirty = False
        End If

        Dim db2Tbl As String
        ' Contran reads its conversion rows from the Hetran table.
        If mApp.Name = "Contran" Then
            db2Tbl = "Hetran"
        Else
            db2Tbl = mApp.Name
        End If

        'Create a new Input table and fill it up with data found in the UOM_Conv.db2 file
        dt = GetJaldeVikDataBaseTable(db2Tbl)
        ' v maps each variable name to its GvalNum and GvalUom. The input loops below use it both
        ' as a filter and to choose the unit conversion.
        v = New colFileConv

        'Add property inputs if App is TASC, APLE, FIRE, PlateFin, Coilwound, Hetran-FIN, Hetran-Cond
        'Also add ACOL inputs except for PressureReference because in this case it
        'would be added twice (i.e., from the Acol table and the properties table)
        'This is equivalent to including Pressurerefer in the Props table
        '(see also behavior of call to FindInputVariable() in ATVService)
        dr = Nothing
        For Each dr In dt.Rows
            If (Not (mApp.Name = "Acol")) Or (dr("Name") <> "PressureReference") Then
                v.Add(CStr(dr("Name")), "", "", "", TrimInt(dr("GvalNum")), TrimInt(dr("GvalUom")), CStr(dr("Name")))
            End If
        Next 'dr

        ' Only these six application names get the Properties table rows appended to the lookup.
        If ((mApp.Name = "Tasc") Or (mApp.Name = "Aple")) Or ((mApp.Name = "Acol") Or (mApp.Name = "Fire") Or (mApp.Name = "PlateFin") Or (mApp.Name = "CoilWound")) Then
            'Add the Input variables from the Properties table to the Col 3 of the variables file
            dt = GetJaldeVikDataBaseTable("Properties")

            dr = Nothing
            For Each dr In dt.Rows
                v.Add(CStr(dr("Name")), "", "", "", TrimInt(dr("GvalNum")), TrimInt(dr("GvalUom")), CStr(dr("Name")))
            Next 'dr
        End If

        'Save only changes to the Results-Scalar and the Results - array sections of the trfFile
        If mApp.Name = "Contran" Then
            ' tf is reused for the [EndApplication] record, so the begin and end names always
            ' match.
            If nSaveFunc = 0 Then
                tf = "Hetran"
            Else
                tf = "Contran"
            End If
            ' The status is written as is when a form is attached or nSaveFunc is 2. Otherwise 100
            ' is added, so a ResultStatus of 3 is written as 103.
            If (Not mApp.MDIForm Is Nothing) Or (nSaveFunc = 2) Then
                WriteLine(fn, "[BeginApplication]", tf, mApp.IsMatch, mApp.ResultStatus, mApp.UomSet, l)
            Else
                WriteLine(fn, "[BeginApplication]", tf, mApp.IsMatch, 100 + mApp.ResultStatus, mApp.UomSet, l)
            End If
        Else
            If (Not mApp.MDIForm Is Nothing) Or (nSaveFunc = 2) Then
                WriteLine(fn, "[BeginApplication]", mApp.Name, mApp.IsMatch, mApp.ResultStatus, mApp.UomSet, l)
            Else
                WriteLine(fn, "[BeginApplication]", mApp.Name, mApp.IsMatch, 100 + mApp.ResultStatus, mApp.UomSet, l)
            End If
        End If


        ' Section headers carry empty strings and zeros so they have the same six fields as a
        ' variable record.
        WriteLine(fn, "[Input-Scalar]", "", "", "", 0, 0)
        For Each o In mApp.Scalars
            If o.IsEmpty Then GoTo NextO
            'BJ wants to strip strings from history files, because we have no need to save or reenter them
            With o
                ' With SaveDefaults False, values that were never set by any source are left out.
                If (.Source = ATVDataSource.ATVEmpty) And Not SaveDefaults Then GoTo NextO

                ' Only variables listed in the conversion table are saved; an unlisted one gives
                ' Nothing and the scalar is skipped.
                Try
                    x = v(.VName)
                Catch
                    GoTo NextO
                End Try
                If x Is Nothing Then GoTo NextO
                Select Case .Category
                    Case ATVVariableType.VTDropList
                        ' BEXFilename is never written to the file.
                        If .VName = "BEXFilename" Then GoTo NextO
                        ' Droplists keep the quote-stripped value in the second field, the display
                        ' text in the fourth field and 0 in the last field.
                        WriteLine(fn, .VName, StripChr34(.szValue), "", .Text, x.GvalNumber, 0)
                    Case ATVVariableType.VTSingleLine, ATVVariableType.VTText 'Do not need to do anything for Integer, list, scalar, Boolean, application properties and time stamp
                        WriteLine(fn, .VName, (.szValue), "", "", x.GvalNumber, 0)
                    Case ATVVariableType.VTLongInteger ''save a long Integer natively
                        ' Long integers are also written numerically in the last field as a
                        ' Single.
                        WriteLine(fn, .VName, (.szValue), "", "", x.GvalNumber, CSingle(.szValue))
                    Case Else
                        ' A value that is not numeric in any remaining category skips the whole
                        ' variable.
                        If Not IsNum(.szValue) Then GoTo NextO
                        If (.Category = ATVVariableType.VTNumeric) And (x.GvalUom > 0) Then
                            ' For numeric variables with a unit, the last field holds the value
                            ' converted to the engine unit named by Uconv. The second field keeps
                            ' the value in its own unit, and the third field keeps that unit.
                            sAppName = Uconv((j + 1), (x.GvalUom - 1))
                            If mApp.Name = "Teams" Then
                                ' Only Teams records the data source in the fourth field.
                                WriteLine(fn, .VName, Trim(Str(.Value)), .Uom, .Source, x.GvalNumber, .Value(sAppName))
                            Else
                                WriteLine(fn, .VName, Trim(Str(.Value)), .Uom, "", x.GvalNumber, .Value(sAppName))
                            End If
                        Else
                            ' An empty unit name is passed when no engine unit applies.
                            sAppName = ""
                            If mApp.Name = "Teams" Then 'save source
                                WriteLine(fn, .VName, Trim(Str(.Value)), "", .Source, x.GvalNumber, .Value(sAppName))
                            Else
                                WriteLine(fn, .VName, Trim(Str(.Value)), "", "", x.GvalNumber, .Value(sAppName))
                            End If
                        End If
                End Select
            End With
NextO:
        Next o
        WriteLine(fn, "[Input-Array]", "", "", "", 0, 0)
        For Each s In mApp.Arrays
            ' n counts the non-empty elements, and only elements 1 to n are written.
            n = s.GetNonEmptySize
            If n = 0 Then GoTo NextA
            With s
                Try
                    x = v(.VName)
                Catch
                    GoTo NextA
                End Try
                If x Is Nothing Then GoTo NextA

                ' The array header record holds the name, unit, GvalNumber and element count n. It
                ' is followed by exactly n three-field element records.
                If Not x Is Nothing Then WriteLine(fn, .VName, "", .Uom, "", x.GvalNumber, n)
                Select Case .Category
                    Case ATVVariableType.VTDropList 'droplist
                        For i = 1 To n
                            If .Text(i) Is Nothing Then
                                WriteLine(fn, StripChr34(.szValues(i)), "", 0)
                            Else
                                WriteLine(fn, StripChr34(.szValues(i)), .Text(i), 0)
                            End If
                        Next i
                    Case ATVVariableType.VTLongInteger, ATVVariableType.VTSingleLine, ATVVariableType.VTText 'single line or text
                        For i = 1 To n
                            WriteLine(fn, .szValues(i), "", 0)
                        Next i
                    Case Else 'Numeric or other
                        For i = 1 To n
                            If IsNum(.szValues(i)) Then
                                If (.Category = ATVVariableType.VTNumeric) AndAlso ((Not x Is Nothing)) AndAlso (x.GvalUom > 0) Then
                                    sAppName = Uconv((j + 1), (x.GvalUom - 1))
                                    WriteLine(fn, Trim(Str(.Values(i))), "", .Values(i, sAppName))
                                Else
                                    WriteLine(fn, Trim(Str(.Values(i))), "", .Values(i, ""))
                                End If
                            Else
                                ' A non-numeric element is written as the marker -1.0E+35, so the
                                ' number of element records still equals n.
                                WriteLine(fn, "", "", -1.0E+35)
                            End If
                    Next i
                End Select
            End With
NextA:
        Next s
        ' The lookup is released because results are written without any filtering or conversion.
        v = Nothing
        WriteLine(fn, "[Results-Scalar]", "", "", "", 0, 0)
        ' With nSaveFunc 0, only the [Results-Scalar] header is written. The [Results-Array]
        ' header is skipped as well.
        If nSaveFunc = 0 Then GoTo SkipROutput

        ' Every non-empty result scalar is written whether or not it is listed in the lookup, with
        ' 0 in both trailing fields.
        For Each o In mApp.ResultScalars
            With o
                If Not .IsEmpty Then
                    Select Case .Category
                        Case ATVVariableType.VTDropList 'droplist
                            WriteLine(fn, .VName, StripChr34(.szValue), "", "", 0, 0)
                        Case ATVVariableType.VTSingleLine, ATVVariableType.VTLongInteger, ATVVariableType.VTText, ATVVariableType.VTBoolean 'single line or text
                            WriteLine(fn, .VName, .szValue, "", "", 0, 0)
                        Case Else 'Numeric or other
                            ' A missing unit is written as an empty field.
                            If .Uom Is Nothing Then
                                WriteLine(fn, .VName, Trim(Str(.Value)), "", .Text, 0, 0)
                            Else
                                WriteLine(fn, .VName, Trim(Str(.Value)), .Uom, .Text, 0, 0)
                            End If
                    End Select
                End If
            End With
        Next o
        WriteLine(fn, "[Results-Array]", "", "", "", 0, 0)
        For Each s In mApp.ResultArrays
            With s
                n = .GetNonEmptySize
                If n > 0 Then
                    WriteLine(fn, .VName, "", .Uom, "", 0, n)
                    Select Case .Category
                        Case ATVVariableType.VTDropList 'droplist
                            For i = 1 To n
                                WriteLine(fn, StripChr34(.szValues(i)), "", 0)
                            Next i
                        Case ATVVariableType.VTSingleLine, ATVVariableType.VTLongInteger, ATVVariableType.VTText, ATVVariableType.VTBoolean 'single line or text
                            For i = 1 To n
                                WriteLine(fn, .szValues(i), "", 0)
                            Next i
                        Case Else 'Numeric or other
                            For i = 1 To n
                                If IsNum(.szValues(i)) Then
                                    ' Numeric result elements carry Text(i) in the second field.
                                    ' Non-numeric elements become an all-empty record so the count
                                    ' still matches n.
                                    WriteLine(fn, Trim(Str(.Values(i))), .Text(i), 0)
                                Else
                                    WriteLine(fn, "", "", 0)
                                End If
                        Next i
                    End Select
                End If
            End With
        Next s
SkipROutput:
        ' Closes the block with the same name that opened it: tf for Contran, otherwise the
        ' application name.
        If mApp.Name = "Contran" Then
            WriteLine(fn, "[EndApplication]", tf, "", "", 0, 0)
        Else
            WriteLine(fn, "[EndApplication]", mApp.Name, "", "", 0, 0)
        End If
        v = Nothing
    End Sub
End Class
