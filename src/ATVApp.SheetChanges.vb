' Reacts to edits in Excel cells bound to ATV variables and keeps the units of linked variables
' consistent. ExcelSheetChange and ExcelSheetGearChange look up a changed cell by a key built from
' sheet, column, row and element, then push the cell value into the bound variable through
' SetValue. Cells whose comment marks them as unit cells go to CheckUnitConsistenceForCell
' instead. That function gathers the unit chain through GetUnitChainVarsForCell and the recursive
' GetUnitChainVars, then converts or relabels each variable. GetVarForComment resolves one comment
' to its variable, and GetUnitType reports the type a chain shares.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Collection
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.ComponentModel

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence, ATVInterfacesVB.IATVApp, System.ComponentModel.INotifyPropertyChanged




    ''' <summary>
    ''' Handles a change to a range in two passes. The first pass runs unit propagation for every
    ''' cell whose comment matches UnitCommentReg. The second pass writes values into bound
    ''' variables and then raises ExcelSheetChanged. Errors on one cell are swallowed in both
    ''' passes, so one bad cell does not stop the others.
    ''' </summary>
    Public Sub ExcelSheetChange(ByRef xlRange As Object)

        Dim xlRng As Object
        Dim Comment As Object
        Dim varType As ExcelVarType
        Dim sKey As String
        Dim oVar As clsExcelCell
        Dim sValue As Object
        Dim sSource As String
        Dim iElement As Integer
        Dim iSrc As Integer

        For Each xlRng In xlRange
            Try 'first check for unit change of cell
                Comment = xlRng.comment
                If Not Comment Is Nothing Then
                    Dim text As String = Comment.Text
                    If UnitCommentReg.IsMatch(text) Then
                        Dim val As String = xlRng.Value
                        ' The cell's value is passed as the target unit, so an empty cell lets the
                        ' first chain variable's unit win.
                        CheckUnitConsistenceForCell(text, val)
                    End If


                End If


            Catch

            End Try


        Next

        ' The unit pass above runs whatever this flag says; only the value-writing pass and the
        ' ExcelSheetChanged event depend on it.
        If Not mEnableExcelChange Then
            Exit Sub
        End If

        For Each xlRng In xlRange

            Try
                Comment = xlRng.comment
                If Not Comment Is Nothing Then
                    If IsJALDEVIKVar(Comment.Text, varType) Then
                        With xlRng
                            ' The key is a two-digit sheet index, a four-digit column, a
                            ' four-digit row and a four-digit element fixed at 0. For example,
                            ' sheet 3, column 5, row 12 gives 03000500120000. The element to write
                            ' comes from oVar.Element, not from the key.
                            sKey = Format(.Parent.Index, "00") & Format(.Column, "0000") & Format(.Row, "0000") & Format(0, "0000")
                        End With

                        oVar = mExcelCells.Item(sKey)
                        If Not oVar Is Nothing Then
                            'Do not work with scalar variables that Input/Output in PFD
                            sValue = oVar.xlCell
                            ' A binding with no variable behind it is skipped rather than raising
                            ' an error.
                            If sValue Is Nothing Then
                                Continue For
                            End If
                            ' Source becomes 0 when the cell shows empty text and 1 otherwise. It
                            ' is set on one element or on the whole variable, depending on whether
                            ' Element is 0.
                            iSrc = If(xlRng.Text = "", 0, 1)
                            sSource = xlRng.Value
                            iElement = oVar.Element
                            ' Only the last two decimal digits of DisplayType choose the branch,
                            ' so 101 and 1 are handled alike.
                            Select Case oVar.DisplayType Mod 100
                                Case ExcelVarDisplay.excelVar
                                    ' Plain variable cells ignore category 1 variables, which only
                                    ' the ExcelGear branch below accepts.
                                    If sValue.Category = 1 Then 'backgound ATVData
                                        Continue For
                                    End If
                                    If Not oVar.Element = 0 Then
                                        sValue.Source(oVar.Element) = iSrc
                                    Else
                                        sValue.Source = iSrc
                                    End If
                                    Call sValue.SetValue(sSource, iElement)
                                    ' AsyncCheckData runs once for each updated cell, not once for
                                    ' the whole range.
                                    AsyncCheckData(False)
                                Case ExcelVarDisplay.ExcelGear
                                    If sValue.Category <> 1 Then 'UnitData
                                        Continue For
                                    End If
                                    If Not oVar.Element = 0 Then
                                        sValue.Source(oVar.Element) = iSrc
                                    Else
                                        sValue.Source = iSrc
                                    End If
                                    ' After SetValue stores the text, the cell one column to the
                                    ' left receives sValue.text(iElement), the variable's own text
                                    ' for that element.
                                    Call sValue.SetValue(sSource, iElement)
                                    AsyncCheckData(False)
                                    '*************** give order to ExcelGear to change its value
                                    xlRng.Offset(0, -1).Value2 = sValue.text(iElement)

                            End Select
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        Next

        ' Raised once after the whole range, even when no cell matched a bound variable.
        RaiseEvent ExcelSheetChanged()

    End Sub

    ''' <summary>
    ''' Handles an edit to one gear cell, keyed by sheetID instead of the sheet index. The comment
    ''' comes from the cell when it has one, otherwise from cellComment. Unlike ExcelSheetChange, it
    ''' sets no Source, calls no AsyncCheckData and raises no event. It also returns early when the
    ''' cell already holds the variable's current value.
    ''' </summary>
    Public Sub ExcelSheetGearChange(ByRef xlRange As Object, ByVal sheetID As String, ByVal cellComment As String)


        Dim xlRng As Object
        Dim Comment As Object
        Dim varType As ExcelVarType
        Dim sKey As String
        Dim oVar As Object
        Dim sValue As Object
        Dim iElement As Integer
        Dim sSource As String
        varType = Nothing


        ' xlRange is used as a single cell; no iteration over a multi-cell range happens here.
        xlRng = xlRange
        If xlRng.Comment IsNot Nothing Then
            Comment = xlRng.Comment
        Else
            Comment = cellComment
        End If
        If Not Comment Is Nothing Then
            ' A "U" at index 20 sends the cell to unit propagation, and this test runs before
            ' EnableExcelChange is consulted.
            If Comment.Length > 21 And Comment.Chars(20) = "U" Then
                'con esto evitamos que el mecanismo normal de autoUpdate nos gestione el cambio y gestionaremos el cambio con propagacion
                'todos los cambios unitarios de la cadena para que no se produzcan errores en la cadena de unidades y convesiones

                Dim val As String = xlRng.value
                CheckUnitConsistenceForCell(Comment, val)
            ElseIf EnableExcelChange Then
                If IsJALDEVIKVar(Comment, varType) Then
                    With xlRng
                        ' sheetID takes the place of the two-digit sheet index. For example, "S1"
                        ' with column 2 and row 7 gives S1000200070000.
                        sKey = sheetID & Format(.Column, "0000") & Format(.Row, "0000") & Format(0, "0000")
                    End With
                    oVar = Nothing
                    oVar = mExcelGearCells.Item(sKey) 'sheetid Column Row element 
                    If Not oVar Is Nothing Then

                        sValue = oVar.xlCell
                        If sValue Is Nothing Then
                            Exit Sub
                        End If
                        'Do not work with scalar variables that Input/Output in PFD


                        If TypeName(sValue) = "ATVScalar" Then
                            ' Scalars compare szValue with the cell text, and arrays compare
                            ' szValues at oVar.Element. An unchanged value, an empty cell, a
                            ' negative element or any other variable type ends the call without a
                            ' write.
                            If xlRng.value Is Nothing Then Exit Sub
                            If sValue.szValue = xlRng.value.ToString Then
                                Exit Sub
                            End If
                        ElseIf TypeName(sValue) = "ATVArray" Then
                            If oVar.Element < 0 Or xlRng.value Is Nothing Then
                                Exit Sub
                            End If
                            If sValue.szValues(oVar.Element) = xlRng.value.ToString Then
                                Exit Sub
                            End If
                        Else
                            Exit Sub
                        End If


                        Select Case oVar.DisplayType Mod 100
                            Case ExcelVarDisplay.excelVar
                                ' Categories 0 and 2 accept only text that IsNum accepts, so
                                ' non-numeric input for them is dropped.
                                If ((sValue.Category = 0 Or sValue.Category = 2) And Not IsNum(xlRng.StringValue)) Then
                                    Exit Sub
                                End If
                                If sValue.Category = 1 Then 'UnitData                            
                                    Exit Sub
                                End If

                                sSource = CStr(xlRng.value)
                                iElement = oVar.Element
                                Call sValue.SetValue(sSource, iElement)

                            Case ExcelVarDisplay.ExcelGear
                                If sValue.Category <> 1 Then 'UnitData                            
                                    Exit Sub
                                End If
                                sSource = CStr(xlRng.value)
                                iElement = oVar.Element
                                Call sValue.SetValue(sSource, iElement)
                                ' RefreshExcelGear is called on the variable here, where
                                ' ExcelSheetChange instead writes the text into the neighbouring
                                ' cell.
                                sValue.RefreshExcelGear()
                                '*************** give order to ExcelGear to change its value

                        End Select
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the unit that ends up applied. An empty newUnit takes the first chain variable's
    ''' unit. Each variable already in that unit is skipped. Otherwise it is converted, or only
    ''' relabelled when comment(17) isn't "R" and ConvertPQValue is off. After a conversion, later
    ''' variables are compared against the unit ConvertUom returned. For example, with a chain of A
    ''' in m and B in mm and no newUnit, A is skipped and B is converted to m.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Function CheckUnitConsistenceForCell(ByVal comment As String, Optional ByVal newUnit As String = "") As String
        ' Comments of 21 characters or fewer, or without "U" at index 20, skip all conversion, and
        ' newUnit comes back as passed.
        If comment.Length > 21 And comment.Chars(20) = "U" Then
            Dim unitchainvars = GetUnitChainVarsForCell(comment)
            If Not unitchainvars Is Nothing Then
                For Each unitvar As Object In unitchainvars
                    ' newUnit is filled at most once, so later variables are compared against this
                    ' first unit or against what ConvertUom returns.
                    If String.IsNullOrEmpty(newUnit) Then newUnit = unitvar.Uom
                    If unitvar.Uom = newUnit Then Continue For
                    ' "R" at index 17 forces a value conversion whatever ConvertPQValue says.
                    If comment(17) = "R" Then
                        newUnit = unitvar.ConvertUom(newUnit)
                    Else
                        If mService.ConvertPQValue Then
                            newUnit = unitvar.ConvertUom(newUnit)
                        Else

                            ' Relabelling changes only Uom and leaves newUnit as it was for the
                            ' next variable.
                            unitvar.Uom = newUnit
                        End If
                    End If
                Next unitvar
            End If
        End If

        ' May be empty when no unit was passed and no chain variable was found.
        Return newUnit
    End Function
    ''' <summary>
    ''' Get all the atv vars in the chain of convertion for the unit of the 
    ''' </summary>
    ''' <param name="comment"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetUnitChainVarsForCell(comment As String) As System.Collections.Generic.List(Of Object)
        Dim vartype As ExcelVarType
        Dim x As Object
        ' One list is shared by all sub-comments, so a variable reached from several comments is
        ' collected once, through the Contains check in GetUnitChainVars.
        Dim ChainVars As New System.Collections.Generic.List(Of Object)

        ' A composite unit comment is split by GetUnitCommentList, and each part seeds a chain
        ' walk; any other comment seeds the walk directly.
        If UnitCommentReg.IsMatch(comment) Then
            Dim CommentList = GetUnitCommentList(comment)

            If CommentList IsNot Nothing Then

                For i As Integer = 0 To CommentList.Count - 1
                    Dim singleComment = CommentList(i)
                    x = GetVarForComment(singleComment)
                    If Not x Is Nothing Then

                        GetUnitChainVars(x, ChainVars)

                    End If
                Next


            End If

        Else
            x = GetVarForComment(comment)
            If Not x Is Nothing Then
                GetUnitChainVars(x, ChainVars)
            End If
        End If
        ' An empty result is returned as Nothing, which is what CheckUnitConsistenceForCell and
        ' GetUnitType test for.
        If ChainVars.Count = 0 Then
            ChainVars = Nothing
        End If


        Return ChainVars
    End Function

    ''' <summary>
    ''' Walks depth first from obj through the gear cells and Excel cells bound to it. Each bound
    ''' cell whose CompositeUnitComment matches UnitCommentReg names further variables, and those
    ''' are walked in turn. Only ATVScalar and ATVArray objects join the list.
    ''' </summary>
    Private Sub GetUnitChainVars(obj As Object, ByRef unitChainVars As System.Collections.Generic.List(Of Object))

        If Not (TypeName(obj) = "ATVScalar" Or TypeName(obj) = "ATVArray") Then
            Return
        End If

        ' Together with adding obj before recursing, this check ends cycles. If A's cell names B
        ' and B's cell names A, the walk adds A, visits B, adds B, then stops on reaching A again.
        If unitChainVars.Contains(obj) Then Return


        unitChainVars.Add(obj)

        Dim excC As clsExcelCells
        Dim atvsCo As clsExcelCells
        Dim excCell As clsExcelCell
        Dim cellComment As String
        If TypeName(obj) = "ATVScalar" Then
            Dim scalar As ATVScalar = obj
            excC = scalar.ExcelGearCells
            atvsCo = scalar.ExcelCells
        Else
            Dim varray As ATVArray = obj
            excC = varray.ExcelGearCells
            atvsCo = varray.ExcelCells
        End If
        If Not excC Is Nothing Then
            For Each excCell In excC.Values
                If Not String.IsNullOrEmpty(excCell.CompositeUnitComment) Then
                    cellComment = excCell.CompositeUnitComment
                    'check if is unit type 
                    If UnitCommentReg.IsMatch(cellComment) Then
                        Dim CommentList = GetUnitCommentList(cellComment)

                        For i As Integer = 0 To CommentList.Count - 1
                            Dim singleComment = CommentList(i)
                            Dim x As Object
                            x = GetVarForComment(singleComment)
                            If Not x Is Nothing Then
                                GetUnitChainVars(x, unitChainVars)
                            End If
                        Next

                    End If
                End If


            Next

        End If
        ' ExcelCells bindings are walked after the gear bindings, so variables reached through
        ' gear cells come earlier in the list.
        If Not atvsCo Is Nothing Then
            For Each excCell In atvsCo.Values
                If Not String.IsNullOrEmpty(excCell.CompositeUnitComment) Then
                    cellComment = excCell.CompositeUnitComment
                    'check if is unit type 
                    If UnitCommentReg.IsMatch(cellComment) Then
                        Dim CommentList = GetUnitCommentList(cellComment)

                        For i As Integer = 0 To CommentList.Count - 1
                            Dim singleComment = CommentList(i)
                            Dim x = GetVarForComment(singleComment)
                            If Not x Is Nothing Then
                                GetUnitChainVars(x, unitChainVars)
                            End If
                        Next
                    End If
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing unless IsJALDEVIKVar accepts the comment and GetCellType then assigns the
    ''' variable for the parsed varType.
    ''' </summary>
    Public Function GetVarForComment(ByVal comment As String) As Object

        Dim varType As ExcelVarType
        Dim foundVar As Object = Nothing
        If IsJALDEVIKVar(comment, varType) Then
            GetCellType(varType, foundVar, Nothing)
        End If
        Return foundVar


    End Function

    ''' <summary>
    ''' Returns the VType shared by the variables a comment refers to. It returns an empty string
    ''' when comment is Nothing, nothing is found, any VType is empty, or two types clash.
    ''' </summary>
    Public Function GetUnitType(comment As String) As String
        Dim type As String = String.Empty
        If Not comment Is Nothing Then
            If Not UnitCommentReg.IsMatch(comment) Then
                Dim var As Object
                var = GetVarForComment(comment)
                If Not var Is Nothing Then
                    type = var.VType
                End If
            Else
                Dim vars = GetUnitChainVarsForCell(comment)
                If vars IsNot Nothing Then
                    For i As Integer = 0 To vars.Count - 1
                        Dim var = vars(i)
                        If String.IsNullOrEmpty(var.VType) Then
                            Return String.Empty
                        ElseIf i = 0 Then
                            type = var.VType

                        Else
                            If Not (type = var.VType) Then
                                Dim vtype As String = var.VType
                                ' Two types are compatible when one contains the other and the
                                ' containing one ends in a digit. With Length first, Length2
                                ' passes; with Length2 first, Length3 fails because neither
                                ' contains the other. The kept type is always the first
                                ' variable's.
                                If Not ((type.Contains(vtype) And IsNumeric(type.Last())) Or (vtype.Contains(type) And IsNumeric(vtype.Last()))) Then
                                    Return String.Empty
                                End If
                            End If

                        End If
                    Next
                End If
            End If
        End If

        Return type
    End Function

End Class
