' Holds a case-insensitive, key-sorted set of ATVScalar values keyed by variable name, built
' through Add and looked up by name or, failing that, by alias. The same set serves callers
' through IATVScalars and persistence through ATVPersistence. SaveToXMLString writes a scalars
' element tagged with ScalarType that wraps each scalar's own XML in key order. LoadFromXMLString
' only updates scalars that already exist, matched by name, so Add must fill the set before a
' load.
Option Strict Off
Option Explicit On
Imports ATVInterfacesVB
Imports System.Xml.Linq
Imports ATVINTERFACESLib
Imports System.Runtime.InteropServices

<ProgId("ATVDataServer.ATVScalars"), _
 Guid("EE91634E-94F2-11D2-89F9-00E029078590"), _
 ClassInterface(ClassInterfaceType.None), _
 ComDefaultInterface(GetType(ATVInterfacesVB.IATVScalars))>
    Public Class ATVScalars
    Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVScalars
    ''' <summary>
    ''' Keys compare with OrdinalIgnoreCase, set in Class_Initialize_Renamed, so "Flow" and "FLOW"
    ''' name the same entry, and enumeration follows that ordering.
    ''' </summary>
    Private mCol As System.Collections.Generic.SortedList(Of String, ATVScalar)

    Public Function Add(ByVal pApp As IATVApp, ByVal szValue As String, ByVal VName As String, ByVal VType As String, ByVal Category As Short, Optional ByVal Uom As String = "", Optional ByVal Required As Boolean = False, Optional ByVal HelpID As Short = 0) As IATVScalar Implements IATVScalars.Add
        Dim pScalar As New ATVScalar
        With pScalar
            .Uom = Uom
            .VType = VType
            .Vname = VName
            .Required = Required
            .SetField(szValue)
            .InitialValue = szValue
            .Category = Category
            .HelpID = HelpID
            .App = pApp
            ' The app name picks the data source. Each listed name marks the scalar as local, and
            ' any other name marks it as transfer. pApp must not be Nothing here.
            Select Case pApp.Name
                Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "Teams", "CoilWound"
                    .Source = ATVDataSource.eATVLocal
                Case Else
                    .Source = ATVDataSource.eATVTransfer
            End Select
        End With
        ' SortedList.Add throws ArgumentException when the name is already present, including a
        ' case-only difference. The scalar has been fully built by then but is not stored.
        mCol.Add(VName, pScalar)
        Add = pScalar
        pScalar = Nothing
    End Function
    Default Public ReadOnly Property Item(ByVal vntIndexKey As String) As IATVScalar Implements IATVScalars.Item
        Get
            If mCol.ContainsKey(vntIndexKey) Then
                Return mCol(vntIndexKey)
            Else
                'Look for Aliases
                Dim tmpVal As ATVScalar
                For Each tmpVal In mCol.Values
                    ' The fallback is a case-insensitive substring test of the key inside the
                    ' alias, and the first hit in key order wins. For example, key "TEMP" matches
                    ' alias "OUTLETTEMP". InStr returns 0 when there is no hit, which converts to
                    ' False.
                    If InStr(UCase(tmpVal.Alias_Renamed), UCase(vntIndexKey)) Then
                        Return tmpVal
                    End If
                Next
            End If
            Return Nothing
        End Get

    End Property

    Public ReadOnly Property Count() As Integer Implements IATVScalars.Count
        Get
            Count = mCol.Count
        End Get
    End Property

    Public Function GetEnumerator() As Collections.IEnumerator Implements IATVScalars.GetEnumerator
        Return mCol.Values.GetEnumerator
    End Function
    Public Property ScalarType() As String Implements ATVInterfacesVB.IATVScalars.ScalarType
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    Public Sub Remove(ByRef vntIndexKey As String) Implements IATVScalars.Remove
        mCol.Remove(vntIndexKey)
    End Sub

    Public Function Contains(ByVal key As String) As Boolean Implements IATVScalars.Contains
        Return mCol.ContainsKey(key)
    End Function

    Private Sub ATVINTERFACESLib_IATVPersistence_LoadFromXMLString(ByVal XMLString As String) Implements ATVINTERFACESLib.IATVPersistence.LoadFromXMLString
        Dim pNode As XElement
        Dim pScalarNode As XElement = XElement.Parse(XMLString)
        Dim pPerst As ATVINTERFACESLib.ATVPersistence
        ' Only direct child elements named scalar are used, and any other element is ignored.
        For Each pNode In pScalarNode.Nodes.OfType(Of XElement)()
            Select Case pNode.Name
                Case "scalar"
                    ' Lookup goes through Item, so a saved name with no exact key can still load
                    ' into a scalar whose alias contains it. Names with no match are skipped.
                    pPerst = Item(pNode.Attribute("name").Value)
                    If Not pPerst Is Nothing Then
                        CType(pPerst, ATVScalar).LoadFromXElement(pNode)
                    End If
            End Select
        Next
    End Sub

    Private Function ATVINTERFACESLib_IATVPersistence_SaveToXMLString() As String Implements ATVINTERFACESLib.IATVPersistence.SaveToXMLString
        Dim tmp As String
        tmp = "<scalars type=""" & m_Type & """>"
        Dim pVal As ATVScalar
        Dim pPerst As ATVINTERFACESLib.ATVPersistence
        For Each pVal In mCol.Values
            ' Each scalar is stamped with the collection's type before it serializes itself, so
            ' its XML carries the same type as the wrapper.
            pVal.ScalarType = m_Type
            pPerst = pVal
            tmp = tmp & pPerst.SaveToXMLString
        Next
        tmp = tmp & "</scalars>"

        ATVINTERFACESLib_IATVPersistence_SaveToXMLString = tmp
    End Function
    Private Sub Class_Initialize_Renamed()
        mCol = New Generic.SortedList(Of String, ATVScalar)(StringComparer.OrdinalIgnoreCase)

    End Sub
    ''' <summary>
    ''' Because the constructor is Friend, only code in this assembly can create instances directly.
    ''' </summary>
    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Public Finalized As Boolean = False
    Private Sub Class_Terminate_Renamed()
        mCol = Nothing

    End Sub
    Dim m_Type As String
End Class
