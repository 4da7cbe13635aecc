' Stand-in for Microsoft.Data.SqlClient (see TSql.vb): a connection and its transaction, on MariaDB.
Imports MySqlConnector

''' <summary>
''' A MariaDB connection opened from a SQL Server style connection string.
''' </summary>
Public NotInheritable Class SqlConnection
    Implements IDisposable

    Friend ReadOnly Inner As MySqlConnection

    Public Sub New(connectionString As String)
        Dim source As New SqlConnectionStringBuilder(connectionString)
        Dim target As New MySqlConnectionStringBuilder() With {
            .Database = source.InitialCatalog,
            .UserID = source.UserID,
            .Password = source.Password,
            .NoBackslashEscapes = True
        }
        ' SQL Server writes "host,port"; "host:port" is taken as well. No port means 3306.
        Dim server = source.DataSource.Trim()
        Dim separator = server.LastIndexOfAny({","c, ":"c})
        If separator > 0 Then
            target.Port = CUInt(server.Substring(separator + 1).Trim())
            server = server.Substring(0, separator).Trim()
        End If
        target.Server = server
        Inner = New MySqlConnection(target.ConnectionString)
    End Sub

    ''' <summary>
    ''' Opens the connection and makes a backslash in a string literal a plain character, as in
    ''' T-SQL (the builder's NoBackslashEscapes makes parameters follow the same rule).
    ''' </summary>
    Public Sub Open()
        Inner.Open()
        Using cmd As New MySqlCommand("SET SESSION sql_mode = CONCAT(@@SESSION.sql_mode, ',NO_BACKSLASH_ESCAPES')", Inner)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function BeginTransaction() As SqlTransaction
        Return New SqlTransaction(Inner.BeginTransaction())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

''' <summary>
''' A transaction; disposing it without Commit rolls it back.
''' </summary>
Public NotInheritable Class SqlTransaction
    Implements IDisposable

    Friend ReadOnly Inner As MySqlTransaction

    Friend Sub New(inner As MySqlTransaction)
        Me.Inner = inner
    End Sub

    Public Sub Commit()
        Inner.Commit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class
