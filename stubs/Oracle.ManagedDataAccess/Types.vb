' Stand-in for Oracle's managed client: the Oracle SQL text rewrites it needs before handing the work to PostgreSQL.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Types

    ''' <summary>Oracle SQL text made ready for PostgreSQL: placeholders numbered $1.. in text order.</summary>
    Public NotInheritable Class OracleSql
        ''' <summary>The text to send, with placeholders as $1, $2...</summary>
        Public ReadOnly Property Text As String
        ''' <summary>How many input placeholders the text has.</summary>
        Public ReadOnly Property InCount As Integer
        ''' <summary>How many placeholders followed RETURNING ... INTO; they take the parameters after the input ones.</summary>
        Public ReadOnly Property OutCount As Integer

        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        Private Sub New(text As String, inCount As Integer, outCount As Integer)
            Me.Text = text
            Me.InCount = inCount
            Me.OutCount = outCount
        End Sub

        Public Shared Function Prepare(sql As String) As OracleSql
            Dim hidden As New List(Of String)
            Dim s = Hide(sql, hidden)

            s = Regex.Replace(s, "\b([A-Za-z_][\w$#]*)\.nextval\b", Function(m) "nextval('" & m.Groups(1).Value.ToLowerInvariant() & "')", Opt)
            s = Regex.Replace(s, "(?<![\w.])sysdate\b(?!\s*\()", "sysdate()", Opt)
            s = Regex.Replace(s, "(?<![\w.])systimestamp\b", "localtimestamp", Opt)
            ' Only "where rownum <= n" right after a closing parenthesis becomes a LIMIT on an
            ' alias, and any other ROWNUM passes through unchanged, while Oracle accepts ROWNUM as
            ' a pseudocolumn anywhere.
            s = Regex.Replace(s, "\)\s*where\s+rownum\s*<=\s*(\d+)", ") rownum_q limit $1", Opt)
            s = Regex.Replace(s, "\bfrom\s+dual\s+connect\s+by\s+level\s*<=\s*(.+?)\s*$", "from generate_series(1, ($1)::integer) level", Opt)
            s = Regex.Replace(s, "(?<![\w.])trim\s*\((?!\s*(leading|trailing|both)\b)", "btrim(", Opt)
            s = ListAgg(s)

            Dim outCount = 0
            Dim ret = Regex.Match(s, "\breturning\s+(.+?)\s+into\s+(:[\w$#]+(?:\s*,\s*:[\w$#]+)*)\s*$", Opt)
            If ret.Success Then
                outCount = ret.Groups(2).Value.Split(","c).Length
                s = s.Substring(0, ret.Index) & "returning " & ret.Groups(1).Value
            End If

            Dim n = 0
            s = Regex.Replace(s, "(?<!:):(?![:=])(?=[\w])[\w$#]+", Function(m)
                                                                     n += 1
                                                                     Return "$" & n
                                                                 End Function)
            Return New OracleSql(Show(s, hidden), n, outCount)
        End Function

        ' Replaces string literals, quoted names and comments by markers, so that rewrites and
        ' placeholder numbering see only the SQL around them. A quoted name in upper case is Oracle's
        ' spelling of an unquoted name; PostgreSQL folds those to lower case.
        Private Shared Function Hide(sql As String, hidden As List(Of String)) As String
            Dim sb As New StringBuilder
            Dim i = 0
            Do While i < sql.Length
                Dim c = sql(i)
                Dim j = -1
                If c = "'"c Then
                    j = i + 1
                    Do While j < sql.Length
                        If sql(j) = "'"c Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                                j += 2
                                Continue Do
                            End If
                            Exit Do
                        End If
                        j += 1
                    Loop
                ElseIf c = """"c Then
                    j = sql.IndexOf(""""c, i + 1)
                ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                    j = sql.IndexOf(ControlChars.Lf, i)
                    If j < 0 Then j = sql.Length
                    j -= 1
                ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                    j = sql.IndexOf("*/", i + 2)
                    If j >= 0 Then j += 1
                End If
                If j < 0 AndAlso (c = "'"c OrElse c = """"c OrElse c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c) Then j = sql.Length - 1
                If j >= i Then
                    Dim piece = sql.Substring(i, Math.Min(j, sql.Length - 1) - i + 1)
                    If c = """"c AndAlso piece = piece.ToUpperInvariant() Then piece = piece.ToLowerInvariant()
                    hidden.Add(piece)
                    sb.Append(ChrW(1)).Append(hidden.Count - 1).Append(ChrW(2))
                    i = j + 1
                Else
                    sb.Append(c)
                    i += 1
                End If
            Loop
            Return sb.ToString()
        End Function

        Private Shared Function Show(s As String, hidden As List(Of String)) As String
            Return Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(2), Function(m) hidden(Integer.Parse(m.Groups(1).Value)))
        End Function

        ' LISTAGG(a, s) WITHIN GROUP (ORDER BY o) becomes string_agg((a)::text, s ORDER BY o); with OVER (...) a window string_agg.
        Private Shared Function ListAgg(s As String) As String
            Do
                Dim m = Regex.Match(s, "\blistagg\s*\(", Opt)
                If Not m.Success Then Return s
                Dim argsStart = m.Index + m.Length
                Dim argsEnd = Closing(s, argsStart)
                Dim args = s.Substring(argsStart, argsEnd - argsStart)
                Dim comma = LastTopComma(args)
                Dim value = If(comma < 0, args, args.Substring(0, comma))
                Dim sep = If(comma < 0, "''", args.Substring(comma + 1))
                Dim rest = s.Substring(argsEnd + 1)
                Dim w = Regex.Match(rest, "^\s*within\s+group\s*\(", Opt)
                Dim order = ""
                If w.Success Then
                    Dim oStart = w.Length
                    Dim oEnd = Closing(rest, oStart)
                    order = " " & rest.Substring(oStart, oEnd - oStart).Trim()
                    rest = rest.Substring(oEnd + 1)
                End If
                Dim over = Regex.Match(rest, "^\s*over\s*\(", Opt)
                If over.Success Then
                    ' As an analytic function: the window's order feeds the aggregate over the whole partition.
                    Dim pEnd = Closing(rest, over.Length)
                    Dim partition = rest.Substring(over.Length, pEnd - over.Length).Trim()
                    s = s.Substring(0, m.Index) & "string_agg((" & value & ")::text, " & sep.Trim() & ") OVER (" & partition & order &
                        " ROWS BETWEEN UNBOUNDED PRECEDING AND UNBOUNDED FOLLOWING)" & rest.Substring(pEnd + 1)
                    Continue Do
                End If
                s = s.Substring(0, m.Index) & "string_agg((" & value & ")::text, " & sep.Trim() & order & ")" & rest
            Loop
        End Function

        Private Shared Function Closing(s As String, start As Integer) As Integer
            Dim depth = 1
            For i = start To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
            Next
            Return s.Length - 1
        End Function

        Private Shared Function LastTopComma(s As String) As Integer
            Dim depth = 0
            Dim found = -1
            For i = 0 To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
                If s(i) = ","c AndAlso depth = 0 Then found = i
            Next
            Return found
        End Function
    End Class

End Namespace
