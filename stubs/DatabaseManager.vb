' Stand-in for the outside library DatabaseManager (database access helper); written from this project's callers.

Namespace DatabaseManager

    ' Access to the program's SQL Server database files (.mdf). One shared instance, reached
    ' through Instance. An empty database path in the calls means the main database.
    Public Class DatabaseHelper2

        ' Result of TestConnectionString.
        Public Enum ConnectionStatus
            Connected = 0
            FailingToOpen = 1
            TimeOut = 2
        End Enum

        Private Shared ReadOnly mInstance As New DatabaseHelper2
        Private mMainDatabasePath As String = String.Empty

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

        ' Copies a database file (and its log) from source to target.
        Public Sub CopyMDFDataBase(ByVal source As String, ByVal target As String)
        End Sub

        ' Runs a query against the database at dbPath ("" = main database) and returns the rows
        ' in a table named tableName.
        Public Function GetDataTable(ByVal sql As String, ByVal tableName As String, ByVal dbPath As String) As DataTable
            Return New DataTable(tableName)
        End Function

        ' Returns the whole table tableName ordered by orderColumn.
        Public Function GetOrderedDataTable(ByVal tableName As String, ByVal orderColumn As String, ByVal dbPath As String) As DataTable
            Return New DataTable(tableName)
        End Function

        ' Runs each command in turn against the database at dbPath.
        Public Sub PerformCommands(ByVal commands As List(Of String), ByVal dbPath As String)
        End Sub

        ' Tries to open the database at dbPath.
        Public Function TestConnectionString(ByVal dbPath As String) As ConnectionStatus
            Return ConnectionStatus.Connected
        End Function

    End Class

End Namespace
