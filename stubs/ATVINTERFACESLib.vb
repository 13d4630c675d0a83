' Stand-in for the outside library ATVINTERFACESLib (the ATV object type library): its object
' class ATVObject; written from this project's callers. The interfaces of that library are in
' ATVInterfacesVB.vb.

Namespace ATVINTERFACESLib

    ' Base of the objects an application holds in its Objects collection (thermo info, Aspen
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

        Public Overridable Sub LoadFromXMLString(ByVal XMLString As String) Implements ATVINTERFACESLib.IATVPersistence.LoadFromXMLString
            mXML = If(XMLString, String.Empty)
        End Sub

        Public Overridable Function SaveToXMLString() As String Implements ATVINTERFACESLib.IATVPersistence.SaveToXMLString
            Return mXML
        End Function

    End Class

End Namespace
