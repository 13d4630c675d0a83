' Keeps a COM-exposed, name-sorted collection of ATVArray objects that can be looked up by
' variable name or by alias. Add builds an ATVArray or ATVSplitArray, sizes it and seeds each
' element's data source from the application name before filing it under VName. Item tries the
' name first, then falls back to an alias index built on first use from each member's
' semicolon-separated Alias_Renamed. An alias hit switches the member's current set or stream to
' that alias's position. Loading routes each array element through Item, and saving writes only
' arrays with a non-empty size under one root that carries ArrayType.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ATVInterfacesVB


<ProgId("ATVDataServer.ATVArrays"), Guid("EE916350-94F2-11D2-89F9-00E029078590"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(IATVArrays))> _
Public Class ATVArrays
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVArrays

    'local variable(s) to hold property value(s)
    Private mCol As SortedList(Of String, ATVArray)

    ''' <summary>
    ''' Maps each alias to its owning array. It is filled only when empty and an Item lookup misses
    ''' mCol, and only Remove trims it, so arrays added after it is filled cannot be found by alias.
    ''' </summary>
    Private mAliasCol As SortedList(Of String, ATVArray)
    ''' <summary>
    ''' Written into the root type attribute and copied onto every array that SaveToXMLString
    ''' writes.
    ''' </summary>
    Private m_Type As String    'Temp variable to keep Arrays type
    Public Finalized As Boolean = False

