' Writes one application's inputs and results to disk in two formats and hands an input file to a
' calculation engine. SaveSingleAppSave writes tagged text records, from [BeginApplication] to
' [EndApplication], through WriteLine. It uses a conversion table, built from a database table, to
' decide which input variables are saved and with which number and unit index.
' SaveSingleAppToBJBFile writes a binary header and then calls SaveDataToBJBFile twice, first for
' inputs and then for results; the layout a reader expects follows from that order. It also writes
' sibling BFD and xml files. RunAppDirect turns a BJI file into a BJT engine file before loading
' the engine DLL.
Option Strict Off
Option Explicit On
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports ATVINTERFACESLib
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Xml
Imports ATVDBSys2_NET
Imports ATVInterfacesVB
Imports System.Xml.Linq
Imports DatabaseManager.FileManagerTransaction._Config

Partial Public Class ATVService

#Region "Save and Load Services"

    ''' <summary>
    ''' Writes one application as text records to open file number fn. When nSaveFunc is 0, result
    ''' records are not written. Any value above 0 clears IsDirty, and the value 2 forces the plain
    ''' ResultStatus even when there is no MDI form.
    ''' </summary>
    Private Sub SaveSingleAppSave(ByVal fn As Short, ByVal mApp As ATVApp, Optional ByRef nSaveFunc As Short = 0)
        Dim SaveUomSet As Short = 0, i As Short
        Dim mUomSet As Short, n As Short
        Dim dtTemp As DataTable
        Dim BJacUomSet As Integer
        Dim BJacUomsAct As String

        Dim BJACEngineUOMS As Object
        Dim EngineUoms As Object
        Dim mEnginerUom As Short
        Dim mApps As New DataSet
        If mMainForm IsNot Nothing Then
            System.Windows.Forms.Application.DoEvents()
        End If
        ' Maps the application's unit set to the saved unit system, e.g. UomSet 5 gives Metric. A
        ' value outside 1 to 9 leaves SaveUomSet at 0.
        Select Case mApp.UomSet
            Case 1, 4, 7
                SaveUomSet = eUOMS.SI
            Case 2, 5, 8, 9
                SaveUomSet = eUOMS.Metric
            Case 3, 6
                SaveUomSet = eUOMS.English
        End Select

        ' Chooses the engine's unit system from the application name; unlisted names fall back to
        ' the saved unit system. For Teams, the Language scalar is also set from the application
        ' before the save.
        Select Case mApp.Name
            Case "Hetran", "Aerotran", "Props", "Metals", "Qchex", "Plextran", "Distill", "Compump"
                mEnginerUom = eUOMS.SI
            Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                mEnginerUom = eUOMS.Metric
            Case "Teams", "Teamsc"
                mEnginerUom = SaveUomSet
                mApp.Scalars("Language").Value() = mApp.Language
            Case Else
                mEnginerUom = SaveUomSet
        End Select

        mApp.EngineUom = mEnginerUom

        ' The table is read later as BJACEngineUOMS(engine unit + 1, GvalUom - 1) to find the unit
        ' an engine expects for a variable.
        BJACEngineUOMS = GetBJACUOM()
        If nSaveFunc > 0 Then mApp.IsDirty = False
        dtTemp = GetJaldeVikDataBaseTable(mApp.Name)
        Dim neuConv As New colFileConv
        Dim fmc As clsFileConv
        Dim drTemp As DataRow = Nothing
        ' The converter is keyed by the row's Name and carries GvalNum and GvalUom, with TrimInt
        ' supplying 0 as the fallback value.
        For Each drTemp In dtTemp.Rows
            neuConv.Add(drTemp.Item("Name"), "", "", "", TrimInt(drTemp.Item("GvalNum"), 0), TrimInt(drTemp.Item("GvalUom"), 0), drTemp.Item("Name"))
        Next

        mApps.Clear()

        mApps = Nothing
        If mFileDescription <> "" Then WriteLine(fn, "[FileDescription]", mFileDescription, "", "", 0, 0)

        ' With no MDI form and nSaveFunc other than 2, the status is written offset by 100, so
        ' ResultStatus 3 is stored as 103.
        If mApp.MDIForm IsNot Nothing Or nSaveFunc = 2 Then


            WriteLine(fn, "[BeginApplication]", mApp.Name, _
                                  mApp.IsMatch, _
                                  mApp.ResultStatus, _
                                  mApp.UomSet, _
                                   SaveUomSet)
        Else
            WriteLine(fn, "[BeginApplication]", mApp.Name, _
                                    mApp.IsMatch, _
                                    100 + mApp.ResultStatus, _
                                    mApp.UomSet, SaveUomSet)
        End If
        WriteLine(fn, "[Input-Scalar]", "", "", "", 0, 0)
        Dim mScalar As ATVScalar
        For Each mScalar In mApp.Scalars
            Dim mScal As ATVScalar = mScalar
            ' Only scalars that are non-empty, not at their default source, and present in the
            ' conversion table reach the file.
            If mScal.IsEmpty Then
                'do not save empty variables
            ElseIf mScal.Source = ATVInterfacesVB.ATVDataSource.ATVSourceDefault Then
                'Test the scalars default. Don't save if it is not used as an input
                'So don't save the defaults with a TA label.

            Else

                'Get the translation error file entries for lookup index
                Try
                    ' The lookup throws when the name is missing, and the catch then skips the
                    ' scalar. Variables absent from the database table are therefore never saved.
                    fmc = neuConv.item(mScal.VName)
                Catch
                    'there is no entry for this Scalar variable
                    GoTo NextScalar1
                End Try
                With mScal
                    ' The last field depends on the category: 0 for integers (with quotes
                    ' replaced) and for strings, CSingle of the text for SINGLE, and the numeric
                    ' value otherwise.
                    Select Case .Category
                        Case eCategory.INTEGER1
                            WriteLine(fn, mScal.VName, StripChr34(.szValue), mScal.Uom, mScal.Text, fmc.GvalNumber, 0)
                        Case eCategory.LOGICAL1, eCategory.STRING1
                            WriteLine(fn, mScal.VName, mScal.szValue, mScal.Uom, mScal.Text, fmc.GvalNumber, 0)
                        Case eCategory.SINGLE
                            WriteLine(fn, .VName, .szValue, .Uom, .Text, fmc.GvalNumber, CSingle(.szValue))
                        Case Else
                            ' Non-numeric text in a numeric category drops the scalar entirely.
                            If Not IsNum(.szValue) Then GoTo NextScalar1
                            ' For a DUAL scalar with a positive GvalUom, the last field is the
                            ' value converted into the engine's unit for that variable. With
                            ' engine unit Metric and GvalUom 3, the unit comes from
                            ' BJACEngineUOMS(eUOMS.Metric + 1, 2). Other scalars write the raw
                            ' value and an empty unit.
                            If .Category = eCategory.DUAL And fmc.GvalUom > 0 Then
                                BJacUomsAct = BJACEngineUOMS(mEnginerUom + 1, fmc.GvalUom - 1)
                                WriteLine(fn, mScal.VName, Trim(Str(mScal.Value)), mScal.Uom, mScal.Text, fmc.GvalNumber, mScal.Value(BJacUomsAct))
                            Else
                                WriteLine(fn, mScal.VName, Trim(Str(mScal.Value)), "", mScal.Text, fmc.GvalNumber, mScal.Value)
                            End If
                    End Select
                End With
            End If
NextScalar1:
        Next
        WriteLine(fn, "[Input-Array]", "", "", "", 0, 0)
        Dim mArray As ATVArray
        For Each mArray In mApp.Arrays
            Dim mArr As ATVArray = mArray
            ' Arrays with no non-empty items are skipped, and n is the number of item records that
            ' follow the header.
            n = mArr.GetNonEmptySize
            If n = 0 Then
                'do not save empty variables
            Else

                Try
                    fmc = neuConv.item(mArr.VName)
                Catch
                    'there is no entry for this Scalar variable
                    GoTo NextArray1
                End Try
                With mArr
                    ' Only the first item's source is tested, so the whole array is skipped when
                    ' item 1 is at its default.
                    If .Source(1) = ATVInterfacesVB.ATVDataSource.ATVSourceDefault Then
                        'Test the scalars default. Don't save if it is not used as an input
                        'So don't save the defaults with a TA label.
                        GoTo NextArray1
                    End If

                    ' The header record carries n in its last field, and exactly n item records
                    ' (value, text, number) follow it.
                    WriteLine(fn, mArr.VName, "", mArr.Uom, "", fmc.GvalNumber, n)
                    Select Case .Category
                        Case eCategory.INTEGER1
                            For i = 1 To n
                                WriteLine(fn, StripChr34(.szValues(i)), .Text(i), 0)
                            Next
                        Case eCategory.SINGLE, eCategory.LOGICAL1, eCategory.STRING1
                            For i = 1 To n
                                WriteLine(fn, .szValues(i), .Text(i), 0)
                            Next
                        Case Else
                            For i = 1 To n
                                If IsNum(.szValues(i)) Then
                                    If .Category = eCategory.DUAL And fmc.GvalUom > 0 Then
                                        BJacUomsAct = BJACEngineUOMS(mEnginerUom + 1, fmc.GvalUom - 1)
                                        WriteLine(fn, Trim(Str(.Values(i))), .Text(i), .Values(i, BJacUomsAct))
                                    Else
                                        WriteLine(fn, Trim(Str(.Values(i))), .Text(i), .Values(i))
                                    End If
                                Else
                                    ' A non-numeric item still produces a record, with -1.0E+35 as
                                    ' its number, so the count in the header stays correct.
                                    WriteLine(fn, "", "", -1.0E+35)
                                End If
                            Next
                    End Select
                End With
            End If
NextArray1:
        Next

        'In-application saves must free up the memory.
        neuConv = Nothing

        WriteLine(fn, "[Results-Scalar]", "", "", "", 0, 0)
        ' When nSaveFunc is 0, the [Results-Scalar] tag is written but the jump also skips the
        ' [Results-Array] tag, leaving only [EndApplication].
        If nSaveFunc = 0 Then
            GoTo ResArrays1
        End If

        For Each mScalar In mApp.ResultScalars
            Dim mScal As ATVScalar = mScalar
            With mScal
                If .IsEmpty Then
                    'do not save empty variables
                Else
                    Select Case .Category
                        Case eCategory.INTEGER1
                            WriteLine(fn, .VName, StripChr34(.szValue), .Uom, .Text, 0, 0)
                        ' Result records take no conversion lookup and carry 0 in both numeric
                        ' fields.
                        Case eCategory.LOGICAL1, eCategory.STRING1, eCategory.STRINGCONSTANT, eCategory.SINGLE
                            WriteLine(fn, .VName, .szValue, .Uom, .Text, 0, 0)
                        Case Else
                            WriteLine(fn, .VName, Trim(Str(.Value)), .Uom, .Text, 0, 0)
                    End Select
                End If
            End With
        Next
        WriteLine(fn, "[Results-Array]", "", "", "", 0, 0)

        For Each mArray In mApp.ResultArrays
            Dim mArr As ATVArray = mArray
            n = mArr.GetNonEmptySize
            If n > 0 Then
                WriteLine(fn, mArr.VName, "", mArr.Uom, "", 0, n)
                Select Case mArr.Category
                    Case eCategory.INTEGER1
                        For i = 1 To n
                            WriteLine(fn, StripChr34(mArr.szValues(i)), mArr.Text(i), 0)
                        Next

                    Case eCategory.LOGICAL1, eCategory.STRING1, eCategory.STRINGCONSTANT, eCategory.SINGLE
                        For i = 1 To n
                            WriteLine(fn, mArr.szValues(i), mArr.Text(i), 0)
                        Next
                    Case Else
                        For i = 1 To n
                            If IsNum(mArr.szValues(i)) Then
                                WriteLine(fn, Trim(Str(mArr.Values(i))), mArr.Text(i), 0)
                            Else
                                WriteLine(fn, "", "", 0)
                            End If
                        Next
                End Select
            End If
        Next

ResArrays1:
        WriteLine(fn, "[EndApplication]", mApp.Name, "", "", 0, 0)

        'In-application saves must free up the memory.
        neuConv = Nothing

    End Sub

    ''' <summary>
    ''' Replaces every double quote with a single quote. Mid overwrites one character, and the
    ''' search resumes just after it, so ab"c"d becomes ab'c'd. The work is done on a copy, so the
    ''' caller's string is left unchanged.
    ''' </summary>
    Public Function StripChr34(ByRef szIn As String) As String Implements IATVService.StripChr34

        Dim Quote As Integer, szTemp As String, pos As Integer
        szTemp = szIn
        pos = 1
        While (pos > 0)
            Quote = InStr(pos, szTemp, Chr(34))
            If Quote > 0 Then
                Mid(szTemp, Quote) = "'"
                pos = Quote + 1
            Else
                pos = 0
            End If
        End While
        StripChr34 = szTemp

    End Function

    ''' <summary>
    ''' The binary layout is a padded name, UomSet, two shorts (IsMatch, ResultStatus), then the
    ''' input block and the result block from SaveDataToBJBFile. A reader must consume them in this
    ''' order.
    ''' </summary>
    Private Sub SaveSingleAppToBJBFile(ByVal Filename As String, ByVal fn As Short, ByVal pApp As ATVApp)
        Dim strBuff As New StringBuilder(32)
        'Now let's save the data to files
        '1. The BJB file, this is just plain data, in binary. We will follow the
        'BJB file format of older versions of EDR.
        'Clear the stringbuilders to prepare for the use
        strBuff.Clear()

        'make sure the length of the string is 32
        strBuff.Append(CStr(pApp.Name).PadRight(32))
        ' PadRight pads to 32 characters but never truncates, so a longer name is written at its
        ' full length.
        FilePut(fn, strBuff.ToString(), , False)

        FilePut(fn, pApp.UomSet)
        Dim myHead(1) As Short
        myHead(0) = pApp.IsMatch
        myHead(1) = pApp.ResultStatus    'Result Status
        FilePut(fn, myHead, , , False)
        SaveDataToBJBFile(fn, pApp.Scalars, pApp.Arrays)
        SaveDataToBJBFile(fn, pApp.ResultScalars, pApp.ResultArrays)
        'Save the BFD file
        If pApp.BFDDoc IsNot Nothing Then
            If pApp.BFDDoc.GetDocumentSize > 0 Then
                ' Left(Filename, Len - 3) assumes a three-character extension, e.g. run.BJB gives
                ' run.BFD. The file is written only when the document is non-empty.
                pApp.BFDDoc.SaveDocument(Left(Filename, Len(Filename) - 3) + "BFD")
            End If
        End If
        Dim pString As String
        ' The persisted objects' XML is placed inside an application element named after the
        ' application.
        pString = "<EDRdata><application name=" + Chr(34) + pApp.Name + Chr(34) + ">"

        Dim pPersist As ATVINTERFACESLib.ATVPersistence = pApp.Objects
        pString = pString & pPersist.SaveToXMLString
        pString = pString & "</application></EDRdata>"
        Try
            ' The string is parsed before saving, so XML that does not parse only shows a message
            ' and leaves no xml file. The binary data written above remains.
            Dim str1 As New MemoryStream(System.Text.Encoding.Unicode.GetBytes(pString))
            Dim doc As XDocument = XDocument.Load(str1)
            doc.Save(Left(Filename, Len(Filename) - 3) & "xml")

        Catch ex As Exception
            MsgBox(ex.Message, vbOKOnly, "Thermal Designer")
        End Try

    End Sub

    ''' <summary>
    ''' A scalar block is a count followed by a ScalarData array. An array block is a count, the
    ''' total item count, the heads, then all items flat in head order. A block is written only when
    ''' its collection has members, so an empty collection writes no count at all, while one whose
    ''' members are all filtered out writes 0.
    ''' </summary>
    Private Sub SaveDataToBJBFile(ByVal fn As Short, ByVal Scalars As ATVScalars, _
   ByVal Arrays As ATVArrays, Optional ByRef bAlwaysSave As Boolean = True)
        Dim j As Short
        Dim jTotal As Integer
        Dim vScalar As ATVScalar
        Dim vArray As ATVArray
        Dim myScalarData() As modCommon.ScalarData
        Dim myArrayHeads() As modCommon.ArrayHead
        Dim jArray As Short
        Dim myArrayData() As modCommon.ArrayData
        Dim j2 As Integer

        If (Scalars.Count > 0) Then
            ReDim myScalarData(Scalars.Count - 1)
            jTotal = -1
            For Each vScalar In Scalars
                If Len(vScalar.szValue) = 0 Then
                    'do not save empty variables
                Else
                    ' bAlwaysSave defaults to True, so both calls in this code save every
                    ' non-empty scalar; False would also drop source 0.
                    If bAlwaysSave = False And vScalar.Source() = 0 Then GoTo NextPScalar11
                    jTotal = jTotal + 1
                    'input variables with null values already get weeded out
                    With vScalar
                        myScalarData(jTotal).Name = .VName
                        myScalarData(jTotal).Value = .szValue
                        myScalarData(jTotal).Uom = .Uom
                        myScalarData(jTotal).Text = .Text
                        myScalarData(jTotal).Source = CType(.Source, Short)
                        myScalarData(jTotal).PureSIValue = .szValuePureSI
                    End With
                End If
NextPScalar11:
            Next
            If jTotal = -1 Then
                FilePut(fn, jTotal + 1)
            Else
                ' Trims the buffer to the used entries, e.g. 10 scalars with 3 empty give jTotal
                ' 6, seven entries and a stored count of 7.
                ReDim Preserve myScalarData(jTotal)
                FilePut(fn, jTotal + 1)
                FilePut(fn, myScalarData, , , False) 'for faster tree view load up
            End If
        End If
        Dim nArrayItems As Short
        Dim iRead As Short
        If (Arrays.Count > 0) Then
            ReDim myArrayHeads(Arrays.Count - 1)
            jTotal = -1
            j2 = 0
            For Each vArray In Arrays

                nArrayItems = vArray.GetNonEmptySize()
                'added check so no empty arrays would be saved.
                If nArrayItems = 0 Then GoTo NextPArray11
                jTotal = jTotal + 1
                'resize myArrayData
                ReDim Preserve myArrayData(j2 + nArrayItems - 1)
                With vArray
                    myArrayHeads(jTotal).Name = .VName
                    myArrayHeads(jTotal).Uom = .Uom
                    myArrayHeads(jTotal).Size = nArrayItems
                    For j = 1 To nArrayItems
                        myArrayData(j2 + j - 1).Value = .szValues(j)
                        myArrayData(j2 + j - 1).Text = .Text(j)
                        myArrayData(j2 + j - 1).Source = CType(.Source(j), Short)
                        myArrayData(j2 + j - 1).PureSIValue = .szValuesPureSI(j)
                    Next
                    j2 = j2 + nArrayItems
                End With
NextPArray11:
            Next

            ' If every array is empty, only a 0 is written and myArrayData is never allocated.
            If jTotal = -1 Then
                FilePut(fn, jTotal + 1)
            Else
                ReDim Preserve myArrayHeads(jTotal)
                FilePut(fn, jTotal + 1)
                FilePut(fn, j2)
                FilePut(fn, myArrayHeads, , , False)  'for faster tree view load up

                FilePut(fn, myArrayData, , , False)  'for faster tree view load up
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a late-bound open dialog. CancelError makes Cancel raise an error, which the catch
    ''' turns into "". A dialog that returns an empty name leaves the result as Nothing.
    ''' </summary>
    Public Function OpenFile(ByRef comdlg As Object) As String
        With comdlg

            'cancel exception handling error
            .CancelError = True
            Try
                .ShowOpen()
            Catch
                OpenFile = ""
                Exit Function
            End Try
            If Len(.Filename) > 0 Then
                OpenFile = .Filename
            End If
        End With
    End Function

#End Region

#Region "Run Apps"
    ''' <summary>
    ''' Returns False for names shorter than five characters and True once the engine has been
    ''' loaded. The engine receives the upper-cased application name.
    ''' </summary>
    Public Function RunAppDirect(ByVal Filename As Object, ByVal AppName As Object, ByVal hWndMsg As Integer, ByVal RunOpt As String) As Object
        Dim mApp As ATVApp
        Dim mEngineDll As Global.ATVDataServer.RunApp
        Dim bJiFileName As String
        Dim EngineFileName As String
        Dim FileLen As Integer = Len(Filename)
        Dim nIsEquation As Integer
        If FileLen < 5 Then
            RunAppDirect = False
            Exit Function
        End If

        ' Searching from index 1 and testing for a result above 0 matches ".BJI" in any case after
        ' the first character, e.g. A.bji.
        If Filename.ToString.IndexOf(".BJI", 1, StringComparison.OrdinalIgnoreCase) > 0 Then
            LoadAppFromBjiFile(Filename, 1, AppName)
            ' The engine file name replaces the last three characters of the input name, so
            ' job.BJI becomes job.BJT.
            EngineFileName = Left(Filename, FileLen - 3) + "BJT"
            Dim dirAttr As FileAttribute = FileAttribute.Normal
            ' Any existing engine file is deleted before it is written.
            If MyDir(EngineFileName, dirAttr) <> "" Then Kill(EngineFileName)
            ' Only the application with the requested name is written to the engine file, but
            ' every loaded application is destroyed and the collection is emptied.
            For Each mApp In mcolApp.Values
                If mApp.Name = AppName Then SaveAppToEngFile(EngineFileName, mApp)
                mApp.Destroy()
            Next
            mcolApp.Clear()
        Else
            EngineFileName = Filename
        End If

        ' Teams and Teamsc are passed to the engine with the equation flag set to 1.
        Select Case AppName
            Case "Teams", "Teamsc"
                nIsEquation = 1
            Case Else
                nIsEquation = 0
        End Select

        mEngineDll = New Global.ATVDataServer.RunApp
        mEngineDll.LoadAppDll(AppName.ToString.ToUpperInvariant(), hWndMsg, mPathName, EngineFileName, RunOpt, nIsEquation)
        RunAppDirect = True

        mEngineDll = Nothing

    End Function

#End Region



End Class
