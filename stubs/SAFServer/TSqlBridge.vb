' Stands in for SQL Server's dialect: ToSqlite rewrites each T-SQL statement the module sends into SQLite's dialect,
' RegisterFunctions adds the T-SQL functions SQLite lacks, ToDbValue gives the stored form of a .NET value.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace SAFServer

    Public Module TSqlBridge

        ''' <summary>How dates are stored: text that orders as the dates do.</summary>
        Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        ' While rewriting, every quoted literal or quoted name stands as LO & its index & LC.
        Private Const LO As Char = ChrW(1)
        Private Const LC As Char = ChrW(2)
        Private ReadOnly LitRef As New Regex("\x01(\d+)\x02")
        ' Names declared with DECLARE @t TABLE (a TEMP table "@t"), so that later statements find them.
        Private ReadOnly TableVars As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "FROM", "JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "FULL", "ON", "AND", "OR", "NOT", "WHERE", "AS",
            "SELECT", "SET", "UPDATE", "DELETE", "INSERT", "INTO", "IN", "IS", "NULL", "EXISTS", "CASE", "WHEN", "THEN",
            "ELSE", "END", "GROUP", "ORDER", "BY", "HAVING", "UNION", "ALL", "DISTINCT", "LIKE", "BETWEEN", "TOP",
            "VALUES", "WITH", "USING", "LIMIT"}
        ' Functions whose result is text: a + next to one of them joins text.
        Private ReadOnly TextFuncs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "substr", "substring", "rtrim", "ltrim", "trim", "upper", "lower", "replace", "format", "char", "nchar",
            "space", "replicate", "str", "concat", "tsql_format"}

        ' ---- ToSqlite ------------------------------------------------------------------------------------------

        ''' <summary>The T-SQL batch in SQLite's dialect; several statements come back separated by ";".</summary>
        Public Function ToSqlite(ByVal sql As String) As String
            If sql Is Nothing Then Return ""
            Dim lits As New List(Of String)
            Dim parts As New List(Of String)
            For Each stmt As String In SplitTop(Mask(sql, lits), ";"c)
                If stmt.Trim() <> "" Then parts.Add(Rewrite(stmt, lits))
            Next
            Return LitRef.Replace(String.Join("; ", parts), Function(m) lits(CInt(m.Groups(1).Value)))
        End Function

        Private Function Rewrite(ByVal s As String, ByVal lits As List(Of String)) As String
            s = Tokens(s, lits)
            s = Calls(s, lits)
            s = TopToLimit(s)
            s = Concat(s, lits)
            Return Reshape(s, lits)
        End Function

        ''' <summary>Cuts out literals ('..', N'.., "..", [..]) and drops comments.</summary>
        Private Function Mask(ByVal sql As String, ByVal lits As List(Of String)) As String
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                If c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                    Dim e As Integer = sql.IndexOf(ChrW(10), i)
                    i = If(e < 0, sql.Length, e)
                    sb.Append(" "c)
                ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                    Dim e As Integer = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(e < 0, sql.Length, e + 2)
                    sb.Append(" "c)
                ElseIf c = "'"c OrElse c = """"c OrElse c = "["c Then
                    Dim close As Char = If(c = "["c, "]"c, c)
                    Dim j As Integer = i + 1
                    While j < sql.Length
                        If sql(j) = close Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = close Then
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        j += 1
                    End While
                    Dim lit As String = sql.Substring(i, Math.Min(j + 1, sql.Length) - i)
                    If c = "["c Then lit = Quote(lit.Substring(1, lit.Length - 2).Replace("]]", "]"))
                    ' N'..' is just '..'
                    If c = "'"c AndAlso sb.Length > 0 AndAlso Char.ToUpperInvariant(sb(sb.Length - 1)) = "N"c AndAlso
                       (sb.Length = 1 OrElse Not IsWordChar(sb(sb.Length - 2))) Then sb.Length -= 1
                    sb.Append(AddLit(lits, lit))
                    i = j + 1
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        ''' <summary>Keyword-level rewrites: hints, ISNULL, identities, booleans, date parts, #temp and @table names.</summary>
        Private Function Tokens(ByVal s As String, ByVal lits As List(Of String)) As String
            s = Regex.Replace(s, "(?:\bWITH\s*)?\(\s*NOLOCK\s*\)", "", RX)
            s = Regex.Replace(s, "\bDISTINCTROW\b", "DISTINCT", RX)
            s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", RX)
            s = Regex.Replace(s, "@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RX)
            s = Regex.Replace(s, "(?<![\w@#$.])TRUE\b", "1", RX)
            s = Regex.Replace(s, "(?<![\w@#$.])FALSE\b", "0", RX)
            ' DATEADD(day, ..): the part is a bare word in T-SQL, a text argument here
            s = Regex.Replace(s, "\b(DATEADD|DATEDIFF|DATEPART)\s*\(\s*([A-Za-z]+)\s*,",
                              Function(m) m.Groups(1).Value & "(" & AddLit(lits, "'" & m.Groups(2).Value & "'") & ",", RX)
            s = Regex.Replace(s, "(?<![\w#@$])##?[A-Za-z_][\w#$]*", Function(m) AddLit(lits, Quote(m.Value)))
            For Each m As Match In Regex.Matches(s, "\bDECLARE\s+(@\w+)\s+(?:AS\s+)?TABLE\b", RX)
                ' Names stay in this set for the life of the process and are shared by every later
                ' call. An @name declared as a table in one batch is therefore still quoted as a
                ' table in any other batch, whereas SQL Server scopes a table variable to the
                ' batch that declares it.
                SyncLock TableVars
                    TableVars.Add(m.Groups(1).Value)
                End SyncLock
            Next
            Dim src As String = s
            s = Regex.Replace(src, "(?<![\w@])@[A-Za-z_]\w*", Function(m) If(IsTableVar(src, m), AddLit(lits, Quote(m.Value)), m.Value))
            Return s
        End Function

        ' A table variable where a table stands: declared, after FROM/JOIN/INTO/UPDATE, or in a FROM list with an alias.
        Private Function IsTableVar(ByVal s As String, ByVal m As Match) As Boolean
            SyncLock TableVars
                If TableVars.Contains(m.Value) Then Return True
            End SyncLock
            Dim before As String = s.Substring(0, m.Index)
            If Regex.IsMatch(before, "\b(?:FROM|JOIN|INTO|UPDATE)\s*$", RX) Then Return True
            If Not Regex.IsMatch(before, ",\s*$") Then Return False
            Dim al As Match = Regex.Match(s.Substring(m.Index + m.Length), "^\s+(?:AS\s+)?([A-Za-z_]\w*)", RX)
            Return al.Success AndAlso Not Keywords.Contains(al.Groups(1).Value)
        End Function

        ''' <summary>Rewrites calls: CAST/CONVERT to date types, LEFT/RIGHT to substr, FORMAT to TSQL_FORMAT.</summary>
        Private Function Calls(ByVal s As String, ByVal lits As List(Of String)) As String
            Dim found As MatchCollection = Regex.Matches(s, "(?<![\w.$@#])(CAST|CONVERT|LEFT|RIGHT|FORMAT)\s*\(", RX)
            For k As Integer = found.Count - 1 To 0 Step -1
                Dim m As Match = found(k)
                Dim open As Integer = m.Index + m.Length - 1
                Dim close As Integer = MatchParen(s, open)
                If close < 0 Then Continue For
                Dim inner As String = s.Substring(open + 1, close - open - 1)
                Dim args As List(Of String) = SplitTop(inner, ","c)
                Dim repl As String = Nothing
                Select Case m.Groups(1).Value.ToUpperInvariant()
                    Case "CAST"
                        Dim c As Match = Regex.Match(inner, "^(.*)\s+AS\s+([A-Za-z]\w*)\s*(?:\([^)]*\))?\s*$", RX)
                        If c.Success AndAlso IsDateType(c.Groups(2).Value) Then repl = DateCall(c.Groups(2).Value, c.Groups(1).Value)
                    Case "CONVERT"
                        If args.Count >= 2 Then
                            Dim t As String = args(0).Trim()
                            Dim typ As String = Regex.Match(t, "^\w+").Value
                            repl = If(IsDateType(typ), DateCall(typ, args(1)), "CAST(" & args(1) & " AS " & t & ")")
                        End If
                    Case "LEFT"
                        If args.Count = 2 Then repl = "substr(" & args(0) & ", 1, " & args(1) & ")"
                    Case "RIGHT"
                        If args.Count = 2 Then repl = "substr(" & args(0) & ", -(" & args(1) & "), " & args(1) & ")"
                    Case "FORMAT"
                        ' T-SQL's FORMAT (.NET formats), not SQLite's printf-like format()
                        repl = "TSQL_FORMAT(" & inner & ")"
                        ' BRAccInf turns the quotes of FORMAT arguments into double quotes: they are text here
                        For Each a As String In args
                            Dim q As Match = LitRef.Match(a.Trim())
                            If q.Success AndAlso q.Length = a.Trim().Length Then
                                Dim i As Integer = CInt(q.Groups(1).Value)
                                If lits(i).StartsWith("""") Then lits(i) = "'" & lits(i).Substring(1, lits(i).Length - 2).Replace("""""", """").Replace("'", "''") & "'"
                            End If
                        Next
                End Select
                If repl IsNot Nothing Then s = s.Substring(0, m.Index) & repl & s.Substring(close + 1)
            Next
            Return s
        End Function

        Private Function IsDateType(ByVal t As String) As Boolean
            Return Regex.IsMatch(t, "^(datetime|smalldatetime|date|datetime2)$", RegexOptions.IgnoreCase)
        End Function

        ' A value as stored date text; "date" drops the time of day.
        Private Function DateCall(ByVal typ As String, ByVal x As String) As String
            Return If(typ.ToLowerInvariant() = "date", "TSQL_DATE(", "TSQL_DATETIME(") & x & ")"
        End Function

        ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n, at the end of its own (sub)query.</summary>
        Private Function TopToLimit(ByVal s As String) As String
            s = Regex.Replace(s, "\bTOP\s*\(?\s*100\s*\)?\s+PERCENT\b", "", RX)
            Dim rxTop As New Regex("\bSELECT\s+(?:(DISTINCT|ALL)\s+)?TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*", RX)
            Do
                Dim m As Match = rxTop.Match(s)
                If Not m.Success Then Return s
                Dim after As Integer = m.Index + m.Length
                Dim e As Integer = ScopeEnd(s, after)
                s = s.Substring(0, m.Index) & "SELECT " & If(m.Groups(1).Success, m.Groups(1).Value & " ", "") &
                    s.Substring(after, e - after).TrimEnd() & " LIMIT " & m.Groups(2).Value & m.Groups(3).Value & s.Substring(e)
            Loop
        End Function

        ''' <summary>A + that joins text becomes ||: next to a text literal, a CASE giving text, a text function or
        ''' cast, and every + chained after it. A + between two columns is left alone (can't tell).</summary>
        Private Function Concat(ByVal s As String, ByVal lits As List(Of String)) As String
            Dim i As Integer = s.IndexOf("+"c)
            While i >= 0
                If LeftIsText(s, i, lits) OrElse RightIsText(s, i + 1, lits) Then
                    Do
                        s = s.Substring(0, i) & "||" & s.Substring(i + 1)
                        Dim nxt As Integer = SkipWs(s, OperandEnd(s, i + 2))
                        If nxt >= s.Length OrElse s(nxt) <> "+"c Then
                            i += 1
                            Exit Do
                        End If
                        i = nxt
                    Loop
                End If
                i = s.IndexOf("+"c, i + 1)
            End While
            Return s
        End Function

        Private Function LeftIsText(ByVal s As String, ByVal p As Integer, ByVal lits As List(Of String)) As Boolean
            Dim i As Integer = p - 1
            While i >= 0 AndAlso Char.IsWhiteSpace(s(i))
                i -= 1
            End While
            If i < 0 Then Return False
            If s(i) = LC Then Return IsTextLit(s.Substring(s.LastIndexOf(LO, i), i - s.LastIndexOf(LO, i) + 1), lits)
            If s(i) = ")"c Then
                Dim o As Integer = MatchOpen(s, i)
                Return o >= 0 AndAlso (ExprIsText(s.Substring(o + 1, i - o - 1), lits) OrElse IsTextCall(s, o, lits))
            End If
            Dim w As Match = Regex.Match(s.Substring(0, i + 1), "\bEND$", RegexOptions.IgnoreCase)
            If Not w.Success Then Return False
            Dim depth As Integer = 0
            Dim words As MatchCollection = Regex.Matches(s.Substring(0, i + 1), "\b(?:CASE|END)\b", RegexOptions.IgnoreCase)
            For k As Integer = words.Count - 1 To 0 Step -1
                depth += If(words(k).Value.ToUpperInvariant() = "END", 1, -1)
                If depth = 0 Then Return ExprIsText(s.Substring(words(k).Index, i + 1 - words(k).Index), lits)
            Next
            Return False
        End Function

        Private Function RightIsText(ByVal s As String, ByVal p As Integer, ByVal lits As List(Of String)) As Boolean
            Dim i As Integer = SkipWs(s, p)
            If i >= s.Length Then Return False
            Dim e As Integer = OperandEnd(s, i)
            If e <= i Then Return False
            Dim op As String = s.Substring(i, e - i)
            If ExprIsText(op, lits) Then Return True
            Dim f As Match = Regex.Match(op, "^[A-Za-z_]\w*\s*\(")
            Return f.Success AndAlso IsTextCall(s, i + f.Length - 1, lits)
        End Function

        ' A literal in quotes, a CASE whose THEN/ELSE give text literals, a bracketed one of those, or text joined by ||.
        Private Function ExprIsText(ByVal e As String, ByVal lits As List(Of String)) As Boolean
            Dim t As String = e.Trim()
            If t = "" Then Return False
            If t(0) = LO AndAlso t(t.Length - 1) = LC AndAlso t.IndexOf(LC) = t.Length - 1 Then Return IsTextLit(t, lits)
            If t(0) = "("c AndAlso MatchParen(t, 0) = t.Length - 1 Then Return ExprIsText(t.Substring(1, t.Length - 2), lits)
            If Regex.IsMatch(t, "^CASE\b", RegexOptions.IgnoreCase) Then
                For Each m As Match In Regex.Matches(t, "\b(?:THEN|ELSE)\s*(\x01\d+\x02)", RegexOptions.IgnoreCase)
                    If IsTextLit(m.Groups(1).Value, lits) Then Return True
                Next
                Return False
            End If
            Return t.Contains("||")
        End Function

        ' The call whose "(" is at o: a text function, or a cast to a text type.
        Private Function IsTextCall(ByVal s As String, ByVal o As Integer, ByVal lits As List(Of String)) As Boolean
            Dim f As Match = Regex.Match(s.Substring(0, o), "([A-Za-z_]\w*)\s*$")
            If Not f.Success Then Return False
            If TextFuncs.Contains(f.Groups(1).Value) Then Return True
            Dim c As Integer = MatchParen(s, o)
            Return c > 0 AndAlso f.Groups(1).Value.ToUpperInvariant() = "CAST" AndAlso
                   Regex.IsMatch(s.Substring(o + 1, c - o - 1), "\bAS\s+n?(?:var)?char\b|\bAS\s+n?text\b", RegexOptions.IgnoreCase)
        End Function

        Private Function IsTextLit(ByVal placeholder As String, ByVal lits As List(Of String)) As Boolean
            Dim m As Match = LitRef.Match(placeholder)
            Return m.Success AndAlso lits(CInt(m.Groups(1).Value)).StartsWith("'")
        End Function

        ' The end (exclusive) of the operand starting at or after p: literal, (..), CASE..END, name or call, number.
        Private Function OperandEnd(ByVal s As String, ByVal p As Integer) As Integer
            Dim i As Integer = SkipWs(s, p)
            If i >= s.Length Then Return i
            If s(i) = "-"c Then i = SkipWs(s, i + 1)
            If i >= s.Length Then Return i
            If s(i) = LO Then Return s.IndexOf(LC, i) + 1
            If s(i) = "("c Then
                Dim c As Integer = MatchParen(s, i)
                Return If(c < 0, s.Length, c + 1)
            End If
            Dim w As Match = Regex.Match(s.Substring(i), "^[\w.$@#]+")
            If Not w.Success Then Return i
            If w.Value.ToUpperInvariant() = "CASE" Then
                Dim depth As Integer = 0
                For Each m As Match In Regex.Matches(s.Substring(i), "\b(?:CASE|END)\b", RegexOptions.IgnoreCase)
                    depth += If(m.Value.ToUpperInvariant() = "CASE", 1, -1)
                    If depth = 0 Then Return i + m.Index + m.Length
                Next
                Return s.Length
            End If
            Dim j As Integer = SkipWs(s, i + w.Length)
            If j < s.Length AndAlso s(j) = "("c Then
                Dim c As Integer = MatchParen(s, j)
                Return If(c < 0, s.Length, c + 1)
            End If
            Return i + w.Length
        End Function

        ''' <summary>Statement shapes: DROP IF EXISTS, table variables, CREATE/ALTER TABLE types, indexes, SELECT INTO,
        ''' UPDATE alias .. FROM and DELETE alias FROM.</summary>
        Private Function Reshape(ByVal s As String, ByVal lits As List(Of String)) As String
            Dim m As Match = Regex.Match(s, "^\s*IF\s+OBJECT_ID\s*\(.*?\)\s*IS\s+NOT\s+NULL\s+DROP\s+TABLE\s+(\S+)\s*$", RX)
            If m.Success Then Return "DROP TABLE IF EXISTS " & m.Groups(1).Value

            ' a table variable: a TEMP table, fresh for each DECLARE; a statement may follow without ";"
            m = Regex.Match(s, "^\s*DECLARE\s+(\S+)\s+(?:AS\s+)?TABLE\s*\(", RX)
            If m.Success Then
                Dim close As Integer = MatchParen(s, m.Index + m.Length - 1)
                If close > 0 Then
                    Dim t As String = m.Groups(1).Value
                    Dim rest As String = s.Substring(close + 1)
                    Return "DROP TABLE IF EXISTS temp." & t & "; CREATE TEMP TABLE " & t & " (" & Columns(s.Substring(m.Index + m.Length, close - m.Index - m.Length)) & ")" &
                           If(rest.Trim() = "", "", "; " & Reshape(rest, lits))
                End If
            End If
            m = Regex.Match(s, "^\s*CREATE\s+TABLE\s+([^\s(]+)\s*\(", RX)
            If m.Success Then
                Dim close As Integer = MatchParen(s, m.Index + m.Length - 1)
                If close > 0 Then Return "CREATE " & If(LitText(m.Groups(1).Value, lits).StartsWith("""#"), "TEMP ", "") & "TABLE " & m.Groups(1).Value &
                                         " (" & Columns(s.Substring(m.Index + m.Length, close - m.Index - m.Length)) & ")"
            End If

            m = Regex.Match(s, "^\s*ALTER\s+TABLE\s+(\S+)\s+ADD\s+(?!CONSTRAINT\b)(.*)$", RX)
            If m.Success Then
                Dim adds As New List(Of String)
                For Each c As String In SplitTop(m.Groups(2).Value, ","c)
                    adds.Add("ALTER TABLE " & m.Groups(1).Value & " ADD COLUMN " & Columns(c))
                Next
                Return String.Join("; ", adds)
            End If
            ' SQLite keeps no lengths: widening a column needs nothing
            If Regex.IsMatch(s, "^\s*ALTER\s+TABLE\s+\S+\s+ALTER\s+COLUMN\b", RX) Then Return "SELECT 0 WHERE 0"

            ' index names are per table in SQL Server, per database in SQLite: prefix them with the table
            m = Regex.Match(s, "^\s*CREATE\s+(UNIQUE\s+)?(?:(?:NON)?CLUSTERED\s+)?INDEX\s+(\S+)\s+ON\s+([^\s(]+)\s*\(", RX)
            If m.Success Then
                Dim open As Integer = m.Index + m.Length - 1
                Dim close As Integer = MatchParen(s, open)
                If close > 0 Then Return "CREATE " & m.Groups(1).Value & "INDEX " & IndexName(m.Groups(3).Value, m.Groups(2).Value, lits) &
                                         " ON " & m.Groups(3).Value & " (" & s.Substring(open + 1, close - open - 1) & ")"
            End If
            m = Regex.Match(s, "^\s*DROP\s+INDEX\s+(?:(\S+)\s+ON\s+(\S+)|([A-Za-z_]\w*)\.([A-Za-z_]\w*))\s*$", RX)
            If m.Success Then
                ' IF EXISTS is always added, so dropping an index that is not there succeeds
                ' quietly here; SQL Server raises an error for it.
                Return "DROP INDEX IF EXISTS " & If(m.Groups(1).Success, IndexName(m.Groups(2).Value, m.Groups(1).Value, lits),
                                                                         IndexName(m.Groups(3).Value, m.Groups(4).Value, lits))
            End If

            m = Regex.Match(s, "^(\s*SELECT\s.*?)\s+INTO\s+(\S+)\s+(FROM\b.*)$", RX)
            If m.Success AndAlso Depth(s, m.Groups(2).Index) = 0 Then
                Return "CREATE " & If(LitText(m.Groups(2).Value, lits).StartsWith("""#"), "TEMP ", "") & "TABLE " & m.Groups(2).Value &
                       " AS " & m.Groups(1).Value.Trim() & " " & m.Groups(3).Value
            End If

            m = Regex.Match(s, "^\s*UPDATE\s+([^\s(]+)\s+SET\s+", RX)
            If m.Success Then Return UpdateFrom(m.Groups(1).Value, s.Substring(m.Index + m.Length), lits)

            m = Regex.Match(s, "^\s*DELETE\s+(?:FROM\s+)?([^\s(]+)\s+FROM\s+", RX)
            If m.Success Then
                Dim rest As String = s.Substring(m.Index + m.Length)
                Dim w As Integer = IndexOfTop(rest, "WHERE")
                Dim from As String = If(w < 0, rest, rest.Substring(0, w))
                Dim t As String() = FindTable(from, m.Groups(1).Value)
                Return "DELETE FROM " & t(0) & " WHERE rowid IN (SELECT " & t(1) & ".rowid FROM " & from.Trim() &
                       If(w < 0, "", " " & rest.Substring(w).Trim()) & ")"
            End If
            ' DELETE T WHERE .. (FROM left out)
            Return Regex.Replace(s, "^(\s*DELETE\s+)(?!FROM\b)(?=[^\s(]+(?:\s+WHERE\b|\s*$))", "$1FROM ", RX)
        End Function

        ''' <summary>UPDATE a SET .. FROM .. WHERE ..: SQLite's target must be the real table, outside FROM. The new values
        ''' are worked out by the original FROM/WHERE in a subquery (so LEFT JOINs on the target keep working) and
        ''' matched to the target by rowid. A FROM of the target alone becomes UPDATE T AS a.</summary>
        Private Function UpdateFrom(ByVal target As String, ByVal rest As String, ByVal lits As List(Of String)) As String
            Dim w As Integer = IndexOfTop(rest, "WHERE")
            Dim f As Integer = IndexOfTop(rest, "FROM")
            If w >= 0 AndAlso f > w Then f = -1
            Dim setEnd As Integer = If(f >= 0, f, If(w >= 0, w, rest.Length))
            Dim where As String = If(w < 0, "", " " & rest.Substring(w).Trim())
            Dim cols As New List(Of String)
            Dim vals As New List(Of String)
            For Each a As String In SplitTop(rest.Substring(0, setEnd), ","c)
                Dim eq As Integer = a.IndexOf("="c)
                If eq < 0 Then Return "UPDATE " & target & " SET " & rest
                cols.Add(Regex.Replace(a.Substring(0, eq).Trim(), "^.*\.", ""))
                vals.Add(a.Substring(eq + 1).Trim())
            Next
            Dim sets As New List(Of String)
            If f < 0 Then
                For k As Integer = 0 To cols.Count - 1
                    sets.Add(cols(k) & " = " & vals(k))
                Next
                Return "UPDATE " & target & " SET " & String.Join(", ", sets) & where
            End If
            Dim from As String = rest.Substring(f + 4, If(w >= 0, w, rest.Length) - f - 4).Trim()
            Dim t As String() = FindTable(from, target)
            If Regex.IsMatch(from, "^[^\s,()]+(?:\s+(?:AS\s+)?[A-Za-z_]\w*)?$", RX) Then
                For k As Integer = 0 To cols.Count - 1
                    sets.Add(cols(k) & " = " & vals(k))
                Next
                Return "UPDATE " & t(0) & If(t(0) = t(1), "", " AS " & t(1)) & " SET " & String.Join(", ", sets) & where
            End If
            Dim sel As New List(Of String) From {t(1) & ".rowid AS __rid"}
            For k As Integer = 0 To cols.Count - 1
                sets.Add(cols(k) & " = __u.v" & k)
                sel.Add(vals(k) & " AS v" & k)
            Next
            Return "UPDATE " & t(0) & " SET " & String.Join(", ", sets) & " FROM (SELECT " & String.Join(", ", sel) &
                   " FROM " & from & where & ") AS __u WHERE " & t(0) & ".rowid = __u.__rid"
        End Function

        ' {table, name to use for it} of the alias in a FROM clause; the alias itself when it is the table's name.
        Private Function FindTable(ByVal from As String, ByVal aliasName As String) As String()
            Dim rxAlias As New Regex("(?<![\w.$@#])(\x01\d+\x02|[A-Za-z_][\w.$]*)\s+(?:AS\s+)?" & Regex.Escape(aliasName) & "(?![\w.$\x01])", RX)
            For Each m As Match In rxAlias.Matches(from)
                If Not Keywords.Contains(m.Groups(1).Value) Then Return {m.Groups(1).Value, aliasName}
            Next
            Return {aliasName, aliasName}
        End Function

        ' Column definitions with SQLite types: text types compare without case, money and decimals are REAL,
        ' dates are TEXT, int identity is the INTEGER PRIMARY KEY.
        Private Function Columns(ByVal body As String) As String
            Dim defs As List(Of String) = SplitTop(body, ","c)
            Dim identity As Boolean = Regex.IsMatch(body, "\bIDENTITY\b", RegexOptions.IgnoreCase)
            Dim res As New List(Of String)
            For Each d As String In defs
                ' Any COLLATE clause is dropped and SqliteType gives every text column NOCASE, so
                ' a column asked for with a case-sensitive collation still compares without case
                ' here. NOCASE also folds only ASCII letters, while SQL Server's case-insensitive
                ' collations fold other letters too.
                Dim t As String = Regex.Replace(d.Trim(), "\s+(?:NON)?CLUSTERED\b|\s+COLLATE\s+\w+", "", RegexOptions.IgnoreCase)
                If Regex.IsMatch(t, "^(CONSTRAINT|PRIMARY|UNIQUE|INDEX|FOREIGN|CHECK)\b", RegexOptions.IgnoreCase) Then
                    If Not (identity AndAlso Regex.IsMatch(t, "\bPRIMARY\s+KEY\b", RegexOptions.IgnoreCase)) Then res.Add(t)
                    Continue For
                End If
                Dim m As Match = Regex.Match(t, "^(\S+)\s+([A-Za-z]\w*)(?:\s*\([^)]*\))?(.*)$", RX)
                If Not m.Success Then
                    res.Add(t)
                    Continue For
                End If
                Dim more As String = m.Groups(3).Value
                Dim typ As String = SqliteType(m.Groups(2).Value)
                If Regex.IsMatch(more, "\bIDENTITY\b", RegexOptions.IgnoreCase) Then
                    typ = "INTEGER PRIMARY KEY AUTOINCREMENT"
                    ' The seed and step of IDENTITY(seed, step) are dropped. AUTOINCREMENT starts
                    ' at 1 on an empty table and steps by 1, so IDENTITY(100, 5) still numbers
                    ' rows 1, 2, 3 here, where SQL Server would give 100, 105, 110.
                    more = Regex.Replace(more, "\bIDENTITY\s*(?:\([^)]*\))?|\bPRIMARY\s+KEY\b", "", RegexOptions.IgnoreCase)
                End If
                res.Add((m.Groups(1).Value & " " & typ & " " & more.Trim()).Trim())
            Next
            Return String.Join(", ", res)
        End Function

        Private Function SqliteType(ByVal t As String) As String
            Select Case t.ToLowerInvariant()
                Case "char", "nchar", "varchar", "nvarchar", "text", "ntext", "sysname", "uniqueidentifier", "xml"
                    Return "TEXT COLLATE NOCASE"
                Case "int", "integer", "smallint", "tinyint", "bigint", "bit"
                    Return "INTEGER"
                Case "money", "smallmoney", "decimal", "numeric", "float", "real"
                    Return "REAL"
                Case "datetime", "smalldatetime", "date", "datetime2", "time", "datetimeoffset"
                    Return "TEXT"
                Case "image", "binary", "varbinary", "timestamp", "rowversion"
                    Return "BLOB"
                Case Else
                    Return t
            End Select
        End Function

        Private Function IndexName(ByVal table As String, ByVal name As String, ByVal lits As List(Of String)) As String
            Dim bare As Func(Of String, String) = Function(x) LitText(x, lits).Trim(""""c).Replace("""""", """")
            Return AddLit(lits, Quote(bare(table) & "_" & bare(name)))
        End Function

        ' ---- text helpers ----------------------------------------------------------------------------------------

        Private Function AddLit(ByVal lits As List(Of String), ByVal text As String) As String
            lits.Add(text)
            Return LO & CStr(lits.Count - 1) & LC
        End Function

        Private Function LitText(ByVal s As String, ByVal lits As List(Of String)) As String
            Return LitRef.Replace(s, Function(m) lits(CInt(m.Groups(1).Value)))
        End Function

        Private Function Quote(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Private Function IsWordChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c
        End Function

        Private Function SkipWs(ByVal s As String, ByVal i As Integer) As Integer
            While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
                i += 1
            End While
            Return i
        End Function

        ' The ")" closing the "(" at open, -1 if none.
        Private Function MatchParen(ByVal s As String, ByVal open As Integer) As Integer
            Dim d As Integer = 0
            For i As Integer = open To s.Length - 1
                If s(i) = "("c Then d += 1
                If s(i) = ")"c Then
                    d -= 1
                    If d = 0 Then Return i
                End If
            Next
            Return -1
        End Function

        Private Function MatchOpen(ByVal s As String, ByVal close As Integer) As Integer
            Dim d As Integer = 0
            For i As Integer = close To 0 Step -1
                If s(i) = ")"c Then d += 1
                If s(i) = "("c Then
                    d -= 1
                    If d = 0 Then Return i
                End If
            Next
            Return -1
        End Function

        Private Function Depth(ByVal s As String, ByVal at As Integer) As Integer
            Dim d As Integer = 0
            For i As Integer = 0 To at - 1
                If s(i) = "("c Then d += 1
                If s(i) = ")"c Then d -= 1
            Next
            Return d
        End Function

        ' Where the (sub)query going on at p ends: its closing ")" or the end.
        Private Function ScopeEnd(ByVal s As String, ByVal p As Integer) As Integer
            Dim d As Integer = 0
            For i As Integer = p To s.Length - 1
                If s(i) = "("c Then d += 1
                If s(i) = ")"c Then
                    If d = 0 Then Return i
                    d -= 1
                End If
            Next
            Return s.Length
        End Function

        Private Function IndexOfTop(ByVal s As String, ByVal word As String) As Integer
            For Each m As Match In Regex.Matches(s, "\b" & word & "\b", RegexOptions.IgnoreCase)
                If Depth(s, m.Index) = 0 Then Return m.Index
            Next
            Return -1
        End Function

        Private Function SplitTop(ByVal s As String, ByVal sep As Char) As List(Of String)
            Dim res As New List(Of String)
            Dim d As Integer = 0
            Dim start As Integer = 0
            For i As Integer = 0 To s.Length - 1
                If s(i) = "("c Then d += 1
                If s(i) = ")"c Then d -= 1
                If s(i) = sep AndAlso d = 0 Then
                    res.Add(s.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            res.Add(s.Substring(start))
            Return res
        End Function

        ' ---- RegisterFunctions -------------------------------------------------------------------------------------

        ''' <summary>The T-SQL functions the SQL calls that SQLite lacks (or rounds differently).</summary>
        Public Sub RegisterFunctions(ByVal conn As SqliteConnection)
            ' Gives local time as text to whole seconds, while SQL Server's GETDATE returns a
            ' datetime with fractions of a second; two calls within the same second compare equal
            ' here.
            conn.CreateFunction(Of String)("GETDATE", Function() Date.Now.ToString(DateFormat, Inv), False)
            conn.CreateFunction(Of Object, Object)("TSQL_DATETIME", Function(v) DateText(AsDate(v)), True)
            conn.CreateFunction(Of Object, Object)("TSQL_DATE", Function(v) If(AsDate(v) Is Nothing, Nothing, DateText(CDate(AsDate(v)).Date)), True)
            conn.CreateFunction(Of Object, Object)("YEAR", Function(v) DatePartOf("year", v), True)
            conn.CreateFunction(Of Object, Object)("MONTH", Function(v) DatePartOf("month", v), True)
            conn.CreateFunction(Of Object, Object)("DAY", Function(v) DatePartOf("day", v), True)
            conn.CreateFunction(Of Object, Object, Object)("DATEPART", AddressOf DatePartOf, True)
            conn.CreateFunction(Of Object, Object, Object, Object)("DATEADD", AddressOf DateAddOf, True)
            conn.CreateFunction(Of Object, Object, Object, Object)("DATEDIFF", AddressOf DateDiffOf, True)
            conn.CreateFunction(Of Object, Object)("LEN", AddressOf LenOf, True)
            conn.CreateFunction(Of Object, Object, Object)("CHARINDEX", Function(f, v) CharIndexOf(f, v, Nothing), True)
            conn.CreateFunction(Of Object, Object, Object, Object)("CHARINDEX", AddressOf CharIndexOf, True)
            conn.CreateFunction(Of Object, Object, Object)("TSQL_FORMAT", Function(v, f) FormatOf(v, f, Nothing), True)
            conn.CreateFunction(Of Object, Object, Object, Object)("TSQL_FORMAT", AddressOf FormatOf, True)
            ' money rounds as decimals do: round(2.675, 2) is 2.68, not SQLite's 2.67
            conn.CreateFunction(Of Object, Object, Object)("ROUND", Function(v, n) RoundOf(v, n, Nothing), True)
            conn.CreateFunction(Of Object, Object, Object, Object)("ROUND", AddressOf RoundOf, True)
        End Sub

        Private ReadOnly DateForms As String() = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd",
            "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyyMMdd", "yyyyMMdd HH:mm:ss"}

        Private Function IsNull(ByVal v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function

        ' A stored date (text), a Date, or a number of days from 1900-01-01 as in SQL Server; Nothing for NULL.
        Private Function AsDate(ByVal v As Object) As Object
            If IsNull(v) Then Return Nothing
            If TypeOf v Is Date Then Return v
            If TypeOf v Is String Then
                Dim t As String = CStr(v).Trim()
                Dim d As Date
                If Date.TryParseExact(t, DateForms, Inv, DateTimeStyles.None, d) Then Return d
                If Date.TryParse(t, Inv, DateTimeStyles.None, d) Then Return d
                Throw New FormatException("Conversion failed when converting date and/or time from character string '" & t & "'.")
            End If
            Return New Date(1900, 1, 1).AddDays(Convert.ToDouble(v, Inv))
        End Function

        Private Function DateText(ByVal d As Object) As Object
            If d Is Nothing Then Return Nothing
            Return CDate(d).ToString(DateFormat, Inv)
        End Function

        Private Function PartName(ByVal part As Object) As String
            Dim p As String = CStr(part).Trim().ToLowerInvariant()
            Select Case p
                Case "yy", "yyyy" : Return "year"
                Case "qq", "q" : Return "quarter"
                Case "mm", "m" : Return "month"
                Case "dy", "y" : Return "dayofyear"
                Case "dd", "d" : Return "day"
                Case "wk", "ww" : Return "week"
                Case "dw", "w" : Return "weekday"
                Case "hh" : Return "hour"
                Case "mi", "n" : Return "minute"
                Case "ss", "s" : Return "second"
                Case "ms" : Return "millisecond"
                Case Else : Return p
            End Select
        End Function

        Private Function DatePartOf(ByVal part As Object, ByVal v As Object) As Object
            Dim o As Object = AsDate(v)
            If o Is Nothing OrElse IsNull(part) Then Return Nothing
            Dim d As Date = CDate(o)
            Select Case PartName(part)
                Case "year" : Return CLng(d.Year)
                Case "quarter" : Return CLng((d.Month - 1) \ 3 + 1)
                Case "month" : Return CLng(d.Month)
                Case "dayofyear" : Return CLng(d.DayOfYear)
                Case "day" : Return CLng(d.Day)
                ' Weeks and weekdays count from Sunday, as under SQL Server's default DATEFIRST 7;
                ' SET DATEFIRST has no effect here. Example: 2 January of a year whose 1 January
                ' is a Saturday gives DayOfYear 2 + 6 - 1 = 7, \ 7 = 1, + 1 = week 2.
                Case "week" : Return CLng((d.DayOfYear + CInt(New Date(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1)
                Case "weekday" : Return CLng(CInt(d.DayOfWeek) + 1)
                Case "hour" : Return CLng(d.Hour)
                Case "minute" : Return CLng(d.Minute)
                Case "second" : Return CLng(d.Second)
                Case "millisecond" : Return CLng(d.Millisecond)
            End Select
            ' Parts SQL Server also knows, such as microsecond, nanosecond, iso_week or tzoffset,
            ' pass through PartName unchanged and end here with an error.
            Throw New ArgumentException("DATEPART: unknown part " & CStr(part))
        End Function

        Private Function DateAddOf(ByVal part As Object, ByVal n As Object, ByVal v As Object) As Object
            Dim o As Object = AsDate(v)
            If o Is Nothing OrElse IsNull(n) OrElse IsNull(part) Then Return Nothing
            Dim d As Date = CDate(o)
            Dim k As Integer = CInt(Math.Truncate(Convert.ToDouble(n, Inv)))
            Select Case PartName(part)
                Case "year" : d = d.AddYears(k)
                Case "quarter" : d = d.AddMonths(3 * k)
                Case "month" : d = d.AddMonths(k)
                Case "day", "dayofyear", "weekday" : d = d.AddDays(k)
                Case "week" : d = d.AddDays(7 * k)
                Case "hour" : d = d.AddHours(k)
                Case "minute" : d = d.AddMinutes(k)
                Case "second" : d = d.AddSeconds(k)
                Case "millisecond" : d = d.AddMilliseconds(k)
                Case Else : Throw New ArgumentException("DATEADD: unknown part " & CStr(part))
            End Select
            Return DateText(d)
        End Function

        ' The number of part boundaries crossed from a to b, as SQL Server counts them.
        Private Function DateDiffOf(ByVal part As Object, ByVal a As Object, ByVal b As Object) As Object
            Dim oa As Object = AsDate(a), ob As Object = AsDate(b)
            If oa Is Nothing OrElse ob Is Nothing OrElse IsNull(part) Then Return Nothing
            Dim x As Date = CDate(oa), y As Date = CDate(ob)
            Select Case PartName(part)
                Case "year" : Return CLng(y.Year - x.Year)
                Case "quarter" : Return CLng((y.Year * 4 + (y.Month - 1) \ 3) - (x.Year * 4 + (x.Month - 1) \ 3))
                Case "month" : Return CLng((y.Year * 12 + y.Month) - (x.Year * 12 + x.Month))
                Case "day", "dayofyear", "weekday" : Return CLng((y.Date - x.Date).Days)
                Case "week" : Return CLng((y.Date.AddDays(-CInt(y.DayOfWeek)) - x.Date.AddDays(-CInt(x.DayOfWeek))).Days \ 7)
                Case "hour" : Return y.Ticks \ TimeSpan.TicksPerHour - x.Ticks \ TimeSpan.TicksPerHour
                Case "minute" : Return y.Ticks \ TimeSpan.TicksPerMinute - x.Ticks \ TimeSpan.TicksPerMinute
                Case "second" : Return y.Ticks \ TimeSpan.TicksPerSecond - x.Ticks \ TimeSpan.TicksPerSecond
                Case "millisecond" : Return y.Ticks \ TimeSpan.TicksPerMillisecond - x.Ticks \ TimeSpan.TicksPerMillisecond
            End Select
            Throw New ArgumentException("DATEDIFF: unknown part " & CStr(part))
        End Function

        ' LEN leaves out trailing blanks.
        Private Function LenOf(ByVal v As Object) As Object
            If IsNull(v) Then Return Nothing
            If TypeOf v Is Byte() Then Return CLng(CType(v, Byte()).Length)
            Return CLng(Convert.ToString(v, Inv).TrimEnd(" "c).Length)
        End Function

        Private Function CharIndexOf(ByVal find As Object, ByVal v As Object, ByVal start As Object) As Object
            If IsNull(find) OrElse IsNull(v) Then Return Nothing
            Dim s As String = Convert.ToString(v, Inv)
            Dim from As Integer = If(IsNull(start), 0, Math.Max(0, CInt(Convert.ToInt64(start, Inv)) - 1))
            If from > s.Length Then Return 0L
            ' The search always ignores case, comparing character by character with
            ' OrdinalIgnoreCase, whereas SQL Server's CHARINDEX follows the collation of its
            ' inputs and is case-sensitive under a case-sensitive collation. Example:
            ' CHARINDEX('b', 'ABC') gives 2 here.
            Return CLng(s.IndexOf(Convert.ToString(find, Inv), from, StringComparison.OrdinalIgnoreCase) + 1)
        End Function

        ' FORMAT takes .NET format strings; stored dates are text, so text that reads as a date is formatted as one.
        Private Function FormatOf(ByVal v As Object, ByVal fmt As Object, ByVal culture As Object) As Object
            If IsNull(v) OrElse IsNull(fmt) Then Return Nothing
            Dim ci As CultureInfo = If(IsNull(culture), Inv, CultureInfo.GetCultureInfo(CStr(culture)))
            Dim f As String = CStr(fmt)
            If TypeOf v Is String Then
                ' Text that does not begin like yyyy-MM-dd gives NULL here, and so does a value of
                ' any type other than Long or Double further down; SQL Server's FORMAT rejects a
                ' character argument with an error instead.
                If Not Regex.IsMatch(CStr(v), "^\s*\d{4}-\d\d-\d\d") Then Return Nothing
                Return CDate(AsDate(v)).ToString(f, ci)
            End If
            If TypeOf v Is Long Then Return CLng(v).ToString(f, ci)
            If TypeOf v Is Double Then
                Try
                    Return CDec(v).ToString(f, ci)
                Catch ex As OverflowException
                    Return CDbl(v).ToString(f, ci)
                End Try
            End If
            Return Nothing
        End Function

        ' ROUND(x, n[, truncate]) rounding half away from zero on the decimal value, as SQL Server does for money.
        Private Function RoundOf(ByVal v As Object, ByVal n As Object, ByVal trunc As Object) As Object
            If IsNull(v) OrElse IsNull(n) Then Return Nothing
            Dim digits As Integer = CInt(Math.Truncate(Convert.ToDouble(n, Inv)))
            If TypeOf v Is Long AndAlso digits >= 0 Then Return v
            Dim x As Double = Convert.ToDouble(v, Inv)
            Dim cut As Boolean = Not IsNull(trunc) AndAlso Convert.ToDouble(trunc, Inv) <> 0
            Dim r As Double
            Try
                Dim d As Decimal = CDec(x)
                Dim scale As Decimal = 1D
                If digits < 0 Then
                    scale = CDec(Math.Pow(10, -digits))
                    d /= scale
                    digits = 0
                End If
                digits = Math.Min(digits, 28)
                If cut Then
                    Dim p As Decimal = CDec(Math.Pow(10, digits))
                    d = Decimal.Truncate(d * p) / p
                Else
                    d = Math.Round(d, digits, MidpointRounding.AwayFromZero)
                End If
                r = CDbl(d * scale)
            Catch ex As OverflowException
                r = x
            End Try
            If TypeOf v Is Long Then Return CLng(r)
            Return r
        End Function

        ' ---- ToDbValue ---------------------------------------------------------------------------------------

        ''' <summary>The stored form of a .NET value: Date as 'yyyy-MM-dd HH:mm:ss' text, Boolean 1/0, Decimal as Double,
        ''' Nothing/DBNull as DBNull.</summary>
        Public Function ToDbValue(ByVal v As Object) As Object
            If IsNull(v) Then Return DBNull.Value
            ' Fractions of a second are cut off, so a Date at 10:00:00.750 is stored as 10:00:00;
            ' SQL Server's datetime keeps milliseconds, rounded to steps of about 3 ms.
            If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, Inv)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            ' A Decimal is stored as a Double, so values beyond about 15 significant digits lose
            ' precision, unlike SQL Server's decimal and money columns, which keep every digit.
            If TypeOf v Is Decimal Then Return CDbl(v)
            If TypeOf v Is [Enum] Then Return Convert.ToInt64(v, Inv)
            If TypeOf v Is Char Then Return CStr(v)
            Return v
        End Function

    End Module

End Namespace
