''' <summary>
''' Stores clsFileConv records in a string-keyed Dictionary: Add builds a record from its six
''' arguments and files it under sKey, Item looks one up by key, and enumeration returns the
''' dictionary's KeyValuePair entries.
''' </summary>
Friend Class colFileConv
    Implements System.Collections.IEnumerable

    Private mCol As Dictionary(Of String, clsFileConv)

    Public Function Add(ByVal Name As String, ByVal DataType As String, ByVal VarCategory As String, ByVal GvalName As String,
                        ByVal GvalNumber As Integer, ByVal GvalUom As Integer,
                        Optional ByVal sKey As String = "") As clsFileConv
        'create a new object
        Dim obj As clsFileConv = New clsFileConv

        'set the properties passed into the method
        obj.Name = Name
        obj.DataType = DataType
        obj.VarCategory = VarCategory
        obj.GvalName = GvalName
        obj.GvalNumber = GvalNumber
        obj.GvalUom = GvalUom

        ' Without sKey every record goes under the same empty key, so only one keyless record
        ' fits; a second one, or any repeated sKey, makes Dictionary.Add throw ArgumentException
        ' and nothing is stored.
        If Len(sKey) = 0 Then
            mCol.Add("", obj)
        Else
            mCol.Add(sKey, obj)
        End If

        Add = obj
        obj = Nothing

    End Function

    Public Default ReadOnly Property Item(vntIndexKey As Object) As clsFileConv
        Get
            ' A missing or Nothing key throws inside the lookup and is caught, so callers get
            ' Nothing instead of an error.
            Try
                Item = mCol(vntIndexKey)
            Catch ex As Exception
                Item = Nothing
            End Try
        End Get
    End Property


    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property


    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    Sub Remove(ByRef vntIndexKey As Object)
        mCol.Remove(vntIndexKey)
    End Sub


    Private Sub Class_Initialize_Renamed()
        mCol = New Dictionary(Of String, clsFileConv)
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()

        mCol = Nothing
    End Sub
End Class
