' Stand-in for several small outside libraries, each in its own namespace below:
' ATVDB2Exchanger (XML helpers of the DBS2 exchanger), ATVPropertyImport (PSF file import),
' Interop.SLMErrorDialogLib (licence error dialog), BelneLia.EDR.ATVThermoInfo (thermo package
' container), ATVAspenProps (properties-package object), ATVDBSys2_NET (tube layout exchanger),
' ATVBEXStructure (exchanger structure), ATVRecapProfile (recap object), and the global helpers
' ExceptionHelper and SpecialCharacterHelper; written from this project's callers.

Imports System.Xml
Imports System.Xml.Linq

Namespace ATVDB2Exchanger

    ' XML helpers; the project keeps one shared instance.
    Public Class clsGlobal

        ' Child elements of element whose name is tagName ("*" = any name), searched down to
        ' depth levels (1 = direct children only).
        Public Function getChildElementsByTagName(ByVal element As XmlElement, ByVal tagName As String, ByVal depth As Integer) As ATVInterfacesVB.DBS2NodeList
            Dim found As New List(Of XmlElement)
            If element IsNot Nothing Then CollectElements(element, tagName, depth, found)
            Return New ATVInterfacesVB.DBS2NodeList(found)
        End Function

        Private Shared Sub CollectElements(ByVal element As XmlElement, ByVal tagName As String, ByVal depth As Integer, ByVal found As List(Of XmlElement))
            If depth < 1 Then Return
            For Each child As XmlNode In element.ChildNodes
                Dim childElement As XmlElement = TryCast(child, XmlElement)
                If childElement Is Nothing Then Continue For
                If tagName = "*" OrElse childElement.Name = tagName Then found.Add(childElement)
                CollectElements(childElement, tagName, depth - 1, found)
            Next
        End Sub

    End Class

End Namespace

Namespace ATVPropertyImport

    ' Reads a PSF property file and gives a scanner object over its streams and property sets.
    Public Class PSFImporter

        Private ReadOnly mService As Object

        Public Sub New(ByVal service As Object)
            mService = service
        End Sub

        ' Full path of the PSF file to read.
        Public Property PSFFileName() As String = String.Empty

        ' Scans the file, letting the user pick streams when visible is True; returns the late-bound
        ' scanner (Streams, PropertySets, FileData...), or Nothing when nothing was read.
        Public Function QueryPSF(ByVal streamList As String, ByVal visible As Boolean, ByVal options As String) As Object
            Return Nothing
        End Function

    End Class

End Namespace

Namespace Interop.SLMErrorDialogLib

    ' Dialog that shows a licence error.
    Public Class SLMCommonErrorDialogObject

        Public Overridable Sub Display(ByVal description As String, ByVal source As String)
        End Sub

    End Class

    ' The creatable class of the dialog, as named by one caller.
    Public Class SLMCommonErrorDialogObjectClass
        Inherits SLMCommonErrorDialogObject
    End Class

End Namespace

Namespace BelneLia.EDR.ATVThermoInfo

    ' Holds an application's thermo package data (one per stream).
    Public Class ATVInfoContainer
        Inherits ATVINTERFACESLib.ATVObject

        ' Releases the thermo package before the application is closed.
        Public Sub CleanUp()
        End Sub

    End Class

End Namespace

Namespace ATVAspenProps

    ' An application's properties-package object.
    Public Class ATVAspenProperties
        Inherits ATVINTERFACESLib.ATVObject
    End Class

End Namespace

Namespace ATVDBSys2_NET

    ' Tube layout exchanger object; its "DBS2Exchanger" property is the layout's data group.
    Public Class ATVDBS2Exchanger
        Inherits ATVINTERFACESLib.ATVObject

        Private ReadOnly mGroup As New ATVInterfacesVB._IDataGroup

        Public Overrides Function GetProperty(ByVal Name As String) As Object
            If String.Equals(Name, "DBS2Exchanger", StringComparison.OrdinalIgnoreCase) Then Return mGroup
            Return MyBase.GetProperty(Name)
        End Function

    End Class

End Namespace

Namespace ATVBEXStructure

    ' Exchanger structure object (BEX file name, tube layout XML).
    Public Class engExchanger
        Inherits ATVINTERFACESLib.ATVObject
    End Class

End Namespace

Namespace ATVRecapProfile

    ' Recap object (RecapName, RecapVariables). Its XML is <recap> with one child element per
    ' property, whose value attribute holds the value: <recapname value="..."/>.
    Public Class ATVRecap
        Inherits ATVINTERFACESLib.ATVObject

        Public Overrides Sub LoadFromXMLString(ByVal XMLString As String)
            MyBase.LoadFromXMLString(XMLString)
            For Each child As XElement In XElement.Parse(XMLString).Elements()
                SetProperty(child.Name.LocalName, CStr(child.Attribute("value")))
            Next
        End Sub

    End Class

End Namespace

' Writes exceptions to the program's log.
Public Class ExceptionHelper

    Public Shared Sub Log(ByVal ex As Exception, ByVal product As String, ByVal context As String, ByVal showMessage As Boolean)
    End Sub

End Class

' Conversion of special characters in unit names.
Public Class SpecialCharacterHelper

    ' toDisplay = True turns the stored codes of a unit name into the display characters; False
    ' turns them back into codes. This stand-in returns the text unchanged.
    Public Shared Function ReplaceUnitSpecialCode(ByVal unitText As String, ByVal toDisplay As Boolean) As String
        Return unitText
    End Function

End Class
