' Stand-in for the outside library ATVINTERFACESLib (the ATV object type library): its object
' class ATVObject; written from this project's callers. The interfaces of that library are in
' ATVInterfacesVB.vb.

Imports System.Xml.Linq

Namespace ATVINTERFACESLib

    ' Base of the objects an application holds in its Objects collection (thermo info, properties-package
    ' properties, tube layout, exchanger structure, recap). It keeps named properties and its
    ' XML text.
    Public Class ATVObject
        Implements ATVINTERFACESLib.IATVObject, ATVINTERFACESLib.ATVPersistence

        Private ReadOnly mProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private mXML As String = String.Empty

        ' Value of a named property; Nothing when it was never set.
        Public Overridable Function GetProperty(ByVal Name As String) As Object Implements ATVINTERFACESLib.IATVObject.GetProperty
            Dim value As Object = Nothing
            mProperties.TryGetValue(Name, value)
            Return value
        End Function

        Public Overridable Sub SetProperty(ByVal Name As String, ByVal Value As Object) Implements ATVINTERFACESLib.IATVObject.SetProperty
            mProperties(Name) = Value
        End Sub

        ' True when the object holds all the data it needs.
        Public Overridable ReadOnly Property IsComplete() As Boolean
            Get
                Return True
            End Get
        End Property

        ' Takes the object's XML text back; its <Property Name="...">value</Property> elements
        ' become the named properties again (as text).
        Public Overridable Sub LoadFromXMLString(ByVal XMLString As String) Implements ATVINTERFACESLib.IATVPersistence.LoadFromXMLString
            mXML = If(XMLString, String.Empty)
            mProperties.Clear()
            Dim root As XElement = ParseXML(mXML)
            If root Is Nothing Then Exit Sub
            For Each prop As XElement In root.Elements("Property")
                mProperties(CStr(prop.Attribute("Name"))) = prop.Value
            Next
        End Sub

        ' The XML text last loaded, with the named properties written into it, so that an object
        ' loaded from this text holds the same properties.
        Public Overridable Function SaveToXMLString() As String Implements ATVINTERFACESLib.IATVPersistence.SaveToXMLString
            If mProperties.Count = 0 Then Return mXML
            Dim root As XElement = If(mXML = "", New XElement("ATVObject"), ParseXML(mXML))
            If root Is Nothing Then Return mXML
            root.Elements("Property").Remove()
            For Each prop As KeyValuePair(Of String, Object) In mProperties
                root.Add(New XElement("Property", New XAttribute("Name", prop.Key), CStr(prop.Value)))
            Next
            Return root.ToString(SaveOptions.DisableFormatting)
        End Function

        Private Shared Function ParseXML(ByVal text As String) As XElement
            Try
                Return XElement.Parse(text)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
