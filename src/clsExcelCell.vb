Imports System.Runtime.InteropServices

''' <summary>
''' Excel cell containing information of variables of type of matrix(R/W or R) , list(R/W) or chemical(R/W).
''' - Matrix: R/W or R type matrix variables.
'''           R type array must have a primary variable to get the element Count. After then the matrix
'''           will be read element by element and set to the respective cell. Currently R type matrix
'''           is available for HTFS Exchanger.
'''
''' - List: X-axis variable. Consider X axis variables as list variables and therefore can be considered as
'''         list variables.
'''         List variables which intersect Aspen HYSYS variables which has elemental values (Such variables
'''         are identified in ATVLIST as NOT STRUCTUREDOUTPUTS. ).
'''         If List variable contains elemental values then it is considered as Matrix variable in Aspen HYSYS
'''
''' - Chemical: Also X-axis like List variables can contains variables of chemical type (e.g. Stream variables).
'''             In order to store values of Chemical variables to Excel specific column array should be mapped to ATV variable.
'''             See more information on ATVExcelMap object which contains information's about Column array attibute.
'''
''' Summary of Matrix, List, Chemical:
'''
''' As said above List and Chemical type variables with elemental values are considered as Matrix type variables in Aspen HYSYS. If List or
''' Chemical type variable does not contain any elemental values then it can be considered as list variable. Proper values will be written or read
''' to or from Excel. Chemical type variable should be mapped with specific Column array attribute in ATVExcelMap in order to be present in
''' the Excel. Such restriction not applied to List type variables.
'''
''' How to know which type of the variable? (Matrix, List, Chemcial or one of them combined)
'''     - After Then Variable is considered as MATRIX when in ATVExcelMap  ATVVALUESTORE selected and MatrixType is selected as one of them
''' Note! Only HTFS Exchanger supports Read only Matrices then writing only Matrices is not available.
''' </summary>
''' <remarks></remarks>
Friend Class clsExcelCell
    Implements IDisposable
    '''<summary>
    ''' Enumerator which can have a value of MATRIX, LIST or CHEMICAL.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarDisplayType As Integer

    '''<summary>
    ''' Element of matrix.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarElement As Integer

    '''<summary>
    ''' Excel cell to which a value should be written or read from.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarXlCell As Object

    '''<summary>
    ''' Name of excel cell.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarName As String

    '''<summary>
    ''' Comment of composite unit (e.g. kW/m).
    ''' </summary>
    ''' <remarks></remarks>
    Private mCompositeUnitComment As String

    '''<summary>
    ''' Element start of variable
    ''' </summary>
    ''' <remarks></remarks>
    Private mElementStart As Integer

    '''<summary>
    ''' Element end of varible
    ''' </summary>
    ''' <remarks></remarks>
    Private mElementEnd As Integer

    '''<summary>
    ''' A list of strings which are value of LabelArray
    ''' </summary>
    ''' <remarks></remarks>
    Private mLabelArrayList As List(Of String)
    ''' <summary>
    ''' Every property of this class is a plain field read/write with no validation.
    ''' </summary>
    Public Property Name() As String
        Get
            Name = mvarName
        End Get
        Set(ByVal Value As String)
            mvarName = Value
        End Set
    End Property

    ''' <summary>
    ''' Late-bound Object so any Excel cell or Range can be held. Dispose releases it only when its
    ''' type name is "Cell" or "Range".
    ''' </summary>
    Public Property xlCell() As Object
        Get
            xlCell = mvarXlCell
        End Get
        Set(ByVal Value As Object)
            mvarXlCell = Value
        End Set
    End Property

    ''' <summary>
    ''' Per Add's documentation this is the matrix element, or for a List variable the ArrayList
    ''' index + 2.
    ''' </summary>
    Public Property Element() As Integer
        Get
            Element = mvarElement
        End Get
        Set(Value As Integer)
            mvarElement = Value
        End Set
    End Property

    ''' <summary>
    ''' Zero when Add is called without elemStart.
    ''' </summary>
    Public Property ElementStart() As Integer
        Get
            ElementStart = mElementStart
        End Get
        Set(ByVal Value As Integer)
            mElementStart = Value
        End Set
    End Property


    ''' <summary>
    ''' Zero when Add is called without elemEnd.
    ''' </summary>
    Public Property ElementEnd() As Integer
        Get
            ElementEnd = mElementEnd
        End Get
        Set(ByVal Value As Integer)
            mElementEnd = Value
        End Set
    End Property


    ''' <summary>
    ''' Plain Integer, so no check limits it to the MATRIX, LIST or CHEMICAL values.
    ''' </summary>
    Public Property DisplayType() As Integer
        Get
            DisplayType = mvarDisplayType
        End Get
        Set(Value As Integer)
            mvarDisplayType = Value
        End Set
    End Property

    '''<summary>
    ''' Legend colour of a drawing placed in this cell.
    ''' </summary>
    Public Property DrawingColor As Integer

    '''<summary>
    ''' Comment to read or write from CompositeUint
    ''' </summary>
    Public Property CompositeUnitComment As String
        Get
            ' Stays Nothing, not "", when Add receives an empty comment.
            Return mCompositeUnitComment
        End Get
        Set(value As String)
            mCompositeUnitComment = value
        End Set
    End Property

    '''<summary>
    ''' A list of strings which are value of LabelArray
    ''' </summary>
    Public Property LabelArrayList As List(Of String)
        Get
            ' May be Nothing. Add stores the caller's list reference, so later changes to that
            ' list show up here.
            Return mLabelArrayList
        End Get
        Set(value As List(Of String))
            mLabelArrayList = value
        End Set
    End Property

    '''<summary>
    ''' IDisposable Interface
    ''' Disposes clsExcelCell
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Any failure while releasing is swallowed, so Dispose never throws.
        Try
            ' And/Or do not short-circuit, but TypeName(Nothing) returns "Nothing", so an empty
            ' cell is skipped without error.
            If Not xlCell Is Nothing And (TypeName(xlCell) = "Cell" Or TypeName(xlCell) = "Range") Then
                ' Decrements the runtime-callable wrapper's count. Other managed references to the
                ' same wrapper can stop working after this.
                Marshal.ReleaseComObject(xlCell)
            End If
        Catch ex As Exception
        End Try
        ' Cleared even when the release failed. A second Dispose finds Nothing and releases
        ' nothing.
        xlCell = Nothing
    End Sub
End Class
