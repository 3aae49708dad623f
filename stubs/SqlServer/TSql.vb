' Part of the stand-in for Microsoft SQL Server: translates only the T-SQL that the library sends
' and SQLite lacks, and adds the T-SQL functions that it calls.
Module TSql
    Private ReadOnly rules As String()() = {
        New String() {"IF\s+NOT\s+EXISTS\s*\(\s*SELECT\s+\*\s+FROM\s+sys\.objects\b.*?\)\s*\)\s*CREATE\s+TABLE", "CREATE TABLE IF NOT EXISTS"},
        New String() {"(\[dbo\]|\bdbo)\.", ""},
        New String() {"\bN'", "'"},
        New String() {"\[?int\]?\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)(\s*NOT\s+NULL)?(\s*PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT"},
        New String() {"(\[(\w+)\]\s*\[(int|bigint|smallint|bit)\])", "$1 CHECK (typeof([$2]) IN ('integer', 'null'))"},
        New String() {"(\[(nvarchar|nchar)\]\s*\(\s*\w+\s*\)|\[ntext\])", "$1 COLLATE NOCASE"},
        New String() {"\)\s*ON\s+\[PRIMARY\]", ")"},
        New String() {"\bsysObjects\b", "(SELECT name, 'U' AS xtype FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%')"}
    }

    Function Translate(ByVal sql As String) As String
        For Each rule As String() In rules
            sql = Regex.Replace(sql, rule(0), rule(1), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Next
        Return sql
    End Function

    ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n.</summary>
    Function Top(ByVal statement As String) As String
        Dim m As Match = Regex.Match(statement, "^(\s*SELECT\s+)TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return statement
        Return m.Groups(1).Value & m.Groups(3).Value & " LIMIT " & m.Groups(2).Value
    End Function

    ''' <summary>
    ''' Splits a batch into statements: at each ";" and where a new statement starts without one,
    ''' outside quotes, brackets and parentheses.
    ''' </summary>
    Function Split(ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim start As Integer = 0, depth As Integer = 0
        Dim quote As Char = Nothing
        Dim starts As New Regex("\G(UPDATE|DELETE|INSERT|DROP|ALTER|CREATE|SET\s+\w+\s+(ON|OFF))\b", RegexOptions.IgnoreCase)
        For i As Integer = 0 To sql.Length - 1
            Dim ch As Char = sql(i)
            If quote <> Nothing Then
                If ch = quote Then quote = Nothing
            ElseIf ch = "'"c OrElse ch = """"c Then
                quote = ch
            ElseIf ch = "["c Then
                quote = "]"c
            ElseIf ch = "("c Then
                depth += 1
            ElseIf ch = ")"c Then
                depth -= 1
            ElseIf depth = 0 AndAlso ch = ";"c Then
                result.Add(sql.Substring(start, i - start))
                start = i + 1
            ElseIf depth = 0 AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c OrElse sql(i - 1) = "@"c)) _
                    AndAlso starts.IsMatch(sql, i) AndAlso sql.Substring(start, i - start).Trim.Length > 0 Then
                result.Add(sql.Substring(start, i - start))
                start = i
            End If
        Next
        result.Add(sql.Substring(start))
        Return result.Where(Function(s) s.Trim.Length > 0).ToList()
    End Function

    ''' <summary>The T-SQL functions len, charindex, stuff and str.</summary>
    Sub AddFunctions(ByVal db As SqliteConnection)
        db.CreateFunction(Of Object, Object)("len", Function(s) If(IsNull(s), Nothing, CObj(CStr(s).TrimEnd(" "c).Length)))
        ' Only the two-argument form is registered, and a NULL search string is not checked. SQL
        ' Server's CHARINDEX also takes a start position and gives NULL when either argument is
        ' NULL.
        db.CreateFunction(Of String, Object, Object)("charindex", Function(find, s) If(IsNull(s), Nothing, CObj(CStr(s).IndexOf(find, StringComparison.OrdinalIgnoreCase) + 1)))
        db.CreateFunction(Of Object, Integer, Integer, String, Object)("stuff",
            Function(s, start, length, insert)
                ' A negative length is not rejected here, while SQL Server's STUFF gives NULL for
                ' it.
                If IsNull(s) OrElse start < 1 OrElse start > CStr(s).Length Then Return Nothing
                Dim text As String = CStr(s)
                Return text.Substring(0, start - 1) & insert & text.Substring(Math.Min(text.Length, start - 1 + length))
            End Function)
        ' Only the three-argument form is registered, while SQL Server's STR also takes one or two
        ' arguments, with defaults of 10 and 0.
        db.CreateFunction(Of Object, Integer, Integer, Object)("str",
            Function(x, length, decimals)
                If IsNull(x) Then Return Nothing
                Dim text As String = CDbl(x).ToString("F" & decimals, Globalization.CultureInfo.InvariantCulture)
                Return If(text.Length > length, New String("*"c, length), text.PadLeft(length))
            End Function)
    End Sub

    ''' <summary>SQLite hands a NULL argument to these functions as Nothing.</summary>
    Private Function IsNull(ByVal v As Object) As Boolean
        Return v Is Nothing OrElse IsDBNull(v)
    End Function
End Module
