' Stand-in for the outside library DatabaseManager (database access helper); written from this project's callers.
' The program's databases (main_2014.mdf, UOM.MDF) are SQL Server files; here each database is one
' text file of tables that this helper reads and answers the SQL the code sends from:
'   [TableName]                  starts a table
'   Col1<TAB>Col2:Int32<TAB>...  its header: column names, each with an optional :Type (String default)
'   value<TAB>value<TAB>...      one line a row; an empty cell is NULL
' Lines starting with # and empty lines are skipped.

Imports System.IO
Imports System.Text.RegularExpressions

Namespace DatabaseManager

    ' Access to the program's database files. One shared instance, reached through Instance. An
    ' empty database path in the calls means the main database.
    Public Class DatabaseHelper2

        ' Result of TestConnectionString.
        Public Enum ConnectionStatus
            Connected = 0
            FailingToOpen = 1
            TimeOut = 2
        End Enum

        Private Shared ReadOnly mInstance As New DatabaseHelper2
        Private mMainDatabasePath As String = String.Empty
        Private ReadOnly mCache As New Dictionary(Of String, KeyValuePair(Of DateTime, DataSet))(StringComparer.OrdinalIgnoreCase)

        Private Shared ReadOnly SelectPattern As New Regex(
            "^\s*select\s+(?<cols>.+?)\s+from\s+(?<table>\[(?:[^\]]|\]\])+\]|[\w.]+)(?:\s+where\s+(?<where>.+?))?(?:\s+order\s+by\s+(?<order>.+?))?\s*;?\s*$",
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly DropPattern As New Regex("^\s*drop\s+database\s+\[(?<db>(?:[^\]]|\]\])+)\]", RegexOptions.IgnoreCase)

        Protected Sub New()
        End Sub

        ' The one shared helper.
        Public Shared ReadOnly Property Instance() As DatabaseHelper2
            Get
                Return mInstance
            End Get
        End Property

        ' Full path of the main database file, used when a call passes an empty path.
        Public Property MainDatabasePath() As String
            Get
                Return mMainDatabasePath
            End Get
            Set(ByVal value As String)
                mMainDatabasePath = value
            End Set
        End Property

        ' Copies a database file and its log file, when there is one, from source to target.
        Public Sub CopyMDFDataBase(ByVal source As String, ByVal target As String)
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(target))
            If folder <> "" Then Directory.CreateDirectory(folder)
            File.Copy(source, target, True)
            Dim sourceLog As String = LogFileName(source)
            If File.Exists(sourceLog) Then File.Copy(sourceLog, LogFileName(target), True)
            File.SetAttributes(target, FileAttributes.Normal)
        End Sub

        ' Runs a query against the database at dbPath ("" = main database) and returns the rows
        ' in a table named tableName.
        Public Function GetDataTable(ByVal sql As String, ByVal tableName As String, ByVal dbPath As String) As DataTable
            Dim m As Match = SelectPattern.Match(sql)
            If Not m.Success Then Throw New DataException("Unsupported query: " & sql)
            Dim source As DataTable = FindTable(m.Groups("table").Value, dbPath)
            Dim filter As String = If(m.Groups("where").Success, ToExpression(m.Groups("where").Value), "")
            Dim sort As String = If(m.Groups("order").Success, m.Groups("order").Value.Replace("[", "").Replace("]", ""), "")
            Dim view As New DataView(source, filter, sort, DataViewRowState.CurrentRows)
            Dim result As DataTable
            Dim cols As String = m.Groups("cols").Value.Trim()
            If cols = "*" Then
                result = view.ToTable()
            Else
                Dim names As String() = cols.Split(","c).Select(Function(c) c.Trim().Trim("["c, "]"c)).ToArray()
                result = view.ToTable(False, names)
            End If
            result.TableName = tableName
            Return result
        End Function

        ' Returns the whole table tableName ordered by orderColumn.
        Public Function GetOrderedDataTable(ByVal tableName As String, ByVal orderColumn As String, ByVal dbPath As String) As DataTable
            Return GetDataTable("SELECT * FROM [" & tableName.Replace("]", "]]") & "] ORDER BY " & orderColumn, tableName, dbPath)
        End Function

        ' Runs each command in turn against the database at dbPath: DROP DATABASE removes the
        ' database's files; taking it to single user or offline needs nothing here.
        Public Sub PerformCommands(ByVal commands As List(Of String), ByVal dbPath As String)
            For Each command As String In commands
                Dim m As Match = DropPattern.Match(command)
                If m.Success Then
                    Dim db As String = m.Groups("db").Value.Replace("]]", "]")
                    mCache.Remove(db)
                    If File.Exists(db) Then File.Delete(db)
                    If File.Exists(LogFileName(db)) Then File.Delete(LogFileName(db))
                End If
            Next
        End Sub

        ' Tries to open the database at dbPath.
        Public Function TestConnectionString(ByVal dbPath As String) As ConnectionStatus
            Try
                Load(dbPath)
                Return ConnectionStatus.Connected
            Catch ex As Exception
                Return ConnectionStatus.FailingToOpen
            End Try
        End Function

        Private Shared Function LogFileName(ByVal dbFile As String) As String
            Return Path.Combine(Path.GetDirectoryName(dbFile), Path.GetFileNameWithoutExtension(dbFile) & "_log.ldf")
        End Function

        Private Function FindTable(ByVal name As String, ByVal dbPath As String) As DataTable
            If name.StartsWith("[") Then name = name.Substring(1, name.Length - 2).Replace("]]", "]")
            Dim db As DataSet = Load(dbPath)
            If Not db.Tables.Contains(name) Then Throw New DataException("Invalid object name '" & name & "'.")
            Return db.Tables(name)
        End Function

        ' SQL's double-quoted strings become the single-quoted literals of a DataView filter.
        Private Shared Function ToExpression(ByVal where As String) As String
            Return Regex.Replace(where, """((?:[^""]|"""")*)""", Function(q) "'" & q.Groups(1).Value.Replace("""""", """").Replace("'", "''") & "'")
        End Function

        Private Function Load(ByVal dbPath As String) As DataSet
            If String.IsNullOrEmpty(dbPath) Then dbPath = mMainDatabasePath
            If Not File.Exists(dbPath) Then Throw New FileNotFoundException("Cannot open database file", dbPath)
            Dim stamp As DateTime = File.GetLastWriteTimeUtc(dbPath)
            Dim cached As KeyValuePair(Of DateTime, DataSet) = Nothing
            If mCache.TryGetValue(dbPath, cached) AndAlso cached.Key = stamp Then Return cached.Value

            Dim db As New DataSet(Path.GetFileName(dbPath))
            Dim table As DataTable = Nothing
            Dim needHeader As Boolean = False
            For Each line As String In File.ReadAllLines(dbPath)
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                If line.StartsWith("[") AndAlso line.TrimEnd().EndsWith("]") Then
                    table = db.Tables.Add(line.Trim().Substring(1, line.Trim().Length - 2))
                    needHeader = True
                ElseIf needHeader Then
                    For Each head As String In line.Split(ControlChars.Tab)
                        Dim parts As String() = head.Split(":"c)
                        table.Columns.Add(parts(0).Trim(), If(parts.Length > 1, Type.GetType("System." & parts(1).Trim(), True), GetType(String)))
                    Next
                    needHeader = False
                Else
                    Dim cells As String() = line.Split(ControlChars.Tab)
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To Math.Min(cells.Length, table.Columns.Count) - 1
                        If cells(i) <> "" Then row(i) = Convert.ChangeType(cells(i), table.Columns(i).DataType, Globalization.CultureInfo.InvariantCulture)
                    Next
                    table.Rows.Add(row)
                End If
            Next
            mCache(dbPath) = New KeyValuePair(Of DateTime, DataSet)(stamp, db)
            Return db
        End Function

    End Class

End Namespace
