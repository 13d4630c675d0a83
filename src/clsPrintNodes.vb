Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ATVInterfacesVB

''' <summary>
''' ProgId and Guid must stay fixed for existing COM registrations.
''' </summary>
<ProgId("ATVDataServer.clsPrintNodes")> _
<ClassInterface(ClassInterfaceType.AutoDual), Guid("EE916354-94F2-11D2-89F9-00E029078590")> _
Public Class clsPrintNodes
    Implements System.Collections.IEnumerable
    Implements IclsPrintNodes

    Private mCol As Dictionary(Of String, IclsPrintNode)

    ''' <summary>
    ''' Arguments are ByRef only for COM signature shape; none are written back. Node, Repeat and
    ''' Visible are left unset.
    ''' </summary>
    Public Function Add(ByRef Category As String, ByRef Page As Integer, ByRef Section As Integer, ByRef Title As String, ByRef Heading As Boolean, ByRef Form As String, ByRef Container As String, ByRef fScale As Single, ByRef LeftMargin As Integer, ByRef TopMargin As Integer, Optional ByRef sKey As String = "") As IclsPrintNode Implements IclsPrintNodes.Add
        'create a new object
        Dim obj As IclsPrintNode
        obj = New clsPrintNode

        obj.Category = Category
        obj.Page = Page
        obj.Section = Section
        obj.Title = Title
        obj.Heading = Heading
        obj.Form = Form
        obj.Container = Container

        obj.LeftMargin = LeftMargin
        obj.TopMargin = TopMargin
        obj.Enabled = True
        obj.fScale = fScale

        ' Each keyless entry gets a key of its own, so it is reached only by enumeration. Unlike
        ' clsExcelCells, a repeated key here throws ArgumentException instead of replacing.
        If Len(sKey) = 0 Then
            mCol.Add(Guid.NewGuid().ToString(), obj)
        Else
            mCol.Add(sKey, obj)
        End If

        Add = obj
        obj = Nothing

    End Function

    ''' <summary>
    ''' A missing key throws KeyNotFoundException, unlike the other collections here, which return
    ''' Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal vntIndexKey As Object) As IclsPrintNode Implements IclsPrintNodes.Item
        Get
            'used when referencing an element in the collection by its key
            Item = mCol(vntIndexKey)
        End Get
    End Property



    Public ReadOnly Property Count() As Integer Implements IclsPrintNodes.Count
        Get
            'used when retrieving the number of elements in the collection
            Count = mCol.Count

        End Get
    End Property


    ''' <summary>
    ''' Enumeration yields the nodes, in the order they were added.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = mCol.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Removing a key that is not present does nothing.
    ''' </summary>
    Sub Remove(ByRef vntIndexKey As Object) Implements IclsPrintNodes.Remove
        'used when removing an element from the collection by its key
        mCol.Remove(vntIndexKey)
    End Sub


    Private Sub Class_Initialize_Renamed()
        'creates the collection when this class is created
        mCol = New Dictionary(Of String, IclsPrintNode)
    End Sub
    ''' <summary>
    ''' Friend constructor: only code in this assembly can create the collection.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        'destroys collection when this class is terminated
        mCol = Nothing

    End Sub

End Class
