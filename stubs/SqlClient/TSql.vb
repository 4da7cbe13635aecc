' Stand-in for Microsoft.Data.SqlClient (SQL Server is not to be had here, and the real client
' cannot connect under Mono): SoftPhoneApp's statements are handed to MariaDB through the
' MySqlConnector package, after the few rewrites below.
'
' Rewrites, applied outside string literals only:
'   SELECT [DISTINCT] TOP n ...   ->  SELECT [DISTINCT] ... LIMIT n   (one statement, LIMIT at its end)
'   ISNULL(a, b)                  ->  IFNULL(a, b)
'   IDENTITY(seed, step)          ->  AUTO_INCREMENT
'   dbo.X                         ->  X   (dbo is the catalog's default schema: the connection's database)
' Any other schema prefix (almasaccounting.X) is left alone and names a MariaDB database.
' Each connection also sets sql_mode NO_BACKSLASH_ESCAPES, so a backslash in a literal is a plain
' character as in T-SQL.
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Turns the T-SQL that SoftPhoneApp writes into SQL that MariaDB reads the same way.
''' </summary>
Friend Module TSql
    Private ReadOnly LiteralPattern As New Regex("'(?:[^']|'')*'", RegexOptions.Compiled)
    Private ReadOnly TopPattern As New Regex("^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private ReadOnly IsNullPattern As New Regex("\bISNULL\s*\(", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private ReadOnly IdentityPattern As New Regex("\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private ReadOnly DboPattern As New Regex("\bdbo\.", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Public Function Rewrite(sql As String) As String
        If String.IsNullOrEmpty(sql) Then Return sql

        ' Only the text between literals is rewritten; the literals are copied unchanged.
        Dim result As New StringBuilder()
        Dim position = 0
        For Each literal As Match In LiteralPattern.Matches(sql)
            result.Append(RewriteCode(sql.Substring(position, literal.Index - position)))
            result.Append(literal.Value)
            position = literal.Index + literal.Length
        Next
        result.Append(RewriteCode(sql.Substring(position)))

        ' TOP n sits at the start of the statement, where no literal comes before it.
        Dim text = result.ToString()
        Dim top = TopPattern.Match(text)
        If top.Success Then
            text = top.Groups(1).Value & text.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(2).Value
        End If
        Return text
    End Function

    Private Function RewriteCode(code As String) As String
        code = IsNullPattern.Replace(code, "IFNULL(")
        code = IdentityPattern.Replace(code, "AUTO_INCREMENT")
        Return DboPattern.Replace(code, String.Empty)
    End Function
End Module
