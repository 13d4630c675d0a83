Option Strict Off
Option Explicit On
Class ATVUOMs
    Implements System.Collections.IEnumerable
    'local variable to hold collection
    Private mCol As Generic.Dictionary(Of String, ATVUOMCls)
    Public Finalized As Boolean
    Public Function Add(ByRef Coef As Object, ByRef Count As Integer, Optional ByRef sKey As String = "") As ATVUOMCls
        'create a new object
        Dim objNewMember As ATVUOMCls
        objNewMember = New ATVUOMCls

        'set the properties passed into the method
        objNewMember.Coef = Coef
        objNewMember.Count = Count
        If Len(sKey) = 0 Then
            ' Unnamed sets each get a generated unique key.
            mCol.Add(System.Guid.NewGuid().ToString(), objNewMember)
        Else
            mCol.Add(sKey, objNewMember)
        End If

        'return the object created
        Add = objNewMember
        objNewMember = Nothing

    End Function

    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As ATVUOMCls
        Get
            Item = Nothing
            If (Not (mCol Is Nothing)) Then
                Try
                    ' A non-string key or Nothing throws here and is caught, so bad keys give
                    ' Nothing like missing ones.
                    If mCol.ContainsKey(DirectCast(vntIndexKey, String)) Then
                        Item = mCol.Item(CStr(vntIndexKey))
                    End If
                Catch
                    Item = Nothing
                End Try
            End If
        End Get
    End Property

    'used when referencing the number of elements in the collection
    'syntax: Debug.Print x.Count
    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    'used to enumerate this collection
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Yields key/value pairs, not ATVUOMCls objects.
        GetEnumerator = mCol.GetEnumerator()
    End Function
    Public Sub Remove(ByRef vntIndexKey As Object)
        'used when removing an element from the collection
        'vntIndexKey contains either the Index or Key, which is why
        'it is declared as a Variant

        mCol.Remove(CStr(vntIndexKey))
    End Sub

    ''' <summary>
    ''' Returns True only when something was removed.
    ''' </summary>
    Public Function ClearCollection() As Boolean
        Dim bRet As Boolean = False
        If mCol.Count > 0 Then
            mCol.Clear()
            bRet = True
        End If
        Return bRet
    End Function

    Private Sub Class_Initialize_Renamed()
        ' Keys match without regard to case, so "kPa" and "KPA" name the same set.
        mCol = New Generic.Dictionary(Of String, ATVUOMCls)(StringComparer.OrdinalIgnoreCase)
    End Sub
    Public Sub New()
        Me.Finalized = False
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        'destroys collection when this class is terminated
        mCol = Nothing
    End Sub
End Class
