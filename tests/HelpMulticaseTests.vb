Imports ATVDataServer
Imports BelneLia.HtmlHelp.HelpIntegration

' Help links and script variables go to the host's objects handed in; the multicase mode
' stays behind its key check.
Public Class HelpMulticaseTests

    ''' <summary>
    ''' DisplayHtmlHelpLink hands the viewer the help site's address with "#cshid=" and the topic ID
    ''' appended, or the bare address when the ID is empty. GetScriptVariable passes the name and
    ''' flag to the object set as ApplicationCommands, and returns what that object returns.
    ''' </summary>
    <Fact>
    Public Sub HelpLinksAndScriptVariablesReachTheHostObjects()
        Dim service As New ATVService()
        Dim helper As New HostHelpViewer()
        service.HTMLHelper = helper
        service.UriHtmlHelpSite = "https://help.example/edr.htm"

        service.DisplayHtmlHelpLink("1234")
        Assert.Equal("https://help.example/edr.htm#cshid=1234", helper.Link)
        service.DisplayHtmlHelpLink("")
        Assert.Equal("https://help.example/edr.htm", helper.Link)

        service.ApplicationCommands = New HostScriptScope()
        Assert.Equal("Area:True", service.GetScriptVariable("Area", True))
        service.CleanUp()
    End Sub

    ''' <summary>
    ''' An unaccepted key leaves ParallelRunMode at 0.
    ''' </summary>
    <Fact>
    Public Sub RefusedMulticaseKeyLeavesTheServiceAsItWas()
        Dim service As New ATVService()
        service.SetMulticaseInfo("AspenMulticaseDesign", "any key")
        Assert.Equal(0S, service.ParallelRunMode)
        service.CleanUp()
    End Sub

End Class

Public Class HostHelpViewer
    Implements IHtmlHelpHelper
    ''' <summary>
    ''' Keeps the last link handed over, for the test to read.
    ''' </summary>
    Public Link As String

    Public Sub HtmlHelpDisplayF1Link(ByVal link As String) Implements IHtmlHelpHelper.HtmlHelpDisplayF1Link
        Me.Link = link
    End Sub
End Class

Public Class HostScriptScope
    ''' <summary>
    ''' Returns both arguments joined by a colon, so the test sees that each one arrived.
    ''' </summary>
    Public Function GetScriptVariable(ByVal name As String, ByVal isFunction As Boolean) As Object
        Return name & ":" & isFunction
    End Function
End Class
