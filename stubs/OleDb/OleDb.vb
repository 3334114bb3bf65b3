' Stand-in for System.Data.OleDb with the "Microsoft.Jet.OLEDB.4.0" provider (an Access .mdb file),
' which these machines lack. The database is an SQLite file, reached through Mono.Data.Sqlite.
' As in OLE DB, the ? marks are bound by position and parameter names are ignored; errors come
' out as exceptions.
Imports System.Collections.Generic
Imports System.IO
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Sqlite As SqliteConnection

        ' SQLite does not see MONO_IOMAP, so it gets the clean full path of the Data Source.
        Friend ReadOnly Property DataSource As String
            Get
                For Each part As String In ConnectionString.Split(";"c)
                    Dim pair As String() = part.Split(New Char() {"="c}, 2)
                    If pair.Length = 2 AndAlso pair(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
                        Return Path.GetFullPath(pair(1).Trim())
                    End If
                Next
                Throw New ArgumentException("The connection string names no Data Source.")
            End Get
        End Property

        Public Sub Open()
            ' Opening again just replaces the SQLite connection, whereas OleDbConnection.Open
            ' throws InvalidOperationException on a connection that is already open.
            Sqlite = New SqliteConnection("Data Source=" & DataSource)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            If Sqlite Is Nothing Then Return
            Sqlite.Dispose()
            Sqlite = Nothing
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Private Function Prepare() As SqliteCommand
            ' With the connection closed, Sqlite is Nothing and this throws
            ' NullReferenceException, while OleDb throws InvalidOperationException for a closed
            ' connection.
            Dim command As SqliteCommand = Connection.Sqlite.CreateCommand()
            command.CommandText = CommandText
            For Each value As Object In Parameters.Values
                command.Parameters.Add(New SqliteParameter With {.Value = value})
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = Prepare()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim command As SqliteCommand = Prepare()
            Return New OleDbDataReader(command, command.ExecuteReader())
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub

        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly command As SqliteCommand
        Private ReadOnly reader As SqliteDataReader

        Friend Sub New(ByVal command As SqliteCommand, ByVal reader As SqliteDataReader)
            Me.command = command
            Me.reader = reader
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Public Sub Close()
            reader.Close()
            command.Dispose()
        End Sub
    End Class
End Namespace
