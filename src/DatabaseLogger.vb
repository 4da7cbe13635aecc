Imports Microsoft.Data.SqlClient

''' <summary>
''' The call log, the auto-dialer's list and the schema the program writes, in the settings'
''' database. Every call opens its own connection, since calls come from SIP threads and from the
''' auto-dialer's parallel workers.
''' </summary>
Public Class DatabaseLogger
    ''' <summary>
    ''' Supplies the connection string that OpenConnection uses and the database name that
    ''' EnsureSchema matches against INFORMATION_SCHEMA.
    ''' </summary>
    Private ReadOnly _settings As SoftPhoneSettings

    ''' <summary>
    ''' The order of these columns fixes the reader ordinals 0 to 6 in QueryTargets. Reordering them
    ''' without changing the GetInt64 and TextOrEmpty calls would misread every row.
    ''' </summary>
    Private Const TargetColumns As String = "Id, PhoneNumber, UserName, Faaliat, NoeFaaliat, DtmfValue, LastCallTime"

    ''' <summary>
    ''' The tables the program itself writes, each created when missing.
    ''' </summary>
    Private Shared ReadOnly SchemaTables As String()() = {
        New String() {"CallLogs",
            "CREATE TABLE dbo.CallLogs (Id BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, PhoneNumber NVARCHAR(100) NULL, " &
            "Direction NVARCHAR(20) NULL, ExtensionNumber NVARCHAR(50) NULL, StartTime DATETIME NOT NULL, EndTime DATETIME NULL, " &
            "DurationSeconds INT NOT NULL, RecordingPath NVARCHAR(500) NULL)"},
        New String() {"AutoDialTargets",
            "CREATE TABLE dbo.AutoDialTargets (Id BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, PhoneNumber NVARCHAR(50) NOT NULL, " &
            "UserName NVARCHAR(100) NULL, Faaliat NVARCHAR(100) NULL, NoeFaaliat NVARCHAR(100) NULL, DtmfValue NVARCHAR(50) NULL, " &
            "LastCallTime DATETIME NULL)"},
        New String() {"tblLevelSupport",
            "CREATE TABLE dbo.tblLevelSupport (id BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, fldRowNo INT NULL, " &
            "fldCodeMoshtari NVARCHAR(50) NULL, fldName NVARCHAR(100) NULL, fldSemat NVARCHAR(100) NULL, " &
            "fldMobile NVARCHAR(50) NULL, fldLevel NVARCHAR(50) NULL)"},
        New String() {"DialsNew",
            "CREATE TABLE dbo.DialsNew (src NVARCHAR(50) NULL, dst NVARCHAR(50) NULL)"}
    }

    Public Sub New(settings As SoftPhoneSettings)
        _settings = settings
    End Sub

    ''' <summary>
    ''' Creates the call log, the auto-dial list, dbo.tblLevelSupport and DialsNew when missing.
    ''' INFORMATION_SCHEMA.TABLES names the current database in TABLE_CATALOG on SQL Server and in
    ''' TABLE_SCHEMA on MariaDB, so the same check serves both.
    ''' </summary>
    Public Sub EnsureSchema()
        ' One connection serves every check and create. Tables are handled in array order, each
        ' existence check before its CREATE.
        Using conn = OpenConnection()
            For Each table In SchemaTables
                ' Tables are matched by name only, so a table that already exists with other
                ' columns is left as it is.
                Dim existsSql = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @name AND @db IN (TABLE_CATALOG, TABLE_SCHEMA)"
                Using check As New SqlCommand(existsSql, conn)
                    check.Parameters.AddWithValue("@name", table(0))
                    check.Parameters.AddWithValue("@db", _settings.DatabaseName)
                    ' Skipping an existing table means later edits to a CREATE statement in
                    ' SchemaTables never reach a database that already has that table.
                    If Convert.ToInt32(check.ExecuteScalar()) > 0 Then Continue For
                End Using
                ' table(1) is the CREATE statement. If it fails, the exception leaves the loop:
                ' tables created earlier stay and later ones are not attempted.
                Using create As New SqlCommand(table(1), conn)
                    create.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Sub LogCall(record As CallRecord)
        ' Id is left to the IDENTITY column, so each call adds a new row and nothing here updates
        ' an earlier one.
        Dim sql = "INSERT INTO dbo.CallLogs (PhoneNumber, Direction, ExtensionNumber, StartTime, EndTime, DurationSeconds, RecordingPath) " &
                  "VALUES (@number, @direction, @extension, @start, @end, @duration, @path)"
        Using conn = OpenConnection()
            Using cmd As New SqlCommand(sql, conn)
                ' ValueOrNull turns a Nothing string into DBNull, so the nullable text columns get
                ' NULL and the parameter still carries a value.
                cmd.Parameters.AddWithValue("@number", ValueOrNull(record.PhoneNumber))
                cmd.Parameters.AddWithValue("@direction", ValueOrNull(record.Direction))
                cmd.Parameters.AddWithValue("@extension", ValueOrNull(record.ExtensionNumber))
                cmd.Parameters.AddWithValue("@start", record.StartTime)
                ' An EndTime without a value, as for a call still in progress, is stored as NULL.
                ' Otherwise the boxed DateTime is sent.
                cmd.Parameters.AddWithValue("@end", If(record.EndTime.HasValue, CObj(record.EndTime.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@duration", record.DurationSeconds)
                cmd.Parameters.AddWithValue("@path", ValueOrNull(record.RecordingPath))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The call log, newest first. A blank filter matches every row; the number filter matches
    ''' numbers that contain it, the extension filter the extension itself.
    ''' </summary>
    Public Function GetCallHistory(numberFilter As String, extensionFilter As String) As List(Of CallRecord)
        ' WHERE 1 = 1 lets each optional filter be appended as " AND ..." without tracking whether
        ' it is the first condition.
        Dim sql = "SELECT PhoneNumber, Direction, ExtensionNumber, StartTime, EndTime, DurationSeconds, RecordingPath FROM dbo.CallLogs WHERE 1 = 1"
        If Not String.IsNullOrWhiteSpace(numberFilter) Then sql &= " AND PhoneNumber LIKE @number"
        If Not String.IsNullOrWhiteSpace(extensionFilter) Then sql &= " AND ExtensionNumber = @extension"
        ' Id DESC breaks ties between calls with the same StartTime, putting the later insert
        ' first.
        sql &= " ORDER BY StartTime DESC, Id DESC"

        Dim records As New List(Of CallRecord)
        Using conn = OpenConnection()
            Using cmd As New SqlCommand(sql, conn)
                ' The trimmed filter is wrapped in wildcards. For example, " 912 " becomes "%912%"
                ' and matches 09121234567.
                If Not String.IsNullOrWhiteSpace(numberFilter) Then cmd.Parameters.AddWithValue("@number", $"%{numberFilter.Trim()}%")
                ' The extension must equal the trimmed filter exactly: "10" does not match "101".
                If Not String.IsNullOrWhiteSpace(extensionFilter) Then cmd.Parameters.AddWithValue("@extension", extensionFilter.Trim())
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        records.Add(New CallRecord With {
                            .PhoneNumber = TextOrEmpty(reader, 0),
                            .Direction = TextOrEmpty(reader, 1),
                            .ExtensionNumber = TextOrEmpty(reader, 2),
                            .StartTime = reader.GetDateTime(3),
                            .EndTime = If(reader.IsDBNull(4), CType(Nothing, DateTime?), reader.GetDateTime(4)),
                            .DurationSeconds = reader.GetInt32(5),
                            .RecordingPath = TextOrEmpty(reader, 6)
                        })
                    End While
                End Using
            End Using
        End Using
        ' No matching rows gives an empty list, not Nothing.
        Return records
    End Function

    ''' <summary>
    ''' The auto-dial list in Id order. Each blank filter matches every row; otherwise the user,
    ''' activity (Faaliat) or type of activity (NoeFaaliat) column must contain its text.
    ''' </summary>
    Public Function GetAutoDialTargets(userFilter As String, activityFilter As String, typeFilter As String) As List(Of AutoDialTarget)
        Return QueryTargets(userFilter, activityFilter, typeFilter, pendingOnly:=False)
    End Function

    ''' <summary>
    ''' The same list without the targets already called today (last call empty or before today).
    ''' </summary>
    Public Function GetAutoDialTargetsPending(userFilter As String, activityFilter As String, typeFilter As String) As List(Of AutoDialTarget)
        Return QueryTargets(userFilter, activityFilter, typeFilter, pendingOnly:=True)
    End Function

    ''' <summary>
    ''' Only LastCallTime changes and DtmfValue is kept. An Id with no row updates nothing and
    ''' raises no error.
    ''' </summary>
    Public Sub UpdateAutoDialLastCall(id As Long, callTime As DateTime)
        Using conn = OpenConnection()
            Using cmd As New SqlCommand("UPDATE dbo.AutoDialTargets SET LastCallTime = @time WHERE Id = @id", conn)
                cmd.Parameters.AddWithValue("@time", callTime)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Stores the digits the callee pressed and the time of the call.
    ''' </summary>
    Public Sub UpdateAutoDialResult(id As Long, digits As String, callTime As DateTime)
        Using conn = OpenConnection()
            Using cmd As New SqlCommand("UPDATE dbo.AutoDialTargets SET DtmfValue = @digits, LastCallTime = @time WHERE Id = @id", conn)
                ' A Nothing digits value clears DtmfValue to NULL. An empty string is stored as an
                ' empty string.
                cmd.Parameters.AddWithValue("@digits", ValueOrNull(digits))
                cmd.Parameters.AddWithValue("@time", callTime)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Function QueryTargets(userFilter As String, activityFilter As String, typeFilter As String, pendingOnly As Boolean) As List(Of AutoDialTarget)
        Dim sql = $"SELECT {TargetColumns} FROM dbo.AutoDialTargets WHERE 1 = 1"
        Dim filters As New Dictionary(Of String, String)
        ' The dictionary keys are fixed column names, so only they are spliced into the SQL text,
        ' while the user's text goes through parameters.
        If Not String.IsNullOrWhiteSpace(userFilter) Then filters("UserName") = userFilter.Trim()
        If Not String.IsNullOrWhiteSpace(activityFilter) Then filters("Faaliat") = activityFilter.Trim()
        If Not String.IsNullOrWhiteSpace(typeFilter) Then filters("NoeFaaliat") = typeFilter.Trim()
        For Each column In filters.Keys
            ' Each parameter is named after its column. For example, the user filter becomes
            ' "UserName LIKE @UserName".
            sql &= $" AND {column} LIKE @{column}"
        Next
        ' @today is midnight of the local date. A call yesterday at 23:59 is before it and stays
        ' pending. A call today at 00:00 or later drops the row.
        If pendingOnly Then sql &= " AND (LastCallTime IS NULL OR LastCallTime < @today)"
        sql &= " ORDER BY Id"

        Dim targets As New List(Of AutoDialTarget)
        Using conn = OpenConnection()
            Using cmd As New SqlCommand(sql, conn)
                For Each pair In filters
                    ' The parameters are added in the same dictionary order as the clauses built
                    ' above. Each value is wrapped as %text% for a contains-match.
                    cmd.Parameters.AddWithValue($"@{pair.Key}", $"%{pair.Value}%")
                Next
                If pendingOnly Then cmd.Parameters.AddWithValue("@today", DateTime.Today)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        targets.Add(New AutoDialTarget With {
                            .Id = reader.GetInt64(0),
                            .PhoneNumber = TextOrEmpty(reader, 1),
                            .User = TextOrEmpty(reader, 2),
                            .Faaliat = TextOrEmpty(reader, 3),
                            .NoeFaaliat = TextOrEmpty(reader, 4),
                            .DtmfValue = TextOrEmpty(reader, 5),
                            .LastCallTime = If(reader.IsDBNull(6), CType(Nothing, DateTime?), reader.GetDateTime(6))
                        })
                    End While
                End Using
            End Using
        End Using
        Return targets
    End Function

    Private Function OpenConnection() As SqlConnection
        ' A new connection per call avoids sharing one across the SIP threads and the parallel
        ' dialer workers.
        Dim conn As New SqlConnection(_settings.GetSqlConnectionString())
        Try
            conn.Open()
        Catch
            ' If Open fails, no caller's Using ever holds the connection, so it is disposed here
            ' before the exception is rethrown.
            conn.Dispose()
            Throw
        End Try
        ' The caller owns the open connection and must dispose it, as every method here does with
        ' Using.
        Return conn
    End Function

    Private Shared Function ValueOrNull(value As String) As Object
        ' Only Nothing becomes DBNull. An empty string is sent as an empty string, not NULL.
        Return If(value Is Nothing, DBNull.Value, CObj(value))
    End Function

    Private Shared Function TextOrEmpty(reader As SqlDataReader, ordinal As Integer) As String
        ' NULL reads as an empty string, so the grids never get Nothing. Such a value written back
        ' through ValueOrNull is stored as an empty string rather than NULL.
        Return If(reader.IsDBNull(ordinal), String.Empty, reader.GetString(ordinal))
    End Function
End Class
