' Stand-in for Microsoft.Data.SqlClient (see TSql.vb): the SQL Server connection string builder.
Imports System.Data.Common

''' <summary>
''' Builds and reads a SQL Server style connection string ("Data Source=...;Initial Catalog=...").
''' SqlConnection maps it to MariaDB: Data Source is the server (host, host,port or host:port),
''' Initial Catalog the database, User ID and Password the account. The other keys are kept only.
''' </summary>
Public NotInheritable Class SqlConnectionStringBuilder
    Inherits DbConnectionStringBuilder

    Public Sub New()
    End Sub

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    Public Property DataSource As String
        Get
            Return GetText("Data Source")
        End Get
        Set(value As String)
            Me("Data Source") = value
        End Set
    End Property

    Public Property InitialCatalog As String
        Get
            Return GetText("Initial Catalog")
        End Get
        Set(value As String)
            Me("Initial Catalog") = value
        End Set
    End Property

    Public Property UserID As String
        Get
            Return GetText("User ID")
        End Get
        Set(value As String)
            Me("User ID") = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return GetText("Password")
        End Get
        Set(value As String)
            Me("Password") = value
        End Set
    End Property

    Public Property IntegratedSecurity As Boolean
        Get
            Return GetFlag("Integrated Security")
        End Get
        Set(value As Boolean)
            Me("Integrated Security") = value
        End Set
    End Property

    Public Property TrustServerCertificate As Boolean
        Get
            Return GetFlag("Trust Server Certificate")
        End Get
        Set(value As Boolean)
            Me("Trust Server Certificate") = value
        End Set
    End Property

    Public Property PersistSecurityInfo As Boolean
        Get
            Return GetFlag("Persist Security Info")
        End Get
        Set(value As Boolean)
            Me("Persist Security Info") = value
        End Set
    End Property

    Private Function GetText(key As String) As String
        Dim value As Object = Nothing
        Return If(TryGetValue(key, value), Convert.ToString(value), String.Empty)
    End Function

    Private Function GetFlag(key As String) As Boolean
        Dim value As Object = Nothing
        Return TryGetValue(key, value) AndAlso Convert.ToBoolean(value)
    End Function
End Class
