Imports System.Runtime.InteropServices

''' <summary>
''' Pairs an integer Key with display text. Lists search on Key, which need not equal the item's
''' position in its list.
''' </summary>
<Guid("EE91635A-94F2-11D2-89F9-00E029078590"), ProgId("ATVDataServer.ATVItem"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ATVInterfacesVB.IATVItem))> _
Public Class ATVItem
     Implements ATVInterfacesVB.IATVItem
    
    'local variable(s) to hold property value(s)
    Private mvarItem As String 'local copy
    Private mvarKey As Integer 'local copy
#Region "Properties"
    Public Property Key() As Integer Implements ATVInterfacesVB.IATVItem.Key
        Get

            'used when retrieving value of a property, on the right side of an assignment.

            'Syntax: Debug.Print X.Key

            Key = mvarKey

        End Get
        Set(ByVal Value As Integer)

            'used when assigning a value to the property, on the left side of an assignment.

            'Syntax: X.Key = 5

            mvarKey = Value

        End Set
    End Property


    Public Property Item() As String Implements ATVInterfacesVB.IATVItem.Item
        Get

            'used when retrieving value of a property, on the right side of an assignment.

            'Syntax: Debug.Print X.Item

            Item = mvarItem

        End Get
        Set(ByVal Value As String)

            'used when assigning a value to the property, on the left side of an assignment.

            'Syntax: X.Item = "abc"

            mvarItem = Value

        End Set
    End Property
#End Region

    ''' <summary>
    ''' The constructor is Friend, so code outside this assembly obtains items through ATVList.Add.
    ''' </summary>
    Friend Sub New()
    End Sub

End Class
