' Loads saved recap cases from binary files into an application, either as a whole case or as one
' named variable, and also starts engine wrappers by reflection. LoadFileForRecap clears the app's
' values and reads a fixed header: two 32-character blocks, a unit code, a match flag and a result
' status. It then hands the body to LoadSingleAppFromBJBFile and attaches a sibling BFD document
' and object data from a sibling xml file. LoadDataForRecap reads the same header, then scans the
' two sections that follow, user input first and results second, for one variable. The shared
' _updatingApp flag stays True while a full load runs.
Option Strict Off
Option Explicit On

Imports System.Security.Principal 'This will be to get the current logged on user, for security class
Imports ATVInterfacesVB
Imports System.Reflection
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports ATVAspenProps
Imports System.Windows.Forms

Partial Public Class ATVService
    Implements IATVService

    ''' <summary>
    ''' Returns False without changing anything when the app is dirty and the user does not answer
    ''' Yes, and True otherwise. nCase is 1-based, so case 1 reads RecapFileNames(0).
    ''' </summary>
    Public Function LoadFileForRecap(ByVal nCase As Integer, ByVal pApp As IATVApp) As Boolean
        Dim Var As ATVScalar
        Dim array As ATVArray
        Dim nSize As Short
        Dim fn As Short
        Dim sAppName As String

        If pApp.IsDirty Then
            Beep()
            If MsgBox(pApp.ATVService.GetLabel("OTHER", "DoYouWantToContinue", pApp.Language), vbQuestion + vbYesNo, "Exchanger Design Studio") <> vbYes Then
                Return False
            End If
        End If
        ' The outer Finally resets this flag, so it is cleared even when reading or parsing
        ' throws.
        _updatingApp = True
        Try

        For Each Var In pApp.ResultScalars
            Var.Clear()
        Next Var
        For Each array In pApp.ResultArrays
            array.Clear(True)
        Next array

        For Each Var In pApp.Scalars
            Var.Clear()
        Next Var
        For Each array In pApp.Arrays
            ' RecapVariables is skipped so the list of recap variables survives loading a case.
            If array.VName = "RecapVariables" Then Continue For
            ' The size is taken before Clear(True) and restored afterwards, so each array keeps
            ' its dimension while its values are emptied.
            nSize = array.GetSize
            array.Clear(True)
            array.SetSize(nSize)
        Next array

        fn = FreeFile()
        sAppName = pApp.RecapFileNames(nCase - 1)
        FileOpen(fn, sAppName, OpenMode.Binary)
        Try

        ' In Binary mode, FileGet into a string reads as many bytes as the string is long, so each
        ' of the next two reads skips 32 header bytes.
        Dim str32Bytes As String = Space(32)
        FileGet(fn, str32Bytes)
        FileGet(fn, str32Bytes)
        Dim nUom As Short
        FileGet(fn, nUom)
        Dim ln(1) As Short
        ' The app's current unit set is saved here. While the body is read, the app uses the
        ' stored unit code negated, and SetUom switches back to the saved set afterwards.
        Dim nUomSourceSiOrEnglish As Short = pApp.UomSet
        pApp.UomSet = -nUom
        ' ln takes two Shorts: a nonzero first value sets IsMatch, and the second becomes
        ' ResultStatus.
        FileGet(fn, ln)
        pApp.IsMatch = (ln(0) <> 0)
        pApp.ResultStatus = ln(1)
        LoadSingleAppFromBJBFile(fn, pApp)
        pApp.SetUom(nUomSourceSiOrEnglish)

        Finally
            FileClose(fn)
        End Try
        ' Swaps the last three characters of the name, so "run.abc" becomes "run.BFD". If
        ' OpenDocumentEx fails, BFDDoc is set to Nothing, which replaces any earlier document.
        sAppName = Mid(sAppName, 1, Len(sAppName) - 3) + "BFD"
        Dim bfdDoc As BJDFile
        If String.IsNullOrEmpty(sAppName) = False Then
            bfdDoc = New BJDFile
            If Not bfdDoc.OpenDocumentEx(sAppName, pApp.Name) Then
                bfdDoc = Nothing
            End If
        Else
            bfdDoc = Nothing
        End If
        CType(pApp, ATVApp).BFDDoc = bfdDoc

        'Load xml only if it exists
        sAppName = Mid(sAppName, 1, Len(sAppName) - 3) + "xml"
        ' The xml name is built from the BFD name, so it shares the recap file's base name. A
        ' failed load is swallowed and leaves doc as Nothing, which skips this step.
        If String.IsNullOrEmpty(sAppName) = False Then
            Dim doc As XDocument = Nothing
            Dim ex As Exception
            Try
                doc = XDocument.Load(sAppName)
            Catch ex
            End Try
            If doc IsNot Nothing Then
                ' Each application/objects element under the root is passed to the objects
                ' persistence loader as serialized XML text.
                For Each item As XElement In doc.Root.Elements(XName.Get("application", String.Empty)).Elements(XName.Get("objects", String.Empty))
                    CType(pApp.Objects, ATVINTERFACESLib.ATVPersistence).LoadFromXMLString(item.ToString)
                Next
            End If
        End If

        ' This runs only after all values are in place, so controls, checks and RecapCaseNum
        ' reflect the loaded case.
        pApp.UpdateControlsInScalars(pApp.Scalars)
        pApp.UpdateControlsInArrays(pApp.Arrays)
        pApp.CheckData()
        pApp.RecapCaseNum = nCase
        If pApp.ATVBrowser IsNot Nothing Then pApp.ATVBrowser.CCCheck()
        Finally
            _updatingApp = False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Looks up one variable in case nCase without touching the app's loaded values. Returns
    ''' Nothing if the file cannot be opened. isResult reports whether the returned value came from
    ''' the result section.
    ''' </summary>
    Public Function LoadDataForRecap(ByVal nCase As Integer, ByVal pApp As IATVApp, ByVal varName As String, ByRef isResult As Boolean) As Object

        Dim fn As Short
        Dim recapFileName As String
        Dim varUserInput As Object
        Dim varResult As Object
        Dim retVar As Object = Nothing

        Dim temp(1) As Short

        fn = FreeFile()
        recapFileName = pApp.RecapFileNames(nCase - 1)
        Try
            FileOpen(fn, recapFileName, OpenMode.Binary)
        Catch ex As Exception
            Return Nothing
        End Try
        Try
        Dim str32Bytes As String = Space(32)
        FileGet(fn, str32Bytes) 'get the header
        FileGet(fn, str32Bytes)
        Dim nUom As Short
        FileGet(fn, nUom)
        ' temp consumes the flag and status Shorts, so the file position lands on the first
        ' section.
        FileGet(fn, temp)

        ' The order matters: the first call reads the input section, and the second continues from
        ' where the first stopped to read the result section.
        varUserInput = LoadDataForRecap(fn, pApp, varName)
        varResult = LoadDataForRecap(fn, pApp, varName)

        Finally
            FileClose(fn)
        End Try
        isResult = True
        ' If only one section has the variable, that one is returned. If both have it, the result
        ' wins unless its value is empty where the input's is not.
        If varUserInput Is Nothing And Not varResult Is Nothing Then
            retVar = varResult
        ElseIf Not varUserInput Is Nothing And varResult Is Nothing Then
            isResult = False
            retVar = varUserInput
        Else
            If Not varUserInput Is Nothing And Not varResult Is Nothing Then
                retVar = varResult
                If TypeName(varUserInput) = "ATVScalar" And TypeName(varResult) = "ATVScalar" Then
                    Dim inputScalar As ATVScalar = varUserInput
                    Dim resultScalar As ATVScalar = varResult
                    If String.IsNullOrEmpty(resultScalar.szValuePureSI) And Not String.IsNullOrEmpty(inputScalar.szValuePureSI) Then 'If resultScalar was erased than we need to use inputScalar.
                        isResult = False
                        retVar = varUserInput
                        Return retVar
                    End If
                ElseIf TypeName(varUserInput) = "ATVArray" And TypeName(varResult) = "ATVArray" Then
                    Dim inputArray As ATVArray = varUserInput
                    Dim resultArray As ATVArray = varResult
                    ' Only indexes up to the smaller size are compared. For example, with an input
                    ' size of 5 and a result size of 3, elements 1 to 3 are checked. The first
                    ' element that is empty in the result but set in the input returns the whole
                    ' input array.
                    Dim nSize As Short = Math.Min(inputArray.GetSize, resultArray.GetSize)
                    For i As Short = 1 To nSize
                        If String.IsNullOrEmpty(resultArray.szInputsPureSI(i)) And Not String.IsNullOrEmpty(inputArray.szInputsPureSI(i)) Then
                            isResult = False
                            retVar = varUserInput
                            Return retVar
                        End If
                    Next i
                End If
            End If
        End If
        Return retVar
    End Function
    ''' <summary>
    ''' Reads one whole section: the scalar count and records, then the array count, the total
    ''' element count, the array heads and the flat element data. The whole section is read even
    ''' after a match, so the position ends at the next section. An exception is swallowed, and
    ''' whatever retVar holds by then is returned.
    ''' </summary>
    Private Function LoadDataForRecap(ByVal fn As Short, ByVal pApp As ATVApp, ByVal varName As String) As Object
        Dim scalarData As modCommon.ScalarData()
        Dim arrayhead As modCommon.ArrayHead()
        Dim arrayData As modCommon.ArrayData()
        Dim retVar As Object = Nothing
        Dim bDone As Boolean = False
        Dim i, j As Integer
        Dim offset As Integer
        Dim nNumScalars As Integer
        Try
            Dim Var As ATVScalar = New ATVScalar
            Var.VName = varName
            FileGet(fn, nNumScalars)
            If nNumScalars > 0 Then
                ReDim scalarData(nNumScalars - 1)
                FileGet(fn, scalarData)
                For i = 1 To nNumScalars
                    ' The match is case-insensitive because both names are upper-cased. The first
                    ' matching record wins.
                    If Var.Name.ToUpper() = scalarData(i - 1).Name.ToUpper() Then
                        With Var
                            .Text = scalarData(i - 1).Text
                            .SetPureSIString(scalarData(i - 1).PureSIValue)
                            .Source = scalarData(i - 1).Source
                        End With
                        retVar = Var
                        bDone = True
                        Exit For
                    End If
                Next
            End If
            Dim array As ATVArray = New ATVArray
            array.VName = varName
            FileGet(fn, nNumScalars)
            If nNumScalars > 0 Then
                ReDim arrayhead(nNumScalars - 1)
                Dim num As Integer
                FileGet(fn, num)
                ReDim arrayData(num - 1)
                FileGet(fn, arrayhead)
                FileGet(fn, arrayData)
                offset = 0
                ' Once a scalar has matched, the array search is skipped, but the array data was
                ' still read above to advance the file position.
                If Not bDone Then
                    For i = 1 To nNumScalars
                        If array.Name.ToUpper() = arrayhead(i - 1).Name.ToUpper() Then
                            With array
                                ' offset is where this array's elements begin in the flat
                                ' arrayData. With head sizes 4 and 3, the second array's elements
                                ' are arrayData(4) to arrayData(6), filling its indexes 1 to 3.
                                For j = 1 To arrayhead(i - 1).Size
                                    .Text(j) = arrayData(j + offset - 1).Text
                                    .SetPureSIString(arrayData(j + offset - 1).PureSIValue, j)
                                    .Source(j) = arrayData(j + offset - 1).Source
                                Next j
                            End With
                            retVar = array
                            Exit For
                        Else
                            offset = offset + arrayhead(i - 1).Size
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

        Return retVar
    End Function

    ''' <summary>
    ''' Passing Nothing turns on DoCheck for every app in Apps.
    ''' </summary>
    Public Sub EnableDoCheck(ByRef pApp As IATVApp)
        If pApp Is Nothing Then
            For Each Value As ATVApp In Apps.Values
                Value.DoCheck = True
            Next
        Else
            pApp.DoCheck = True
        End If
    End Sub


    ''' <summary>
    ''' Loads XEQ\UnmanagedEngineWrapper.DLL by plain concatenation, so progPath must end with a
    ''' separator. It creates "UnmanagedEngineWrapper.&lt;memberToInvoke&gt;Wrapper" and calls its
    ''' method of the same name with six arguments.
    ''' </summary>
    Public Function LoadAppVB(ByVal memberToInvoke As String, ByVal hWnd As Integer, ByVal progPath As String, ByVal inpFileName As String, ByVal runOpt As String, ByVal nNum As Integer, ByVal monitor As IEDRMonitor) As Integer
        Dim pathToAssembly As String = progPath + "XEQ\UnmanagedEngineWrapper.DLL"
        Dim parameters() As Object = New Object() {hWnd, progPath, inpFileName, runOpt, nNum, monitor}
        Dim retVal As Integer
        Try
            Dim assembly As Assembly = Reflection.Assembly.LoadFile(pathToAssembly)
            Dim typeToConstruct As Type = assembly.GetType("UnmanagedEngineWrapper." + memberToInvoke + "Wrapper")
            Dim obj As Object = assembly.CreateInstance(typeToConstruct.FullName, False, BindingFlags.CreateInstance, Nothing, Nothing, Nothing, Nothing)
            Dim methodToInvoke As MethodInfo = typeToConstruct.GetMethod(memberToInvoke)
            retVal = CInt(methodToInvoke.Invoke(obj, parameters))
        Catch ex As Exception
            retVal = -1 'Somehow not found or undefined. This return value will help with error handling. Note: LoadXeq cannot return -1.
            MessageBox.Show("There was an error loading the app: " & memberToInvoke & vbCrLf & _
                            "The exception was: " & ex.Message)
        End Try
        ' SecurityLogout runs on both success and failure, after the message box when a load
        ' fails.
        SecurityLogout()
        Return retVal
    End Function

End Class
