' Stand-in for the Jet OLE DB provider, which is Windows-only and has no Mono counterpart.
' It holds only the members frmEntrada calls and hands them on to Mono.Data.Sqlite: the file
' named by the connection string's Data Source is opened as a SQLite database. The Jet
' database password has no counterpart in SQLite and is not used.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend Connection As SqliteConnection
        Friend Adapters As New Collections.Generic.List(Of SqliteDataAdapter)

        Public Sub New(ByVal connectionString As String)
            Dim jet As New Common.DbConnectionStringBuilder()
            jet.ConnectionString = connectionString
            Dim sqlite As New SqliteConnectionStringBuilder()
            sqlite.DataSource = jet("Data Source")
            sqlite.FailIfMissing = True
            Connection = New SqliteConnection(sqlite.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        ' SQLite keeps the file open while a command that has read it is not disposed.
        Public Sub Close()
            For Each adapter As SqliteDataAdapter In Adapters
                adapter.SelectCommand.Dispose()
            Next
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Friend Adapter As SqliteDataAdapter

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            Adapter = New SqliteDataAdapter(selectCommandText, selectConnection.Connection)
            selectConnection.Adapters.Add(Adapter)
        End Sub

        Public Property MissingSchemaAction() As MissingSchemaAction
            Get
                Return Adapter.MissingSchemaAction
            End Get
            Set(ByVal value As MissingSchemaAction)
                Adapter.MissingSchemaAction = value
            End Set
        End Property

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return Adapter.Fill(dataSet, srcTable)
        End Function
    End Class

    Public Class OleDbCommandBuilder
        Friend Builder As SqliteCommandBuilder

        Public Sub New(ByVal adapter As OleDbDataAdapter)
            Builder = New SqliteCommandBuilder(adapter.Adapter)
        End Sub
    End Class
End Namespace
