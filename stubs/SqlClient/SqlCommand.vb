' Stand-in for Microsoft.Data.SqlClient (see TSql.vb): commands, their parameters, the data reader
' and the data adapter, on MariaDB.
Imports MySqlConnector

''' <summary>
''' A statement on a connection (and optionally inside its transaction). The text is rewritten for
''' MariaDB once, here; @name parameters pass unchanged.
''' </summary>
Public NotInheritable Class SqlCommand
    Implements IDisposable

    Friend ReadOnly Inner As MySqlCommand

    Public Sub New(cmdText As String, connection As SqlConnection)
        Me.New(cmdText, connection, Nothing)
    End Sub

    Public Sub New(cmdText As String, connection As SqlConnection, transaction As SqlTransaction)
        Inner = New MySqlCommand(TSql.Rewrite(cmdText), connection.Inner, transaction?.Inner)
        Parameters = New SqlParameterCollection(Inner.Parameters)
    End Sub

    Public ReadOnly Property Parameters As SqlParameterCollection

    Public Function ExecuteNonQuery() As Integer
        Return Inner.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' The first column of the first row; Nothing when there is no row, DBNull.Value for NULL.
    ''' </summary>
    Public Function ExecuteScalar() As Object
        Return Inner.ExecuteScalar()
    End Function

    Public Function ExecuteReader() As SqlDataReader
        Return New SqlDataReader(Inner.ExecuteReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Inner.Dispose()
    End Sub
End Class

''' <summary>
''' The command's parameters, added by name ("@code") with their value.
''' </summary>
Public NotInheritable Class SqlParameterCollection
    Private ReadOnly _inner As MySqlParameterCollection

    Friend Sub New(inner As MySqlParameterCollection)
        _inner = inner
    End Sub

    Public Sub AddWithValue(parameterName As String, value As Object)
        _inner.AddWithValue(parameterName, value)
    End Sub
End Class

''' <summary>
''' Forward-only rows of a query, read by column ordinal.
''' </summary>
Public NotInheritable Class SqlDataReader
    Implements IDisposable

    Private ReadOnly _inner As MySqlDataReader

    Friend Sub New(inner As MySqlDataReader)
        _inner = inner
    End Sub

    Public Function Read() As Boolean
        Return _inner.Read()
    End Function

    Public Function IsDBNull(i As Integer) As Boolean
        Return _inner.IsDBNull(i)
    End Function

    Public Function GetInt64(i As Integer) As Long
        Return _inner.GetInt64(i)
    End Function

    Public Function GetInt32(i As Integer) As Integer
        Return _inner.GetInt32(i)
    End Function

    Public Function GetString(i As Integer) As String
        Return _inner.GetString(i)
    End Function

    Public Function GetDateTime(i As Integer) As DateTime
        Return _inner.GetDateTime(i)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _inner.Dispose()
    End Sub
End Class

''' <summary>
''' Fills a DataTable with the rows of a command's query.
''' </summary>
Public NotInheritable Class SqlDataAdapter
    Implements IDisposable

    Private ReadOnly _inner As MySqlDataAdapter

    Public Sub New(selectCommand As SqlCommand)
        _inner = New MySqlDataAdapter(selectCommand.Inner)
    End Sub

    Public Function Fill(dataTable As DataTable) As Integer
        Return _inner.Fill(dataTable)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _inner.Dispose()
    End Sub
End Class
