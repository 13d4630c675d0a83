' Loads one application's input and result values into an ATVApp from an open case file, either as
' a sectioned text file read with Input or as a binary file read with FileGet. The text reader
' walks four sections in fixed order (input scalars, input arrays, result scalars, result arrays),
' each ended by a bracketed marker record, and matches records to items by name. The binary reader
' loads inputs, then results, through one routine that reads counts, fixed records and a flat
' array element list. Both readers start at the file number's current position and advance it past
' what they read. ConvertBound rescales an object's low and high bounds from one unit to another.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text
Imports ATVInterfacesVB
Imports ATVInterfaces

Partial Public Class ATVService
    Implements ATVInterfacesVB.IATVService

    ''' <summary>
    ''' Each record is six fields read by Input: name, text, unit, value, source and a count. Array
    ''' records are followed by count element triples. A marker is a full record, so its six fields
    ''' are consumed before the next section starts. If EOF is reached inside any section, the
    ''' remaining loops test EOF first and do nothing.
    ''' </summary>
    Private Sub LoadSingleApp(ByVal fn As Short, ByVal mApp As ATVApp)
        Try
            Dim str As Object
            Dim uom As Object
            Dim text As Object
            Dim value As Object
            Dim source As Object
            Dim i As Long
            Dim s As ATVScalar
            Dim strVal As Object
            Dim a As ATVArray
            ' The first six-field record is read and not used, so the input scalar loop starts at
            ' the record after it.
            Input(fn, str) 'name
            Input(fn, text) 'text
            Input(fn, uom) 'uom
            Input(fn, value) 'Value
            Input(fn, source) 'Source
            Input(fn, strVal) 'X-> for array no of elements for scalar dont care

            'Read input scalar
            Do While Not EOF(fn)
                Input(fn, str)
                Input(fn, text)
                Input(fn, uom)
                Input(fn, value)
                Input(fn, source)
                Input(fn, strVal)
                ' The marker is tested before the lookup, so it is never treated as a scalar name.
                If (str = "[Input-Array]") Then Exit Do

                ' When the lookup yields Nothing, the record is ignored and the loop moves to the
                ' next six fields.
                s = CType(mApp.Scalars.Item(CStr(str)), ATVScalar)
                If s IsNot Nothing Then
                    With (s)
                        ' The file's unit is applied only to category 0 scalars, and only when it
                        ' is non-empty and differs from the current unit.
                        If .Category = 0 And CStr(uom) <> "" And uom <> .Uom Then
                            .Uom0 = CStr(uom)
                        End If
                        ' Blank text is passed through as is, because Val would turn an empty
                        ' string into 0.
                        If text = "" Then
                            .SetField((CStr(text)))
                        Else
                            ' Set value based on category
                            Select Case .Category
                                ' Categories 0 to 2 are normalized with Val, which keeps only the
                                ' leading number: "12abc" is stored as "12".
                                Case 0 To 2
                                    .SetField((CStr(Val(text))))
                                Case Else
                                    .SetField((CStr(text)))
                            End Select
                        End If
                    End With
                End If
            Loop


            'Read input arrays
            Do While Not EOF(fn)
                Input(fn, str)
                Input(fn, text)
                Input(fn, uom)
                Input(fn, value)
                Input(fn, source)
                Input(fn, strVal)
                If (str = "[Results-Scalar]") Then Exit Do
                ' RecapVariables is cleared before its elements are loaded. Other arrays are not
                ' cleared, so their elements past the count read here keep their earlier values.
                If str = "RecapVariables" Then
                    mApp.Arrays.Item("RecapVariables").Clear(True, False)
                End If
                a = CType(mApp.Arrays.Item(CStr(str)), ATVArray)

                If a IsNot Nothing Then
                    With (a)
                        If .Category = 0 And CStr(uom) <> "" And uom <> .Uom Then
                            .Uom0 = CStr(uom)
                        End If
                        ' The element value is the first of the three fields. The second and third
                        ' fields are read and not used. Reusing str is harmless because the next
                        ' record reads a fresh name.
                        For i = 1 To strVal
                            Input(fn, str)
                            Input(fn, text)
                            Input(fn, source)
                            If str = "" Then
                                .SetField((CStr(str)), CShort(i))
                            Else
                                Select Case .Category
                                    Case 0 To 2
                                        .SetField((CStr(Val(str))), CShort(i))
                                        ' Input array elements are marked atvInput only when
                                        ' mFullFileName ends in BJT, in any case. Otherwise their
                                        ' Source is left unchanged.
                                        If UCase(Right(mFullFileName, 3)) = "BJT" Then
                                            .Source(CShort(i)) = ATVDataSource.atvInput
                                        End If
                                    Case Else
                                        .SetField((CStr(str)), CShort(i))
                                        If UCase(Right(mFullFileName, 3)) = "BJT" Then
                                            .Source(CShort(i)) = ATVDataSource.atvInput
                                        End If
                                End Select
                            End If
                        Next i
                    End With
                Else
                    ' Unknown arrays still consume count times three fields, so the next Input
                    ' starts at a record name.
                    For i = 1 To strVal
                        Input(fn, str)
                        Input(fn, text)
                        Input(fn, source)
                    Next i
                End If
            Loop

            'We have passed the scalar input
            'Read result scalars
            Do While Not EOF(fn)
                Input(fn, str)
                Input(fn, text)
                Input(fn, uom)
                Input(fn, value)
                Input(fn, source)
                Input(fn, strVal)
                If (str = "[Results-Array]") Then Exit Do
                ' A save without results ends the application right after this section.
                If (str = "[EndApplication]") Then Exit Sub
                s = CType(mApp.ResultScalars.Item(CStr(str)), ATVScalar)

                If s IsNot Nothing Then
                    With (s)
                        ' Unlike the input sections, the unit is applied whenever it is non-empty,
                        ' without comparing it to the current unit.
                        If .Category = 0 And CStr(uom) <> "" Then .Uom0 = CStr(uom)
                        ' In result records, the fourth field becomes Text and the second field
                        ' supplies the value. Every matched result scalar is then marked atvModel.
                        .Text = CStr(value)
                        If text = "" Then
                            .SetField((CStr(text)))
                        Else
                            Select Case .Category
                                Case 0 To 2
                                    .SetField((CStr(Val(text))))
                                Case Else
                                    .SetField((CStr(text)))
                            End Select
                        End If
                        .Source = ATVDataSource.atvModel
                    End With
                End If
            Loop

            ' Result arrays run until the [EndApplication] marker or EOF.
            Do While Not EOF(fn)
                Input(fn, str)
                Input(fn, text)
                Input(fn, uom)
                Input(fn, value)
                Input(fn, source)
                Input(fn, strVal)
                If (str = "[EndApplication]") Then Exit Do

                a = CType(mApp.ResultArrays.Item(CStr(str)), ATVArray)

                If a IsNot Nothing Then
                    With (a)
                        If .Category = 0 And CStr(uom) <> "" Then .Uom0 = CStr(uom)
                        For i = 1 To strVal
                            Input(fn, str)
                            Input(fn, text)
                            Input(fn, source)
                            If str = "" Then
                                .SetField((CStr(str)), CShort(i))
                            Else
                                Select Case .Category
                                    Case 0 To 2
                                        .SetField((CStr(Val(str))), CShort(i))
                                    Case Else
                                        .SetField((CStr(str)), CShort(i))
                                End Select
                            End If
                            ' Each element's second field becomes its Text. Its Source is set to
                            ' atvModel whatever the file name.
                            .Text(CShort(i)) = CStr(text)
                            .Source(CShort(i)) = ATVDataSource.atvModel
                        Next i
                    End With
                Else
                    For i = 1 To strVal
                        Input(fn, str)
                        Input(fn, text)
                        Input(fn, source)
                    Next i
                End If
                'End of result input arrays
            Loop

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Inputs are loaded with bAlwaysLoad False, then results with True. The two blocks are read
    ''' back to back, so the input block must directly precede the result block in the file.
    ''' </summary>
    Private Sub LoadSingleAppFromBJBFile(ByVal fn As Short, ByVal pApp As ATVApp)
        Dim s As String
        Dim IAppCount As Integer
        Dim bjd As BJDFile
        Dim SB As New StringBuilder(32)

        LoadDataFromBJBFile(fn, pApp.Scalars, pApp.Arrays, False)
        LoadDataFromBJBFile(fn, pApp.ResultScalars, pApp.ResultArrays, True)

    End Sub

    ''' <summary>
    ''' Layout read: a scalar count and that many ScalarData records, then an array count and, if it
    ''' is non-zero, a total element count, ArrayHead records and one flat list of ArrayData
    ''' elements shared by all arrays.
    ''' </summary>
    Private Sub LoadDataFromBJBFile(ByVal fn As Short, ByVal Scalars As ATVScalars, ByVal Arrays As ATVArrays, Optional ByRef bAlwaysLoad As Boolean = True)

        Dim sd() As ScalarData
        Dim ah() As ArrayHead
        Dim ad() As ArrayData

        Dim i As Integer
        Dim n As Integer
        Dim offset As Integer
        Dim ArraySize As Integer
        Dim TotalArrElem As Integer

        Dim scalar As ATVScalar
        Dim array As ATVArray

        ArraySize = ReadBJBCount(fn)


        ' A zero count reads no scalar records, so the next Integer read is the array count.
        If ArraySize > 0 Then
            ReDim sd(ArraySize - 1)
            FileGet(fn, sd)
            For i = 1 To ArraySize
                ' With bAlwaysLoad False, scalar records whose Source is 0 are skipped. Arrays
                ' have no such filter.
                If Not bAlwaysLoad And sd(i - 1).Source = 0 Then Continue For
                scalar = Scalars.Item(sd(i - 1).Name)
                If scalar Is Nothing Then Continue For

                With scalar
                    If .Category = 0 And sd(i - 1).Uom <> .Uom Then .Uom0 = sd(i - 1).Uom
                    .Text = sd(i - 1).Text
                    .SetField((sd(i - 1).Value))
                    .SetPureSIString((sd(i - 1).PureSIValue))
                    .Source = sd(i - 1).Source
                End With

            Next
        End If

        ArraySize = ReadBJBCount(fn)
        If ArraySize > 0 Then
            ReDim ah(ArraySize - 1)
            ' The total element count is present only when at least one array exists. Each
            ' ArrayHead Size says how many consecutive ArrayData entries belong to that array.
            TotalArrElem = ReadBJBCount(fn)
            ReDim ad(TotalArrElem - 1)
            FileGet(fn, ah)
            FileGet(fn, ad)

            ' offset is the index in ad of the current array's first element. With sizes 3 and 2,
            ' the first array uses ad(0) to ad(2) and the second uses ad(3) and ad(4).
            offset = 0
            For i = 1 To ArraySize
                ' A negative size, or one running past TotalArrElem, throws InvalidDataException
                ' before any element of that array is indexed.
                If ah(i - 1).Size < 0 OrElse offset + ah(i - 1).Size > TotalArrElem Then
                    Throw New System.IO.InvalidDataException("Invalid array size in case file.")
                End If
                array = Arrays.Item(ah(i - 1).Name)
                If array Is Nothing Then
                    ' Unknown arrays still advance offset, so later arrays read their own
                    ' elements.
                    offset = offset + ah(i - 1).Size
                    Continue For
                End If
                With array
                    If .Category = 0 And ah(i - 1).Uom <> .Uom Then .Uom0 = ah(i - 1).Uom
                    For n = 1 To ah(i - 1).Size
                        .SetField((ad(n + offset - 1).Value), CShort(n))
                        .Text(CShort(n)) = ad(n + offset - 1).Text
                        .SetPureSIString((ad(n + offset - 1).PureSIValue), CShort(n))
                        .Source(CShort(n)) = ad(n + offset - 1).Source
                    Next
                    offset = offset + ah(i - 1).Size
                End With
            Next
        End If

    End Sub

    ''' <summary>
    ''' Reads one Integer count and accepts it only if it is not negative and not larger than the
    ''' bytes left in the file. This bounds the ReDim sizes the callers make from it.
    ''' </summary>
    Private Function ReadBJBCount(ByVal fn As Short) As Integer
        Dim count As Integer
        FileGet(fn, count)
        ' Seek is the 1-based position of the next byte, so LOF minus Seek plus 1 is the number of
        ' bytes remaining. With LOF 100 and Seek 41, 60 bytes remain, so a count of 61 throws.
        If count < 0 OrElse count > LOF(fn) - Seek(fn) + 1 Then
            Throw New System.IO.InvalidDataException("Invalid element count in case file.")
        End If
        Return count
    End Function

    ''' <summary>
    ''' obj is late bound, which Option Strict Off allows. It must expose VType, LowBound and
    ''' HighBound.
    ''' </summary>
    Private Sub ConvertBound(ByVal obj As Object, ByVal olduom As String, ByVal NewUom As String)
        Dim Temp As Double
        Dim uom As ATVUOMCls = GetUom(obj.VType)
        Dim indexOld, indexNew As Short


        ' Both unit names are resolved to indexes in the unit set chosen by the object's VType.
        indexOld = uom.GetUOMIndex(olduom)
        indexNew = uom.GetUOMIndex(NewUom)

        ' Bounds at or below -1.0E+34 are not converted and keep their value under the new unit.
        If obj.LowBound > -1.0E+34 Then
            Temp = obj.LowBound
            Temp = uom.ConvertUnit(Temp, indexOld, indexNew)
            obj.LowBound = Temp
        End If
        If obj.HighBound > -1.0E+34 Then
            Temp = obj.HighBound
            Temp = uom.ConvertUnit(Temp, indexOld, indexNew)
            obj.HighBound = Temp
        End If

    End Sub

End Class
