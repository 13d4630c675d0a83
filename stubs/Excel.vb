Imports System.Runtime.InteropServices

' Stand-in for the spreadsheet program that the data server links case variables to (ProgId
' "Excel.Application"). The program is a host program and is not rebuilt: this is a plain workbook of
' sheets whose cells keep a value and a comment, so that what the data server writes can be read
' back, with the members the data server calls late-bound (Sheets, ActiveCell, Run; Range, Comment,
' Worksheet, Shape).
' There is no COM: the VB runtime's GetObject(, "Excel.Application") makes a new object of the class
' whose ProgId fits. "Running" is modelled so: Application.Start() starts the program (a host, a test
' or the example does it); every Application made afterwards (by GetObject) attaches to that one
' workbook; with nothing started the constructor fails, as GetObject does when no program runs.
Namespace Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Private Shared sRunning As Workbook
        Private ReadOnly mBook As Workbook

        ''' <summary>Attaches to the running program; fails when none runs.</summary>
        Public Sub New()
            If sRunning Is Nothing Then Throw New COMException("The spreadsheet program is not running.")
            mBook = sRunning
        End Sub

        ''' <summary>Starts the program with a new workbook of one sheet, "Sheet1".</summary>
        Public Shared Function Start() As Application
            sRunning = New Workbook()
            Return New Application()
        End Function

        ''' <summary>Ends the program: later attaches fail until it is started again.</summary>
        Public Sub Quit()
            If sRunning Is mBook Then sRunning = Nothing
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return mBook.Sheets
            End Get
        End Property

        ''' <summary>The cell last selected (Range.Select); the first cell of the first sheet at start.</summary>
        Public ReadOnly Property ActiveCell As Range
            Get
                Return mBook.ActiveCell
            End Get
        End Property

        ''' <summary>The workbook has no macros: a run is only recorded, in order.</summary>
        Public Function Run(ByVal macro As String) As Object
            mBook.MacrosRun.Add(macro)
            Return Nothing
        End Function

        ''' <summary>The names of the macros run so far, in order.</summary>
        Public ReadOnly Property MacrosRun As List(Of String)
            Get
                Return mBook.MacrosRun
            End Get
        End Property
    End Class

    Public Class Workbook
        Public ReadOnly Property Sheets As Sheets
        Public ReadOnly Property MacrosRun As New List(Of String)
        Friend Property ActiveCell As Range

        Friend Sub New()
            Sheets = New Sheets(Me)
            ActiveCell = Sheets.Add("Sheet1").Range("A1")
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly mBook As Workbook
        Private ReadOnly mSheets As New List(Of Worksheet)

        Friend Sub New(ByVal book As Workbook)
            mBook = book
        End Sub

        Public Function Add(ByVal name As String) As Worksheet
            Dim sheet As New Worksheet(mBook, name)
            mSheets.Add(sheet)
            Return sheet
        End Function

        ''' <summary>A sheet by its 1-based position or by its name; Nothing when there is none.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As Worksheet
            Get
                If TypeOf index Is String Then Return mSheets.Find(Function(s) s.Name = CStr(index))
                If index < 1 Or index > mSheets.Count Then Return Nothing
                Return mSheets(index - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mSheets.Count
            End Get
        End Property

        Friend Function IndexOf(ByVal sheet As Worksheet) As Integer
            Return mSheets.IndexOf(sheet) + 1
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mSheets.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly mBook As Workbook
        ' Cell contents by row and column; a cell not held here is empty.
        Friend ReadOnly Values As New Dictionary(Of Tuple(Of Integer, Integer), Object)
        Friend ReadOnly Comments As New Dictionary(Of Tuple(Of Integer, Integer), Comment)

        Public Property Name As String
        Public ReadOnly Property Shapes As New Shapes()

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            mBook = book
            Me.Name = name
        End Sub

        Public ReadOnly Property Parent As Workbook
            Get
                Return mBook
            End Get
        End Property

        ''' <summary>The 1-based position of the sheet in its workbook.</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return mBook.Sheets.IndexOf(Me)
            End Get
        End Property

        ''' <summary>A cell or a block by address: "B3", "$B$3" or "B3:C5".</summary>
        Public Function Range(ByVal address As String) As Range
            Dim parts As String() = address.Replace("$", "").Split(":"c)
            Dim first As Range = CellAt(parts(0))
            If parts.Length = 1 Then Return first
            Dim last As Range = CellAt(parts(1))
            Return New Range(Me, first.Row, first.Column, last.Row, last.Column)
        End Function

        Public Function Cells(ByVal row As Integer, ByVal column As Integer) As Range
            Return New Range(Me, row, column, row, column)
        End Function

        ''' <summary>The block from A1 to the last row and column holding a value or a comment.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim rows As Integer = 1, cols As Integer = 1
                For Each key In Values.Keys.Concat(Comments.Keys)
                    rows = Math.Max(rows, key.Item1)
                    cols = Math.Max(cols, key.Item2)
                Next
                Return New Range(Me, 1, 1, rows, cols)
            End Get
        End Property

        ''' <summary>Pastes the clipboard's picture at the destination cell as a new shape.</summary>
        Public Sub Paste(Optional ByVal destination As Object = Nothing)
            Shapes.Add("Picture " & (Shapes.Count + 1), destination)
        End Sub

        Private Function CellAt(ByVal address As String) As Range
            Dim letters As Integer = 0
            Dim column As Integer = 0
            While letters < address.Length AndAlso Char.IsLetter(address(letters))
                column = column * 26 + (AscW(Char.ToUpperInvariant(address(letters))) - AscW("A"c) + 1)
                letters += 1
            End While
            Return Cells(CInt(address.Substring(letters)), column)
        End Function
    End Class

    ''' <summary>
    ''' A block of cells of one sheet, from (Row, Column) to (LastRow, LastColumn). Value, Text and
    ''' Comment read the first cell; Value and ClearContents write every cell; For Each gives the cells
    ''' row by row.
    ''' </summary>
    Public Class Range
        Implements IEnumerable
        Private ReadOnly mSheet As Worksheet
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Private ReadOnly mLastRow As Integer
        Private ReadOnly mLastColumn As Integer

        ''' <summary>The colour index of the border last drawn around the block; 0 when none is.</summary>
        Public Property BorderColorIndex As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal row As Integer, ByVal column As Integer, ByVal lastRow As Integer, ByVal lastColumn As Integer)
            mSheet = sheet
            Me.Row = row
            Me.Column = column
            mLastRow = lastRow
            mLastColumn = lastColumn
        End Sub

        Private ReadOnly Property Key As Tuple(Of Integer, Integer)
            Get
                Return Tuple.Create(Row, Column)
            End Get
        End Property

        Public ReadOnly Property Parent As Worksheet
            Get
                Return mSheet
            End Get
        End Property

        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                mSheet.Values.TryGetValue(Key, v)
                Return v
            End Get
            Set(ByVal v As Object)
                For Each cell As Range In Me
                    If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then
                        mSheet.Values.Remove(cell.Key)
                    Else
                        mSheet.Values(cell.Key) = v
                    End If
                Next
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return Value
            End Get
            Set(ByVal v As Object)
                Value = v
            End Set
        End Property

        ''' <summary>The value as shown: "" for an empty cell.</summary>
        Public ReadOnly Property Text As String
            Get
                Return If(Value Is Nothing, "", CStr(Value))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return (mLastRow - Row + 1) * (mLastColumn - Column + 1)
            End Get
        End Property

        ''' <summary>"$B$3", or "$B$3:$C$5" for a block.</summary>
        Public ReadOnly Property Address As String
            Get
                Dim first As String = "$" & ColumnName(Column) & "$" & Row
                If Count = 1 Then Return first
                Return first & ":$" & ColumnName(mLastColumn) & "$" & mLastRow
            End Get
        End Property

        Public Function Offset(ByVal rowOffset As Integer, ByVal columnOffset As Integer) As Range
            Return New Range(mSheet, Row + rowOffset, Column + columnOffset, mLastRow + rowOffset, mLastColumn + columnOffset)
        End Function

        Public ReadOnly Property Comment As Comment
            Get
                Dim c As Comment = Nothing
                mSheet.Comments.TryGetValue(Key, c)
                Return c
            End Get
        End Property

        ''' <summary>Adds a comment to the first cell; a cell holds one comment only.</summary>
        Public Function AddComment(ByVal text As String) As Comment
            If mSheet.Comments.ContainsKey(Key) Then Throw New COMException("The cell already has a comment.")
            Dim c As New Comment(mSheet, Key, text)
            mSheet.Comments(Key) = c
            Return c
        End Function

        Public Sub ClearContents()
            Value = Nothing
        End Sub

        Public Sub BorderAround(Optional ByVal LineStyle As Object = Nothing, Optional ByVal Weight As Object = Nothing, Optional ByVal ColorIndex As Object = Nothing)
            BorderColorIndex = If(ColorIndex Is Nothing, 1, CInt(ColorIndex))
        End Sub

        ''' <summary>Makes the first cell the application's active cell.</summary>
        Public Sub [Select]()
            mSheet.Parent.ActiveCell = New Range(mSheet, Row, Column, Row, Column)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim cells As New List(Of Range)
            For r As Integer = Row To mLastRow
                For c As Integer = Column To mLastColumn
                    cells.Add(New Range(mSheet, r, c, r, c))
                Next
            Next
            Return cells.GetEnumerator()
        End Function

        Private Shared Function ColumnName(ByVal column As Integer) As String
            Dim name As String = ""
            While column > 0
                name = ChrW(AscW("A"c) + (column - 1) Mod 26) & name
                column = (column - 1) \ 26
            End While
            Return name
        End Function
    End Class

    Public Class Comment
        Private ReadOnly mSheet As Worksheet
        Private ReadOnly mKey As Tuple(Of Integer, Integer)
        Private mText As String

        Friend Sub New(ByVal sheet As Worksheet, ByVal key As Tuple(Of Integer, Integer), ByVal text As String)
            mSheet = sheet
            mKey = key
            mText = text
        End Sub

        ''' <summary>Reads the comment's text, or replaces it when a text is given.</summary>
        Public Function Text(Optional ByVal newText As String = Nothing) As String
            If newText IsNot Nothing Then mText = newText
            Return mText
        End Function

        Public Sub Delete()
            If mSheet.Comments.ContainsKey(mKey) AndAlso mSheet.Comments(mKey) Is Me Then mSheet.Comments.Remove(mKey)
        End Sub
    End Class

    Public Class Shapes
        Implements IEnumerable
        Private ReadOnly mShapes As New List(Of Shape)

        Friend Function Add(ByVal name As String, ByVal anchor As Object) As Shape
            Dim s As New Shape(Me, name, anchor)
            mShapes.Add(s)
            Return s
        End Function

        Friend Sub Remove(ByVal s As Shape)
            mShapes.Remove(s)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mShapes.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mShapes.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Shape
        Private ReadOnly mOwner As Shapes
        Public Property Name As String
        Public Property Width As Single = 100
        ''' <summary>The cell the shape was placed at.</summary>
        Public ReadOnly Property TopLeftCell As Object

        Friend Sub New(ByVal owner As Shapes, ByVal name As String, ByVal anchor As Object)
            mOwner = owner
            Me.Name = name
            TopLeftCell = anchor
        End Sub

        Public Sub Delete()
            mOwner.Remove(Me)
        End Sub
    End Class

End Namespace
