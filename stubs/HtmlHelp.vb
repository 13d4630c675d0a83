' Stand-in for the outside library HtmlHelp (BelneLia.HtmlHelp.HelpIntegration, the help viewer
' integration); written from this project's callers.

Namespace BelneLia.HtmlHelp.HelpIntegration

    ' Help viewer supplied by the host and set on the service.
    Public Interface IHtmlHelpHelper

        ' Shows the help page at the given address (an address with an optional "#cshid=" topic).
        Sub HtmlHelpDisplayF1Link(ByVal link As String)

    End Interface

End Namespace
