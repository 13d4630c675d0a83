Imports System.Runtime.InteropServices

''' <summary>
''' Class for storing Excel Cell variables as Collection.
''' </summary>
''' <remarks></remarks>
Friend Class clsExcelCells
    Implements IDisposable
    Implements IEnumerable


    '''<summary>
    ''' .Net Collection
    ''' </summary>
    ''' <remarks></remarks>
    Private mCol As Dictionary(Of String, clsExcelCell)



    ''' <summary>
    ''' Adds the Excel cell to Collection.
    ''' </summary>
    ''' <param name="xlCell">Excel Cell which is added in the collection.</param>
    ''' <param name="Name">Name of the Cell e.g. Variable name.</param>
    ''' <param name="DisplayType">DisplayType of Excel Cell (Enumerator: MATRIX, CHEMICAL or LIST Type)</param>
    ''' <param name="Element">Referes to Matrix element or in case of List variable (ArrayList index + 2).</param>
    ''' <param name="elemStart">Starting element of variable.</param>
    ''' <param name="elemEnd">End element of variable.</param>
    ''' <param name="sKey">Key from which variable should be accessible.</param>
    ''' <param name="commpositeUnitComment">Comment of composite unit</param>
    ''' <param name="labelArrayList">A list of strings which are the value of LabelArray</param>
    ''' <returns>Added Excel Cell object.</returns>
    ''' <remarks></remarks>
    Public Function Add(xlCell As Object, Name As String, DisplayType As Integer, Element As Integer,
                        Optional elemStart As Integer = 0, Optional elemEnd As Integer = 0, Optional ByRef sKey As String = "",
                        Optional commpositeUnitComment As String = "", Optional ByRef labelArrayList As List(Of String) = Nothing) As clsExcelCell
        'create a new object
        Dim obj As clsExcelCell = New clsExcelCell

        'set the properties passed into the method
        With obj
            ' The caller's Excel object is stored as is. This collection's Dispose releases it
            ' through the cell.
            .xlCell = xlCell
            .Name = Name
            .Element = Element
            .ElementStart = elemStart
            .ElementEnd = elemEnd
            .DisplayType = DisplayType
            .LabelArrayList = labelArrayList
            ' An empty comment leaves CompositeUnitComment as Nothing rather than "".
            If Not String.IsNullOrEmpty(commpositeUnitComment) Then
                .CompositeUnitComment = commpositeUnitComment
            End If
        End With

        ' Every keyless entry goes under the "" key. A second keyless Add throws ArgumentException
        ' from Dictionary.Add.
        If Len(sKey) = 0 Then
            mCol.Add("", obj)
        Else
            'if a key was passed in, check to see if that key already exists in the
            'collection. If so, remove the old object so that the new item can replace it
            If mCol.Keys().Contains(sKey) Then
                ' The replaced cell is dropped without Dispose, so its Excel reference is not
                ' released by this call.
                mCol.Remove(sKey)
            End If
            mCol.Add(sKey, obj)
        End If

        ' Clearing obj only drops the local reference. The returned cell is still the one held in
        ' the collection.
        Add = obj
        obj = Nothing

    End Function

    ''' <summary>
    ''' Returns the live value view. Adds and removes made later show up in it.
    ''' </summary>
    Public Function Values() As System.Collections.Generic.Dictionary(Of String, clsExcelCell).ValueCollection
        Return mCol.Values
    End Function

    ''' <summary>
    ''' Default member of class.
    ''' Gets the default entry of Collection.
    ''' </summary>
    ''' <param name="vntIndexKey">Excel Cell key.</param>
    ''' <remarks></remarks>
    Public Default ReadOnly Property Item(vntIndexKey As Object) As clsExcelCell
        Get
            ' A missing key, a Nothing key or a key that cannot be used as String returns Nothing
            ' instead of throwing.
            Try
                If mCol.ContainsKey(vntIndexKey) Then
                    Item = mCol(vntIndexKey)
                Else
                    Item = Nothing
                End If
            Catch e As Exception
                Item = Nothing
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Number of Excel Cells in the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get

            Count = mCol.Count

        End Get
    End Property


    ''' <summary>
    ''' Enumeration yields KeyValuePair(Of String, clsExcelCell), not clsExcelCell, so loops must
    ''' read .Value.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    ''' <summary>
    ''' Removing a key that is not present does nothing.
    ''' </summary>
    Sub Remove(ByRef vntIndexKey As Object)
        'remove the item from the collection by its key
        If mCol.ContainsKey(vntIndexKey) Then
            mCol.Remove(vntIndexKey)
        End If
    End Sub


    Private Sub Class_Initialize_Renamed()
        mCol = New Dictionary(Of String, clsExcelCell)
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()

        mCol = Nothing

    End Sub

    '''<summary>
    ''' IDisposable Interface.
    ''' Disposes clsExcelCellS
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        'destroy collection
        For Each obj As KeyValuePair(Of String, clsExcelCell) In mCol
            ' Disposes every cell, which releases their Excel references.
            obj.Value.Dispose()
        Next obj
        ' After Dispose the dictionary is gone. Count, Add, Item or a second Dispose then throw
        ' NullReferenceException.
        mCol = Nothing
    End Sub
End Class
