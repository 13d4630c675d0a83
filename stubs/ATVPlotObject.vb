' Stand-in for the outside library ATVPlotObject (the chart object of a case's plots, made through
' CreateObject("ATVPlotObject.ATVPlot")); written from this project's callers. It draws nothing:
' it keeps the chart's title, category and flags, and the chart settings it is given.

Imports System.Xml.Linq

Namespace ATVPlotObject

    ' One chart. Its XML is an element (plot, defaultplot or userdefaultplot) with an optional
    ' category attribute and child elements: title, category and the chart's own settings, which
    ' are kept as given. It saves as <plot> with no attributes, so that the tag can be renamed.
    ' Category, Default, User and ChartTitle are also its named properties (GetProperty).
    <Runtime.InteropServices.ProgId("ATVPlotObject.ATVPlot")>
    Public Class ATVPlot
        Inherits ATVINTERFACESLib.ATVObject

        Private ReadOnly mSettings As New List(Of XElement)

        Public Sub New()
            ChartTitle = ""
            Category = ""
            [Default] = False
            User = False
        End Sub

        Public Property ChartTitle() As String
            Get
                Return CStr(GetProperty("ChartTitle"))
            End Get
            Set(ByVal value As String)
                SetProperty("ChartTitle", value)
            End Set
        End Property

        Public Property Category() As String
            Get
                Return CStr(GetProperty("Category"))
            End Get
            Set(ByVal value As String)
                SetProperty("Category", value)
            End Set
        End Property

        ' True for a plot that comes from the default plot files.
        Public Property [Default]() As Boolean
            Get
                Return CBool(GetProperty("Default"))
            End Get
            Set(ByVal value As Boolean)
                SetProperty("Default", value)
            End Set
        End Property

        ' True for a plot the user made or saved as a default.
        Public Property User() As Boolean
            Get
                Return CBool(GetProperty("User"))
            End Get
            Set(ByVal value As Boolean)
                SetProperty("User", value)
            End Set
        End Property

        Public Overrides Sub LoadFromXMLString(ByVal XMLString As String)
            Dim chart As XElement = XElement.Parse(XMLString)
            If chart.Attribute("category") IsNot Nothing Then Category = chart.Attribute("category").Value
            mSettings.Clear()
            For Each child As XElement In chart.Elements()
                Select Case child.Name.LocalName
                    Case "title" : ChartTitle = child.Value
                    Case "category" : Category = child.Value
                    Case Else : mSettings.Add(New XElement(child))
                End Select
            Next
        End Sub

        Public Overrides Function SaveToXMLString() As String
            Return New XElement("plot", New XElement("title", ChartTitle), New XElement("category", Category), mSettings).ToString(SaveOptions.DisableFormatting)
        End Function

    End Class

End Namespace
