Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports ATVInterfacesVB

<Guid("EE91635C-94F2-11D2-89F9-00E029078590"), ProgId("ATVDataServer.ATVList"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(IATVList))> _
Public Class ATVList
    Implements System.Collections.IEnumerable
    Implements IATVList

    'local variable to hold collection
    Private mCol As Dictionary(Of String, IATVItem)
    Public Finalized As Boolean = False

#Region "Methods"
    ''' <summary>
    ''' Returns -30000 when Dat is not numeric, when it equals "-1E+35", or when no Key matches.
    ''' </summary>
    Public Function GetListIndex(ByVal Dat As String) As Integer Implements IATVList.GetListIndex
        Dim TestNum As Integer
        Dim i As Integer
        Dim Temp As String = ""

        If IsNum(Dat) = False Then
            GetListIndex = -30000       'return an impossible number
            Exit Function
        Else
            If Trim(Dat) = "-1E+35" Then       'TASC
                GetListIndex = -30000       'return an impossible number
                Exit Function
            End If
        End If

        ' CInt rounds fractional text to the nearest integer with halves going to even, so 2.5
        ' gives 2 and 3.5 gives 4.
        TestNum = CInt(TrimNull(Dat, Temp))
        ' Items are walked by position; the result is the matching item's Key, which is what the
        ' default Item property looks up.
        For i = 0 To Count - 1
            If items(i).Key = TestNum Then       ' There is a match
                GetListIndex = items(i).Key
                Exit Function
            End If
        Next
        GetListIndex = -30000       'return an impossible number
    End Function

    Public Function GetIndexFromItem(ByVal ReqItem As String) As Integer Implements IATVList.GetIndexFromItem
        Dim i As Integer

        'There is no alignment between list indexes and keys anymore.
        ' Not sure that following code is necessary to return keys but leave it as it is

        For i = 0 To Count - 1
            If items(i).Item = ReqItem Then
                GetIndexFromItem = items(i).Key
                Exit Function
            End If
        Next
        GetIndexFromItem = -30000
    End Function


    ''' <summary>
    ''' Items are stored under sKey, or under ItemKey's text when sKey is empty. An existing entry
    ''' with the same key is replaced rather than raising an error.
    ''' </summary>
    Public Function Add(ByRef Item As String, ByRef ItemKey As Integer, Optional ByRef sKey As String = "") _
    As IATVItem Implements IATVList.Add
        'create a new object
        Dim objNewMember As IATVItem
        objNewMember = New ATVItem

        'set the properties passed into the method
        objNewMember.Item = Item
        objNewMember.Key = ItemKey
        If Len(sKey) = 0 Then
            If mCol.ContainsKey(ItemKey.ToString) Then mCol.Remove(ItemKey.ToString)
            mCol.Add(ItemKey.ToString, objNewMember)
        Else
            If mCol.ContainsKey(sKey) Then mCol.Remove(sKey)
            mCol.Add(sKey, objNewMember)
        End If

        'return the object created
        Add = objNewMember
        objNewMember = Nothing

    End Function

    ''' <summary>
    ''' The index is converted to text, so Item(3) finds key "3". A missing key returns Nothing
    ''' instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As IATVItem Implements IATVList.Item
        Get

            If mCol.ContainsKey(CStr(vntIndexKey)) Then
                Item = mCol.Item(CStr(vntIndexKey))
            Else
                Item = Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Selects by position in the dictionary's enumeration order, which is not sorted by key.
    ''' </summary>
    Public ReadOnly Property items(ByVal vntIndexKey As Object) As IATVItem Implements IATVList.Items
        Get
            'used when referencing an element in the collection
            'vntIndexKey contains the index into the collection,
            'this is why it is declared as a Variant
            'Syntax: Set foo = x.Items(5)
            items = mCol.Item(mCol.Keys(CInt(vntIndexKey)))
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements IATVList.Count
        Get
            'used when retrieving the number of elements in the
            'collection. Syntax: Debug.Print x.Count
            Count = mCol.Count
        End Get
    End Property

    
    ''' <summary>
    ''' Yields KeyValuePair entries rather than IATVItem objects, unlike ATVArrays, which yields the
    ''' arrays themselves.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mCol.GetEnumerator
    End Function


    ''' <summary>
    ''' Removing a key that is not present does nothing.
    ''' </summary>
    Public Sub Remove(ByRef vntIndexKey As Object) Implements IATVList.Remove
        'used when removing an element from the collection
        'vntIndexKey contains the Key, which is why
        'it is declared as a Variant
        'Syntax: x.Remove(xyz)

        mCol.Remove(CStr(vntIndexKey))
    End Sub

#End Region

#Region "Private methods: Creation and Destruction"


    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        mCol = New Dictionary(Of String, IATVItem)
    End Sub
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

#End Region

    Private Sub Class_Terminate_Renamed()
        mCol = Nothing
    End Sub

End Class
