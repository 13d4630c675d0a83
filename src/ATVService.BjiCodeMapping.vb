' Loads one application's inputs from a BJI text file into an ATVApp, where each line starts with
' an 8-character code and carries its value from column 10. Database tables give the
' code-to-variable mapping: a table named after the app feeds a colFileConv lookup, and for eight
' listed apps a "Hetran_TEMP" table first creates "HET_TEMP_" temporary scalars and arrays. Each
' line is matched by its exact code, then by its 7- and 6-character prefixes, and finally against
' the temporaries. The app-specific assign routine then consumes the temporaries before they are
' cleared. Condense and vaporize flags collected during the read set the current options
' afterwards.
Option Explicit On
Partial Public Class ATVService


    ''' <summary>
    ''' Takes BjUom as a two-dimensional table indexed by (UnitOfMeasure + 1, GvalUom - 1), so
    ''' GvalUom is treated as 1-based and 0 means no unit; for example, UnitOfMeasure 0 with GvalUom
    ''' 3 reads BjUom(1, 2). Open failures propagate to the caller, but an error on any single line
    ''' is swallowed and that line is skipped.
    ''' </summary>
    Private Sub LoadSingleAppFromBjiFile(ByVal Filename As String, ByVal UnitOfMeasure As Integer, ByVal mApp As ATVApp, ByVal BjUom As Object)
        Dim cFile As Object
        Dim colFileConvs As New colFileConv
        Dim fconv As clsFileConv
        Dim uomvalue As String
        Dim tstr As String
        Dim str As Object
        Dim scalar As ATVScalar
        Dim array As ATVArray
        Dim tint As Integer
        Dim dummy4 As String
        Dim str2 As String
        Dim db As DataTable
        Dim rstTemp As DataRow = Nothing
        Dim UomIdx As Short = 0   ' Uom Set index
        Dim tStr8 As String
        Dim tScalar1 As ATVScalar
        Dim tArray1 As ATVArray
        Dim tScalar2 As ATVScalar
        Dim tArray2 As ATVArray
        Dim CSVap As ATVArray
        Dim CSFlash As Object

        ' The temporaries must exist before the read loop, because codes that match no table row
        ' are written into them further down.
        Select Case mApp.Name
            Case "Hetran", "Aerotran", "Qchex", "Tasc", "Acol", "Aple", "Fire", "PlateFin"
                db = GetJaldeVikDataBaseTable("Hetran_TEMP")
                For Each rstTemp In db.Rows

                    Select Case rstTemp("DataType")
                        Case "Scalar"
                            uomvalue = ""
                            tstr = TrimNull(rstTemp("VariableType"), uomvalue)
                            uomvalue = ""
                            UomIdx = GetCategory(TrimNull(rstTemp("VariableCategory"), uomvalue))
                            ' A category lookup of 0 makes SetInitialValue supply tStr8 before
                            ' Add, and only those entries take their display index from GvalUom;
                            ' any other category passes an empty tStr8.
                            If UomIdx = 0 Then ' Find the Unit of measure 
                                Call SetInitialValue(mApp, dummy4, tStr8, tstr, "")
                            Else
                                tStr8 = ""
                            End If
                            tScalar1 = mApp.TempScalars.Add(mApp, "", "HET_TEMP_" + rstTemp("Name"), tstr, UomIdx, tStr8, False)
                            If UomIdx = 0 Then tScalar1.Param(ATVScalar.dispInx.dispIn) = TrimInt(rstTemp("GvalUom"))
                        Case "Array", "Array2"
                            Dim dimension As Short = rstTemp("Dimension")
                            uomvalue = ""
                            tstr = TrimNull(rstTemp("VariableType"), uomvalue)
                            UomIdx = GetCategory(rstTemp("VariableCategory"))
                            If UomIdx = 0 Then ' Find the Unit of measure 
                                Call SetInitialValue(mApp, "", tStr8, tstr, "")
                            Else
                                tStr8 = ""
                            End If
                            ' Temp arrays are sized by the row's Dimension, so suffix indexes
                            ' beyond it are not expected to fit.
                            tArray1 = mApp.TempArrays.Add(mApp, "", dimension, "HET_TEMP_" + rstTemp("Name"), tstr, UomIdx, tStr8, False)
                            If UomIdx = 0 Then tArray1.Param(ATVArray.dispInx.dispIn) = TrimInt(rstTemp("GvalUom"))
                    End Select
                Next

        End Select
        ' Rows with an empty GvalName are skipped, so their variables can never be filled from the
        ' file.
        db = GetJaldeVikDataBaseTable(mApp.Name)

        For Each rstTemp In db.Rows
            str2 = TrimNull(rstTemp("GvalName"))

            If str2 <> "" Then
                ' The last argument is the lookup key, matching the three widths tried in the read
                ' loop. Scalars use the full GvalName. Arrays use 7 characters when the remainder
                ' from position 8 is exactly "A", so "HEADINGA" gives "HEADING", and 6 characters
                ' otherwise, so "TEMPHS01" gives "TEMPHS".
                If rstTemp("DataType") <> "Scalar" Then
                    If Mid$(str2, 8) = "A" Then
                        colFileConvs.Add(rstTemp("Name"), rstTemp("DataType"), TrimNull(rstTemp("VariableCategory")), str2, 0, TrimInt(rstTemp("GvalUom")), Left$(str2, 7))
                    Else
                        colFileConvs.Add(rstTemp("Name"), rstTemp("DataType"), TrimNull(rstTemp("VariableCategory")), str2, 0, TrimInt(rstTemp("GvalUom")), Left$(str2, 6))
                    End If
                Else
                    colFileConvs.Add(rstTemp("Name"), rstTemp("DataType"), TrimNull(rstTemp("VariableCategory")), str2, 0, TrimInt(rstTemp("GvalUom")), str2)
                End If
            End If
        Next
        '
        ' ReadBJIFile
        '
        Try
            ' Rethrowing means no parsing happens and no file number is left open when the open
            ' fails.
            cFile = FreeFile()
            FileOpen(cFile, Filename, OpenMode.Input)
        Catch ex As Exception
            Throw
        End Try


        ' Used with CondVap option
        mIsCond = False
        mIsVap = False

        Do While (Not EOF(cFile))
            ' The per-line Try makes any conversion error, such as CInt on a non-numeric index,
            ' drop just that line and continue reading.
            Try
                str = LineInput(cFile)

                ' The code is the first 8 characters, and values are read from column 10 onward,
                ' so column 9 is treated as a separator.
                str2 = Left$(CStr(str), 8)

                Select Case str2
                    ' DELICS01 only resets uomvalue and stores nothing.
                    Case "DELICS01"
                        uomvalue = ""
                    Case "CONDENSE"
                        mIsCond = True
                        Continue Do
                    Case "VAPORIZE"
                        mIsVap = True
                        Continue Do
                    Case Else
                        ' Exact-code match, which is how scalars keyed by their full GvalName are
                        ' found.
                        fconv = colFileConvs(str2)
                        If fconv IsNot Nothing Then
                            If fconv.DataType = "Scalar" Then
                                scalar = mApp.Scalars.Item(fconv.Name)
                                With scalar
                                    ' Only input-category entries take a unit from the file, and
                                    ' only when the row names one.
                                    If fconv.GvalUom > 0 And (.Category = ATVScalar.AppCategory.input) Then
                                        uomvalue = BjUom(UnitOfMeasure + 1, fconv.GvalUom - 1)
                                        .Uom = uomvalue
                                    End If
                                    ' Input and parameter entries are stored through Val, which
                                    ' reads the leading number and yields 0 for text such as
                                    ' "abc". Other categories keep the raw text.
                                    If Len(str) > 9 Then
                                        Select Case .Category
                                            Case ATVScalar.AppCategory.input, ATVScalar.AppCategory.parameter
                                                .SetField(Val(Mid(CStr(str), 10)))
                                            Case Else
                                                .SetField(Mid$(CStr(str), 10))
                                        End Select
                                    ElseIf (str2 = "NAFLCSXX") Or (str2 = "NAFLHSXX") Then  ' Id blank in bji but should be X's
                                        str = LineInput(cFile)
                                        .SetField(str)
                                    End If
                                End With
                            Else
                                array = mApp.Arrays.Item(fconv.Name) ' the original Array
                                With array
                                    If fconv.GvalUom > 0 And (.Category = ATVArray.AppCategory.input) Then
                                        .Uom0 = BjUom(UnitOfMeasure + 1, fconv.GvalUom - 1)
                                    End If
                                    If Len(str) > 9 Then
                                        Select Case .Category
                                            Case ATVArray.AppCategory.input, ATVArray.AppCategory.parameter
                                                .SetField(Val(Mid(CStr(str), 10)))
                                            Case Else
                                                .SetField(Mid$(CStr(str), 10))
                                        End Select
                                    ElseIf Left(str, 7) = "HEADING" Or Left(str, 7) = "REMARKS" Then
                                        ' The letter at position 8 becomes a 1-based element
                                        ' index: "A" gives 1 and "C" gives 3. The heading or
                                        ' remark text is on the next line.
                                        tint = Asc(Mid(str, 8, 1)) - 65 + 1
                                        str = LineInput(cFile)
                                        .SetField(str, tint)
                                    ElseIf Left(str, 4) = "CHCO" Then
                                        ' Characters 7–8 hold a numeric element index, for example
                                        ' "12" gives element 12, and the text follows on the next
                                        ' line.
                                        tint = CInt(Mid(str, 7, 2))

                                        str = LineInput(cFile)
                                        .SetField(str, tint)
                                    End If
                                End With
                            End If
                            Continue Do
                        End If
                        ' Prefix fallback for array element codes: 7 characters first, then 6.
                        fconv = colFileConvs(Left$(str2, 7))


                        If fconv Is Nothing Then
                            fconv = colFileConvs(Left$(str2, 6))
                        End If
                        If fconv IsNot Nothing Then
                            Select Case fconv.DataType
                                Case "Array", "Array2"
                                    tint = 0

                                    tstr = Right(fconv.GvalName, 2)
                                    ' The element encoding is chosen by comparing the table's
                                    ' GvalName with the line code. Both ending in two digits gives
                                    ' 1 (numeric). A stored "IN" with a line ending in IN or OU
                                    ' gives 3. Matching first 7 characters gives 2 (letter).
                                    ' Anything else gives 0 and falls through to the temporaries.
                                    If IsNum(tstr) And IsNum(Right(str2, 2)) Then
                                        tint = 1 'two digit 
                                    ElseIf (tstr = "IN") And ((Right(str2, 2) = "IN") Or (Right(str2, 2) = "OU")) Then
                                        tint = 3 ' two char input
                                    ElseIf (Left(fconv.GvalName, 7) = Left(str2, 7)) Then
                                        tint = 2 ' alphebetic
                                    End If

                                    If tint > 0 Then
                                        array = mApp.Arrays.Item(fconv.Name)

                                        With array
                                            If fconv.GvalUom > 0 And (.Category = ATVArray.AppCategory.input) Then
                                                .Uom0 = BjUom(UnitOfMeasure + 1, fconv.GvalUom - 1)
                                            End If

                                            If Len(str) > 9 Then
                                                Select Case tint
                                                    Case 1
                                                        ' uomvalue is reused here as the element index.
                                                        ' "TEMPHS05" gives "05", which becomes element 5;
                                                        ' under case 2, "HEADINGC" gives 3; under case 3, IN
                                                        ' gives 1 and OU gives 2.
                                                        uomvalue = Mid(CStr(str), 7, 2)
                                                    Case 2 ' alphabetic
                                                        uomvalue = Asc(Mid(str, 8, 1)) - 65 + 1
                                                    Case 3 ' two SINGLE char input element
                                                        If Right(str2, 2) = "IN" Then uomvalue = 1 Else uomvalue = 2
                                                End Select
                                                Select Case .Category
                                                    Case ATVArray.AppCategory.input, ATVArray.AppCategory.parameter
                                                        .SetField(Val(Mid(CStr(str), 10)), CShort(uomvalue))
                                                    Case Else
                                                        .SetField(Mid$(CStr(str), 10), CShort(uomvalue))
                                                End Select
                                            ElseIf Left(str, 7) = "HEADING" Or Left(str, 7) = "REMARKS" Then
                                                tint = Asc(Mid(str, 8, 1)) - 65 + 1
                                                str = LineInput(cFile)
                                                .SetField(str, tint)
                                            ElseIf Left(str, 4) = "CHCO" Then
                                                tint = CInt(Mid(str, 7, 2))
                                                str = LineInput(cFile)
                                                .SetField(str, tint)
                                            End If
                                        End With
                                        Continue Do
                                    End If
                            End Select
                        End If
                        ' Unmatched codes are kept only for the eight listed apps; for any other
                        ' app they are dropped.
                        Select Case mApp.Name
                            Case "Hetran", "Aerotran", "Qchex", "Tasc", "Acol", "Aple", "Fire", "PlateFin"
                                tScalar2 = mApp.TempScalars.Item("HET_TEMP_" + str2)
                                If tScalar2 IsNot Nothing Then
                                    With tScalar2
                                        ' Unlike the table-matched path, temporaries take a unit
                                        ' from the file regardless of category, and there is no
                                        ' length check, so a short line stores Val("") = 0 or an
                                        ' empty string.
                                        If .GvalUom > 0 Then
                                            uomvalue = BjUom(UnitOfMeasure + 1, .GvalUom - 1)
                                            .Uom = uomvalue
                                        End If
                                        Select Case .Category
                                            Case ATVScalar.AppCategory.input, ATVScalar.AppCategory.parameter
                                                .SetField(Val(Mid(CStr(str), 10)))
                                            Case Else
                                                .SetField(Mid$(CStr(str), 10))
                                        End Select
                                    End With
                                    Continue Do
                                End If
                                ' A numeric suffix looks up the "01" temp array and an alphabetic
                                ' suffix the "XX" one. For example, "TEMPHS07" writes element 7 of
                                ' HET_TEMP_TEMPHS01, and a line ending "YY" writes element 2 of
                                ' the XX array.
                                If IsNum(Right(str2, 2)) Then
                                    tArray2 = mApp.TempArrays.Item("HET_TEMP_" & Left(str2, 6) + "01")
                                    If tArray2 Is Nothing Then
                                        Continue Do
                                    End If
                                Else
                                    tArray2 = mApp.TempArrays.Item("HET_TEMP_" & Left(str2, 6) + "XX")
                                    If tArray2 Is Nothing Then
                                        Continue Do
                                    End If
                                End If
                                With tArray2
                                    If .GvalUom > 0 Then
                                        .Uom0 = BjUom(UnitOfMeasure + 1, .GvalUom - 1)
                                    End If
                                    Select Case Right(str2, 2)
                                        Case "XX"
                                            UomIdx = 1
                                        Case "YY"
                                            UomIdx = 2
                                        Case "ZZ"
                                            UomIdx = 3
                                        Case Else
                                            ' Any other suffix must be numeric, or CShort throws
                                            ' and the line is skipped.
                                            UomIdx = CShort(Right(str2, 2))
                                    End Select

                                    Select Case .Category
                                        Case ATVArray.AppCategory.input, ATVArray.AppCategory.parameter
                                            .SetField(Val(Mid(CStr(str), 10)), UomIdx)
                                        Case Else
                                            .SetField(Mid$(CStr(str), 10), UomIdx)
                                    End Select
                                End With
                        End Select
                End Select
            Catch ex As Exception
            End Try
        Loop
        FileClose(cFile)

        CSVap = mApp.Arrays.Item("VapFrcCS")
        CSFlash = mApp.Arrays.Item("FlRaLiqCS")

        With mApp
            ' The stored set is the negation of the requested index, so UnitOfMeasure 2 gives
            ' UomSet -2.
            .UomSet = CShort(-UnitOfMeasure)
            Select Case mApp.Name
                Case "Hetran"
                    ' The assign routines read the HET_TEMP_ temporaries, so ClearTemp must follow
                    ' them. Teams is not cleared, and the other five listed apps keep their
                    ' temporaries here.
                    Hetran_AssignFromBjiFile(mApp)
                    .ClearTemp()
                Case "Aerotran"
                    Aerotran_AssignFromBjiFile(mApp)
                    .ClearTemp()
                Case "Teams"
                    TeamsMapBJI(mApp)
                Case "Qchex"
                    Qchex_AssignFromBjiFile(mApp)
                    .ClearTemp()
            End Select

            If mApp.Name = "Hetran" Or mApp.Name = "Aerotran" Then
                ' When ApplTypeHS is 4, a CONDENSE line in the file gives CondCurOpt 2. Otherwise
                ' non-empty TempHS data gives 1, and with neither the option is left unchanged.
                If .Scalars.Item("ApplTypeHS").Value() = 4 Then 'Condensation
                    If mIsCond Then     'User selected condensation in PD
                        .Scalars.Item("CondCurOpt").Value() = 2
                    ElseIf .Arrays.Item("TempHS").GetNonEmptySize > 0 Then
                        .Scalars.Item("CondCurOpt").Value() = 1
                    End If
                End If

                ' Mirrors the condensation rule on the cold side using the VAPORIZE flag and
                ' TempCS.
                If .Scalars.Item("ApplTypeCS").Value() = 4 Then 'Vaporazation
                    If mIsVap Then     'User selected Vaporization in PD
                        .Scalars.Item("VapCurOpt").Value() = 2
                    ElseIf .Arrays.Item("TempCS").GetNonEmptySize > 0 Then
                        .Scalars.Item("VapCurOpt").Value() = 1
                    End If

                End If
            End If
        End With

        ' Runs for every app, after all values and options are set.
        MapMaterialNames(mApp)
    End Sub

End Class
