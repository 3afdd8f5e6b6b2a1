' Turns the T-SQL that SqlClient and LINQ to SQL send into MariaDB SQL. Values stay parameters
' (@p0, ...): MySqlConnector binds them by the same names.

Public Module SqlRewriter

    ''' <summary>Drops T-SQL session options (SET NOCOUNT ON, SET ANSI_NULLS, QUOTED_IDENTIFIER ON,
    ''' SET TRANSACTION ISOLATION LEVEL ..., SET DATEFORMAT dmy, ...); other SET lines stay.</summary>
    Public Function StripSetOptions(sql As String) As String
        sql = Regex.Replace(sql, "(?im)(^|;)\s*SET\s+(TRANSACTION\s+ISOLATION\s+LEVEL\s+[A-Z ]+|(?:[A-Z_]+\s*,\s*)*[A-Z_]+\s+(ON|OFF)|" &
                             "(DATEFORMAT|DATEFIRST|LANGUAGE|TEXTSIZE|LOCK_TIMEOUT|DEADLOCK_PRIORITY|ROWCOUNT)\s+[^;\r\n]*)[ \t\r]*(?=;|$)", "$1")
        Return Regex.Replace(sql, "^[\s;]+", "")
    End Function

    ''' <summary>Strips brackets, quotes and the schema from a name such as [dbo].[Proc].</summary>
    Public Function StripName(name As String) As String
        Dim parts = name.Split("."c)
        Return parts(parts.Length - 1).Trim().Trim("["c, "]"c, "`"c)
    End Function

    Public Function ToMariaDb(sql As String) As String
        sql = Brackets(sql)
        sql = Regex.Replace(sql, "(?i)(`dbo`|\bdbo)\s*\.\s*", "")
        sql = Converts(sql)
        sql = Tops(sql)
        sql = Regex.Replace(sql, "(?i)\bISNULL\s*\(", "IFNULL(")
        sql = Regex.Replace(sql, "(?i)\bLEN\s*\(", "CHAR_LENGTH(")
        sql = Regex.Replace(sql, "(?i)\bGETDATE\s*\(\s*\)", "NOW()")
        sql = Regex.Replace(sql, "(?i)\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", "LAST_INSERT_ID()")
        ' LINQ to SQL separates the statements of one command by a blank line.
        sql = Regex.Replace(sql, "(?i)(\r?\n[ \t]*){2,}(?=\s*(SELECT|INSERT|UPDATE|DELETE)\b)", ";" & vbLf)
        Return sql
    End Function

    ''' <summary>[name] -> `name`, outside string literals.</summary>
    Private Function Brackets(sql As String) As String
        Dim result As New StringBuilder()
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            If c = "'"c Then
                Dim close = sql.IndexOf("'"c, i + 1)
                While close >= 0 AndAlso close + 1 < sql.Length AndAlso sql(close + 1) = "'"c
                    close = sql.IndexOf("'"c, close + 2)
                End While
                If close < 0 Then close = sql.Length - 1
                result.Append(sql, i, close - i + 1)
                i = close + 1
            ElseIf c = "["c Then
                Dim name As New StringBuilder()
                i += 1
                While i < sql.Length
                    If sql(i) = "]"c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = "]"c Then
                            name.Append("]"c) : i += 2 : Continue While
                        End If
                        Exit While
                    End If
                    name.Append(sql(i)) : i += 1
                End While
                result.Append("`").Append(name.ToString().Replace("`", "``")).Append("`")
                i += 1
            Else
                result.Append(c) : i += 1
            End If
        End While
        Return result.ToString()
    End Function

    ''' <summary>Index of the ")" closing the "(" at index open, or -1.</summary>
    Private Function MatchingParen(sql As String, open As Integer) As Integer
        Dim depth = 0
        Dim inQuote = False
        For i = open To sql.Length - 1
            Dim c = sql(i)
            If c = "'"c Then inQuote = Not inQuote
            If inQuote Then Continue For
            If c = "("c Then depth += 1
            If c = ")"c Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Splits the text between two parentheses at its top-level commas.</summary>
    Private Function SplitArgs(inner As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0
        Dim inQuote = False
        For i = 0 To inner.Length - 1
            Dim c = inner(i)
            If c = "'"c Then inQuote = Not inQuote
            If inQuote Then Continue For
            If c = "("c Then depth += 1
            If c = ")"c Then depth -= 1
            If c = ","c AndAlso depth = 0 Then parts.Add(inner.Substring(start, i - start)) : start = i + 1
        Next
        parts.Add(inner.Substring(start))
        Return parts
    End Function

    ''' <summary>CONVERT(Type, expr [, style]) -> CAST(expr AS mariadb-type).</summary>
    Private Function Converts(sql As String) As String
        Dim pattern As New Regex("(?i)\bCONVERT\s*\(")
        Dim m = pattern.Match(sql)
        While m.Success
            Dim open = m.Index + m.Length - 1
            Dim close = MatchingParen(sql, open)
            If close < 0 Then Exit While
            Dim args = SplitArgs(sql.Substring(open + 1, close - open - 1))
            If args.Count >= 2 Then
                Dim cast = "CAST(" & args(1).Trim() & " AS " & CastType(args(0).Trim()) & ")"
                sql = sql.Substring(0, m.Index) & cast & sql.Substring(close + 1)
            End If
            m = pattern.Match(sql, m.Index + 1)
        End While
        Return sql
    End Function

    Private Function CastType(sqlServerType As String) As String
        Dim t = sqlServerType.ToLowerInvariant().Replace(" ", "")
        If t.StartsWith("float") OrElse t.StartsWith("real") Then Return "DOUBLE"
        If t = "int" OrElse t = "bigint" OrElse t = "smallint" OrElse t = "tinyint" OrElse t = "bit" Then Return "SIGNED"
        If t.Contains("char") OrElse t.Contains("text") OrElse t = "uniqueidentifier" Then Return "CHAR"
        If t.StartsWith("datetime") OrElse t = "smalldatetime" Then Return "DATETIME"
        If t = "date" Then Return "DATE"
        If t.StartsWith("decimal") OrElse t.StartsWith("numeric") Then Return "DECIMAL" & t.Substring(7)
        If t.Contains("money") Then Return "DECIMAL(19,4)"
        Return sqlServerType
    End Function

    ''' <summary>SELECT [DISTINCT] TOP (n) ... -> SELECT [DISTINCT] ... LIMIT n, at the end of the
    ''' statement or of the parenthesised subquery that holds it.</summary>
    Private Function Tops(sql As String) As String
        Dim pattern As New Regex("(?i)\bSELECT\s+(DISTINCT\s+)?TOP\s*(?:\(\s*(\d+|@\w+)\s*\)|(\d+))")
        Dim m = pattern.Match(sql)
        While m.Success
            Dim count = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
            Dim before = sql.Substring(0, m.Index).TrimEnd()
            Dim endAt = sql.Length
            If before.EndsWith("(") Then
                Dim close = MatchingParen(sql, before.Length - 1)
                If close > 0 Then endAt = close
            Else
                While endAt > 0 AndAlso (Char.IsWhiteSpace(sql(endAt - 1)) OrElse sql(endAt - 1) = ";"c)
                    endAt -= 1
                End While
            End If
            sql = sql.Substring(0, endAt) & " LIMIT " & count & sql.Substring(endAt)
            sql = sql.Substring(0, m.Index) & "SELECT " & m.Groups(1).Value & sql.Substring(m.Index + m.Length)
            m = pattern.Match(sql)
        End While
        Return sql
    End Function

    ''' <summary>Recognises "EXEC [@ret =] proc [@name =] value [OUTPUT], ..." (how LINQ to SQL calls a
    ''' procedure function). Each argument is (parameter name or Nothing, value expression, is output).</summary>
    Public Function ParseExec(sql As String, ByRef procName As String, ByRef returnVar As String,
                              args As List(Of Tuple(Of String, String, Boolean))) As Boolean
        Dim m = Regex.Match(sql, "(?is)^\s*EXEC(?:UTE)?\s+(?:(@\w+)\s*=\s*)?([\w\[\]\.`]+)\s*(.*?)[\s;]*$")
        If Not m.Success Then Return False
        returnVar = If(m.Groups(1).Success, m.Groups(1).Value, Nothing)
        procName = m.Groups(2).Value
        Dim argText = m.Groups(3).Value.Trim()
        If argText = "" Then Return True
        For Each part In SplitArgs(argText)
            Dim a = Regex.Match(part.Trim(), "(?is)^(?:(@\w+)\s*=\s*)?(.*?)(\s+OUT(?:PUT)?)?$")
            args.Add(Tuple.Create(If(a.Groups(1).Success, a.Groups(1).Value, Nothing), a.Groups(2).Value.Trim(), a.Groups(3).Success))
        Next
        Return True
    End Function

    ''' <summary>The value of a literal argument of EXEC: a number, a string or NULL.</summary>
    Public Function LiteralValue(text As String) As Object
        If text.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
        Dim s = Regex.Match(text, "(?s)^N?'(.*)'$")
        If s.Success Then Return s.Groups(1).Value.Replace("''", "'")
        Dim n As Long
        If Long.TryParse(text, n) Then Return n
        Dim d As Double
        If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return text
    End Function

End Module
