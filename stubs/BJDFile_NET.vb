' Stand-in for the outside library BJDFile_NET (the drawing document file, .BFD); written from
' this project's callers. The document is text: each drawing is a block
'   DRAWING <name>
'   LINE x1 y1 x2 y2 | CIRCLE x y r | TEXT x y height text
'   END
' that OnDraw draws in a window and Export2DXF writes as DXF entities. Drawing names start with
' the program ("TEAMS_Setting plan"): one file holds the drawings of all programs of a case, each
' program opens its own and saves them into the file without dropping the others'.

Imports System.Drawing
Imports System.Globalization
Imports System.IO

Namespace BJDFile_NET

    ' A drawing document: a set of named drawings that can be drawn in a window, exported to DXF
    ' and saved.
    Public Class BJDFile

        ' Opens the document at path.
        Public Sub OpenDocument(ByVal path As String)
            mText = File.ReadAllText(path)
        End Sub

        ' Opens the drawings of the given application ("<APP>_" names) of the document at path;
        ' False when the file cannot be read or holds none of them.
        Public Function OpenDocumentEx(ByVal path As String, ByVal appName As String) As Boolean
            mText = ""
            If Not File.Exists(path) Then Return False
            For Each block In Blocks(File.ReadAllText(path))
                If block.Key.StartsWith(appName & "_", StringComparison.OrdinalIgnoreCase) Then mText &= block.Value
            Next
            Return mText <> ""
        End Function

        ' Saves the document to path; drawings of other names already in that file are kept.
        Public Sub SaveDocument(ByVal path As String)
            Dim text As String = ""
            Dim own As List(Of KeyValuePair(Of String, String)) = Blocks(mText)
            If File.Exists(path) Then
                For Each block In Blocks(File.ReadAllText(path))
                    If Not own.Exists(Function(b) String.Equals(b.Key, block.Key, StringComparison.OrdinalIgnoreCase)) Then text &= block.Value
                Next
            End If
            For Each block In own
                text &= block.Value
            Next
            File.WriteAllText(path, text)
        End Sub

        ' Size of the document's data in characters; 0 when there is nothing to save.
        Public Function GetDocumentSize() As Integer
            Return mText.Length
        End Function

        ' Number of drawings in the document.
        Public Function GetSize() As Integer
            Return Drawings().Count
        End Function

        ' Name of the drawing at index (0-based).
        Public Function GetName(ByVal index As Integer) As String
            Return Drawings()(index).Key
        End Function

        ' Draws the named drawing in the window hWnd, scaled to fit its client area; an unknown
        ' name throws.
        Public Sub OnDraw(ByVal hWnd As Integer, ByVal drawingName As String)
            Dim items As List(Of DrawingItem) = Drawing(drawingName)
            If items Is Nothing Then Throw New ArgumentException("No drawing " & drawingName)
            Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
            Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue
            For Each item As DrawingItem In items
                Dim v As Single() = item.Values
                Dim r As Single = If(item.Kind = "CIRCLE", v(2), 0)
                Dim x2 As Single = If(item.Kind = "LINE", v(2), v(0)), y2 As Single = If(item.Kind = "LINE", v(3), v(1))
                minX = Math.Min(minX, Math.Min(v(0) - r, x2)) : maxX = Math.Max(maxX, Math.Max(v(0) + r, x2))
                minY = Math.Min(minY, Math.Min(v(1) - r, y2)) : maxY = Math.Max(maxY, Math.Max(v(1) + r, y2))
            Next
            Using g As Graphics = Graphics.FromHwnd(New IntPtr(hWnd))
                g.Clear(Color.White)
                If items.Count = 0 Then Exit Sub
                Dim area As RectangleF = g.VisibleClipBounds
                Dim scale As Single = 0.9F * Math.Min(area.Width / Math.Max(maxX - minX, 1), area.Height / Math.Max(maxY - minY, 1))
                ' Drawing y grows upwards, window y downwards.
                g.TranslateTransform(area.Width * 0.05F - minX * scale, area.Height * 0.95F + minY * scale)
                g.ScaleTransform(scale, -scale)
                Using pen As New Pen(Color.Black, 0)
                    For Each item As DrawingItem In items
                        Dim v As Single() = item.Values
                        Select Case item.Kind
                            Case "LINE"
                                g.DrawLine(pen, v(0), v(1), v(2), v(3))
                            Case "CIRCLE"
                                g.DrawEllipse(pen, v(0) - v(2), v(1) - v(2), 2 * v(2), 2 * v(2))
                            Case "TEXT"
                                Dim state = g.Save()
                                g.TranslateTransform(v(0), v(1))
                                g.ScaleTransform(1, -1)
                                Using font As New Font(FontFamily.GenericSansSerif, Math.Max(v(2), 0.1F), GraphicsUnit.Pixel)
                                    g.DrawString(item.Text, font, Brushes.Black, 0, -v(2))
                                End Using
                                g.Restore(state)
                        End Select
                    Next
                End Using
            End Using
        End Sub

        ' Writes the named drawing to a DXF file (its lines, circles and texts as entities); False
        ' when the document has no such drawing or the file cannot be written.
        Public Function Export2DXF(ByVal drawingName As String, ByVal fileName As String) As Boolean
            Dim items As List(Of DrawingItem) = Drawing(drawingName)
            If items Is Nothing Then Return False
            ' Group codes per kind: 10/20 the first point, 11/21 a line's end, 40 a radius or a
            ' text height, 1 a text; every entity on layer (8) "0".
            Dim codes As New Dictionary(Of String, String()) From {
                {"LINE", New String() {"10", "20", "11", "21"}}, {"CIRCLE", New String() {"10", "20", "40"}}, {"TEXT", New String() {"10", "20", "40"}}}
            Dim dxf As New System.Text.StringBuilder("0" & vbLf & "SECTION" & vbLf & "2" & vbLf & "ENTITIES" & vbLf)
            For Each item As DrawingItem In items
                dxf.Append("0" & vbLf & item.Kind & vbLf & "8" & vbLf & "0" & vbLf)
                For k As Integer = 0 To item.Values.Length - 1
                    dxf.Append(codes(item.Kind)(k) & vbLf & item.Values(k).ToString(CultureInfo.InvariantCulture) & vbLf)
                Next
                If item.Kind = "TEXT" Then dxf.Append("1" & vbLf & item.Text & vbLf)
            Next
            dxf.Append("0" & vbLf & "ENDSEC" & vbLf & "0" & vbLf & "EOF" & vbLf)
            Try
                File.WriteAllText(fileName, dxf.ToString())
            Catch ex As IOException
                Return False
            Catch ex As UnauthorizedAccessException
                Return False
            End Try
            Return True
        End Function

        ' The text of the document.
        Private mText As String = ""

        ' One line, circle or text of a drawing.
        Private Class DrawingItem
            Public Kind As String
            Public Values As Single()
            Public Text As String
        End Class

        ' The drawings of the document in their order, each its name and items; lines that are
        ' not a well-formed item are skipped.
        Private Function Drawings() As List(Of KeyValuePair(Of String, List(Of DrawingItem)))
            Dim result As New List(Of KeyValuePair(Of String, List(Of DrawingItem)))
            Dim items As List(Of DrawingItem) = Nothing
            For Each line As String In mText.Split(New Char() {ControlChars.Lf})
                line = line.Trim()
                Dim f As String() = line.Split(New Char() {" "c}, 5, StringSplitOptions.RemoveEmptyEntries)
                If f.Length = 0 Then Continue For
                Select Case UCase(f(0))
                    Case "DRAWING"
                        items = New List(Of DrawingItem)
                        result.Add(New KeyValuePair(Of String, List(Of DrawingItem))(Mid(line, 9).Trim(), items))
                    Case "END"
                        items = Nothing
                    Case "LINE", "CIRCLE", "TEXT"
                        Dim count As Integer = If(UCase(f(0)) = "LINE", 4, 3)
                        Dim item As New DrawingItem With {.Kind = UCase(f(0)), .Values = New Single(count - 1) {}}
                        If items Is Nothing OrElse f.Length < count + 1 Then Continue For
                        Dim ok As Boolean = True
                        For k As Integer = 0 To count - 1
                            ok = ok AndAlso Single.TryParse(f(k + 1), NumberStyles.Float, CultureInfo.InvariantCulture, item.Values(k))
                        Next
                        If item.Kind = "TEXT" Then
                            item.Text = If(f.Length > 4, f(4), "")
                        ElseIf f.Length > count + 1 Then
                            ok = False
                        End If
                        If ok Then items.Add(item)
                End Select
            Next
            Return result
        End Function

        ' The DRAWING ... END blocks of a document text, each its name and its lines.
        Private Shared Function Blocks(ByVal text As String) As List(Of KeyValuePair(Of String, String))
            Dim result As New List(Of KeyValuePair(Of String, String))
            Dim name As String = Nothing, lines As String = ""
            For Each line As String In text.Split(New Char() {ControlChars.Lf})
                line = line.TrimEnd(ControlChars.Cr)
                If UCase(line.Trim()).StartsWith("DRAWING ") Then
                    name = Mid(line.Trim(), 9).Trim()
                    lines = ""
                End If
                If name Is Nothing Then Continue For
                lines &= line & vbLf
                If UCase(line.Trim()) = "END" Then
                    result.Add(New KeyValuePair(Of String, String)(name, lines))
                    name = Nothing
                End If
            Next
            Return result
        End Function

        ' The items of the named drawing (names compare case-insensitively); Nothing when there is
        ' none.
        Private Function Drawing(ByVal drawingName As String) As List(Of DrawingItem)
            For Each d In Drawings()
                If String.Equals(d.Key, drawingName, StringComparison.OrdinalIgnoreCase) Then Return d.Value
            Next
            Return Nothing
        End Function

    End Class

End Namespace
