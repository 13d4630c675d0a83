' Holds ATVObject wrappers keyed by their VName and persists them as one XML document. Add builds
' each wrapper, sets its fields in an order that keeps status checks from running before the app
' is attached, and registers it under VName. SaveToXMLString concatenates each member's own XML
' inside an objects element. LoadFromXMLString walks the root's child elements, feeds each object
' element to the member of the same name, and creates members for unknown names holding thermo
' info, properties data, plots or recaps. Creating members on load borrows the app of the first
' member, so the collection must already be non-empty then.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ATVInterfacesVB
Imports ATVDB2Exchanger
Imports BelneLia.EDR.ATVThermoInfo
Imports ATVAspenProps
Imports ATVRecapProfile

<ProgId("ATVDataServer.ATVObjects"), ComDefaultInterface(GetType(IATVObjectsVB)), Guid("804C33CB-26A0-4770-8607-DE6CB8D1EADF"), ClassInterface(ClassInterfaceType.None)> _
Public Class ATVObjects
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVObjectsVB
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Keys are VName values under Dictionary's default case-sensitive comparer; ObjectDictionary
    ''' exposes this dictionary directly, so changes made through it bypass Add.
    ''' </summary>
    Private ReadOnly mCol As Dictionary(Of String, IATVObjectVB) = New Dictionary(Of String, IATVObjectVB)
    Private m_Type As String
    'local variable to hold collection
    Public Finalized As Boolean = False '9/26/03
    Public ReadOnly Property ObjectDictionary() As Dictionary(Of String, IATVObjectVB) Implements IATVObjectsVB.ObjectDictionary 'to be used in C#
        Get
            ObjectDictionary = mCol
        End Get
    End Property
    ''' <summary>
    ''' Registering a VName already present makes Dictionary.Add throw ArgumentException after the
    ''' wrapper is built; LoadFromXMLString only calls this for names Item did not find, except
    ''' plots, which are keyed by chart title.
    ''' </summary>
    Public Function Add(ByVal pApp As IATVApp, ByRef szValue As ATVINTERFACESLib.ATVObject, ByVal VName As String, ByVal VType As String, _
                        Optional ByVal Required As Boolean = False, _
                        Optional ByVal HelpID As Short = 0) As IATVObjectVB Implements IATVObjectsVB.Add
        'create a new object
        Dim objNewMember As ATVObject
        objNewMember = New ATVObject

        'set the properties passed into the method
        With objNewMember
            ' Value and Required are set before App, so the Required setter skips its colouring
            ' and CheckStatus while no app is attached.
            .Value = szValue
            .VType = VType
            .VName = VName
            .Required = Required
            .HelpID = HelpID
            .App = pApp
            ' Both branches assign fromOutside, so each member added here starts as fromOutside
            ' rather than the constructor's fromInside; with no controls attached yet, the Source
            ' setter repaints nothing.
            Select Case pApp.Name
                Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                    .Source = ATVDataSource.ATVDataSource_fromOutside
                Case Else
                    .Source = ATVDataSource.ATVDataSource_fromOutside
            End Select
        End With

        'add the object to the collection
        mCol.Add((VName), (objNewMember))

        'return the object created
        Return (objNewMember)
    End Function
    Public ReadOnly Property Item(ByVal vntIndexKey As String) As IATVObjectVB Implements IATVObjectsVB.Item
        'used when referencing an element in the collection
        Get
            ' Unknown keys return Nothing instead of throwing; LoadFromXMLString uses that to tell
            ' existing members from new ones.
            If mCol.ContainsKey(vntIndexKey) Then
                Item = mCol.Item(vntIndexKey)
            Else
                Item = Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        'used when retrieving the number of elements in the
        'collection. Syntax: Debug.Print x.Count
        Get
            Count = mCol.Count()
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates the wrappers, not the keys, in the dictionary's order, which is also the
        ' order SaveToXMLString writes them.
        GetEnumerator = mCol.Values.GetEnumerator
    End Function

    Public Property ObjectType() As String
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    ''' <summary>
    ''' Removing an absent key does nothing, and the removed wrapper is not cleared.
    ''' </summary>
    Public Sub Remove(ByVal vntIndexKey As String) Implements IATVObjectsVB.Remove
        'used when removing an element from the collection
        'Syntax: x.Remove(xyz)
        mCol.Remove(vntIndexKey)
    End Sub

 
    Private Sub LoadFromXMLString(ByVal XMLString As String) Implements ATVINTERFACESLib.IATVPersistence.LoadFromXMLString
        Dim xDoc As New XmlDocument
        Dim rootNode As XmlElement
        Dim objNode As XmlElement
        Dim DBNodes As DBS2NodeList
        Dim DBNode As XmlElement
        Dim ao As ATVINTERFACESLib.ATVPersistence
        Dim ao1 As ATVINTERFACESLib.ATVObject
        Dim propsDoc As New XmlDocument
        Dim propsNode As XmlElement
        Dim propsNodes As DBS2NodeList

        ' Malformed input makes LoadXml throw before any member is touched; only elements named
        ' object in the helper's child list are handled, and all others are skipped.
        xDoc.LoadXml(XMLString)
        rootNode = xDoc.DocumentElement
        With ATVDBSys2CoreclsGlobal_definst
            DBNodes = .getChildElementsByTagName(rootNode, "*", 1)
        End With
        For Each DBNode In DBNodes.NodeList
            Select Case DBNode.Name
                ' An existing member receives the whole object element and unwraps its first child
                ' itself.
                Case "object" : ao = Item(DBNode.GetAttribute("name"))
                    If ao IsNot Nothing Then
                        ao.LoadFromXMLString((DBNode.OuterXml))
                    Else 'New Object
                        ' InStr on the upper-cased name matches THERMO anywhere, e.g. Hot_Thermo;
                        ' the ATVInfoContainer member is registered before it loads the element.
                        If InStr(UCase(DBNode.GetAttribute("name")), "THERMO") Then
                            Dim ThermoInfo As New ATVInfoContainer
                            ' mCol.Values(0) supplies the app, so at least one member must already
                            ' be present.
                            ao = Add((mCol.Values(0)).App, (ThermoInfo), DBNode.GetAttribute("name"), "ATVThermoInfo.ATVInfoContainer")
                            ao.LoadFromXMLString((DBNode.OuterXml))
                        ElseIf DBNode.GetAttribute("name").IndexOf("ASPENPROPERTIES", StringComparison.OrdinalIgnoreCase) >= 0 Then  'suppress the empty APS object loading from old compound xml file.
                            ' A member is created only when the element has at least one child
                            ' element; otherwise nothing is added, and Continue For skips the
                            ' remaining branches in both cases.
                            If String.IsNullOrEmpty(DBNode.OuterXml) = False Then
                                propsDoc.LoadXml((DBNode.OuterXml))
                                propsNode = propsDoc.DocumentElement
                                If propsNode IsNot Nothing Then
                                    propsNodes = ATVDBSys2CoreclsGlobal_definst.getChildElementsByTagName(propsNode, "*", 1)
                                    If propsNodes.Length > 0 Then
                                        ao1 = New ATVAspenProperties
                                        ao = Add(mCol.Values(0).App, ao1, DBNode.GetAttribute("name"), "ATVAspenProps.ATVAspenProperties")
                                        ao.LoadFromXMLString((DBNode.OuterXml))
                                    End If
                                End If
                            End If
                            Continue For
                        Else
                            'plot object needs to be added to be avialable in plot control
                            Dim chartObjNodes As XmlNodeList = DBNode.ChildNodes
                            ' Otherwise the first child node decides: plot, defaultplot and
                            ' userdefaultplot create a plot through COM by ProgID, recap creates
                            ' an ATVRecap, and any other name is ignored.
                            If chartObjNodes.Count > 0 AndAlso ( _
                                (chartObjNodes.Item(0).Name = "plot") = True Or (chartObjNodes.Item(0).Name = "defaultplot") = True Or (chartObjNodes.Item(0).Name = "userdefaultplot") = True) Then
                                Dim ChartXMLDBNode As XmlElement = chartObjNodes.Item(0)
                                Dim ChartObj As Object
                                ChartObj = CreateObject("ATVPlotObject.ATVPlot")
                                If ChartXMLDBNode.Attributes.Count <> 0 Then
                                    ChartObj.Category = ChartXMLDBNode.GetAttribute("category")
                                    ' DefaultPlotCategories is a semicolon list where a category
                                    ' is appended only if InStr finds it nowhere in the list:
                                    ' empty plus A gives A, then B gives A;B, and a second A
                                    ' leaves it unchanged.
                                    If mCol.Values(0).App.DefaultPlotCategories = "" Then mCol.Values(0).App.DefaultPlotCategories = ChartObj.Category Else If InStr(mCol.Values(0).App.DefaultPlotCategories, ChartObj.Category) = 0 Then mCol.Values(0).App.DefaultPlotCategories = mCol.Values(0).App.DefaultPlotCategories & ";" & ChartObj.Category
                                End If
                                ao1 = ChartObj
                                ' Marking these plots Default makes ATVObject.SaveToXMLString skip
                                ' them, so they are not written back.
                                If (chartObjNodes.Item(0).Name = "defaultplot") = True Or (chartObjNodes.Item(0).Name = "userdefaultplot") = True Then
                                    ChartObj.Default = True
                                End If
                                If (chartObjNodes.Item(0).Name = "userdefaultplot") = True Then
                                    ChartObj.User = True
                                    If InStr(mCol.Values(0).App.DefaultPlotCategories, "User default plots") = 0 Then
                                        If mCol.Values(0).App.DefaultPlotCategories = "" Then mCol.Values(0).App.DefaultPlotCategories = "User default plots" Else mCol.Values(0).App.DefaultPlotCategories = mCol.Values(0).App.DefaultPlotCategories & ";User default plots"
                                    End If
                                End If
                                If (chartObjNodes.Item(0).Name = "plot") = True Then
                                    ChartObj.User = True
                                    If InStr(mCol.Values(0).App.DefaultPlotCategories, "User saved plots") = 0 Then
                                        If mCol.Values(0).App.DefaultPlotCategories = "" Then mCol.Values(0).App.DefaultPlotCategories = "User saved plots" Else mCol.Values(0).App.DefaultPlotCategories = mCol.Values(0).App.DefaultPlotCategories & ";User saved plots"
                                    End If
                                End If
                                ao = ChartObj
                                ' The chart is loaded before it is added because its key,
                                ' ChartTitle, comes from the loaded XML; two plots with the same
                                ' title make Add throw.
                                ao.LoadFromXMLString((ChartXMLDBNode.OuterXml)) 'LOAD CHART & DONE
                                Me.Add(mCol.Values(0).App, ao1, ChartObj.ChartTitle, "ATVPlotObject.ATVPlot")
                                ChartObj = Nothing
                            ElseIf chartObjNodes.Item(0).Name = "recap" Then
                                Dim RecapXMLDBNode As XmlElement = chartObjNodes.Item(0)
                                Dim RecapObj As New ATVRecap
                                Dim aoRecap As ATVINTERFACESLib.ATVPersistence
                                ao1 = RecapObj
                                ' Recaps are keyed by the element name and added before loading;
                                ' ATVObject.SaveToXMLString omits recap values, so they are not
                                ' written back either.
                                Me.Add(mCol.Values(0).App, ao1, DBNode.GetAttribute("name"), "ATVRecapProfile.ATVRecap")
                                aoRecap = RecapObj
                                aoRecap.LoadFromXMLString((RecapXMLDBNode.OuterXml))
                                RecapObj = Nothing
                            End If
                        End If
                    End If
            End Select
        Next
    End Sub
    Private Function SaveToXMLString() As String Implements ATVINTERFACESLib.IATVPersistence.SaveToXMLString
        Dim s As String = "<objects>" 'NOT A typo - compatibility with 6.12-6.21 Beta
        Dim ao As ATVINTERFACESLib.ATVPersistence
        Dim o As ATVObject
        ' Each member's XML is appended as is, so members returning an empty string or Nothing
        ' contribute nothing.
        For Each o In mCol.Values
            ao = o
            s = (s & ao.SaveToXMLString)
        Next
        s = s & "</objects>"
        SaveToXMLString = s
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    Private Sub Class_Terminate_Renamed()
        Dim o As ATVObject
        ' Clearing each member drops its value and can mark the app dirty through its controls
        ' before the dictionary is emptied.
        If mCol.Count > 0 Then
            For Each o In mCol.Values
                o.Clear()
            Next
        End If
        mCol.Clear()
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
End Class