#Region " IATVArrays Methods "

    Public Function Add(ByVal pApp As IATVApp, ByVal szValue As String, ByVal nSize As Integer, ByVal VName As String, ByVal VType As String, ByVal Category As Short, Optional ByVal Uom As String = "", Optional ByVal Required As Boolean = False, Optional ByVal HelpID As Short = 0) As IATVArray Implements IATVArrays.Add
        'create a new object
        Dim objNewMember As ATVArray
        objNewMember = New ATVArray
        ' CType to ATVApp requires pApp to be that concrete class, otherwise an
        ' InvalidCastException is thrown.
        If modSplitArrayUtils.IsSplitArray(CType(pApp, ATVApp), VName) Then objNewMember = New ATVSplitArray
        Dim i As Short

        'set the properties passed into the method
        With objNewMember
            ' CShort throws OverflowException above 32767, and a size of zero or less gives an
            ' empty array.
            If nSize > 0 Then
                .SetSize(CShort(nSize), szValue, True)
            Else
                .SetSize(0, "", True)
            End If
            .Uom = Uom
            .VType = VType
            .VName = VName
            .Required = Required
            .Category = Category
            .HelpID = HelpID
            .App = pApp
            ' Sized arrays seed elements 1 to nSize, while an empty array seeds slot 0. The six
            ' listed applications start with ATVSourceNone and all others with ATVSourceDefault.
            If nSize > 0 Then
                For i = 1 To CShort(nSize)
                    Select Case pApp.Name
                        Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                            .Source(i) = ATVDataSource.ATVSourceNone
                        Case Else
                            .Source(i) = ATVDataSource.ATVSourceDefault
                    End Select
                Next
            Else
                Select Case pApp.Name
                    Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                        .Source(0) = ATVDataSource.ATVSourceNone
                    Case Else
                        .Source(0) = ATVDataSource.ATVSourceDefault
                End Select
            End If
        End With
        ' The comparer is case-insensitive, so adding "TEMP" after "Temp" throws ArgumentException
        ' after the member has already been built.
        mCol.Add(VName, objNewMember)

        'return the object created
        Add = objNewMember
        objNewMember = Nothing
    End Function

    Default Public ReadOnly Property Item(ByVal vntIndexKey As String) As IATVArray Implements IATVArrays.Item
        Get
            Dim objArray As IATVArray = Nothing
            Dim objMember As ATVArray
            Dim nAliases As Integer
            Dim n As Integer
            Dim sAliases() As String

            If vntIndexKey Is Nothing Then Return Nothing

            If mCol.ContainsKey(vntIndexKey) Then
                objArray = mCol(vntIndexKey)
            Else
                ' A repeated alias, whether within one member or across members, makes
                ' SortedList.Add throw. Aliases are stored untrimmed, while the match below
                ' compares trimmed parts.
                If mAliasCol.Count = 0 Then
                    For Each objMember In mCol.Values
                        If Len(objMember.Alias_Renamed) > 0 Then
                            sAliases = Split(objMember.Alias_Renamed, ";")
                            For n = LBound(sAliases) To UBound(sAliases)
                                mAliasCol.Add(sAliases(n), objMember)
                            Next
                        End If
                    Next
                End If
                If mAliasCol.Count = 0 Then Return Nothing

                If mAliasCol.ContainsKey(vntIndexKey) Then
                    objMember = mAliasCol(vntIndexKey)
                    ' This is a case-insensitive substring test on the whole alias list.
                    If InStr(UCase(objMember.Alias_Renamed), UCase(vntIndexKey)) <> 0 Then
                        objArray = objMember
                        sAliases = Split(objMember.Alias_Renamed, ";")
                        ' For example, "IN;OUT" gives 2.
                        nAliases = UBound(sAliases) - LBound(sAliases) + 1
                        For n = LBound(sAliases) To UBound(sAliases)
                            ' With the key "out" against "IN;OUT", n is 1. CurrentStream becomes 2
                            ' if the member has more than one stream, otherwise CurrentSet becomes
                            ' 2, and aliasing is turned on with count 2.
                            If StrComp(Trim(sAliases(n)), vntIndexKey, CompareMethod.Text) = 0 Then
                                If objMember.Streams > 1 Then
                                    objMember.CurrentStream = CShort(n + 1)
                                Else
                                    objMember.CurrentSet = CShort(n + 1)
                                End If
                                objMember.SetAliasing(True, nAliases)
                                Exit For
                            End If
                        Next
                        ' Alias hits return here so that the reset below applies only to direct
                        ' name hits.
                        Return objArray
                    End If
                Else
                    Return Nothing
                End If
            End If
            nAliases = 0
            ' A direct name hit turns aliasing off with a count of zero.
            objArray.SetAliasing(False, nAliases)
            Return objArray
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements IATVArrays.Count
        Get
            Return mCol.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IATVArrays.GetEnumerator
        ' Enumerates the ATVArray values in case-insensitive key order.
        Return mCol.Values.GetEnumerator
    End Function

    Public Property ArrayType() As String Implements IATVArrays.ArrayType
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    Public Sub Remove(ByRef vntIndexKey As String) Implements IATVArrays.Remove
        ' Aliases are stripped only once the alias index exists. In that case a missing key throws
        ' KeyNotFoundException on the next line, whereas with no index the final Remove simply
        ' ignores it.
        If mAliasCol.Count > 0 Then
            Dim objMember As ATVArray = mCol(vntIndexKey)
            If Len(objMember.Alias_Renamed) > 0 Then
                Dim n As Integer
                Dim sAliases() As String = Split(objMember.Alias_Renamed, ";")
                For n = LBound(sAliases) To UBound(sAliases)
                    mAliasCol.Remove(sAliases(n))
                Next
            End If
            objMember = Nothing
        End If
        mCol.Remove(vntIndexKey)
    End Sub

    Private Sub LoadFromXMLString(ByVal XMLString As String) Implements ATVINTERFACESLib.IATVPersistence.LoadFromXMLString
        Dim xArrays As XElement = XElement.Parse(XMLString)
        Dim xArray As XElement
        Dim objArray As ATVArray

        ' Only "array" children are read. Each is resolved through Item, so alias names also
        ' select a set or stream, and unknown names are skipped. An element without a name
        ' attribute throws NullReferenceException.
        For Each xArray In xArrays.Nodes.OfType(Of XElement)()
            Select Case xArray.Name
                Case "array"
                    objArray = CType(Me.Item(xArray.Attribute("name").Value), ATVArray)
                    If objArray IsNot Nothing Then objArray.LoadFromXElement(xArray)
            End Select
        Next
    End Sub

    Private Function SaveToXMLString() As String Implements ATVINTERFACESLib.IATVPersistence.SaveToXMLString
        Dim objArray As ATVArray
        Dim objPersist As ATVINTERFACESLib.ATVPersistence
        Dim sXML As String = "<arrays type=""" & m_Type & """>"
        Dim nSize As Short

        For Each objArray In mCol.Values
            ' Each array is taken out of aliasing before its non-empty size is read. Arrays whose
            ' non-empty size is zero are left out of the XML.
            objArray.SetAliasing(False, 0)
            nSize = objArray.GetNonEmptySize()
            If nSize <> 0 Then
                objArray.ArrayType = m_Type
                objPersist = objArray
                sXML &= CType(objPersist, ATVINTERFACESLib.IATVPersistence).SaveToXMLString()
            End If
        Next
        sXML &= "</arrays>"
        Return sXML
    End Function

#End Region

#Region "Private methods: Other"

    Private Sub Class_Initialize_Renamed()
        ' Both maps use ordinal case-insensitive keys, which governs duplicate detection, lookups
        ' and enumeration order.
        mCol = New SortedList(Of String, ATVArray)(StringComparer.OrdinalIgnoreCase)
        mAliasCol = New SortedList(Of String, ATVArray)(StringComparer.OrdinalIgnoreCase)
    End Sub

    Friend Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mCol = Nothing
        mAliasCol = Nothing
    End Sub

#End Region


End Class
