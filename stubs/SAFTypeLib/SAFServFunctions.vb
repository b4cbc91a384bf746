' Stands in for the host's helper library (Mellaria.SAF.ServFunctions.SAFServFunctions), written from its callers
' in src/: the params helpers, SQL text and SQL running helpers, and the record helpers that the classes call.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports System.Text.RegularExpressions

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ' ---- params ----------------------------------------------------------------------------------------

        ''' <summary>The value at a key path; ("") or no key is the entry's own value; a missing key reads Nothing.</summary>
        Public Property ParamsValue(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As Object
            Get
                If p Is Nothing Then Return Nothing
                Return p.ParamsValue(keys)
            End Get
            Set(ByVal value As Object)
                p.ParamsValue(keys) = value
            End Set
        End Property

        Public Function ParamsCount(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As Integer
            If p Is Nothing Then Return 0
            Return p.ParamsCount(keys)
        End Function

        ''' <summary>The entry at a key path, whose children are enumerable; an empty entry when it is missing.</summary>
        Public Function ParamsObject(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As ISAFParams
            Dim node As ISAFParams = If(p Is Nothing, Nothing, p.Child(False, keys))
            Return If(node, New SAFParams())
        End Function

        ' ---- SQL text ----------------------------------------------------------------------------------------

        ''' <summary>A quoted date literal that compares with the host's stored dates ('yyyy-MM-dd HH:mm:ss'); the time only when withTime. The third flag is accepted and changes nothing: every caller, (d, False, False) included, puts the literal inline in SQL.</summary>
        Public Function SQLDate(ByVal value As Object, Optional ByVal withTime As Boolean = False, Optional ByVal flag As Boolean = True) As String
            Dim d As Date = If(TypeOf value Is Date OrElse TypeOf value Is String, CDate(value), Date.FromOADate(CDbl(value)))
            If Not withTime Then d = d.Date
            Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>An invariant numeric literal from a Decimal, Double or numeric String.</summary>
        Public Function SQLDouble(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return "0"
            If TypeOf value Is String Then
                Dim t As String = CStr(value).Trim().Replace(" ", "")
                Dim dd As Decimal
                If Decimal.TryParse(t, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dd) Then Return dd.ToString(Globalization.CultureInfo.InvariantCulture)
                If Decimal.TryParse(t, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, dd) Then Return dd.ToString(Globalization.CultureInfo.InvariantCulture)
                Return CDbl(t).ToString("R", Globalization.CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is Double OrElse TypeOf value Is Single Then Return CDbl(value).ToString("R", Globalization.CultureInfo.InvariantCulture)
            Return CDec(value).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The 1-based position of text in s outside quoted literals, from start; 0 if none.</summary>
        Public Function InWhereStr(ByVal s As String, ByVal text As String, Optional ByVal start As Integer = 1) As Integer
            If s Is Nothing OrElse String.IsNullOrEmpty(text) Then Return 0
            Dim inQuote As Boolean = False
            For i As Integer = 0 To s.Length - 1
                If s(i) = "'"c Then
                    inQuote = Not inQuote
                ElseIf Not inQuote AndAlso i + 1 >= start AndAlso String.Compare(s, i, text, 0, text.Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Return i + 1
                End If
            Next
            Return 0
        End Function

        ''' <summary>Rounds half away from zero, as the host's Round on a variant does.</summary>
        Public Function Round(ByVal value As Object, Optional ByVal digits As Integer = 0) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return 0D
            Return Math.Round(CDec(value), digits, MidpointRounding.AwayFromZero)
        End Function

        ' ---- SQL running ---------------------------------------------------------------------------------------

        ''' <summary>Runs a DELETE (or any statement) through the connection; True when it ran, False when it failed.</summary>
        Public Function SQLDelete(ByVal conn As ISAFConnect, ByVal sql As String, Optional ByVal mode As Object = Nothing) As Boolean
            Try
                Dim r As Object = conn.ExecuteSQL(sql, mode)
                Return Not (TypeOf r Is Boolean AndAlso Not CBool(r))
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Runs an UPDATE through the connection in one go (keyField/batch are accepted and not needed); errors propagate.</summary>
        Public Function SQLUpdate(ByVal conn As ISAFConnect, ByVal sql As String, Optional ByVal mode As Object = Nothing, Optional ByVal keyField As String = "", Optional ByVal batch As Integer = 0) As Boolean
            Dim r As Object = conn.ExecuteSQL(sql, mode)
            Return Not (TypeOf r Is Boolean AndAlso Not CBool(r))
        End Function

        ''' <summary>True when the statement runs without error (a SELECT is opened, anything else executed).</summary>
        Public Function RunQuery(ByVal conn As ISAFConnect, ByVal sql As String) As Boolean
            Try
                If sql.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                    Dim rs As ISAFObject = conn.Parent.InitObject(sql)
                    Return rs IsNot Nothing AndAlso CStr(If(rs.Attributes(ISAFObjectAttributeEnum.SAFLastErrorDescription), "")) = "" ' a failed open leaves its error text
                End If
                Dim r As Object = conn.ExecuteSQL(sql)
                Return Not (TypeOf r Is Boolean AndAlso Not CBool(r))
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Whether a table (or view) of that name exists in the database.</summary>
        Public Function ExistsTable(ByVal conn As ISAFConnect, ByVal table As String) As Boolean
            If Not IsName(table) Then Return False
            Return RunQuery(conn, "SELECT 1 AS X FROM " & table & " WHERE 1=0")
        End Function

        ' ---- records -------------------------------------------------------------------------------------------

        ''' <summary>A new code (prefix + GUID) that no row of the object's table holds in DXCODE yet.</summary>
        Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal prefix As String = "") As String
            Dim code As String = ""
            For attempt As Integer = 1 To 5
                code = prefix & Guid.NewGuid().ToString()
                Try
                    Dim rs As ISAFObject = obj.SAFConnect.Parent.InitObject("SELECT ID FROM " & TableOf(obj) & " WHERE DXCode=" & SqlText(code))
                    If rs.EOF Then Exit For
                Catch ex As Exception
                    Exit For ' no table or no DXCODE column: a GUID is unique enough
                End Try
            Next
            Return code
        End Function

        ''' <summary>"" or an error text naming the fields when a unique index of the class (U_* params, Unique=True) already holds the record's values in another row.</summary>
        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Dim indexes As ISAFParams = TryCast(ClassAttribute(obj, 2), ISAFParams)
            If indexes Is Nothing Then Return ""
            Dim table As String = TableOf(obj)
            Dim id As Long = ToLong(obj.Field("ID"))
            For Each idx As ISAFParams In indexes
                If Not IsTrue(ParamsValue(idx, "Unique")) Then Continue For
                Dim cols As New List(Of String), vals As New List(Of String), conds As New List(Of String)
                Dim n As Integer = 1
                Do
                    Dim col As String = Txt(ParamsValue(idx, "Field_" & n)).Trim()
                    If col = "" Then Exit Do
                    Dim v As Object = obj.Field(col)
                    If Txt(v).Trim() = "" Then cols.Clear() : Exit Do ' an empty value takes no part in uniqueness
                    cols.Add(col)
                    vals.Add(Txt(v))
                    conds.Add(If(TypeOf v Is String, "UPPER(" & SqlName(col) & ")=UPPER(" & SqlText(CStr(v)) & ")", SqlName(col) & "=" & SqlValue(v)))
                    n += 1
                Loop
                If cols.Count = 0 Then Continue For
                Try
                    Dim rs As ISAFObject = obj.SAFConnect.Parent.InitObject("SELECT ID FROM " & table & " WHERE " & String.Join(" AND ", conds) & " AND ID<>" & id)
                    If Not rs.EOF Then
                        Return String.Format("{0}: '{1}' is already used by another record (must be unique)", String.Join(", ", cols), String.Join("', '", vals))
                    End If
                Catch ex As Exception
                    ' the column is not in the table: nothing to compare against
                End Try
            Next
            Return ""
        End Function

        ''' <summary>Before a report definition is saved: each &lt;..X&gt;IDS list is set from the codes in &lt;X&gt;CODES when &lt;X&gt;CUSE is on or the list is empty; False when a code is unknown.</summary>
        Public Function CheckIDFields(ByVal obj As ISAFObject) As Boolean
            Dim ok As Boolean = True
            Dim conn As ISAFConnect = obj.SAFConnect
            For Each pr In CodePairs(obj)
                Dim codes As String = Txt(obj.Field(pr.Codes)).Trim()
                Dim ids As String = Txt(obj.Field(pr.Ids)).Trim()
                Dim useCodes As Boolean = pr.CUse <> "" AndAlso IsTrue(obj.Field(pr.CUse))
                If Not useCodes AndAlso (ids <> "" OrElse codes = "") Then Continue For
                Dim complete As Boolean = True
                Dim newIds As String = IDsOfCodes(conn, pr.Table, codes, complete)
                If codes <> "" AndAlso newIds = "" Then newIds = "0" ' codes that match nothing must not widen the filter
                If Not complete Then ok = False
                If newIds <> ids Then obj.Field(pr.Ids) = newIds
            Next
            Return ok
        End Function

        ''' <summary>False when the record (table &lt;T&gt;, e.g. BRAccount) already belongs to another category of the same Category group as idCat (&lt;T&gt;CatRel/&lt;T&gt;Cat).</summary>
        Public Function CheckCategory(ByVal conn As ISAFConnect, ByVal table As String, ByVal id As Object, ByVal idCat As Object) As Boolean
            Dim t As String = SqlName(table)
            Dim sql As String = "SELECT R.ID" & t & "Cat FROM " & t & "CatRel R INNER JOIN " & t & "Cat C ON C.ID=R.ID" & t & "Cat, " & t & "Cat N" &
                                " WHERE N.ID=" & ToLong(idCat) & " AND R.ID" & t & "=" & ToLong(id) & " AND R.ID" & t & "Cat<>" & ToLong(idCat) &
                                " AND LTRIM(RTRIM(COALESCE(N.Category,'')))<>'' AND UPPER(LTRIM(RTRIM(C.Category)))=UPPER(LTRIM(RTRIM(N.Category)))"
            Try
                Return conn.Parent.InitObject(sql).EOF
            Catch ex As Exception
                Return True ' no category tables: nothing to check
            End Try
        End Function

        ''' <summary>Merges record id into ParamsValue(params,"TargetID"): repoints every existing column of the class's link array (attribute 3) to the target, then deletes the source row.</summary>
        Public Function AggrRec(ByVal obj As ISAFObject, ByVal id As Integer, ByVal params As ISAFParams) As Boolean
            Dim target As Long = ToLong(ParamsValue(params, "TargetID"))
            If id = 0 OrElse target = 0 OrElse target = id Then Return False
            Dim conn As ISAFConnect = obj.SAFConnect
            Dim table As String = TableOf(obj)
            Try
                If conn.Parent.InitObject("SELECT ID FROM " & table & " WHERE ID=" & target).EOF Then Return False
                If conn.Parent.InitObject("SELECT ID FROM " & table & " WHERE ID=" & id).EOF Then Return False
                Dim links As Array = TryCast(ClassAttribute(obj, 3), Array)
                If links IsNot Nothing AndAlso links.Rank = 2 AndAlso links.GetLength(1) >= 2 Then
                    For i As Integer = links.GetLowerBound(0) To links.GetUpperBound(0)
                        Dim typ As String = Txt(links.GetValue(i, links.GetLowerBound(1))).Trim()
                        Dim col As String = Txt(links.GetValue(i, links.GetLowerBound(1) + 1)).Trim()
                        If Not IsName(typ) OrElse Not IsName(col) OrElse Not ExistsTable(conn, typ) Then Continue For
                        If Not RunQuery(conn, "SELECT " & col & " FROM " & typ & " WHERE 1=0") Then Continue For
                        conn.ExecuteSQL("UPDATE " & typ & " SET " & col & "=" & target & " WHERE " & col & "=" & id)
                    Next
                End If
                conn.ExecuteSQL("DELETE FROM " & table & " WHERE ID=" & id)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Moves row "OB" one place up (Direction 4, "Up", -1) or down (5, "Down", 1) by SortNo among the rows of the same parent; True when it moved.</summary>
        Public Function MoveRecord(ByVal params As ISAFParams) As Object
            Dim ob As ISAFObject = TryCast(ParamsValue(params, "OB"), ISAFObject)
            Dim dirn As Integer = DirectionOf(ParamsValue(params, "Direction"))
            If ob Is Nothing OrElse dirn = 0 OrElse ob.EOF Then Return False
            Dim id As Long = ToLong(ob.Field("ID"))
            If id = 0 Then Return False
            Dim conn As ISAFConnect = ob.SAFConnect
            Dim table As String = TableOf(ob)
            Dim parentCol As String = ParentColumn(ob, table)
            Dim where As String = ""
            If parentCol <> "" Then
                Dim pv As Object = ob.Field(parentCol)
                where = " WHERE " & parentCol & If(Txt(pv) = "", " IS NULL", "=" & SqlValue(pv))
            End If
            Dim ids As New List(Of Long), sorts As New List(Of Long)
            Dim rs As ISAFObject = conn.Parent.InitObject("SELECT ID, SortNo FROM " & table & where & " ORDER BY COALESCE(SortNo,0), ID")
            Do While Not rs.EOF
                ids.Add(ToLong(rs.Field("ID")))
                sorts.Add(ToLong(rs.Field("SortNo")))
                rs.NextRec()
            Loop
            Dim a As Integer = ids.IndexOf(id), b As Integer = a + dirn
            If a < 0 OrElse b < 0 OrElse b >= ids.Count Then Return False
            If sorts(a) <> sorts(b) Then
                conn.ExecuteSQL("UPDATE " & table & " SET SortNo=" & sorts(b) & " WHERE ID=" & ids(a))
                conn.ExecuteSQL("UPDATE " & table & " SET SortNo=" & sorts(a) & " WHERE ID=" & ids(b))
            Else
                ' equal SortNo values cannot be swapped: number the rows 1..n in the new order
                Dim tmp As Long = ids(a) : ids(a) = ids(b) : ids(b) = tmp
                For k As Integer = 0 To ids.Count - 1
                    If sorts(k) <> k + 1 OrElse k = a OrElse k = b Then conn.ExecuteSQL("UPDATE " & table & " SET SortNo=" & (k + 1) & " WHERE ID=" & ids(k))
                Next
            End If
            Try ' show the new order and stay on the moved row
                ob.Requery()
                ob.FirstRec()
                Do While Not ob.EOF AndAlso ToLong(ob.Field("ID")) <> id
                    ob.NextRec()
                Loop
            Catch ex As Exception
            End Try
            Return True
        End Function

        ''' <summary>The codes for the IDs in a condition's argument when the field is a link path ending in .Code/.DXCode (e.g. D_ACCOUNT.Code on rowObj → BRAccount) and the condition is =, &lt;&gt;, IN or NOT IN (as SAFQuery reads them); otherwise the argument itself. queryTable is not needed.</summary>
        Public Function QueryIDToCode(ByVal field As Object, ByVal condition As Object, ByVal argument As Object, ByVal rowObj As ISAFObject, ByVal queryTable As String) As String
            Dim arg As String = Txt(argument)
            Dim fld As String = Txt(field).Trim()
            Dim cond As String = Txt(condition).Trim().ToUpperInvariant()
            If rowObj Is Nothing OrElse arg.Trim() = "" OrElse Not {"=", "<>", "IN", "NOT IN"}.Contains(cond) Then Return arg
            Dim parts() As String = fld.Split("."c)
            Dim col As String = parts(parts.Length - 1)
            If parts.Length < 2 OrElse Not (col.Equals("Code", StringComparison.OrdinalIgnoreCase) OrElse col.Equals("DXCode", StringComparison.OrdinalIgnoreCase)) Then Return arg
            Try
                Dim conn As ISAFConnect = rowObj.SAFConnect
                Dim fields As ISAFFields = rowObj.Fields
                Dim linked As String = ""
                For i As Integer = 0 To parts.Length - 2
                    Dim f As ISAFField = If(fields Is Nothing, Nothing, fields.Item(parts(i).Trim()))
                    If f Is Nothing OrElse f.FType <> 1000 OrElse Txt(f.LinkObject) = "" Then Return arg
                    linked = f.LinkObject
                    If i < parts.Length - 2 Then fields = conn.Parent.NewObject(linked).Fields
                Next
                Dim found As Dictionary(Of Long, String) = ValuesByID(conn, linked, col, arg)
                Dim res As New List(Of String)
                For Each tok As String In arg.Split(","c)
                    Dim n As Long
                    If Long.TryParse(tok.Trim(), n) AndAlso found.ContainsKey(n) Then res.Add(found(n)) Else res.Add(tok.Trim())
                Next
                Return String.Join(",", res)
            Catch ex As Exception
                Return arg
            End Try
        End Function

        ''' <summary>Fills each &lt;X&gt;CODES field of the record from the codes of the IDs in its &lt;..X&gt;IDS field (e.g. ACCOUNTIDS → ACCOUNTCODES via BRAccount) and writes them; pairs with &lt;X&gt;CUSE on keep the typed codes.</summary>
        Public Function FillCodes(ByVal obj As ISAFObject) As Boolean
            Try
                If obj Is Nothing OrElse obj.EOF Then Return False
                Dim conn As ISAFConnect = obj.SAFConnect
                Dim sets As New List(Of String)
                For Each pr In CodePairs(obj)
                    If pr.CUse <> "" AndAlso IsTrue(obj.Field(pr.CUse)) Then Continue For
                    Dim complete As Boolean = True
                    Dim codes As String = CodesOfIDs(conn, pr.Table, Txt(obj.Field(pr.Ids)), complete)
                    If codes <> Txt(obj.Field(pr.Codes)) Then sets.Add(SqlName(pr.Codes) & "=" & SqlText(codes))
                Next
                If sets.Count > 0 Then conn.ExecuteSQL("UPDATE " & TableOf(obj) & " SET " & String.Join(", ", sets) & " WHERE ID=" & ToLong(obj.Field("ID")))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>The user's access filter on a table as a comma list of allowed IDs ("" = no restriction), from user option TableFilter/&lt;table&gt; (an ID list or a WHERE condition); includeEmpty from TableFilter/&lt;table&gt;.AllowEmpty.</summary>
        Public Function GetTableFilter(ByVal conn As ISAFConnect, ByVal table As String, Optional ByVal asIDList As Boolean = True, Optional ByVal aliasName As String = "", Optional ByVal readEmptyFlag As Boolean = False, Optional ByRef includeEmpty As Boolean = False) As String
            includeEmpty = False
            Dim filter As String = Txt(conn.GetUserOption(conn.UserID, "TableFilter", table, "", False)).Trim()
            If filter = "" Then Return ""
            If readEmptyFlag Then includeEmpty = IsTrue(conn.GetUserOption(conn.UserID, "TableFilter", table & ".AllowEmpty", False, False))
            Dim ids As New List(Of String)
            If Regex.IsMatch(filter, "^[\d\s,]+$") Then
                For Each tok As String In filter.Split(","c)
                    If tok.Trim() <> "" Then ids.Add(CLng(tok.Trim()).ToString())
                Next
            Else
                Dim rs As ISAFObject = conn.Parent.InitObject("SELECT ID FROM " & SqlName(table) & " WHERE " & filter)
                Do While Not rs.EOF
                    ids.Add(ToLong(rs.Field("ID")).ToString())
                    rs.NextRec()
                Loop
            End If
            Dim list As String = If(ids.Count = 0, "0", String.Join(",", ids)) ' a filter that allows nothing is not "no filter"
            If asIDList Then Return list
            Return If(aliasName = "", "", aliasName & ".") & "ID IN (" & list & ")"
        End Function

        ''' <summary>Brings a report's amount columns (each XBase/XRef pair, or X/XRef without XBase) of the rows in where to the currency mode RptCurMode (else the header's CurrencyMode): "REF" swaps them so XBase shows the reference currency, anything else swaps them back; SYS_FLAGS bit 2^30 marks switched rows.</summary>
        Public Function SwitchCurFields(ByVal conn As ISAFConnect, ByVal table As String, ByVal params As ISAFParams, ByVal where As String) As Boolean
            Try
                Dim t As String = SqlName(table)
                Dim mode As String = Txt(ParamsValue(params, "RptCurMode")).Trim()
                If mode = "" Then mode = Txt(HeaderValue(conn, t, where, "CurrencyMode")).Trim()
                Dim toRef As Boolean = mode.Equals("REF", StringComparison.OrdinalIgnoreCase)
                Dim pairs As List(Of (Base As String, Ref As String)) = RefPairs(conn, t)
                If pairs.Count = 0 Then Return True
                Dim sets As String = String.Join(", ", pairs.Select(Function(p) p.Base & "=" & p.Ref & ", " & p.Ref & "=" & p.Base))
                Dim cond As String = If(String.IsNullOrWhiteSpace(where), "1=1", "(" & where & ")")
                If Not RunQuery(conn, "SELECT SYS_FLAGS FROM " & t & " WHERE 1=0") Then
                    If toRef Then conn.ExecuteSQL("UPDATE " & t & " SET " & sets & " WHERE " & cond) ' no state column: rows are taken as freshly made
                    Return True
                End If
                Const flag As String = "1073741824"
                If toRef Then
                    conn.ExecuteSQL("UPDATE " & t & " SET " & sets & ", SYS_FLAGS=COALESCE(SYS_FLAGS,0) | " & flag & " WHERE " & cond & " AND (COALESCE(SYS_FLAGS,0) & " & flag & ")=0")
                Else
                    conn.ExecuteSQL("UPDATE " & t & " SET " & sets & ", SYS_FLAGS=COALESCE(SYS_FLAGS,0) & ~" & flag & " WHERE " & cond & " AND (COALESCE(SYS_FLAGS,0) & " & flag & ")<>0")
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Sets each XRef column of the rows in where to ROUND(X (or XBase) / rate of the reference currency, 2), at the header's B&lt;n&gt;END date for B&lt;n&gt; columns, else today; True when every rate was found (nothing to do without a RefCurrency).</summary>
        Public Function CalculateRefFields(ByVal conn As ISAFConnect, ByVal table As String, ByVal where As String) As Boolean
            Try
                Dim t As String = SqlName(table)
                Dim refCur As Long = ToLong(conn.GetOption(0, "GRCurrency", "RefCurrency", 0, False))
                If refCur = 0 Then Return True
                Dim ok As Boolean = True
                Dim sets As New List(Of String)
                For Each p In RefPairs(conn, t)
                    Dim d As Date = Date.Today
                    Dim m As Match = Regex.Match(p.Base, "^(B\d+)", RegexOptions.IgnoreCase)
                    If m.Success Then
                        Dim hd As Date? = ToDate(HeaderValue(conn, t, where, m.Groups(1).Value & "END"))
                        If hd.HasValue AndAlso hd.Value.Year > 1900 Then d = hd.Value
                    End If
                    Dim rate As Double = CurRate(conn, refCur, d)
                    If rate = 0 Then ok = False : Continue For
                    sets.Add(p.Ref & "=ROUND(" & p.Base & "*1.0/" & SQLDouble(rate) & ", 2)")
                Next
                If sets.Count > 0 Then conn.ExecuteSQL("UPDATE " & t & " SET " & String.Join(", ", sets) & " WHERE " & If(String.IsNullOrWhiteSpace(where), "1=1", "(" & where & ")"))
                Return ok
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Base-currency units per unit of the currency on a date: the latest GRCurrencyRate(IDGRCurrency, RateDate, Rate) row on or before it; 1 for the base currency, 0 when none.</summary>
        Public Function CurRate(ByVal conn As ISAFConnect, ByVal idCurrency As Object, ByVal rateDate As Object) As Double
            Dim id As Long = ToLong(idCurrency)
            If id = 0 Then Return 0
            If id = ToLong(conn.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)) Then Return 1
            Dim d As Date = If(ToDate(rateDate), Date.Today)
            Dim upTo As String = If(d.Date >= Date.MaxValue.Date, "'9999-12-31 23:59:59'", SQLDate(d.Date.AddDays(1)))
            Try
                Dim rs As ISAFObject = conn.Parent.InitObject("SELECT Rate FROM GRCurrencyRate WHERE IDGRCurrency=" & id & " AND RateDate<" & upTo & " ORDER BY RateDate DESC")
                If Not rs.EOF Then Return CDbl(If(rs.Field("Rate"), 0))
            Catch ex As Exception
            End Try
            Return 0
        End Function

        ' ---- private helpers -----------------------------------------------------------------------------------

        Private Function Txt(ByVal v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is String Then Return CStr(v)
            If TypeOf v Is Array Then
                Return String.Join(",", CType(v, Array).Cast(Of Object)().Select(Function(x) Txt(x)))
            End If
            If TypeOf v Is IFormattable Then Return CType(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

        Private Function ToLong(ByVal v As Object) As Long
            Dim d As Double
            If Double.TryParse(Txt(v).Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return CLng(d)
            Return 0
        End Function

        Private Function ToDate(ByVal v As Object) As Date?
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            If TypeOf v Is Date Then Return CDate(v)
            Dim d As Date
            If Date.TryParse(Txt(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return Nothing
        End Function

        Private Function IsTrue(ByVal v As Object) As Boolean
            If v Is Nothing OrElse IsDBNull(v) Then Return False
            If TypeOf v Is Boolean Then Return CBool(v)
            Dim s As String = Txt(v).Trim()
            If s.Equals("True", StringComparison.OrdinalIgnoreCase) Then Return True
            Dim d As Double
            Return Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) AndAlso d <> 0
        End Function

        Private Function IsName(ByVal s As String) As Boolean
            Return s IsNot Nothing AndAlso Regex.IsMatch(s, "^[A-Za-z_][A-Za-z0-9_]*$")
        End Function

        ''' <summary>A table or column name checked to be a plain identifier before it goes into SQL text.</summary>
        Private Function SqlName(ByVal s As String) As String
            If Not IsName(s) Then Throw New ArgumentException("Not a plain SQL name: " & s)
            Return s
        End Function

        Private Function SqlText(ByVal s As String) As String
            Return "N'" & If(s, "").Replace("'", "''") & "'"
        End Function

        Private Function SqlValue(ByVal v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
            If TypeOf v Is String Then Return SqlText(CStr(v))
            If TypeOf v Is Date Then Return SQLDate(v, True)
            If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
            Return SQLDouble(v)
        End Function

        ''' <summary>The table of an object: the name after FROM in its Query, else its SAFType.</summary>
        Private Function TableOf(ByVal obj As ISAFObject) As String
            Dim m As Match = Regex.Match(If(obj.Query, ""), "\bFROM\s+\[?([A-Za-z_][A-Za-z0-9_]*)", RegexOptions.IgnoreCase)
            Return SqlName(If(m.Success, m.Groups(1).Value, obj.SAFType))
        End Function

        ''' <summary>A class-level attribute, asked of the wrapping class when there is one.</summary>
        Private Function ClassAttribute(ByVal obj As ISAFObject, ByVal index As Integer) As Object
            Try
                Dim owner As ISAFObject = If(obj.Parent, obj)
                Return owner.Attributes(CType(index, ISAFObjectAttributeEnum))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The fields a type declares (its class, else its opened table).</summary>
        Private Function FieldsOf(ByVal conn As ISAFConnect, ByVal typeName As String) As ISAFFields
            Dim fs As ISAFFields = Nothing
            Try
                fs = conn.Parent.NewObject(typeName).Fields
            Catch ex As Exception
            End Try
            If fs Is Nothing OrElse fs.Count = 0 Then
                Try
                    fs = conn.Parent.InitObject(typeName, "", "1=0", "").Fields
                Catch ex As Exception
                End Try
            End If
            Return fs
        End Function

        ''' <summary>The XBase/XRef (or X/XRef) numeric column pairs of a table.</summary>
        Private Function RefPairs(ByVal conn As ISAFConnect, ByVal table As String) As List(Of (Base As String, Ref As String))
            Dim types As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim fs As ISAFFields = FieldsOf(conn, table)
            If fs IsNot Nothing Then
                For Each f As ISAFField In fs
                    If f.Name <> "" AndAlso Not types.ContainsKey(f.Name) Then types.Add(f.Name, f.FType)
                Next
            End If
            Dim numeric As Func(Of String, Boolean) = Function(n) types.ContainsKey(n) AndAlso Not {1000, 10, 12, 8, 11}.Contains(types(n)) AndAlso Not n.StartsWith("ID", StringComparison.OrdinalIgnoreCase)
            Dim res As New List(Of (Base As String, Ref As String))
            For Each n As String In types.Keys
                If n.Length <= 3 OrElse Not n.EndsWith("REF", StringComparison.OrdinalIgnoreCase) OrElse Not numeric(n) Then Continue For
                Dim stem As String = n.Substring(0, n.Length - 3)
                Dim partner As String = If(types.ContainsKey(stem & "BASE"), stem & "BASE", stem)
                If numeric(partner) AndAlso IsName(partner) AndAlso IsName(n) Then res.Add((partner, n))
            Next
            Return res
        End Function

        ''' <summary>A column of a report's header row: header = table without "Row", its ID from "ID&lt;header&gt;=n" in where.</summary>
        Private Function HeaderValue(ByVal conn As ISAFConnect, ByVal table As String, ByVal where As String, ByVal column As String) As Object
            If Not table.EndsWith("Row", StringComparison.OrdinalIgnoreCase) OrElse Not IsName(column) Then Return Nothing
            Dim header As String = table.Substring(0, table.Length - 3)
            Dim m As Match = Regex.Match(If(where, ""), "\bID" & header & "\s*=\s*(\d+)", RegexOptions.IgnoreCase)
            If Not m.Success Then Return Nothing
            Try
                Dim rs As ISAFObject = conn.Parent.InitObject("SELECT " & column & " FROM " & header & " WHERE ID=" & m.Groups(1).Value)
                If Not rs.EOF Then Return rs.Field(column)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>The &lt;X&gt;CODES / &lt;..X&gt;IDS / &lt;X&gt;CUSE field triples of a report definition and the register table of the IDs.</summary>
        Private Function CodePairs(ByVal obj As ISAFObject) As List(Of (Codes As String, Ids As String, CUse As String, Table As String))
            Dim names As New List(Of String)
            For Each f As ISAFField In obj.Fields
                If f.FType <> 1000 Then names.Add(f.Name.ToUpperInvariant())
            Next
            Dim res As New List(Of (Codes As String, Ids As String, CUse As String, Table As String))
            For Each n As String In names
                If n.Length <= 5 OrElse Not n.EndsWith("CODES") Then Continue For
                Dim stem As String = n.Substring(0, n.Length - 5)
                Dim ids As String = names.Where(Function(x) x.EndsWith(stem & "IDS")).OrderBy(Function(x) x.Length).FirstOrDefault()
                If ids Is Nothing Then Continue For
                Dim idStem As String = ids.Substring(0, ids.Length - 3)
                Dim table As String = If(idStem = "ACCOUNT", "BRAccount", If(idStem = "WORKER", "EREmployee", idStem))
                res.Add((n, ids, If(names.Contains(stem & "CUSE"), stem & "CUSE", ""), table))
            Next
            Return res
        End Function

        ''' <summary>The values of a column for the IDs listed in a comma list, by ID.</summary>
        Private Function ValuesByID(ByVal conn As ISAFConnect, ByVal table As String, ByVal column As String, ByVal idList As String) As Dictionary(Of Long, String)
            Dim res As New Dictionary(Of Long, String)
            Dim ids As New List(Of Long)
            For Each tok As String In If(idList, "").Split(","c)
                Dim n As Long
                If Long.TryParse(tok.Trim(), n) AndAlso Not ids.Contains(n) Then ids.Add(n)
            Next
            If ids.Count = 0 Then Return res
            Dim rs As ISAFObject = conn.Parent.InitObject("SELECT ID, " & SqlName(column) & " AS V FROM " & SqlName(table) & " WHERE ID IN (" & String.Join(",", ids) & ")")
            Do While Not rs.EOF
                res(ToLong(rs.Field("ID"))) = Txt(rs.Field("V"))
                rs.NextRec()
            Loop
            Return res
        End Function

        ''' <summary>The codes for a comma list of IDs in its order; complete=False when an ID has no row.</summary>
        Private Function CodesOfIDs(ByVal conn As ISAFConnect, ByVal table As String, ByVal idList As String, ByRef complete As Boolean) As String
            Dim found As Dictionary(Of Long, String) = ValuesByID(conn, table, "Code", idList)
            Dim res As New List(Of String)
            For Each tok As String In If(idList, "").Split(","c)
                Dim n As Long
                If Not Long.TryParse(tok.Trim(), n) Then Continue For
                If found.ContainsKey(n) Then res.Add(found(n)) Else complete = False
            Next
            Return String.Join(",", res)
        End Function

        ''' <summary>The IDs for a comma list of codes (compared without case) in its order; complete=False when a code has no row.</summary>
        Private Function IDsOfCodes(ByVal conn As ISAFConnect, ByVal table As String, ByVal codeList As String, ByRef complete As Boolean) As String
            Dim codes As List(Of String) = If(codeList, "").Split(","c).Select(Function(c) c.Trim()).Where(Function(c) c <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If codes.Count = 0 Then Return ""
            Dim byCode As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
            Dim rs As ISAFObject = conn.Parent.InitObject("SELECT ID, Code FROM " & SqlName(table) & " WHERE UPPER(Code) IN (" & String.Join(",", codes.Select(Function(c) "UPPER(" & SqlText(c) & ")")) & ")")
            Do While Not rs.EOF
                Dim c As String = Txt(rs.Field("Code"))
                If Not byCode.ContainsKey(c) Then byCode.Add(c, ToLong(rs.Field("ID")))
                rs.NextRec()
            Loop
            Dim res As New List(Of String)
            For Each c As String In codes
                If byCode.ContainsKey(c) Then res.Add(byCode(c).ToString()) Else complete = False
            Next
            Return String.Join(",", res)
        End Function

        ''' <summary>-1 for up/previous/first (4, "Up", -1), 1 for down/next/last (5, "Down", 1), else 0.</summary>
        Private Function DirectionOf(ByVal v As Object) As Integer
            Dim s As String = Txt(v).Trim().ToUpperInvariant()
            Select Case s
                Case "UP", "PREV", "PREVIOUS", "FIRST", "4", "-1" : Return -1
                Case "DOWN", "NEXT", "LAST", "5", "1" : Return 1
            End Select
            If TypeOf v Is [Enum] Then Return DirectionOf(Convert.ToInt32(v))
            Return 0
        End Function

        ''' <summary>The column holding a row's parent ID: the row object's filter column, its cluster link, or the link/ID column named after the start of its table name.</summary>
        Private Function ParentColumn(ByVal ob As ISAFObject, ByVal table As String) As String
            Dim fs As ISAFFields = ob.Fields
            Dim has As Func(Of String, Boolean) = Function(n) IsName(n) AndAlso Not n.Equals("ID", StringComparison.OrdinalIgnoreCase) AndAlso fs IsNot Nothing AndAlso fs.Item(n) IsNot Nothing AndAlso fs.Item(n).FType <> 1000
            Dim m As Match = Regex.Match(If(ob.Filter, ""), "^[\s(]*\[?([A-Za-z_][A-Za-z0-9_]*)\]?\s*=")
            If m.Success AndAlso has(m.Groups(1).Value) Then Return m.Groups(1).Value
            If fs Is Nothing Then Return ""
            Dim best As String = "", bestLen As Integer = 0
            For Each f As ISAFField In fs
                If f.FType = 1000 Then
                    Dim col As String = If(f.LinkProperty Is Nothing, "", Txt(f.LinkProperty.Value))
                    If col = "" Then col = "ID" & f.LinkObject
                    If (f.LinkAttributes And 8) <> 0 AndAlso has(col) Then Return col
                    Dim lo As String = Txt(f.LinkObject)
                    If lo.Length > bestLen AndAlso lo.Length < table.Length AndAlso table.StartsWith(lo, StringComparison.OrdinalIgnoreCase) AndAlso has(col) Then best = col : bestLen = lo.Length
                ElseIf f.Name.StartsWith("ID", StringComparison.OrdinalIgnoreCase) AndAlso f.Name.Length > 2 Then
                    Dim stem As String = f.Name.Substring(2)
                    If stem.Length > bestLen AndAlso stem.Length < table.Length AndAlso table.StartsWith(stem, StringComparison.OrdinalIgnoreCase) Then best = f.Name : bestLen = stem.Length
                End If
            Next
            Return best
        End Function
    End Module

    Public Module SAFServFunctionsSetters
        ''' <summary>The setter of ParamsValue called by its accessor name: set_ParamsValue(p, keys, value).</summary>
        Public Sub set_ParamsValue(ByVal p As ISAFParams, ByVal keys As Object, ByVal value As Object)
            p.ParamsValue(keys) = value
        End Sub
    End Module

End Namespace
