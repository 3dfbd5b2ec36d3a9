' Stand-in for SQL Server's client provider over MariaDB: rewrites the T-SQL this project sends into MariaDB's
' dialect, one function per construct. String literals are masked first so that no rewrite touches their text.
Imports System.Text.RegularExpressions

Friend Module TSqlRewriter
    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase

    ''' <param name="procParams">A procedure's parameters ({name, mode}) in declared order, for EXEC.</param>
    Function Rewrite(sql As String, procParams As Func(Of String, List(Of String()))) As String
        If String.IsNullOrEmpty(sql) Then Return sql
        Dim inner As String = SpExecuteSql(sql)
        If inner IsNot Nothing Then Return Rewrite(inner, procParams)
        Dim literals As New List(Of String)
        Dim s = Regex.Replace(sql, "'(?:[^']|'')*'", Function(m) Mask(literals, m.Value))
        s = ServerName(s)
        s = DboPrefix(s)
        s = OwnDatabaseOnly(s, "COLUMNS", "TABLE_SCHEMA")
        s = ParameterNames(s)
        s = SessionIdentity(s)
        s = TopN(s)
        s = IsNullFunction(s)
        s = ConvertFunction(s)
        s = DateAddFunction(s)
        s = StrFunction(s)
        s = SubstringFromZero(s)
        s = IsNumericFunction(s, literals)
        s = PatIndex(s, literals)
        s = LikeCharacterClass(s, literals)
        s = ExecProcedure(s, procParams)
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
    Private Function OwnDatabaseOnly(s As String, view As String, schemaColumn As String, Optional columns As String = "*", Optional condition As String = "") As String
        Return Regex.Replace(s, "\bINFORMATION_SCHEMA\." & view &
                             "\b(\s+(?:AS\s+)?(?!(?:WHERE|ORDER|GROUP|HAVING|UNION|JOIN|INNER|LEFT|RIGHT|FULL|CROSS|ON|WITH)\b)[A-Za-z_]\w*)?",
                             Function(m) "(SELECT " & columns & " FROM INFORMATION_SCHEMA." & view & " WHERE " & schemaColumn &
                                 " = DATABASE()" & condition & ")" & If(m.Groups(1).Success, m.Groups(1).Value, " " & view), Opt)
    End Function

    ' SQL Server names procedure parameters with their "@" and lists no return value (RETURN_VALUE, see the command).
    Private Function ParameterNames(s As String) As String
        Return OwnDatabaseOnly(s, "PARAMETERS", "SPECIFIC_SCHEMA",
                               "SPECIFIC_NAME, ORDINAL_POSITION, PARAMETER_MODE, CONCAT('@', PARAMETER_NAME) AS PARAMETER_NAME, DATA_TYPE",
                               " AND PARAMETER_NAME <> 'RETURN_VALUE'")
    End Function

    ' @@IDENTITY, the session's last identity value (also one inserted by a procedure it called).
    Private Function SessionIdentity(s As String) As String
        Return Regex.Replace(s, "@@IDENTITY\b", "LAST_INSERT_ID()", Opt)
    End Function

    Private Function TopN(s As String) As String
        Return Regex.Replace(s, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)\s*;?\s*$", "SELECT $2 LIMIT $1", Opt Or RegexOptions.Singleline)
    End Function

    Private Function IsNullFunction(s As String) As String
        Return ReplaceCall(s, "ISNULL", Function(a) "IFNULL(" & String.Join(", ", a) & ")")
    End Function

    ' CONVERT(type, x [, style]) for the types sent: BIGINT, NUMERIC (SQL Server's default precision 18, scale 0) and
    ' VARCHAR (default length 30).
    Private Function ConvertFunction(s As String) As String
        Return ReplaceCall(s, "CONVERT",
                           Function(a)
                               Dim type = Regex.Replace(a(0), "\s", "").ToUpperInvariant
                               If type = "BIGINT" Then type = "SIGNED"
                               If type.StartsWith("NUMERIC") Then type = "DECIMAL" & If(type = "NUMERIC", "(18,0)", type.Substring(7))
                               If type = "VARCHAR" Then type = "CHAR(30)"
                               Return "CAST(" & a(1) & " AS " & type & ")"
                           End Function)
    End Function

    ' DATEADD(day, n, x), the one date part sent.
    Private Function DateAddFunction(s As String) As String
        Return ReplaceCall(s, "DATEADD", Function(a) If(a(0).ToUpperInvariant = "DAY", "DATE_ADD(" & a(2) & ", INTERVAL (" & a(1) & ") DAY)", Nothing))
    End Function

    ' STR(x, length, decimals): right-aligned in length characters, all '*' when the number does not fit.
    Private Function StrFunction(s As String) As String
        Return ReplaceCall(s, "STR",
                           Function(a)
                               Dim length = If(a.Count > 1, a(1), "10")
                               Dim text = "CAST((" & a(0) & ") AS DECIMAL(38, " & If(a.Count > 2, a(2), "0") & "))"
                               Return "IF(CHAR_LENGTH(" & text & ") > " & length & ", REPEAT('*', " & length & "), LPAD(" & text & ", " & length & ", ' '))"
                           End Function)
    End Function

    ' SQL Server's SUBSTRING(x, 0, n) gives the first n - 1 characters, MariaDB's gives none.
    Private Function SubstringFromZero(s As String) As String
        Return ReplaceCall(s, "SUBSTRING", Function(a) If(a.Count = 3 AndAlso a(1) = "0", "SUBSTRING(" & a(0) & ", 1, (" & a(2) & ") - 1)", Nothing))
    End Function

    Private Function IsNumericFunction(s As String, literals As List(Of String)) As String
        Return ReplaceCall(s, "ISNUMERIC", Function(a) "(" & a(0) & " REGEXP " & Literal(literals, "^\s*[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)([eE][-+]?[0-9]+)?\s*$") & ")")
    End Function

    ' PATINDEX('%pattern%', x): the position of the first match, 0 for none.
    Private Function PatIndex(s As String, literals As List(Of String)) As String
        Return ReplaceCall(s, "PATINDEX",
                           Function(a)
                               Dim m = Regex.Match(a(0), "^N?'\x01(\d+)'$")
                               If Not m.Success Then Return Nothing
                               Dim pattern = LikeToRegex(Unquote(literals(CInt(m.Groups(1).Value))))
                               If pattern.StartsWith("^.*") Then pattern = pattern.Substring(3)
                               If pattern.EndsWith(".*$") Then pattern = pattern.Substring(0, pattern.Length - 3)
                               Return "REGEXP_INSTR(" & a(1) & ", " & Literal(literals, pattern) & ")"
                           End Function)
    End Function

    ' LIKE patterns with character classes ([a-z], [^0-9]), which MariaDB's LIKE lacks, become REGEXP.
    Private Function LikeCharacterClass(s As String, literals As List(Of String)) As String
        Return Regex.Replace(s, "\bLIKE\s+N?'\x01(\d+)'",
                             Function(m)
                                 Dim pattern = Unquote(literals(CInt(m.Groups(1).Value)))
                                 Return If(pattern.Contains("["), "REGEXP " & Literal(literals, LikeToRegex(pattern)), m.Value)
                             End Function, Opt)
    End Function

    ' EXEC p @a = x, … (or values in order): CALL p(…) in the procedure's parameter order; a parameter left out is NULL,
    ' or the session variable of its name when it is an output.
    Private Function ExecProcedure(s As String, procParams As Func(Of String, List(Of String()))) As String
        Dim m = Regex.Match(s, "^\s*EXEC(?:UTE)?\s+(\w+)\s*(.*?)\s*;?\s*$", Opt Or RegexOptions.Singleline)
        If Not m.Success OrElse procParams Is Nothing Then Return s
        Dim given As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim args = If(m.Groups(2).Value = "", New List(Of String), SplitArgs(m.Groups(2).Value))
        For i = 0 To args.Count - 1
            Dim named = Regex.Match(args(i), "^@(\w+)\s*=\s*(.*)$", RegexOptions.Singleline)
            given(If(named.Success, named.Groups(1).Value, "#" & i)) = If(named.Success, named.Groups(2).Value, args(i))
        Next
        Dim declared = procParams(m.Groups(1).Value)
        Dim values As New List(Of String)
        For i = 0 To declared.Count - 1
            Dim name = declared(i)(0)
            values.Add(If(given.ContainsKey(name), given(name), If(given.ContainsKey("#" & i), given("#" & i), If(declared(i)(1) = "IN", "NULL", "@" & name))))
        Next
        Return "CALL " & m.Groups(1).Value & "(" & String.Join(", ", values) & ")"
    End Function

    ' exec sp_executesql N'…' runs the statement in the literal; a procedure call there may leave out its EXEC.
    Private Function SpExecuteSql(sql As String) As String
        Dim m = Regex.Match(sql, "^\s*EXEC(?:UTE)?\s+(?:dbo\.)?sp_executesql\s+N?'((?:[^']|'')*)'\s*;?\s*$", Opt)
        If Not m.Success Then Return Nothing
        Dim inner = m.Groups(1).Value.Replace("''", "'")
        Return If(Regex.IsMatch(inner, "^\s*(?!(?:SELECT|SET|EXEC|EXECUTE)\b)[\w.]+\s+@\w+\s*=", Opt), "EXEC " & inner, inner)
    End Function

    ' Replaces each call name(…) by what build makes of its arguments (calls within them replaced first); Nothing
    ' from build keeps the call.
    Private Function ReplaceCall(s As String, name As String, build As Func(Of List(Of String), String)) As String
        Dim find As New Regex("\b" & name & "\s*\(", Opt)
        Dim m = find.Match(s)
        While m.Success
            Dim start = m.Index + m.Length, close = start, depth = 1
            While close < s.Length
                If s(close) = "("c Then depth += 1
                If s(close) = ")"c Then depth -= 1
                If depth = 0 Then Exit While
                close += 1
            End While
            If close >= s.Length Then Exit While
            Dim args = SplitArgs(s.Substring(start, close - start)).Select(Function(a) ReplaceCall(a, name, build)).ToList()
            Dim replacement = If(build(args), m.Value & String.Join(", ", args) & ")")
            s = s.Substring(0, m.Index) & replacement & s.Substring(close + 1)
            m = find.Match(s, m.Index + replacement.Length)
        End While
        Return s
    End Function

    ' The comma-separated arguments of a call (literals are masked, so only parentheses nest).
    Private Function SplitArgs(text As String) As List(Of String)
        Dim args As New List(Of String)
        Dim depth = 0, start = 0
        For i = 0 To text.Length - 1
            If text(i) = "("c Then depth += 1
            If text(i) = ")"c Then depth -= 1
            If text(i) = ","c AndAlso depth = 0 Then
                args.Add(text.Substring(start, i - start).Trim)
                start = i + 1
            End If
        Next
        args.Add(text.Substring(start).Trim)
        Return args
    End Function

    ' A T-SQL LIKE pattern as an anchored regular expression.
    Private Function LikeToRegex(pattern As String) As String
        Dim r As New Text.StringBuilder("^")
        Dim i = 0
        While i < pattern.Length
            Dim c = pattern(i)
            Dim close = If(c = "["c, pattern.IndexOf("]"c, i + 2), -1)
            If c = "%"c Then
                r.Append(".*")
            ElseIf c = "_"c Then
                r.Append(".")
            ElseIf close > 0 Then
                r.Append(pattern, i, close - i + 1)
                i = close
            ElseIf Char.IsLetterOrDigit(c) OrElse c = " "c Then
                r.Append(c)
            Else
                r.Append("\").Append(c)
            End If
            i += 1
        End While
        Return r.Append("$").ToString
    End Function

    Private Function Unquote(literal As String) As String
        Return literal.Substring(literal.IndexOf("'"c) + 1, literal.Length - literal.IndexOf("'"c) - 2).Replace("''", "'")
    End Function

    ' A new masked literal with the text (MariaDB reads backslashes in literals as escapes).
    Private Function Literal(literals As List(Of String), text As String) As String
        Return Mask(literals, "'" & text.Replace("\", "\\").Replace("'", "''") & "'")
    End Function

    ' Keeps a quoted literal aside and stands a numbered mark for it in the statement.
    Private Function Mask(literals As List(Of String), quoted As String) As String
        literals.Add(quoted)
        Return "'" & ChrW(1) & (literals.Count - 1) & "'"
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
