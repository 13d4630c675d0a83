' Links spreadsheet cells to the application's scalar and array variables through cell comments of
' the form "JALDEVIKVariable." plus a four-character type code, a separator and a variable name,
' optionally followed by "@" and an element. IsJALDEVIKVar and GetUnitCommentList parse those
' tags, GetCellType turns the type code into a numeric cell type and finds the variable, and
' Connect files each cell under a key built from sheet, column, row and unit index. DeleteField,
' ClearSheetGear and ClearCellGear remove entries under keys built the same way, so the key format
' must stay identical across all of them. RefreshExcel and RefreshExcelGear push current values
' back to the tracked cells, while mEnableExcelChange and the sheet-lock flag bracket those
' writes.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports ATVINTERFACESLib
Imports ATVInterfacesVB

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVApp
    Implements System.ComponentModel.INotifyPropertyChanged

    'regular expression that matches comment elements
    'regular expression that matches unit comments
    'comment Separator for unit list comments



    Private Shared Function GetUnitCommentList(comment As String) As List(Of String)
        ' A comment counts as a unit list only if it matches UnitCommentReg, splits into at least
        ' two entries, and every entry is a tag whose fourth type character (index 20, just after
        ' the 17-character prefix) is "U". Any other case returns Nothing, never a partial list.
        If (String.IsNullOrEmpty(comment) OrElse Not UnitCommentReg.IsMatch(comment)) Then
            Return Nothing
        End If
        Dim nResult = ParseStringA(comment, UnitCommentSeparator)
        ' A single entry means no separator was found, so the comment is an ordinary single tag.
        If nResult Is Nothing OrElse nResult.Count = 1 Then
            Return Nothing
        End If
        For Each str As String In nResult
            If Not str.StartsWith("JALDEVIKVariable.") OrElse str.Length < 21 OrElse str(20) <> "U" Then
                Return Nothing
            End If
        Next
        Return nResult
    End Function


    ''' <summary>
    ''' Splits on delimit and trims each piece. For example, "a;b" with ";" gives "a" then "b";
    ''' "a;;b" gives "a", "", "b"; and a trailing delimiter adds a final "". An empty input returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function ParseStringA(data As String, delimit As String) As List(Of String)
        'This function will return a string array with all the elements created by parsing in delimit
        '   data string will no longer have delimits passed in

        Dim nSearchStart As Integer
        Dim nSearchFoundAt As Integer
        Dim nLen As Integer
        Dim nResult As New List(Of String)

        nLen = data.Length
        nSearchStart = 0
        nSearchFoundAt = 0

        If (nLen = 0) Then
            ParseStringA = Nothing
            Return Nothing
        End If

        Do
            nSearchFoundAt = data.IndexOf(delimit, nSearchStart)
            ' When no further delimiter is found, the remainder from nSearchStart onward becomes
            ' the last element and parsing stops.
            If (nSearchFoundAt = -1 And nSearchStart <= nLen) Then
                'no more string to parse
                Dim lastItem As String = data.Substring(nSearchStart)
                nResult.Add(lastItem.Trim())
                Exit Do
            Else
                If (nSearchFoundAt > nSearchStart) Then
                    nResult.Add(data.Substring(nSearchStart, nSearchFoundAt - nSearchStart).Trim())
                ElseIf (nSearchFoundAt = nSearchStart) Then
                    'meaning repeating delimit
                    nResult.Add("")
                End If
            End If

            ' Parsing resumes one character past the match.
            nSearchStart = nSearchFoundAt + 1

            If (nSearchFoundAt = nLen) Then
                Exit Do
            End If
        Loop
        If (nResult.Count = 0) Then
            nResult = Nothing
        End If
        ParseStringA = nResult
    End Function

    ''' <summary>
    ''' The tag is "JALDEVIKVariable." (17 characters), then four type characters at 17–20, then one
    ''' separator character. So the name starts at index 22, and code must be at least that long.
    ''' For example, "JALDEVIKVariable.ISVI.Flow@3" yields Type "ISVI", Name "Flow" and nElem 3.
    ''' </summary>
    Private Function IsJALDEVIKVar(ByRef code As String, ByRef xlType As ExcelVarType) As Boolean
        Dim name As String
        Dim nElem As Integer = 0
        If Not code.StartsWith("JALDEVIKVariable.") Then
            Return False
        End If
        name = code.Substring(22)
        If name.Contains("@") Then
            Dim pos As Short
            Dim elemSpec As String

            pos = CShort(name.IndexOf("@"))
            elemSpec = name.Substring(pos + 1)
            ' A numeric spec sets nElem through TryParse. A non-numeric spec that matches
            ' CommentElemReg instead fills the element range from its two groups, and nElem stays
            ' 0.
            If Not Integer.TryParse(elemSpec, nElem) And CommentElemReg.IsMatch(elemSpec) Then
                Dim m = CommentElemReg.Match(elemSpec)
                xlType.nElemStart = Convert.ToInt32(m.Groups(1).Value)
                xlType.nElemEnd = Convert.ToInt32(m.Groups(2).Value)
            End If
            name = name.Substring(0, pos)
        End If
        xlType.Type = code.Substring(17, 4).ToCharArray()
        xlType.Name = name
        xlType.nElem = nElem
        Return True
    End Function

    ''' <summary>
    ''' Routes a tagged cell by the fourth type character. D, H and C cells are stored with fixed
    ''' type codes (3, 4, and 1 or 2). L cells get their code from GetCellType without a variable.
    ''' Every other type must resolve to a variable or nothing is registered.
    ''' </summary>
    Private Sub Connect(ByRef xlCell As Object, ByRef xlType As ExcelVarType, Optional ByVal scalar As ATVScalar = Nothing, Optional ByVal unitCommentID As Integer = 0, Optional ByVal compositeUnitComment As String = "")
        'connect Excel cell with variable
        Dim objVar As Object
        Dim xlTypeCode As Integer
        Dim sCell As String

        With xlCell
            ' The key packs the sheet index in 2 digits, then column, row and unit index in 4
            ' digits each. Sheet 1, column 3, row 12 and unit 0 give "01000300120000". DeleteField
            ' rebuilds this exact key to remove the cell.
            sCell = Format(.Parent.Index, "00") & Format(.Column, "0000") & Format(.Row, "0000") & Format(unitCommentID, "0000")
        End With
        objVar = Nothing
        Select Case Mid(xlType.Type, 4, 1)
            Case "D"
                AddToExcelCells(xlCell, xlType.Name, 3, xlType.nElem, sCell, "")
            Case "H"
                AddToExcelCells(xlCell, xlType.Name, 4, xlType.nElem, sCell, "")
            Case "L" 'label
                xlTypeCode = GetCellType(xlType, objVar, scalar)
                AddToExcelCells(xlCell, xlType.Name, xlTypeCode, xlType.nElem, sCell, "")

            Case "C" 'Control cells represent ATV in-cell error and/or Evaluator messages
                ' A C-type cell whose type starts with "I" is the error cell (code 1). Any other
                ' C-type cell is the evaluator-message cell (code 2).
                If Left(xlType.Type, 1) = "I" Then
                    'Error Cell
                    AddToExcelCells(xlCell, xlType.Name, 1, 0, sCell, "")
                Else
                    'Evaluator Messages Cell represented by C- type cell.
                    AddToExcelCells(xlCell, xlType.Name, 2, 0, sCell, "")
                End If
            Case Else
                xlTypeCode = GetCellType(xlType, objVar, scalar)

                If objVar Is Nothing Then Exit Sub 'variable not found
                AddToExcelCells(objVar, xlType.Name, xlTypeCode, xlType.nElem, sCell, "")

                ' The variable also keeps its own record of the cell, so removal has to go through
                ' objVar.RemoveRange as well as mExcelCells.
                objVar.AddToExcelCells(xlCell, CShort(xlTypeCode), CShort(xlType.nElem))    'add cell to variable collection
        End Select
    End Sub


    <ComVisible(False)>
    Public Sub SetExcelSheetGear(ByRef sheet As Object, sheetID As String, isReadOnly As Boolean, excelSheetHelper As Object, ByRef setUnitList As Action(Of String, Object)) Implements IATVApp.SetExcelSheetGear


    End Sub
    ''' <summary>
    ''' Stores the helper, then hands each commented cell to AddCellGearEx; addresses that yield no
    ''' range are skipped. The sheet is then recorded as a gear sheet, and its name is added to the
    ''' read-only list only if it is not already there.
    ''' </summary>
    <ComVisible(False)>
    Public Sub SetExcelSheetGearEx(ByRef sheet As Object, ByRef commentList As Object, sheetID As String, isReadOnly As Boolean, excelSheetHelper As Object, ByRef setUnitList As Action(Of String, Object)) Implements IATVApp.SetExcelSheetGearEx
        Dim headerString As String,
            xlCell As Object, xlItem As Object
        Dim xlType As New ExcelVarType
        mExcelSheetHelper = excelSheetHelper
        'check for pattern JALDEVIKVariable  = variable type +  variable name


        For Each xlItem In commentList
            xlCell = sheet.Range(xlItem.Address)
            If xlCell Is Nothing Then Continue For

            headerString = xlItem.Comment

            AddCellGearEx(sheetID, xlCell, headerString, setUnitList, False)
        Next

        mGearSheets.Add(sheet)

        If isReadOnly And Not mReadOnlyGearSheets.Contains(sheet.Name) Then mReadOnlyGearSheets.Add(sheet.Name)


    End Sub
    <ComVisible(False)>
    Public Sub ClearSheetGear(ByRef sheet As Object, sheetID As String) Implements IATVApp.ClearSheetGear

    End Sub
    ''' <summary>
    ''' Mirrors the gear keys built when cells were added, here with the caller's sheetID in place
    ''' of a sheet index. Single tags are cleared under unit index 0, and unit-list entries under
    ''' their 1-based positions.
    ''' </summary>
    <ComVisible(False)>
    Public Sub ClearSheetGear(ByRef sheet As Object, sheetID As String, comments As Dictionary(Of String, String)) Implements IATVApp.ClearSheetGear
        Dim headerString As String,
            xlCell As String
        Dim xlType As New ExcelVarType

        Dim unitList As List(Of String)
        Dim singleUnitComment As String

        For Each addr As String In comments.Keys

            headerString = comments(addr)
            Dim rng As Object = sheet.Range(addr)
            Dim cellRef As String = Format(rng.Column, "0000") & Format(rng.Row, "0000")
            If Not UnitCommentReg.IsMatch(headerString) Then
                If IsJALDEVIKVar(headerString, xlType) Then
                    ' Gear keys are sheet ID, the cell's column and row (4 digits each) and a
                    ' 4-digit unit index: 0 for a single tag, the 1-based position for each
                    ' unit-list entry.
                    xlCell = sheetID + cellRef + Format(0, "0000")
                    ClearCellGear(xlCell, xlType)
                End If
            Else
                ' A comment that matches the unit pattern but fails GetUnitCommentList's checks is
                ' skipped entirely.
                unitList = GetUnitCommentList(headerString)
                If unitList IsNot Nothing Then
                    For i As Integer = 0 To unitList.Count - 1
                        singleUnitComment = unitList(i)
                        If IsJALDEVIKVar(singleUnitComment, xlType) Then
                            xlCell = sheetID + cellRef + Format(i + 1, "0000")
                            ClearCellGear(xlCell, xlType)
                        End If
                    Next

                End If
            End If
        Next
        ' Removing the sheet from both tracking lists happens after all its cells are cleared,
        ' whether or not any tag was recognised.
        If mGearSheets.Contains(sheet) Then mGearSheets.Remove(sheet)
        If mReadOnlyGearSheets.Contains(sheet.Name) Then mReadOnlyGearSheets.Remove(sheet.Name)
    End Sub

    ''' <summary>
    ''' D, H and L cells have no gear entry to remove. C cells only drop their gear-cell entry.
    ''' Variable-backed cells drop the entry even when the variable cannot be found, and the
    ''' variable's own gear range is removed only when it is found.
    ''' </summary>
    Private Sub ClearCellGear(cellID As String, ByRef xlType As ExcelVarType)
        Dim xlTypeCode As Integer
        Dim objVar As Object = Nothing

        Select Case Mid(xlType.Type, 4, 1)
            Case "D"

            Case "H"

            Case "L" 'label

            Case "C" 'control cell
                mExcelGearCells.Remove(cellID)
            Case Else
                xlTypeCode = GetCellType(xlType, objVar)
                mExcelGearCells.Remove(cellID)
                If objVar Is Nothing Then Exit Sub
                objVar.RemoveRangeGear(cellID)
        End Select
    End Sub

    ''' <summary>
    ''' Only cells whose comment holds a recognised tag or unit list are touched; anything else is
    ''' left as is. Removal uses the same key layout as Connect with unit index 0.
    ''' </summary>
    Public Sub DeleteField(ByRef xlRanges As Object) Implements IATVApp.DeleteField
        Dim xlRange As Object
        Dim xlComment As Object
        Dim sCell As String
        Dim xlTypeCode As Integer
        Dim objVar As Object = Nothing

        Dim xlType As ExcelVarType, checkString As String
        For Each xlRange In xlRanges
            xlComment = xlRange.comment
            If xlComment Is Nothing Then Continue For
            checkString = xlComment.Text
            If String.IsNullOrEmpty(checkString) Then Continue For


            If Not UnitCommentReg.IsMatch(checkString) Then
                If Not IsJALDEVIKVar(checkString, xlType) Then
                    Continue For
                End If

                With xlRange
                    sCell = Format(.Parent.Index, "00") & Format(.Column, "0000") & Format(.Row, "0000") & Format(0, "0000")
                End With
                mExcelCells.Remove(sCell)

                Select Case Mid(xlType.Type, 4, 1)
                    Case "D", "H", "L", "C"
                        xlComment.Delete()
                    Case Else
                        xlTypeCode = GetCellType(xlType, objVar)
                        ' When the variable is no longer found, the mExcelCells entry is already
                        ' gone but the comment is kept.
                        If objVar Is Nothing Then Continue For

                        objVar.RemoveRange(sCell)
                        xlComment.Delete()
                End Select
            Else
                ClearUnitListCell(xlRange, checkString)
                xlComment.Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Blank cells are skipped. Each remaining value is rewritten as an L-type tag and then
    ''' reconnected, which turns the cell into a label.
    ''' </summary>
    Public Sub ConvertCellToLabel(ByRef xlRanges As Object) Implements IATVApp.ConvertCellToLabel
        Dim xlRange As Object
        Dim xlComment As Object
        Dim value As String

        For Each xlRange In xlRanges
            value = Trim(xlRange.Value)
            If value = "" Then Continue For
            xlComment = xlRange.comment
            If xlComment IsNot Nothing Then xlComment.Delete() 'Do not want to write 0 to the database
            ' Cleared before the cell value is written below, so that write happens with
            ' mEnableExcelChange off.
            mEnableExcelChange = False
            ' "XXXL." keeps the name at index 22, so IsJALDEVIKVar reads Type "XXXL" and the
            ' cell's text as the name.
            xlRange.Value = "JALDEVIKVariable.XXXL." + value    'convert to "L" type of JALDEVIK variable
            mService.ExcelDropCount = 1                     'indicate the variable group
            ConnectExcelRange(xlRange, Nothing)
        Next xlRange
    End Sub

    ''' <summary>
    ''' Builds a code from three parts: the group (IS/IA = 10, RS/RA = 20, labels 0), plus 100 for
    ''' value or 200 otherwise, plus 1, 2 or 3 for V, U or I. For example, "ISVI" gives 10 + 100 + 3
    ''' = 113, and a label "XXXL" gives 0 + 200 + 0 = 200. Scalars prefer the passed scalar, and
    ''' every lookup falls back to the temporary collections.
    ''' </summary>
    Private Function GetCellType(ByRef xlType As ExcelVarType, ByRef objVar As Object, _
                                 Optional ByVal scalar As ATVScalar = Nothing) As Integer
        'define type of cell
        objVar = Nothing
        GetCellType = 0
        If Mid(xlType.Type, 4, 1) <> "L" Then ' label cells do not require  variable pointer
            Select Case Left(xlType.Type, 2)
                Case "IS" 'input scalar
                    If scalar Is Nothing Then
                        objVar = Scalars(xlType.Name)
                    Else
                        objVar = scalar
                    End If
                    If objVar Is Nothing Then objVar = TempScalars(xlType.Name)
                    GetCellType = 10
                Case "IA" 'input array
                    objVar = Arrays(xlType.Name)
                    If objVar Is Nothing Then objVar = TempArrays(xlType.Name)
                    GetCellType = 10
                Case "RS" 'result scalar
                    If scalar Is Nothing Then
                        objVar = ResultScalars(xlType.Name)
                    Else
                        objVar = scalar
                    End If
                    If objVar Is Nothing Then objVar = TempScalars(xlType.Name)
                    GetCellType = 20
                Case "RA" 'result array
                    objVar = ResultArrays(xlType.Name)
                    If objVar Is Nothing Then objVar = TempArrays(xlType.Name)
                    GetCellType = 20
                Case Else
                    objVar = Nothing   'unknown variable group
            End Select
            ' An unknown group or a missing variable returns 0 with objVar Nothing, which callers
            ' use as their "not found" signal.
            If objVar Is Nothing Then Exit Function
        End If

        If Mid(xlType.Type, 3, 1) = "V" Then    'S - string, V - value
            GetCellType = GetCellType + 100
        Else
            GetCellType = GetCellType + 200
        End If

        Select Case Mid(xlType.Type, 4, 1) 'U- multiple, I - first element only
            Case "U"
                GetCellType = GetCellType + 2
            Case "I"
                GetCellType = GetCellType + 3
            Case "V"
                GetCellType = GetCellType + 1
        End Select
    End Function

    ''' <summary>
    ''' Does nothing without an attached Excel instance. Otherwise it replaces the cell collection
    ''' with an empty one, clears every variable's own cell links, and releases the COM object.
    ''' </summary>
    Private Sub ClearExcel()

        If mExcelApp Is Nothing Then Exit Sub
        'disconnect Excel cells
        mExcelCells.Dispose()
        mExcelCells = Nothing
        mExcelCells = New clsExcelCells()      'Collection of Excel cells

        Dim objVar As ATVScalar
        Dim objVa2 As ATVArray

        For Each objVar In mScalars
            objVar.ClearExcel()
        Next
        For Each objVar In mResultScalars
            objVar.ClearExcel()
        Next
        For Each objVa2 In mArrays
            objVa2.ClearExcel()
        Next

        For Each objVa2 In mResultArrays
            objVa2.ClearExcel()
        Next
        If Not mExcelApp Is Nothing Then
            Marshal.FinalReleaseComObject(mExcelApp)
        End If
    End Sub

    Public Sub LocateExcelApp()
        Dim excelApp As Object = Nothing
        If mService.StartUpMode Then
            Return
        End If
        If mExcelApp Is Nothing Then
            Try
                ' Attaches to a running Excel instance; when none is running the call throws and
                ' the catch leaves nothing attached. The path is "", not omitted: the VB runtime
                ' under Mono has no table of running objects and fails a lookup without a path,
                ' while with "" it makes the class whose ProgId fits.
                excelApp = GetObject("", "Excel.Application")
                ' mExcelApp is assigned only after the macro runs. If the macro throws, the catch
                ' leaves no instance attached, just as when Excel is not running.
                excelApp.Run("LoadJaldevikObjects")
                mExcelApp = excelApp
            Catch
                excelApp = Nothing
            Finally
                excelApp = Nothing
            End Try
        End If
    End Sub

    Public Sub RefreshExcel()
        Dim objCell As clsExcelCell
        Dim objSheet As Object

        If Not mEnableExcel Then Exit Sub
        If mExcelApp Is Nothing Then Exit Sub

        If mExcelCells.Count = 0 Then
            Exit Sub
        End If
        ' Cell writes below run with mEnableExcelChange off, and it is turned back on only at the
        ' end.
        mEnableExcelChange = False

        If mMainForm IsNot Nothing Then
            mMainForm.SetStatusBarMsg("ConnectingExcel", 11)
            Application.DoEvents()
        End If
        ' For this application name, sheets whose names contain "Details - " have their used range
        ' emptied before the cells are redrawn.
        If Name = "Teams" Then
            For Each objSheet In mExcelApp.Sheets
                If objSheet.Name.Contains("Details - ") Then
                    objSheet.UsedRange.ClearContents()
                End If
            Next
        End If

        For Each objCell In mExcelCells.Values
            ' Plain Range cells are drawn here. Any other object stored in the cell refreshes
            ' itself.
            If TypeName(objCell.xlCell) = "Range" Then
                DisplayCell(objCell)
            Else
                objCell.xlCell.RefreshExcel()
            End If
        Next


        If mMainForm IsNot Nothing Then
            mMainForm.SetStatusBarMsg("Ready", 0)
        End If
        mEnableExcelChange = True
    End Sub

    Public Sub RefreshExcelGear()
        Dim objCell As clsExcelCell


        If mExcelGearCells.Count = 0 Then
            Exit Sub
        End If
        ' Unlocks before writing and relocks after, so the lock flag is unset only while gear
        ' cells are being written.
        UnProtectedSheets()
        If mMainForm IsNot Nothing Then
            mMainForm.SetStatusBarMsg("ConnectingExcel", 11)
            Application.DoEvents()
        End If
        For Each objCell In mExcelGearCells.Values
            ' Cells of this one COM type name are drawn by DisplayCellGear; any other object
            ' refreshes itself.
            If TypeName(objCell.xlCell) = "AspenCell" Then
                DisplayCellGear(objCell)

            Else
                objCell.xlCell.RefreshExcelGear()

            End If
        Next

        If mMainForm IsNot Nothing Then
            mMainForm.SetStatusBarMsg("Ready", 0)
        End If
        ProtectedSheets()
    End Sub

    Friend ReadOnly Property IsSheetsLocked As Boolean
        Get
            Return Me.mIsSheetsLocked
        End Get
    End Property
    ''' <summary>
    ''' Both lock methods only set mIsSheetsLocked, and repeating a call has no further effect.
    ''' </summary>
    Friend Sub ProtectedSheets()
        If mIsSheetsLocked Then
            Return
        End If
        mIsSheetsLocked = True
    End Sub

    Friend Sub UnProtectedSheets()
        If Not mIsSheetsLocked Then
            Return
        End If
        mIsSheetsLocked = False
    End Sub


    ''' <summary>
    ''' index is 1-based. A non-empty list supplies the entry at index - 1, or an empty string once
    ''' index passes the list's end. With no list or an empty one, the label is labelStr and the
    ''' index, so "Pump" with index 2 gives "Pump 2".
    ''' </summary>
    Private Function GetLabelForListCell(labelList As List(Of String), labelStr As String, index As Integer) As String
        Dim useList As Boolean = False
        If labelList IsNot Nothing Then
            If labelList.Count > 0 Then useList = True
        End If

        If useList Then
            If labelList.Count >= index Then
                Return labelList(index - 1)
            Else
                Return String.Empty
            End If
        Else
            Return labelStr + " " + index.ToString
        End If
    End Function

End Class
