' Stand-in for the outside library BJDFile_NET (the drawing document file, .BFD); written from
' this project's callers. A document is a set of named drawings ("<APP>_<drawing>", e.g.
' "TEAMS_Setting plan"), one file for all programs of a case. The file is text of this own layout:
'   BFD 1                        first line, the signature
'   [Drawing] <name>             starts a drawing
'   <line> ...                   the drawing's data, one entity a line, kept as written
' The engines write it after a run; saving a case writes each program's drawings into it.

Imports System.IO

Namespace BJDFile_NET

    ' A drawing document: a set of named drawings that can be drawn in a window, exported to DXF
    ' and saved.
    Public Class BJDFile

        Private Const Signature As String = "BFD 1"
        Private Const DrawingTag As String = "[Drawing] "

        Private ReadOnly mNames As New List(Of String)
        Private ReadOnly mDrawings As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        ' Opens the document at path: all its drawings.
        Public Sub OpenDocument(ByVal path As String)
            Load(path, String.Empty)
        End Sub

        ' Opens the document at path for the given application (its drawings only); False when
        ' the file cannot be read or holds no drawing of that application.
        Public Function OpenDocumentEx(ByVal path As String, ByVal appName As String) As Boolean
            Return Load(path, appName.ToUpperInvariant() & "_") AndAlso mNames.Count > 0
        End Function

        ' Saves the document to path. Drawings of other names already in the file stay, so the
        ' programs of one case can save into the same file one after another.
        Public Sub SaveDocument(ByVal path As String)
            Dim other As New BJDFile
            If File.Exists(path) Then other.Load(path, String.Empty)
            For Each name As String In mNames
                other.SetDrawing(name, mDrawings(name))
            Next
            Using writer As New StreamWriter(path, False)
                writer.WriteLine(Signature)
                For Each name As String In other.mNames
                    writer.WriteLine(DrawingTag & name)
                    For Each line As String In other.mDrawings(name)
                        writer.WriteLine(line)
                    Next
                Next
            End Using
        End Sub

        ' Size of the document's data in characters; 0 when there is nothing to save.
        Public Function GetDocumentSize() As Integer
            Dim size As Integer = 0
            For Each name As String In mNames
                size += name.Length
                For Each line As String In mDrawings(name)
                    size += line.Length
                Next
            Next
            Return size
        End Function

        ' Number of drawings in the document.
        Public Function GetSize() As Integer
            Return mNames.Count
        End Function

        ' Name of the drawing at index (0-based).
        Public Function GetName(ByVal index As Integer) As String
            Return mNames(index)
        End Function

        ' Draws the named drawing in the window hWnd. No renderer here: nothing is drawn.
        Public Sub OnDraw(ByVal hWnd As Integer, ByVal drawingName As String)
        End Sub

        ' Writes the named drawing to a DXF file; False on failure.
        Public Function Export2DXF(ByVal drawingName As String, ByVal fileName As String) As Boolean
            Return False
        End Function

        ' Reads the drawings whose names start with prefix ("" = all); False when the file is
        ' missing or lacks the signature.
        Private Function Load(ByVal path As String, ByVal prefix As String) As Boolean
            mNames.Clear()
            mDrawings.Clear()
            If Not File.Exists(path) Then Return False
            Dim lines As String() = File.ReadAllLines(path)
            If lines.Length = 0 OrElse lines(0) <> Signature Then Return False
            Dim current As List(Of String) = Nothing
            For i As Integer = 1 To lines.Length - 1
                Dim line As String = lines(i)
                If line.StartsWith(DrawingTag) Then
                    Dim name As String = line.Substring(DrawingTag.Length)
                    current = Nothing
                    If name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                        current = New List(Of String)
                        SetDrawing(name, current)
                    End If
                ElseIf current IsNot Nothing Then
                    current.Add(line)
                End If
            Next
            Return True
        End Function

        Private Sub SetDrawing(ByVal name As String, ByVal data As List(Of String))
            If Not mDrawings.ContainsKey(name) Then mNames.Add(name)
            mDrawings(name) = data
        End Sub

    End Class

End Namespace
