' Holds the softphone's SIP, database, recording, auto-dial and feature settings with their
' defaults. It also builds the SIP URI and the SQL Server connection string from those values.
Imports Microsoft.Data.SqlClient

Public Class SoftPhoneSettings
    Public Property SipServerIp As String
    Public Property SipServerPort As Integer = 5060
    Public Property SipUsername As String
    Public Property SipPassword As String
    Public Property SipLocalPort As Integer = 5062
    Public Property DatabaseServer As String
    Public Property DatabaseName As String
    Public Property DatabaseUser As String
    Public Property DatabasePassword As String
    ''' <summary>
    ''' By default this is a UNC share path built from AdressNetwork with a "recordCall" folder.
    ''' </summary>
    Public Property RecordingRoot As String = $"\\{AdressNetwork}\recordCall"
    Public Property IncomingRingTonePath As String
    Public Property AutoDialMessagePath As String
    Public Property AutoDialUserFilter As String
    Public Property AutoDialActivityFilter As String
    Public Property AutoDialNoeFaaliatFilter As String
    Public Property PoshtibaniLevelEnabled As Boolean
    Public Property NetworkAddress As String
    Public Property SurveyOnExternalEnabled As Boolean
    Public Property Auto314Enabled As Boolean
    Public Property AutoAnswerSafEnabled As Boolean
    Public Property SoundOfSafPath As String
    Public Property SipTransportProtocol As String = "UDP"
    Public Property LogDirectory As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")

    Public ReadOnly Property SipUri As String
        Get
            ' A blank server address gives an empty URI rather than a malformed "sip:".
            If String.IsNullOrWhiteSpace(SipServerIp) Then
                Return String.Empty
            End If

            If String.Equals(SipTransportProtocol, "TCP", StringComparison.OrdinalIgnoreCase) Then
                Return $"sip:{SipServerIp};transport=tcp"
            End If

            Return $"sip:{SipServerIp}"
        End Get
    End Property

    Public Function GetSqlConnectionString() As String
        ' Only the server and database name are checked; the user and password may be blank and
        ' are passed through as they are.
        If String.IsNullOrWhiteSpace(DatabaseServer) OrElse String.IsNullOrWhiteSpace(DatabaseName) Then
            Throw New InvalidOperationException("تنظیمات پایگاه‌داده کامل نیست.")
        End If

        ' SQL authentication is always used, with the configured user and password.
        Dim builder As New SqlConnectionStringBuilder() With {
            .DataSource = DatabaseServer,
            .InitialCatalog = DatabaseName,
            .IntegratedSecurity = False,
            .UserID = DatabaseUser,
            .Password = DatabasePassword,
            .TrustServerCertificate = True,
            .PersistSecurityInfo = True
        }

        Return builder.ConnectionString
    End Function
End Class
