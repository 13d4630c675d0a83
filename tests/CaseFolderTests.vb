Imports System.IO
Imports ATVDataServer

' Base of the tests that write case and input files: each test gets a folder of its own, removed
' afterwards, and services started in the host's language.
Public MustInherit Class CaseFolderTests
    Implements IDisposable

    Protected ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "cases" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(mFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mFolder, True)
    End Sub

    Protected Shared Function NewService() As ATVService
        Dim service As New ATVService()
        service.Language = 1
        Return service
    End Function

End Class
