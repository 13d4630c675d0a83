' Holds one print entry exposed to COM through IclsPrintNode: placement values (Category, Page,
' Section, Form, Container, the margins and fScale), a Title and Heading flag, Enabled and Visible
' flags, and the Repeat and Node strings. Every property only stores and returns its own private
' field, so the class keeps state for other code and runs no logic of its own. clsPrintNodes.Add
' creates the nodes, fills most fields in one call and then sets Enabled to True.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ATVInterfacesVB

''' <summary>
''' AutoDual publishes this class's own members to COM as a dual interface for early- and late-bound
''' callers, and the fixed Guid with the ProgId gives COM clients a stable identity for the class.
''' </summary>
<ProgId("ATVDataServer.clsPrintNode")> _
<ClassInterface(ClassInterfaceType.AutoDual), Guid("EE916352-94F2-11D2-89F9-00E029078590")> _
Public Class clsPrintNode
    Implements IclsPrintNode

    'local variable(s) to hold property value(s)
    Private mvarNode As String 'local copy
    Private mvarCategory As String 'local copy
    Private mvarPage As Integer 'local copy
    Private mvarSection As Integer 'local copy
    Private mvarTitle As String 'local copy
    Private mvarHeading As Boolean 'local copy
    Private mvarForm As String 'local copy
    Private mvarContainer As String 'local copy
    ''' <summary>
    ''' Enabled starts False, but clsPrintNodes.Add sets it to True on each node it creates.
    ''' </summary>
    Private mvarEnabled As Boolean
    ''' <summary>
    ''' Dim at class level declares a Private field, like its neighbours; Visible starts False and
    ''' clsPrintNodes.Add leaves it unset.
    ''' </summary>
    Dim mvarVisible As Boolean
    Private mvarLeftMargin As Integer
    Private mvarTopMargin As Integer
    ''' <summary>
    ''' Stays 0 until set; clsPrintNodes.Add copies its fScale argument here.
    ''' </summary>
    Private mvarScale As Single
    ''' <summary>
    ''' Repeat, like mvarNode, is not set by clsPrintNodes.Add, so both stay Nothing until a caller
    ''' assigns them.
    ''' </summary>
    Private mvarRepeat As String

    Public Property fScale() As Single Implements IclsPrintNode.fScale
        Get
            fScale = mvarScale
        End Get
        Set(ByVal Value As Single)
            mvarScale = Value
        End Set
    End Property

    Public Property TopMargin() As Integer Implements IclsPrintNode.TopMargin
        Get
            TopMargin = mvarTopMargin
        End Get
        Set(ByVal Value As Integer)
            mvarTopMargin = Value
        End Set
    End Property

    Public Property LeftMargin() As Integer Implements IclsPrintNode.LeftMargin
        Get
            LeftMargin = mvarLeftMargin
        End Get
        Set(ByVal Value As Integer)
            mvarLeftMargin = Value
        End Set
    End Property

    Public Property Enabled() As Boolean Implements IclsPrintNode.Enabled
        Get
            Enabled = mvarEnabled
        End Get
        Set(ByVal Value As Boolean)
            mvarEnabled = Value
        End Set
    End Property

    Public Property Visible() As Boolean Implements IclsPrintNode.Visible
        Get
            Visible = mvarVisible
        End Get
        Set(ByVal Value As Boolean)
            mvarVisible = Value
        End Set
    End Property

    Public Property Container() As String Implements IclsPrintNode.Container
        Get
            Container = mvarContainer
        End Get
        Set(ByVal Value As String)
            mvarContainer = Value
        End Set
    End Property

    Public Property Form() As String Implements IclsPrintNode.Form
        Get
            Form = mvarForm
        End Get
        Set(ByVal Value As String)
            mvarForm = Value
        End Set
    End Property

    Public Property Heading() As Boolean Implements IclsPrintNode.Heading
        Get
            Heading = mvarHeading
        End Get
        Set(ByVal Value As Boolean)
            mvarHeading = Value
        End Set
    End Property

    Public Property Title() As String Implements IclsPrintNode.Title
        Get
            Title = mvarTitle
        End Get
        Set(ByVal Value As String)
            mvarTitle = Value
        End Set
    End Property

    Public Property Section() As Integer Implements IclsPrintNode.Section
        Get
            Section = mvarSection
        End Get
        Set(ByVal Value As Integer)
            mvarSection = Value
        End Set
    End Property

    Public Property Page() As Integer Implements IclsPrintNode.Page
        Get
            Page = mvarPage
        End Get
        Set(ByVal Value As Integer)
            mvarPage = Value
        End Set
    End Property

    Public Property Category() As String Implements IclsPrintNode.Category
        Get
            Category = mvarCategory
        End Get
        Set(ByVal Value As String)
            mvarCategory = Value
        End Set
    End Property


    Public Property Repeat() As String Implements IclsPrintNode.Repeat
        Get
            Repeat = mvarRepeat
        End Get
        Set(ByVal Value As String)
            mvarRepeat = Value
        End Set
    End Property


    Public Property Node() As String Implements IclsPrintNode.Node
        Get
            Node = mvarNode
        End Get
        Set(ByVal Value As String)
            mvarNode = Value
        End Set
    End Property

    ''' <summary>
    ''' Friend, so code outside this assembly cannot create a node with New; clsPrintNodes.Add is
    ''' how the shown code makes them.
    ''' </summary>
    Friend Sub New()
    End Sub

End Class
