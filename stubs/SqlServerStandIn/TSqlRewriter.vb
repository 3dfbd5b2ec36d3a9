' Stand-in for SQL Server's client provider over MariaDB: rewrites the T-SQL this project sends into MariaDB's
' dialect, one function per construct. String literals are masked first so that no rewrite touches their text.
Imports System.Text.RegularExpressions

Friend Module TSqlRewriter
    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase

    Function Rewrite(sql As String) As String
        If String.IsNullOrEmpty(sql) Then Return sql
        Dim literals As New List(Of String)
        Dim s = Regex.Replace(sql, "'(?:[^']|'')*'",
                              Function(m)
                                  literals.Add(m.Value)
                                  Return "'" & ChrW(1) & (literals.Count - 1) & "'"
                              End Function)
        s = ServerName(s)
        s = DboPrefix(s)
        s = OwnDatabaseOnly(s, "COLUMNS", "TABLE_SCHEMA")
        s = ScopeIdentity(s)
        s = IdentCurrent(s)
        s = GetDate(s)
        s = StatementBreaks(s)
        Return Regex.Replace(s, "'\x01(\d+)'", Function(m) literals(CInt(m.Groups(1).Value)))
    End Function

    Private Function ServerName(s As String) As String
        Return Regex.Replace(s, "@@ServerName\b", "@@hostname", Opt)
    End Function

    Private Function DboPrefix(s As String) As String
        Return Regex.Replace(s, "\bdbo\.(?=\w)", "", Opt)
    End Function

    ' MariaDB's INFORMATION_SCHEMA views span all databases, SQL Server's answer for the current one: read the view
    ' through a derived table limited to DATABASE(), keeping the caller's alias (or the view's name as alias).
    Private Function OwnDatabaseOnly(s As String, view As String, schemaColumn As String) As String
        Return Regex.Replace(s, "\bINFORMATION_SCHEMA\." & view &
                             "\b(\s+(?:AS\s+)?(?!(?:WHERE|ORDER|GROUP|HAVING|UNION|JOIN|INNER|LEFT|RIGHT|FULL|CROSS|ON|WITH)\b)[A-Za-z_]\w*)?",
                             Function(m) "(SELECT * FROM INFORMATION_SCHEMA." & view & " WHERE " & schemaColumn &
                                 " = DATABASE())" & If(m.Groups(1).Success, m.Groups(1).Value, " " & view), Opt)
    End Function

    Private Function ScopeIdentity(s As String) As String
        Return Regex.Replace(s, "\bSCOPE_IDENTITY\s*\(\s*\)", "LAST_INSERT_ID()", Opt)
    End Function

    ' IDENT_CURRENT('t'): the last identity value given out in table t, by any session.
    Private Function IdentCurrent(s As String) As String
        Return Regex.Replace(s, "\bIDENT_CURRENT\s*\(\s*('\x01\d+')\s*\)",
                             "(SELECT AUTO_INCREMENT - 1 FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = $1)", Opt)
    End Function

    Private Function GetDate(s As String) As String
        Return Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "NOW()", Opt)
    End Function

    ' SQL Server runs statements written one after another without ";": a line that starts an INSERT, UPDATE or
    ' DELETE after a line that ends another statement begins a new one.
    Private Function StatementBreaks(s As String) As String
        Return Regex.Replace(s, "(?<=[^;\s])(\s*\n\s*)(?=(?:INSERT|UPDATE|DELETE)\b)", ";$1", Opt)
    End Function
End Module
