' Stand-in for SQL Server's System.Data.SqlClient.SqlBulkCopy, with only the members the program
' calls: writes a DataTable into the PostgreSQL database that stands in for SQL Server (see
' stubs/OleDb.vb), through Npgsql. Mapped columns go by name; without mappings the columns go by
' position onto the destination's columns. All rows or none. The real SqlBulkCopyOptions stays.
Imports System.Data.Common
Imports Npgsql

Namespace Global.System.Data.SqlClient

    Public Class SqlBulkCopy
        Private ReadOnly sConnectionString As String
        Public Property DestinationTableName As String
        Public Property BulkCopyTimeout As Integer = 30
        ''' <summary>
        ''' Source column name to destination column name.
        ''' </summary>
        Public ReadOnly Property ColumnMappings As New Dictionary(Of String, String)

        Public Sub New(ByVal connectionString As String)
            sConnectionString = connectionString
        End Sub

        Public Sub New(ByVal connectionString As String, ByVal copyOptions As SqlBulkCopyOptions)
            sConnectionString = connectionString
        End Sub

        Public Sub WriteToServer(ByVal table As DataTable)
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = sConnectionString}
            Dim aZiel As New List(Of String)
            Dim aQuelle As New List(Of Integer)
            Dim aSpalten As New List(Of String)

            Using conn As New NpgsqlConnection(New NpgsqlConnectionStringBuilder With {.Host = b("server"), .Database = b("database"), .Username = b("user id"), .Password = b("password")}.ConnectionString)
                conn.Open()
                Using cmd As New NpgsqlCommand("SELECT * FROM " & DestinationTableName & " WHERE 1=0", conn), r As NpgsqlDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To r.FieldCount - 1
                        aZiel.Add(r.GetName(i))
                    Next
                End Using

                For i As Integer = 0 To table.Columns.Count - 1
                    If ColumnMappings.Count = 0 Then
                        aQuelle.Add(i)
                        aSpalten.Add(aZiel(i))
                    ElseIf ColumnMappings.ContainsKey(table.Columns(i).ColumnName) Then
                        aQuelle.Add(i)
                        aSpalten.Add(ColumnMappings(table.Columns(i).ColumnName))
                    End If
                Next

                Using tr As NpgsqlTransaction = conn.BeginTransaction(),
                      cmd As New NpgsqlCommand("INSERT INTO " & DestinationTableName & " (" & String.Join(", ", aSpalten) & ") VALUES (@p" & String.Join(", @p", aQuelle) & ")", conn, tr)
                    cmd.CommandTimeout = BulkCopyTimeout
                    For Each row As DataRow In table.Rows
                        cmd.Parameters.Clear()
                        For Each i As Integer In aQuelle
                            cmd.Parameters.AddWithValue("@p" & i, row(i))
                        Next
                        cmd.ExecuteNonQuery()
                    Next
                    tr.Commit()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' WriteToServer closes its own connection, so nothing is left to release.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class
End Namespace
