''' <summary>
''' Holds one record of six values, a Name, DataType and VarCategory plus a GvalName, GvalNumber and
''' GvalUom, which colFileConv.Add sets in a single call; each property is a plain get and set over
''' its own private field, with no checks or conversion.
''' </summary>
Friend Class clsFileConv
    Private mvarName As String
    Private mvarDataType As String
    Private mvarVarCategory As String
    Private mvarGvalName As String
    ''' <summary>
    ''' The two Integer fields start at 0 and the four String fields at Nothing until
    ''' colFileConv.Add or a caller assigns them.
    ''' </summary>
    Private mvarGvalNumber As Integer
    Private mvarGvalUOM As Integer

    Public Property GvalUom() As Integer
        Get
            GvalUom = mvarGvalUOM
        End Get
        Set(ByVal Value As Integer)
            mvarGvalUOM = Value
        End Set
    End Property

    Public Property GvalNumber() As Integer
        Get
            GvalNumber = mvarGvalNumber
        End Get
        Set(ByVal Value As Integer)
            mvarGvalNumber = Value
        End Set
    End Property

    Public Property GvalName() As String
        Get
            GvalName = mvarGvalName
        End Get
        Set(ByVal Value As String)
            mvarGvalName = Value
        End Set
    End Property

    Public Property VarCategory() As String
        Get
            VarCategory = mvarVarCategory
        End Get
        Set(ByVal Value As String)
            mvarVarCategory = Value
        End Set
    End Property

    Public Property DataType() As String
        Get
            DataType = mvarDataType
        End Get
        Set(ByVal Value As String)
            mvarDataType = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property
End Class
