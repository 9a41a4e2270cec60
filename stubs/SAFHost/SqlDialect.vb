' Stand-in for the SAF host's SQL Server: turns the plug-in's SQL into what SQLite runs, as far as
' the plug-in's SQL needs it. The SQL itself stays as the plug-in wrote it.
Friend Module SqlDialect

    Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Function ToSQLite(sql As String) As String
        Dim drop = Regex.Match(sql, "^\s*IF\s+OBJECT_ID\s*\(.*\)\s+IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+(.+)$", Options)
        If drop.Success Then Return "DROP TABLE IF EXISTS " & drop.Groups(1).Value

        ' Outside literals: N'...', isnull(, dbo. and Convert(datetime, ...).
        Dim parts = Regex.Split(sql, "('(?:[^']|'')*')")
        For i = 0 To parts.Length - 1 Step 2
            If i + 1 < parts.Length Then parts(i) = Regex.Replace(parts(i), "(?<![\w\]])N$", "")
            parts(i) = Regex.Replace(parts(i), "\bisnull\s*\(", "ifnull(", Options)
            parts(i) = Regex.Replace(parts(i), "\bdbo\.", "", Options)
            parts(i) = Regex.Replace(parts(i), "\bConvert\s*\(\s*datetime\s*,", "Convert(NULL,", Options)
        Next
        sql = String.Concat(parts)

        ' (SELECT TOP 1 ...) becomes (SELECT ... LIMIT 1).
        Do
            Dim top = Regex.Match(Mask(sql), "\(\s*SELECT\s+(TOP\s+1\s+)", Options)
            If Not top.Success Then Exit Do
            sql = sql.Insert(TopLevel(Mask(sql), ")", top.Index + 1), " LIMIT 1").Remove(top.Groups(1).Index, top.Groups(1).Length)
        Loop

        ' UPDATE <alias> SET ... FROM <tables> [WHERE ...] updates the aliased table through its ID.
        Dim masked = Mask(sql)
        Dim update = Regex.Match(masked, "^\s*UPDATE\s+(\w+)\s+SET\s", Options)
        Dim fromAt = If(update.Success, TopLevel(masked, "FROM", update.Length), -1)
        If fromAt < 0 Then Return sql
        Dim whereAt = TopLevel(masked, "WHERE", fromAt)
        Dim aliasName = update.Groups(1).Value
        Dim fromPart = sql.Substring(fromAt, If(whereAt < 0, sql.Length, whereAt) - fromAt)
        Dim table = Regex.Match(fromPart, "(?:\bFROM|,|\bJOIN)\s+([\w\[\]]+)\s+(?:AS\s+)?" & aliasName & "\b", Options).Groups(1).Value
        Dim setStart = update.Groups(1).Index + aliasName.Length
        Return "UPDATE " & table & " AS saf_update" & sql.Substring(setStart, fromAt - setStart) & fromPart & " WHERE " &
            If(whereAt < 0, "", "(" & sql.Substring(whereAt + 5) & ") AND ") & aliasName & ".ID = saf_update.ID"
    End Function

    ''' <summary>Blanks literals and bracketed names, keeping every position.</summary>
    Private Function Mask(sql As String) As String
        Return Regex.Replace(sql, "'(?:[^']|'')*'|\[(?:[^\]]|\]\])*\]", Function(m) New String(" "c, m.Length))
    End Function

    ''' <summary>Where the word stands outside parentheses from start on, or -1.</summary>
    Private Function TopLevel(masked As String, word As String, start As Integer) As Integer
        Dim depth = 0
        For i = start To masked.Length - word.Length
            If depth = 0 AndAlso String.Compare(masked, i, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                (word = ")" OrElse (Not IsWordChar(masked, i - 1) AndAlso Not IsWordChar(masked, i + word.Length))) Then Return i
            If masked(i) = "("c Then depth += 1
            If masked(i) = ")"c Then depth -= 1
        Next
        Return -1
    End Function

    Private Function IsWordChar(text As String, i As Integer) As Boolean
        Return i >= 0 AndAlso i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "_"c)
    End Function

End Module
