' Stand-in for System.Data.OleDb, which Mono does not implement (its OleDbConnection throws
' NotImplementedException) and whose Jet provider can't be had here. It is compiled into the
' sample and holds only the members WebForm1 calls. It hands the page's own SQL on to SQLite
' (Mono.Data.Sqlite): Open loads the SQL script named by the connection string's Data Source
' into an in-memory database.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection

        Private _ConnectionString As String = ""
        Friend Connection As SqliteConnection

        Public Property ConnectionString() As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal Value As String)
                _ConnectionString = Value
            End Set
        End Property

        Public Sub Open()
            Dim Builder As New DbConnectionStringBuilder()
            Builder.ConnectionString = _ConnectionString
            Connection = New SqliteConnection("Data Source=:memory:")
            Connection.Open()
            Using Load As New SqliteCommand(IO.File.ReadAllText(CStr(Builder("Data Source"))), Connection)
                Load.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            If Connection IsNot Nothing Then Connection.Close()
        End Sub

        Public Sub Dispose()
            If Connection IsNot Nothing Then Connection.Dispose()
            Connection = Nothing
        End Sub

    End Class

    Public Class OleDbCommand

        Friend CommandText As String
        Friend Connection As OleDbConnection

        Public Sub New(ByVal CommandText As String, ByVal Connection As OleDbConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

    End Class

    Public Class OleDbDataAdapter

        Private _SelectCommand As OleDbCommand

        Public Property SelectCommand() As OleDbCommand
            Get
                Return _SelectCommand
            End Get
            Set(ByVal Value As OleDbCommand)
                _SelectCommand = Value
            End Set
        End Property

        ' Like Jet's, a failing query's error quotes the query (the error page shows no inner exception).
        Public Function Fill(ByVal Table As DataTable) As Integer
            Try
                Using Adapter As New SqliteDataAdapter(_SelectCommand.CommandText, _SelectCommand.Connection.Connection)
                    Return Adapter.Fill(Table)
                End Using
            Catch ex As SqliteException
                Throw New InvalidOperationException(ex.Message & " in query '" & _SelectCommand.CommandText & "'")
            End Try
        End Function

        Public Sub Dispose()
        End Sub

    End Class

End Namespace
