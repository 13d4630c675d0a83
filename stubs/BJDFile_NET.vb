' Stand-in for the outside library BJDFile_NET (the drawing document file, .BFD); written from
' this project's callers.

Namespace BJDFile_NET

    ' A drawing document: a set of named drawings that can be drawn in a window, exported to DXF
    ' and saved.
    Public Class BJDFile

        ' Opens the document at path.
        Public Sub OpenDocument(ByVal path As String)
        End Sub

        ' Opens the document at path for the given application; False when it cannot be opened.
        Public Function OpenDocumentEx(ByVal path As String, ByVal appName As String) As Boolean
            Return False
        End Function

        ' Saves the document to path.
        Public Sub SaveDocument(ByVal path As String)
        End Sub

        ' Size of the document's data; 0 when there is nothing to save.
        Public Function GetDocumentSize() As Integer
            Return 0
        End Function

        ' Number of drawings in the document.
        Public Function GetSize() As Integer
            Return 0
        End Function

        ' Name of the drawing at index (0-based).
        Public Function GetName(ByVal index As Integer) As String
            Return String.Empty
        End Function

        ' Draws the named drawing in the window hWnd.
        Public Sub OnDraw(ByVal hWnd As Integer, ByVal drawingName As String)
        End Sub

        ' Writes the named drawing to a DXF file; False on failure.
        Public Function Export2DXF(ByVal drawingName As String, ByVal fileName As String) As Boolean
            Return False
        End Function

    End Class

End Namespace
