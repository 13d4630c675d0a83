Imports ATVDataServer
Imports ATVInterfacesVB

' A case's print nodes come from its <App>_PRINT rows; the host's browser and the
' forms' state decide which are visible and enabled.
Public Class PrintNodesTests

    <Fact>
    Public Sub PrintableNodesFollowTheBrowserAndTheForms()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Teams")
        Dim browser As New HostBrowser()
        browser.Nodes.Add(New HostNode With {.Caption = "frmTeaInput", .Visible = True})
        browser.Nodes.Add(New HostNode With {.Caption = "FRMTEAOUTWARNINGS", .Visible = False})
        app.AddBrowser(browser)

        Dim nodes As IclsPrintNodes = app.GetPrintableNodes()
        Assert.Equal(2, nodes.Count)
        Assert.True(nodes.Item("frmTeaInput.ctlInput").Visible)
        Assert.False(nodes.Item("frmTeaOutWarnings.ctlWarnings").Visible)
        Assert.Equal(0.75F, nodes.Item("frmTeaOutWarnings.ctlWarnings").fScale)
        ' Nodes the host adds without a key are all kept.
        For i As Integer = 1 To 2
            nodes.Add("Results", 2, i, "Extra", False, "frmExtra", "ctlExtra", 1.0F, 0, 0)
        Next
        Assert.Equal(4, nodes.Count)

        ' One container by its key; a whole form, which the browsers follow; enabling waits for
        ' results.
        app.EnablePrintForm("frmTeaInput", "ctlInput", False)
        Assert.False(nodes.Item("frmTeaInput.ctlInput").Enabled)
        app.EnablePrintForm("frmTeaOutWarnings", "", False)
        Assert.False(nodes.Item("frmTeaOutWarnings.ctlWarnings").Enabled)
        Assert.Equal("frmTeaOutWarnings=False", browser.Enabled)
        app.EnablePrintForm("frmTeaOutWarnings", "", True)
        Assert.False(nodes.Item("frmTeaOutWarnings.ctlWarnings").Enabled)
        service.CleanUp()
    End Sub

End Class

' The host's browser as the case calls it: its nodes, and the forms it enables.
Public Class HostBrowser
    Public Nodes As New List(Of HostNode)
    Public Enabled As String = ""

    Public Function GetNodes() As List(Of HostNode)
        Return Nodes
    End Function

    Public Sub EnableControl(ByVal formName As String, Optional ByVal controlName As String = "", Optional ByVal tabIndex As Integer = 0, Optional ByVal value As Boolean = True)
        Enabled = formName & "=" & value
    End Sub
End Class

Public Class HostNode
    Public Property Caption As String
    Public Property Visible As Boolean
End Class
