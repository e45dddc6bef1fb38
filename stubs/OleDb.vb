' Stand-in for the OLE DB providers of System.Data.OleDb (Mono's own needs libgda-2, which Debian
' lacks), with only the members the program calls:
' - "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=<file>" (Access): the .mdb file is a SQLite
'   database, opened through Mono.Data.Sqlite. A database password is not checked.
' - "Provider=SQLOleDB;Data Source=..;Initial Catalog=..;User Id=..;Password=.." (SQL Server): a
'   PostgreSQL database, opened through Npgsql.
' What Jet and SQL Server do with the program's SQL is done here too: "?" is bound by position,
' "DELETE * FROM" is Jet's DELETE FROM, and a date literal written with Now.ToString (current
' culture) is stored as yyyy-MM-dd HH:mm:ss, so that dates compare as dates. Text compares without
' regard to case through the COLLATE NOCASE of src/schema.sql.
Imports System.Data.Common
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Npgsql

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits DbConnection

        Friend ReadOnly Inner As DbConnection
        Private ReadOnly sConnectionString As String

        Public Sub New(ByVal connectionString As String)
            Dim b As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim Wert = Function(sKey As String) If(b.ContainsKey(sKey), b(sKey).ToString, "")
            sConnectionString = connectionString
            If Wert("Provider").StartsWith("Microsoft.ACE", StringComparison.OrdinalIgnoreCase) Then
                Inner = New SqliteConnection("Data Source=" & Wert("Data Source").Replace("\", IO.Path.DirectorySeparatorChar))
            Else
                Inner = New NpgsqlConnection(New NpgsqlConnectionStringBuilder With {.Host = Wert("Data Source"), .Database = Wert("Initial Catalog"),
                    .Username = Wert("User Id"), .Password = Wert("Password")}.ConnectionString)
            End If
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return sConnectionString
            End Get
            Set(value As String)
                Throw New NotSupportedException
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Inner.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Inner.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Throw New NotSupportedException
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Throw New NotSupportedException
        End Function

        ''' <summary>
        ''' "Tables" in the provider's column order: TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE.
        ''' </summary>
        Public Overrides Function GetSchema(collectionName As String) As DataTable
            If TypeOf Inner Is SqliteConnection Then
                Return New OleDbCommand("SELECT NULL AS TABLE_CATALOG, NULL AS TABLE_SCHEMA, name AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type='table'", Me).Lesen()
            End If
            Return New OleDbCommand("SELECT table_catalog, table_schema, table_name, table_type FROM information_schema.tables WHERE table_schema NOT IN ('pg_catalog', 'information_schema')", Me).Lesen()
        End Function
    End Class

    Public Class OleDbCommand
        Private ReadOnly oConn As OleDbConnection
        Private ReadOnly sSQL As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            sSQL = cmdText
            oConn = connection
        End Sub

        Private Function Befehl() As DbCommand
            Dim cmd As DbCommand = oConn.Inner.CreateCommand()
            Dim n As Integer = 0
            Dim s As String = Regex.Replace(sSQL, "^\s*DELETE\s+\*\s+FROM", "DELETE FROM", RegexOptions.IgnoreCase)

            ' "?" außerhalb von Zeichenketten wird zu @p1, @p2, ...; Datumsliterale werden umgeschrieben.
            cmd.CommandText = Regex.Replace(s, "'(?:[^']|'')*'|\?",
                Function(m As Match) As String
                    Dim d As Date
                    If m.Value = "?" Then
                        n += 1
                        Return "@p" & n
                    End If
                    If Date.TryParseExact(m.Value.Substring(1, m.Value.Length - 2), "G", CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then
                        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss") & "'"
                    End If
                    Return m.Value
                End Function)

            For i As Integer = 0 To Parameters.Count - 1
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = "@p" & (i + 1)
                p.Value = Parameters(i)
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Reads the whole result, so that no open cursor holds a lock or the connection.
        ''' </summary>
        Friend Function Lesen() As DataTable
            Dim dt As New DataTable
            Using cmd As DbCommand = Befehl(), r As DbDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To r.FieldCount - 1
                    dt.Columns.Add(r.GetName(i), GetType(Object))
                Next
                Dim aWerte(r.FieldCount - 1) As Object
                While r.Read()
                    r.GetValues(aWerte)
                    dt.Rows.Add(aWerte)
                End While
            End Using
            Return dt
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Lesen())
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd As DbCommand = Befehl()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As DbCommand = Befehl()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    ''' <summary>
    ''' The values in the order of the "?" they stand for; the names are not used.
    ''' </summary>
    Public Class OleDbParameterCollection
        Inherits List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Add(value)
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly dt As DataTable
        Private iZeile As Integer = -1

        Friend Sub New(ByVal dtDaten As DataTable)
            dt = dtDaten
        End Sub

        Public Function Read() As Boolean
            iZeile += 1
            Return iZeile < dt.Rows.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return dt.Rows(iZeile)(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal i As Integer) As Object
            Get
                Return dt.Rows(iZeile)(i)
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return dt.Columns.Count
            End Get
        End Property

        Public Function GetName(ByVal i As Integer) As String
            Return dt.Columns(i).ColumnName
        End Function

        ''' <summary>
        ''' The result was read whole, so no cursor is left to release.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class
End Namespace
