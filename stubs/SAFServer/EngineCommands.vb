' Stands in for the record engine's own commands that classes pass on to it (ParseFields, LastLinkID,
' LinkedFieldType), the link paths in a filter, and the connection's ParseSQL.
' ParseFields turns an expression written in a class's field names and link paths ("D_ACCOUNT.Code Like 'A%'")
' into SQL over aliases: the class's table is A<n> (n from a leading "<<<n>>>", else plain A), each link hop
' gets its own alias (B<n>, C<n>, ...; one per path). Out: "From" ("Table A<n>,Table B<n>" or, with LeftJoin,
' "Table A<n> LEFT JOIN Table B<n> ON ..."), "Where" (the join conditions "A<n>.col=B<n>.col AND ...", base side
' first; empty with LeftJoin). LINK.<linked column> ("D_ACCOUNT.ID") needs no join: it is the local column.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Module EngineCommands

        Public Function Execute(ByVal rec As SAFRecord, ByVal name As String, ByVal params As ISAFParams) As Object
            If params Is Nothing Then Return Nothing
            Select Case name
                Case "ParseFields"
                    Dim m As Match = Regex.Match(Text(params.ParamsValue("SelectQuery")), "^<<<(\d+)>>>")
                    Dim ctx As New PathParser(rec, If(m.Success, m.Groups(1).Value, ""))
                    Dim res As String = ctx.Translate(Text(params.ParamsValue("SelectQuery")).Substring(m.Length))
                    Dim leftJoin As Boolean = IsTrue(params.ParamsValue("LeftJoin"))
                    params.ParamsValue("From") = ctx.FromText(leftJoin)
                    params.ParamsValue("Where") = If(leftJoin, "", String.Join(" AND ", ctx.Joins.Select(Function(j) j.OnText)))
                    Return res
                Case "LastLinkID"
                    Dim segs() As String = Text(params.ParamsValue("Field")).Trim().Split("."c)
                    If segs.Length < 2 Then Return ""
                    Dim sh As Shape = New PathParser(rec, "").Base
                    Dim f As FieldInfo = Nothing
                    For i As Integer = 0 To segs.Length - 2
                        If sh Is Nothing OrElse Not sh.Fields.TryGetValue(segs(i), f) OrElse Not f.IsLink Then Return ""
                        If i < segs.Length - 2 Then sh = ShapeOf(rec.SAFConnect, f.LinkObject)
                    Next
                    params.ParamsValue("LastLinkTable") = ShapeOf(rec.SAFConnect, f.LinkObject)?.Table
                    Return String.Join(".", segs.Take(segs.Length - 2).Append(f.LocalCol))
                Case "LinkedFieldType"
                    Dim ctx As New PathParser(rec, "")
                    Dim f As FieldInfo = Nothing
                    If ctx.Resolve(Text(params.ParamsValue("Field")).Trim(), f) Is Nothing Then Return 0
                    Return If(f.IsLink, 4, f.FType)
            End Select
            Return Nothing
        End Function

        ''' <summary>The rows of a source query narrowed by a filter that may name link paths ("D_ACCOUNT.Code='1000'"):
        ''' each path becomes the linked table's column, joined as ParseFields joins it with LeftJoin.</summary>
        Public Function FilterSelect(ByVal rec As SAFRecord, ByVal source As String, ByVal filter As String) As String
            If Not Regex.IsMatch(filter, "[A-Za-z_]\w*\.[A-Za-z_]") Then Return "SELECT * FROM (" & source & ") WHERE " & filter
            Dim ctx As New PathParser(rec, "")
            Dim where As String = ctx.Translate(filter)
            Return "SELECT * FROM (SELECT A.* FROM (" & source & ") A" & String.Concat(ctx.Joins.Select(Function(j) " LEFT JOIN " & j.Shape.Table & " " & j.AliasName & " ON " & j.OnText)) & " WHERE " & where & ")"
        End Function

        ''' <summary>ParseSQL: the module's pseudo-SQL as runnable (T-SQL) text: placeholders left in it resolved
        ''' (&lt;SIGN&gt; none, &lt;DB&gt;/&lt;CR&gt; the debit/credit column prefixes, {IDSAFUser} the user), Jet's DISTINCTROW as DISTINCT.</summary>
        Public Function ConnectExecute(ByVal conn As SAFConnect, ByVal name As String, ByVal params As ISAFParams) As Object
            If name <> "ParseSQL" OrElse params Is Nothing Then Return Nothing
            Dim s As String = Text(params.ParamsValue("SQL"))
            s = s.Replace("<SIGN>", "").Replace("<DB>", "IDD_").Replace("<CR>", "IDC_")
            s = Regex.Replace(s, "\{IDSAFUser\}", CStr(conn.UserID), RegexOptions.IgnoreCase)
            Return Regex.Replace(s, "\bDISTINCTROW\b", "DISTINCT", RegexOptions.IgnoreCase)
        End Function

        Private Function Text(ByVal v As Object) As String
            Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
        End Function

        Private Function IsTrue(ByVal v As Object) As Boolean
            Try
                Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CBool(v)
            Catch ex As InvalidCastException
                Return False
            End Try
        End Function

        ' ---- what the paths walk over --------------------------------------------------------------------------

        Friend Class FieldInfo
            Public Name As String
            Public FType As Integer
            Public IsLink As Boolean
            Public LinkObject As String
            Public LinkCol As String   ' column in the linked table (LinkProperty.Name)
            Public LocalCol As String  ' column in this record (LinkProperty.Value)
        End Class

        Friend Class Shape
            Public Table As String
            Public ReadOnly Fields As New Dictionary(Of String, FieldInfo)(StringComparer.OrdinalIgnoreCase)
        End Class

        ''' <summary>A record's table and fields: the declared fields, or the table's columns for an object of another
        ''' module that declares none.</summary>
        Friend Function ShapeOf(ByVal rec As SAFRecord) As Shape
            Dim sh As New Shape With {.Table = rec.TableName}
            For Each f As SAFField In CType(rec.Fields, SAFFields).List
                Dim fi As New FieldInfo With {.Name = f.Name, .FType = f.FType, .IsLink = f.IsLink, .LinkObject = f.LinkObject}
                If f.IsLink Then
                    fi.LinkCol = If(f.LinkProperty.Name, "")
                    If fi.LinkCol = "" Then fi.LinkCol = Regex.Match(f.LinkQuery, "^\s*\[?(\w+)").Groups(1).Value
                    If fi.LinkCol = "" Then fi.LinkCol = "ID"
                    fi.LocalCol = Text(f.LinkProperty.Value)
                    If fi.LocalCol = "" Then fi.LocalCol = "ID"
                End If
                sh.Fields(f.Name) = fi
            Next
            If sh.Fields.Count = 0 AndAlso sh.Table <> "" Then
                Dim conn As SAFConnect = CType(rec.SAFConnect, SAFConnect)
                For Each r In conn.ReadRows("SELECT name, type FROM pragma_table_info(@t)", Nothing, New Dictionary(Of String, Object) From {{"@t", sh.Table}})
                    Dim t As String = Text(r("type")).ToUpperInvariant(), n As String = Text(r("name"))
                    Dim isDate As Boolean = n.EndsWith("Date", StringComparison.OrdinalIgnoreCase) OrElse n.Equals("TS", StringComparison.OrdinalIgnoreCase)
                    sh.Fields(n) = New FieldInfo With {.Name = n, .FType = If(t.StartsWith("INT"), 4, If(t = "REAL", 20, If(isDate, 8, 10)))}
                Next
            End If
            Return sh
        End Function

        Friend Function ShapeOf(ByVal conn As ISAFConnect, ByVal typeName As String) As Shape
            Dim rec As SAFRecord = SAFRecord.EngineOf(CType(conn, SAFConnect).Server.NewObject(typeName))
            Return If(rec Is Nothing, Nothing, ShapeOf(rec))
        End Function

        ''' <summary>Translates the field names and link paths of one expression; the joins it needs are kept.</summary>
        Friend Class PathParser
            Private Const Letters As String = "BCDEFGHIJKLMNOPQRSTUVWYZ"
            Private ReadOnly mConn As ISAFConnect
            Private ReadOnly mN As String
            Public ReadOnly Base As Shape
            Public ReadOnly Joins As New List(Of Join)
            Private ReadOnly mShapes As New Dictionary(Of String, Shape)(StringComparer.OrdinalIgnoreCase)

            Public Class Join
                Public Key As String
                Public AliasName As String
                Public Shape As Shape
                Public OnText As String
            End Class

            Public Sub New(ByVal rec As SAFRecord, ByVal n As String)
                mConn = rec.SAFConnect
                mN = n
                Base = ShapeOf(rec)
            End Sub

            Public ReadOnly Property BaseAlias As String
                Get
                    Return "A" & mN
                End Get
            End Property

            Public Function FromText(ByVal leftJoin As Boolean) As String
                Dim sb As New StringBuilder(Base.Table & " " & BaseAlias)
                For Each j As Join In Joins
                    If leftJoin Then sb.Append(" LEFT JOIN " & j.Shape.Table & " " & j.AliasName & " ON " & j.OnText) Else sb.Append("," & j.Shape.Table & " " & j.AliasName)
                Next
                Return sb.ToString()
            End Function

            Private Function Linked(ByVal typeName As String) As Shape
                Dim sh As Shape = Nothing
                If Not mShapes.TryGetValue(typeName, sh) Then
                    sh = ShapeOf(mConn, typeName)
                    mShapes(typeName) = sh
                End If
                Return sh
            End Function

            ''' <summary>The SQL column a path stands for (joining what it passes through), Nothing when the path
            ''' does not start with a field of the record; the field it ends at comes back in last.</summary>
            Public Function Resolve(ByVal path As String, ByRef last As FieldInfo) As String
                Dim segs() As String = path.Split("."c)
                Dim sh As Shape = Base
                Dim aliasName As String = BaseAlias
                Dim key As String = ""
                For i As Integer = 0 To segs.Length - 1
                    Dim f As FieldInfo = Nothing
                    If sh Is Nothing OrElse Not sh.Fields.TryGetValue(segs(i), f) Then Return Nothing
                    last = f
                    If i = segs.Length - 1 Then Return aliasName & "." & If(f.IsLink, f.LocalCol, f.Name)
                    If Not f.IsLink Then Return Nothing
                    If i = segs.Length - 2 AndAlso String.Equals(segs(i + 1), f.LinkCol, StringComparison.OrdinalIgnoreCase) Then
                        last = New FieldInfo With {.Name = f.LocalCol, .FType = 4}
                        Return aliasName & "." & f.LocalCol
                    End If
                    key &= "." & f.Name
                    Dim j As Join = Joins.Find(Function(x) x.Key.Equals(key, StringComparison.OrdinalIgnoreCase))
                    If j Is Nothing Then
                        Dim target As Shape = Linked(f.LinkObject)
                        If target Is Nothing Then Return Nothing
                        Dim k As Integer = Joins.Count
                        Dim a As String = If(k < Letters.Length, Letters(k) & mN, "J" & mN & "_" & k)
                        j = New Join With {.Key = key, .AliasName = a, .Shape = target,
                            .OnText = aliasName & "." & f.LocalCol & "=" & a & "." & f.LinkCol}
                        Joins.Add(j)
                    End If
                    sh = j.Shape
                    aliasName = j.AliasName
                Next
                Return Nothing
            End Function

            ''' <summary>The expression with each field name or link path replaced by its column; quoted text,
            ''' (SELECT ..) subqueries, function names, numbers and names it does not know stay as written.</summary>
            Public Function Translate(ByVal s As String) As String
                Dim sb As New StringBuilder()
                Dim i As Integer = 0
                While i < s.Length
                    Dim c As Char = s(i)
                    If c = "'"c OrElse c = """"c Then
                        Dim e As Integer = i + 1
                        While e < s.Length
                            If s(e) = c Then
                                If e + 1 < s.Length AndAlso s(e + 1) = c Then e += 2 : Continue While
                                Exit While
                            End If
                            e += 1
                        End While
                        e = Math.Min(e, s.Length - 1)
                        sb.Append(s, i, e - i + 1) : i = e + 1
                    ElseIf c = "("c AndAlso Regex.IsMatch(s.Substring(i + 1), "^\s*SELECT\b", RegexOptions.IgnoreCase) Then
                        Dim depth As Integer = 0, e As Integer = i
                        Dim q As Char = Nothing
                        While e < s.Length
                            If q <> Nothing Then
                                If s(e) = q Then q = Nothing
                            ElseIf s(e) = "'"c OrElse s(e) = """"c Then
                                q = s(e)
                            ElseIf s(e) = "("c Then
                                depth += 1
                            ElseIf s(e) = ")"c Then
                                depth -= 1
                                If depth = 0 Then Exit While
                            End If
                            e += 1
                        End While
                        e = Math.Min(e, s.Length - 1)
                        sb.Append(s, i, e - i + 1) : i = e + 1
                    ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse Char.IsDigit(c) Then
                        Dim m As Match = Regex.Match(s.Substring(i), "^\w+(\.[A-Za-z_]\w*)*")
                        Dim token As String = m.Value
                        Dim prev As Char = If(i > 0, s(i - 1), " "c)
                        Dim isCall As Boolean = Regex.IsMatch(s.Substring(i + token.Length), "^\s*\(")
                        Dim repl As String = Nothing
                        If Not Char.IsDigit(c) AndAlso Not isCall AndAlso Not (prev = "."c OrElse prev = "@"c OrElse prev = "#"c OrElse prev = "$"c) Then
                            repl = Resolve(token, Nothing)
                        End If
                        sb.Append(If(repl, token)) : i += token.Length
                    Else
                        sb.Append(c) : i += 1
                    End If
                End While
                Return sb.ToString()
            End Function
        End Class

    End Module

End Namespace
