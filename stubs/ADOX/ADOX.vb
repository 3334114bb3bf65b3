' Stand-in for ADOX (ADO Extensions for DDL and Security), the COM library with which Create_mdb
' makes its Access database. Here the database is the SQLite file of the OleDb stand-in: Create
' makes the file, Tables.Append creates each table in it, and no connection stays open.
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.IO

Namespace ADOX

    Public Enum DataTypeEnum
        adInteger = 3
        adBoolean = 11
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    Public Class Catalog
        Private ReadOnly connection As New OleDbConnection
        Public ReadOnly Property Tables As New Tables(connection)

        ' As Jet does, this fails when the database file exists already.
        Public Sub Create(ByVal connectString As String)
            connection.ConnectionString = connectString
            If File.Exists(connection.DataSource) Then Throw New IOException("Database already exists: " & connection.DataSource)
            connection.Open()
            connection.Close()
        End Sub
    End Class

    Public Class Tables
        Private ReadOnly connection As OleDbConnection

        Friend Sub New(ByVal connection As OleDbConnection)
            Me.connection = connection
        End Sub

        Public Sub Append(ByVal table As Table)
            Dim command As New OleDbCommand With {.Connection = connection}
            command.CommandText = "CREATE TABLE """ & table.Name & """ (" & String.Join(", ", table.Columns.Definitions) & ")"
            connection.Open()
            Try
                command.ExecuteNonQuery()
            Finally
                connection.Close()
            End Try
        End Sub
    End Class

    Public Class Table
        Public Property Name As String
        Public ReadOnly Property Columns As New Columns
    End Class

    Public Class Columns
        Friend ReadOnly Definitions As New List(Of String)

        Public Sub Append(ByVal name As String, ByVal type As DataTypeEnum, Optional ByVal definedSize As Integer = 0)
            Dim sqlType As String
            Select Case type
                Case DataTypeEnum.adVarWChar
                    sqlType = "VARCHAR(" & definedSize & ")"
                Case DataTypeEnum.adInteger
                    sqlType = "INTEGER"
                Case DataTypeEnum.adBoolean
                    sqlType = "BOOLEAN NOT NULL DEFAULT 0"
                Case Else
                    sqlType = "TEXT"
            End Select
            Definitions.Add("""" & name & """ " & sqlType)
        End Sub
    End Class
End Namespace
