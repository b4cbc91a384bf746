Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

Friend Module SAFQuery
    ''' <summary>
    ''' Connection for the current MakeQuery call. It is set at the start and cleared on both exits,
    ''' and ConstructSQL and DirectSQL read it, so those two only work while MakeQuery is running.
    ''' </summary>
    Private _mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Names are wrapped in "#" so that InStr(IgnoreFields, "#" &amp; name &amp; "#") matches whole
    ''' field names only. The row and header loops never copy these columns into the select list.
    ''' </summary>
    Private Const IgnoreFields As String = "#ID#IDREF#SYS_FLAGS#"

    ''' <summary>
    ''' One condition block built by ConstructSQL. Entries that have From set and none of StatCond,
    ''' SubQuery or IsHaving become the SELECT branches that MakeQuery joins with UNION. The other
    ''' entries supply HAVING text, statement conditions or the bodies of Exists subqueries.
    ''' </summary>
    Private Structure QueryDesc
        ''' <summary>
        ''' Query the entry was built for. ConstructSQL returns an existing entry with the same ID
        ''' only for a plain call that has no start row, no condition and no statement flag.
        ''' </summary>
        Dim IDQuery As Integer
        Dim From As String
        ''' <summary>
        ''' Join condition that the row object's ParseFields returns along with From. MakeQuery puts
        ''' it first in the branch's WHERE.
        ''' </summary>
        Dim JoinRenamed As String
        Dim Where As String
        ''' <summary>
        ''' Set for branches opened by a "+-" or "DB-CR" row. MakeQuery replaces &lt;SIGN&gt; with
        ''' "-" in these branches, so their measures come out negated.
        ''' </summary>
        Dim Negate As Boolean
        Dim IsHaving As Boolean
        Dim SubQuery As Boolean
        Dim StatCond As Boolean
        ''' <summary>
        ''' Set for "DB-CR" branches. It turns &lt;DB&gt;/&lt;CR&gt; into IDC_/IDD_ instead of
        ''' IDD_/IDC_, and swaps D_ and C_ in the condition passed to ConstructSQL.
        ''' </summary>
        Dim SwitchDBCRFields As Boolean
    End Structure

    ''' <summary>
    ''' Table and field names the caller passes to MakeQuery. They are spliced as given into the
    ''' generated SQL text.
    ''' </summary>
    Public Structure QueryInfo
        Dim RowTable As String
        Dim HeaderTable As String
        ''' <summary>
        ''' Column of RowTable that holds the header row's ID. MakeQuery uses it for the LEFT JOIN
        ''' it adds when header columns are still unresolved in a branch.
        ''' </summary>
        Dim RowIDField As String
        Dim OutputTable As String
        ''' <summary>
        ''' WHERE text, without the keyword, that limits which OutputTable rows are deleted before
        ''' the insert. An empty value deletes the whole table.
        ''' </summary>
        Dim OutputDelete As String
        Dim QueryTable As String
        Dim QueryRowTable As String
        Dim QueryIDField As String
        Dim StatmTable As String
        Dim StatmIDField As String
        Dim SortTable As String
        Dim SortIDField As String
        ''' <summary>
        ''' Two-dimensional Object array read as (i, 0) = output column name and (i, 1) = SQL
        ''' expression. An entry is selected only when that output column exists and nothing earlier
        ''' filled it.
        ''' </summary>
        Dim ConstFields As Object
        ''' <summary>
        ''' Filter added to the WHERE of every branch, with its &lt;ALIAS&gt; and &lt;ROW_ALIAS&gt;
        ''' placeholders resolved per branch. In subqueries, &lt;ALIAS&gt; is replaced by
        ''' HeaderTable itself.
        ''' </summary>
        Dim FilterRenamed As String
    End Structure

    ''' <summary>
    ''' Entries for the current call. MakeQuery resets the array to one blank slot 0 and each
    ''' ConstructSQL call appends one slot; index + 10 serves as the alias number handed to
    ''' ParseFields and used in X/A aliases.
    ''' </summary>
    Private _queryDesc() As QueryDesc
    Private _info As QueryInfo
    ''' <summary>
    ''' Field metadata objects for the row, header and output tables. They are created in MakeQuery
    ''' and released before it returns.
    ''' </summary>
    Private _rowOB As ISAFObject
    Private _headerOB As ISAFObject
    Private _outputOB As ISAFObject

    ''' <summary>
    ''' Builds SQL from a stored query definition. It then either returns the SQL (SQLOnly), fills
    ''' SumFields totals, or inserts the rows into OutputTable. The text is assembled with
    ''' placeholders (&lt;ROW_ALIAS&gt;, &lt;ALIAS&gt;, &lt;SIGN&gt;, &lt;DB&gt;, &lt;CR&gt;) that
    ''' are resolved per UNION branch once ConstructSQL has parsed the conditions into _queryDesc.
    ''' It returns True on success, with IDListSQL and IDListSQLGeneric set in pParams. It returns
    ''' False after showing the error through the CallBack, when one is given.
    ''' </summary>
    Public Function MakeQuery(ByRef pSAFConnect As ISAFConnect, ByRef pInfo As QueryInfo, ByRef pParams As ISAFParams)

        Dim iIDQuery As Integer
        Dim i As Integer
        Dim j As Integer
        Dim apos As Integer
        Dim lic As Boolean
        Dim lqr As Boolean
        Dim lhp As Boolean
        Dim lgr As Boolean
        Dim lsq As Boolean
        Dim lsum As Boolean
        Dim lswdccr As Boolean
        Dim cb As ISAFCallback = Nothing
        Dim fi As ISAFField
        Dim dmap As Dictionary(Of String, String)

        Dim fname As String
        Dim pname As String
        Dim acond As Integer

        ' Accumulators used throughout: grfld collects GROUP BY items, rflist ORDER BY items
        ' prefixed SRT., flist the SELECT list and sf the output column names. sumlist holds Sum()
        ' aggregates, grsf holds subselect aliases that join GROUP BY, and havf/havfl hold the
        ' statement and HAVING conditions.
        Dim grfld As String = ""
        Dim havf As String
        Dim lfield As String
        Dim fld As String
        Dim lwhere As String
        Dim flist As String
        Dim rflist As String
        Dim sumlist As String
        Dim havfl As String = ""
        Dim sf As String
        Dim hrsf As String
        Dim grsf As String = ""

        Dim GenericSQL As String
        Dim sumfld As String
        Dim fields As String
        Dim asis As String
        Dim ffield As String
        Dim id As Integer
        Dim sistc As String
        Dim lnssf As Boolean

        Dim ltmp As String
        Dim lcond As String
        Dim lparse As String
        Dim ltble As Boolean
        Dim LastLinkField As String
        Dim calias As String

        Dim rsOB As ISAFObject
        Dim p_paramsOB As ISAFParams
        Dim flist1(), flist2() As String
        Dim alist As Dictionary(Of String, String)

        Dim sumval As Decimal

        rflist = ""
        flist = ""
        sumlist = ""
        sf = ""
        lfield = ""
        havf = ""
        calias = ""
        pname = ""
        dmap = New Dictionary(Of String, String)
        fields = ""
        asis = ""

        ' From here on, any runtime error jumps to err_handling. There it is shown through the
        ' callback and the method returns False.
        On Error GoTo err_handling

        ' Both module fields must be set before DirectSQL runs, because it reads the connection
        ' and the table names from them.
        _mSAFConnect = pSAFConnect
        _info = pInfo

        'ei ole päris päring, vaid SQL parser
        If DirectSQL(pParams) Then
            ' DirectSQL returns True when the query has no condition rows and was handled as
            ' stored SQL text. In that case nothing below runs and the result is True.
            MakeQuery = True
            Exit Function
        End If

        iIDQuery = CInt(ParamsValue(pParams, "ID", "1"))
        ' The callback receives error messages from err_handling.
        If pParams.Exists("CallBack") Then cb = ParamsValue(pParams, "CallBack")
        ' With SQLOnly the SQL is handed back in pParams and not executed.
        lsq = CBool(ParamsValue(pParams, "SQLOnly"))

        ' Resetting to one blank slot keeps ConstructSQL's lookup from returning entries left over
        ' from an earlier call.
        ReDim _queryDesc(0)

        _headerOB = _mSAFConnect.Parent.NewObject(_info.HeaderTable)
        _rowOB = _mSAFConnect.Parent.NewObject(_info.RowTable)
        _outputOB = _mSAFConnect.Parent.NewObject(_info.OutputTable)

        ' Totals mode: the caller asks for sums of the named fields. Each name goes once into
        ' flist as a signed column and once into sumlist as an aggregate; alist drops names that
        ' repeat.
        If ParamsObject(pParams, "SumFields").Count() > 0 Then

            alist = New Dictionary(Of String, String)

            flist = "DISTINCTROW <ROW_ALIAS>.ID,"

            For i = 1 To ParamsObject(pParams, "SumFields").Count()

                fld = CStr(ParamsValue(pParams, "SumFields", i, "Name"))

                If Not alist.ContainsKey(fld) Then

                    ' Example for a field Amount: sumlist gets "Sum(<SIGN><ROW_ALIAS>.Amount) AS
                    ' S_Amount," and flist gets "<SIGN><ROW_ALIAS>.Amount AS Amount,".
                    sumlist &= "Sum(<SIGN><ROW_ALIAS>." & fld & ") AS S_" & fld & ","
                    flist &= "<SIGN><ROW_ALIAS>." & fld & " AS " & fld & ","
                    alist.Add(fld, fld)

                End If

            Next

            ' Drops the trailing commas. Because Count() > 0 here, both lists hold at least one
            ' item.
            flist = Left(flist, Len(flist) - 1)
            sumlist = Left(sumlist, Len(sumlist) - 1)

            alist.Clear()

            ' Parses the statement conditions for the ID found under StatmIDField as a StatCond
            ' entry. Its Where is taken as havf below and later passed into the main ConstructSQL
            ' call behind a '<<AND>>' marker.
            ConstructSQL(CInt(ParamsValue(pParams, _info.StatmIDField)), pStatCond:=True, pSwitchDBCR:=CBool(ParamsValue(pParams, "SwitchDB_CR")), pDateFilter:=_info.FilterRenamed)

            ' Only the first StatCond entry is used.
            For i = 0 To UBound(_queryDesc)
                If _queryDesc(i).StatCond Then
                    havf = _queryDesc(i).Where
                    Exit For
                End If
            Next

            ' lgr marks totals mode for the rest of the method.
            lgr = True

            If iIDQuery Then

                With _mSAFConnect.Parent

                    ' lqr is set when the query has rows with a Field; flist is then cleared so
                    ' the select list is rebuilt from those rows. lhp is set when the query has a
                    ' HAVING row.
                    rsOB = .InitObject("SELECT TOP 1 ID FROM " & _info.QueryRowTable & " A WHERE RTrim(A.Field) <> '' AND A." & _info.QueryIDField & " = " & iIDQuery)
                    If Not rsOB.EOF Then lqr = True : flist = ""
                    rsOB = .InitObject("SELECT TOP 1 ID FROM " & _info.QueryRowTable & " A WHERE A.Condition = 'HAVING' AND A." & _info.QueryIDField & " = " & iIDQuery)
                    If Not rsOB.EOF Then lhp = True

                End With

            End If

        End If

        ' A totals query without query fields and without HAVING needs no grouping. It jumps
        ' straight to building the WHERE branches, using the flist and sumlist built above.
        If lgr AndAlso Not lqr AndAlso Not lhp Then GoTo IsDirect

        With _mSAFConnect.Parent

            ' Rows to process come in two parts. First the sort-table fields (IsHaving 0, their
            ' own SortNo). Then, through UNION ALL, the query-row fields that follow the HAVING
            ' row (IsHaving 1, IsGrouping 1, SortNo + 1000). The offset keeps those fields after
            ' the sort fields and outside the 1..999 range that the ORDER BY step uses.
            GenericSQL = "SELECT ID, Field, IsGrouping, SortNo, 0 AS IsHaving, '' AS Condition FROM " & _info.SortTable & " WHERE " & _info.SortIDField & " = " & iIDQuery &
                         " UNION ALL SELECT A.ID, A.Field, 1, 1000 + A.SortNo, 1, A.Condition FROM " & _info.QueryRowTable & " A WHERE RTrim(A.Field) <> '' AND A." & _info.QueryIDField & " = " & iIDQuery &
                         " AND Exists (SELECT * FROM " & _info.QueryRowTable & " X WHERE A." & _info.QueryIDField & " = X." & _info.QueryIDField & " AND X.Condition = 'HAVING') AND A.SortNo > (SELECT X.SortNo FROM " & _info.QueryRowTable & " X WHERE A." & _info.QueryIDField & " = X." & _info.QueryIDField & " AND X.Condition = 'HAVING') " &
                         " ORDER BY SortNo"

            rsOB = .InitObject(GenericSQL)

            With rsOB

                ' id numbers the processed rows from 41 upward. It suffixes the alias of a linked
                ' field: in the first row, a path ending in Code gives Code41. It also tags the
                ' ParseFields request as <<<41>>>.
                id = 40

                Do While Not .EOF

                    id += 1

                    lfield = Trim(.Field("Field"))

                    ' For HAVING rows compared with =, <>, IN or NOT IN on a field matching *.Code
                    ' or *.DXCode, the field is replaced by what the row object's LastLinkID
                    ' returns. An empty result restores the row's Field text. Like and the string
                    ' comparisons are case-insensitive here because of Option Compare Text.
                    If CInt(.Field("IsHaving")) = 1 Then

                        Dim c As String = Trim(.Field("Condition"))

                        If c = "=" OrElse c = "<>" OrElse c = "IN" OrElse c = "NOT IN" Then

                            If lfield Like "*.Code" Or lfield Like "*.DXCode" Then

                                p_paramsOB = _mSAFConnect.Parent.newISAFParams
                                ParamsValue(p_paramsOB, "Field") = lfield

                                lfield = _rowOB.Execute("LastLinkID", p_paramsOB)

                                If Len(lfield) = 0 Then lfield = Trim(.Field("Field"))

                            End If

                        End If

                    End If

                    ' A field whose text up to the first dot equals the header table name plus "."
                    ' is a header column. The prefix is stripped and ltble is set, so <ALIAS> is
                    ' used instead of <ROW_ALIAS>.
                    If Left(lfield, InStr(1, lfield, ".", CompareMethod.Binary)) = _info.HeaderTable & "." Then

                        ltble = True
                        lfield = Mid(lfield, InStr(1, lfield, ".", CompareMethod.Binary) + 1)

                    Else

                        ltble = False

                    End If

                    ' A dot still present means a path through linked tables. ParseFields on the
                    ' header or row object returns the select expression in sumfld and fills From
                    ' and Where in p_paramsOB.
                    If InStr(1, lfield, ".", CompareMethod.Binary) > 0 Then

                        ' Example: lfield "X.Y.Code" with id 43 gives fld "Code43", the text after
                        ' the last dot plus the row number.
                        fld = Mid(lfield, InStrRev(lfield, ".", -1, CompareMethod.Binary) + 1) & id
                        p_paramsOB = _mSAFConnect.Parent.newISAFParams
                        ParamsValue(p_paramsOB, "SelectQuery") = "<<<" & id & ">>>" & lfield

                        If ltble Then sumfld = _headerOB.Execute("ParseFields", p_paramsOB) Else sumfld = _rowOB.Execute("ParseFields", p_paramsOB)

                        sistc = ParamsValue(p_paramsOB, "From")
                        lwhere = ParamsValue(p_paramsOB, "Where")

                        ' When ParseFields returns no join condition, Mid(sumfld, 5) drops the
                        ' first four characters of the returned expression. Processing then
                        ' continues as a plain field.
                        If Len(lwhere) = 0 Then

                            lfield = Mid(sumfld, 5)

                        Else

                            ' The debit/credit prefixes in the join condition become <DB>/<CR>.
                            ' Each branch later resolves them according to its SwitchDBCRFields
                            ' flag.
                            lwhere = Replace(lwhere, ".IDD_", ".<DB>", 1, -1, vbTextCompare)
                            lwhere = Replace(lwhere, ".IDC_", ".<CR>", 1, -1, vbTextCompare)

                            ' Grouping by a linked field. The link column is the Where text from
                            ' its fifth character up to just before the first "="; it is added
                            ' once to GROUP BY. It is also added once to the select list, aliased
                            ' with IDD_/IDC_ restored. The subselect alias fld goes into grsf.
                            If .Field("IsGrouping") Then

                                ' Until a grouping field appears, every field is selected. The
                                ' first grouping field switches to grouped output, so the select
                                ' list so far is dropped and only " DESC" sort items survive. For
                                ' example, "SRT.Name,SRT.Amount DESC," keeps only "SRT.Amount
                                ' DESC,".
                                If Len(grfld) = 0 Then

                                    flist = ""

                                    If InStr(1, rflist, " DESC,", CompareMethod.Binary) > 0 Then

                                        flist1 = Split(rflist, ",", , vbTextCompare)
                                        rflist = ""

                                        For i = 0 To UBound(flist1)

                                            If Right(flist1(i), 5) = " DESC" Then rflist &= flist1(i) & ","

                                        Next

                                    Else

                                        rflist = ""

                                    End If

                                End If

                                If CInt(.Field("IsHaving")) = 0 Then

                                    If InStr(grfld, If(ltble, "<ALIAS>.", "<ROW_ALIAS>.") & Mid(lwhere, 5, InStr(lwhere, "=") - 5) & ",") = 0 Then grfld &= If(ltble, "<ALIAS>.", "<ROW_ALIAS>.") & Mid(lwhere, 5, InStr(lwhere, "=") - 5) & ","

                                    If InStr(flist, If(ltble, "<ALIAS>.", "<ROW_ALIAS>.") & Mid(lwhere, 5, InStr(lwhere, "=") - 5) & " AS " &
                                        Replace(Replace(Mid(lwhere, 5, InStr(lwhere, "=") - 5), "<DB>", "IDD_", 1, -1, CompareMethod.Binary), "<CR>", "IDC_", 1, -1, CompareMethod.Binary) & ",") = 0 Then flist &= If(ltble, "<ALIAS>.", "<ROW_ALIAS>.") & Mid(lwhere, 5, InStr(lwhere, "=") - 5) & " AS " &
                                        Replace(Replace(Mid(lwhere, 5, InStr(lwhere, "=") - 5), "<DB>", "IDD_", 1, -1, CompareMethod.Binary), "<CR>", "IDC_", 1, -1, CompareMethod.Binary) & ","

                                End If

                                'lisatakse ka HAVING tingimusena oleva välja nimi

                                If InStr(grsf, "<ALIAS>." & fld & ",") = 0 Then grsf &= "<ALIAS>." & fld & ","

                            Else

                                'mitte-grupeeritava juhul võrdluse parempoolne poolt lisatakse SELECT-sse

                                If ltble AndAlso Len(grfld) = 0 Then If InStr(flist, If(ltble, "<ALIAS>.", "<ROW_ALIAS>.") & Mid(lwhere, 5, InStr(lwhere, "=") - 5) & " AS " &
                                    Replace(Replace(Mid(lwhere, 5, InStr(lwhere, "=") - 5), "<DB>", "IDD_", 1, -1, CompareMethod.Binary), "<CR>", "IDC_", 1, -1, CompareMethod.Binary) & ",") = 0 Then flist &= If(ltble, "<ALIAS>.", "<ROW_ALIAS>.") & Mid(lwhere, 5, InStr(lwhere, "=") - 5) & " AS " &
                                    Replace(Replace(Mid(lwhere, 5, InStr(lwhere, "=") - 5), "<DB>", "IDD_", 1, -1, CompareMethod.Binary), "<CR>", "IDC_", 1, -1, CompareMethod.Binary) & ","

                            End If

                            ' The linked value is fetched by a correlated TOP 1 subselect. Its
                            ' FROM is the returned From minus its first comma-separated element,
                            ' and its WHERE is the returned Where from its first dot on, behind
                            ' the table placeholder. It is added only before any grouping starts
                            ' or for grouping rows.
                            If Len(grfld) = 0 OrElse .Field("IsGrouping") Then flist &= "(SELECT TOP 1 " & sumfld & " FROM " & Mid(sistc, InStr(1, sistc, ",", CompareMethod.Binary) + 1) & " WHERE " & If(ltble, "<ALIAS>", "<ROW_ALIAS>") & Mid(lwhere, InStr(1, lwhere, ".", CompareMethod.Binary)) & ") AS " & fld & ","

                            ' Linked fields skip the plain-field grouping step below.
                            GoTo loop_condenser

                        End If

                    End If

                    ' fld is the plain column name with IDD_/IDC_ turned into the <DB>/<CR>
                    ' placeholders.
                    fld = lfield

                    'päris välja nimi
                    fld = Replace(fld, "IDD_", "<DB>")
                    fld = Replace(fld, "IDC_", "<CR>")

                    ' Grouping rows add their column to GROUP BY unless it is a measure, that is,
                    ' its name contains Quantity, Amount, DayCount or HourCount.
                    If .Field("IsGrouping") AndAlso
                        (InStr(fld, "Quantity") +
                         InStr(fld, "Amount") +
                         InStr(fld, "DayCount") +
                         InStr(fld, "HourCount") = 0) Then

                        ' This is the same reset as for linked fields: the first grouping column
                        ' drops the select list so far and keeps only the descending sort items.
                        If Len(grfld) = 0 Then

                            flist = ""

                            If InStr(1, rflist, " DESC,", CompareMethod.Binary) > 0 Then

                                flist1 = Split(rflist, ",", , vbTextCompare)
                                rflist = ""

                                For i = 0 To UBound(flist1)

                                    If Right(flist1(i), 5) = " DESC" Then rflist &= flist1(i) & ","

                                Next

                            Else

                                rflist = ""

                            End If

                        End If

                        ' Description and Explanation columns are grouped as nvarchar(4000) casts.
                        ' The row-field loop and the sort list look for this same cast text.
                        If (InStr(lfield, "Description") +
                            InStr(lfield, "Explanation") > 0) Then
                            grfld &= "cast(" & If(ltble, "<ALIAS>.", "<ROW_ALIAS>.") & fld & " as nvarchar(4000)),"
                        Else
                            grfld &= If(ltble, "<ALIAS>.", "<ROW_ALIAS>.") & fld & ","
                        End If

                    End If

' Sort items come only from rows with SortNo 1..999, which excludes HAVING rows (1000 and up). A
' measure not ending in a digit is sorted descending; linked aliases such as Amount43 end in the
' id digits and take the plain branch. Other columns are added only before grouping or for
' grouping rows, and each item is added once.
loop_condenser:

                    'sorteerimise väljad

                    If CInt(.Field("SortNo")) > 0 AndAlso CInt(.Field("SortNo")) < 1000 Then

                        'arvutatud väljad

                        If InStr(fld, "Quantity") +
                            InStr(fld, "Amount") +
                            InStr(fld, "DayCount") +
                            InStr(fld, "HourCount") > 0 AndAlso Not Double.TryParse(Right(fld, 1), Nothing) Then

                            If InStr(rflist, "SRT." & fld & " DESC,") = 0 Then rflist &= "SRT." & fld & " DESC,"

                        ElseIf Len(grfld) = 0 OrElse .Field("IsGrouping") Then

                            If (InStr(lfield, "Description") +
                                InStr(lfield, "Explanation")) > 0 Then
                                If InStr(rflist, "cast(SRT." & fld & " as nvarchar(4000)),") = 0 Then rflist &= "cast(SRT." & fld & " as nvarchar(4000)),"
                            Else
                                If InStr(rflist, "SRT." & fld & ",") = 0 Then rflist &= "SRT." & fld & ","
                            End If

                        End If

                    End If

                    ' HAVING rows map their query-row ID to the column name chosen here.
                    ' ConstructSQL swaps that name into the HAVING text, and measures are wrapped
                    ' in Sum() later.
                    If .Field("IsHaving") Then

                        If Not dmap.ContainsKey(.Field("ID")) Then dmap.Add(.Field("ID"), fld)

                    End If

                    .NextRec()

                Loop

            End With

        End With

        ' Grouping on DealDate, DocNo and IDGRDOCTYPE also groups by the header's IDDOC, unless
        ' the query defines its own fields or a HAVING part. The upper-case match is
        ' case-insensitive under Option Compare Text.
        If Not lqr AndAlso Not lhp AndAlso InStr(grfld, ".DEALDATE") > 0 AndAlso InStr(grfld, ".DOCNO") > 0 AndAlso
        InStr(grfld, ".IDGRDOCTYPE") > 0 Then grfld &= "<ALIAS>.IDDOC,"

        _outputOB.Fields.Attributes(ISAFFieldsAttributeEnum.ftUpdate) = True

        ' sf starts with a comma so every lookup can search for "," & name & ",". The leading
        ' comma is removed at the end.
        sf = ","

        ' Row-table columns that also exist in the output table are added to the select list.
        ' Expression fields, IgnoreFields and names already in sf are skipped.
        For Each fi In _rowOB.Fields

            Select Case fi.FType

                Case SAFFieldTypeEnum.ftExpr
                    'SQL'i spetsiifiline kirje

                Case Else

                    With fi

                        If InStr(IgnoreFields, "#" & fi.Name & "#") = 0 AndAlso
                         InStr(1, sf, "," & fi.Name & ",") = 0 AndAlso _outputOB.Fields.Item(fi.Name) IsNot Nothing Then

                            ' Measures are always selected, behind <SIGN>, so a negated branch
                            ' subtracts them.
                            If InStr(fi.Name, "Quantity") +
                               InStr(fi.Name, "Amount") +
                               InStr(fi.Name, "DayCount") +
                               InStr(fi.Name, "HourCount") > 0 Then

                                flist &= "<SIGN><ROW_ALIAS>." & fi.Name & " AS " & fi.Name & ","
                                sf &= fi.Name & ","

                            ElseIf Len(grfld) = 0 OrElse
                                InStr(grfld, "ROW_ALIAS>." & If(Left(fi.Name, 4) = "IDD_", "<DB>" & Mid(fi.Name, 5), If(Left(fi.Name, 4) = "IDC_", "<CR>" & Mid(fi.Name, 5), fi.Name)) & ",") > 0 OrElse
                                InStr(grfld, "ROW_ALIAS>." & fi.Name & "),") > 0 OrElse
                                InStr(grfld, "ROW_ALIAS>." & fi.Name & " AS ") > 0 Then

                                ' A non-measure column is selected when nothing is grouped, or
                                ' when grfld holds it as a placeholder name, inside a cast or
                                ' before AS. ftRefStr columns are cast to nvarchar(4000).
                                ' IDD_/IDC_ columns go through <DB>/<CR> with AS keeping the name:
                                ' IDD_Account gives "<ROW_ALIAS>.<DB>Account AS IDD_Account",
                                ' which reads IDC_Account in a DB-CR branch.
                                ltmp = If(fi.FType <> SAFDataType.ftRefStr,
                                    "<ROW_ALIAS>." & If(Left(fi.Name, 4) = "IDD_", "<DB>" & Mid(fi.Name, 5) & " AS " & fi.Name, If(Left(fi.Name, 4) = "IDC_", "<CR>" & Mid(fi.Name, 5) & " AS " & fi.Name, fi.Name & " AS " & fi.Name)),
                                    "cast(<ROW_ALIAS>." & fi.Name & " as nvarchar(4000)) AS " & fi.Name & " ") & ","

                                ' Compare mode 1 is text comparison. An entry already present in
                                ' any letter case is not added twice.
                                If InStr(1, flist, ltmp, 1) = 0 Then flist &= ltmp

                                sf &= fi.Name & ","

                            End If

                        ElseIf InStr(rflist, "SRT." & fi.Name & ",") <> 0 OrElse InStr(rflist, "cast(SRT." & fi.Name & " as nvarchar(4000)),") <> 0 Then

                            ' A column that is not grouped but is a sort item is still selected,
                            ' so the outer SRT query can order by it. It is not added to sf, so it
                            ' is not part of the INSERT column list.
                            If InStr(flist, If(fi.FType <> SAFDataType.ftRefStr,
                                               "<ROW_ALIAS>." & If(Left(fi.Name, 4) = "IDD_", "<DB>" & Mid(fi.Name, 5) & " AS " & fi.Name, If(Left(fi.Name, 4) = "IDC_", "<CR>" & Mid(fi.Name, 5) & " AS " & fi.Name, fi.Name & " AS " & fi.Name)),
                                               "cast(<ROW_ALIAS>." & fi.Name & " as nvarchar(4000)) AS " & fi.Name & " ") & ",") = 0 Then

                                ltmp = If(fi.FType <> SAFDataType.ftRefStr,
                                          "<ROW_ALIAS>." & If(Left(fi.Name, 4) = "IDD_", "<DB>" & Mid(fi.Name, 5) & " AS " & fi.Name, If(Left(fi.Name, 4) = "IDC_", "<CR>" & Mid(fi.Name, 5) & " AS " & fi.Name, fi.Name & " AS " & fi.Name)),
                                          "cast(<ROW_ALIAS>." & fi.Name & " as nvarchar(4000)) AS " & fi.Name & " ") & ","

                                If InStr(1, flist, ltmp, 1) = 0 Then flist &= ltmp

                            End If

                        End If

                    End With

            End Select

        Next

        ' Header columns get the same treatment with <ALIAS>. The grouped check searches for
        ' "ALIAS>." followed by the name, which matches both <ALIAS>. and <ROW_ALIAS>. entries.
        For Each fi In _headerOB.Fields

            Select Case fi.FType

                Case SAFFieldTypeEnum.ftExpr
                    'SQL'i spetsiifiline kirje

                Case Else

                    With fi

                        If InStr(IgnoreFields, "#" & fi.Name & "#") = 0 AndAlso
                         InStr(1, sf, "," & fi.Name & ",") = 0 AndAlso _outputOB.Fields.Item(fi.Name) IsNot Nothing Then

                            If InStr(fi.Name, "Quantity") +
                            InStr(fi.Name, "Amount") +
                            InStr(fi.Name, "DayCount") +
                            InStr(fi.Name, "HourCount") > 0 Then
                                flist &= "<SIGN><ALIAS>." & fi.Name & ","
                                sf &= fi.Name & ","
                            ElseIf Len(grfld) = 0 OrElse
                                InStr(grfld, "ALIAS>." & fi.Name & ",") > 0 OrElse
                                InStr(grfld, "ALIAS>." & fi.Name & "),") > 0 OrElse
                                InStr(grfld, "ALIAS>." & fi.Name & " AS ") > 0 Then

                                fname = If(InStr(fi.Name, "Quantity") +
                                            InStr(fi.Name, "Amount") +
                                            InStr(fi.Name, "DayCount") +
                                            InStr(fi.Name, "HourCount") > 0, "<SIGN>", "")

                                ltmp = fname & If(fi.FType <> SAFDataType.ftRefStr,
                                    "<ALIAS>." & fi.Name & " AS " & fi.Name,
                                    "cast(<ALIAS>." & fi.Name & " as nvarchar(4000)) AS " & fi.Name & " ") & ","

                                If InStr(1, flist, ltmp, 1) = 0 Then flist &= ltmp

                                sf &= fi.Name & ","

                            End If

                        ElseIf InStr(rflist, "SRT." & fi.Name & ",") <> 0 OrElse InStr(rflist, "cast(SRT." & fi.Name & " as nvarchar(4000)),") <> 0 Then

                            fname = If(InStr(fi.Name, "Quantity") +
                                        InStr(fi.Name, "Amount") +
                                        InStr(fi.Name, "DayCount") +
                                        InStr(fi.Name, "HourCount") > 0, "<SIGN>", "")

                            ' The plain form without AS is looked up first. Only when it is absent
                            ' is the aliased form checked and appended.
                            ltmp = fname & If(fi.FType <> SAFDataType.ftRefStr,
                                "<ALIAS>." & fi.Name,
                                "cast(<ALIAS>." & fi.Name & " as nvarchar(4000)) AS " & fi.Name & " ") & ","

                            If InStr(flist, ltmp) = 0 Then

                                ltmp = fname & If(fi.FType <> SAFDataType.ftRefStr,
                                    "<ALIAS>." & fi.Name & " AS " & fi.Name,
                                    "cast(<ALIAS>." & fi.Name & " as nvarchar(4000)) AS " & fi.Name & " ") & ","

                                If InStr(1, flist, ltmp, 1) = 0 Then flist &= ltmp

                            End If

                        End If

                    End With

            End Select

        Next

        'User

        If InStr(1, sf, ",IDSAFUser,", 1) = 0 Then

            If _outputOB.Fields.Item("IDSAFUser") IsNot Nothing Then

                ' When the output table has IDSAFUser and no column filled it, the current user ID
                ' is selected as a literal.
                If InStr(1, flist, _mSAFConnect.UserID & " AS IDSAFUser,") = 0 Then flist &= _mSAFConnect.UserID & " AS IDSAFUser,"

                sf &= "IDSAFUser,"

            End If

        End If

        'Queryid

        If InStr(1, sf, "," & _info.QueryIDField & ",") = 0 Then

            If _outputOB.Fields.Item(_info.QueryIDField) IsNot Nothing Then

                ' The query ID is written into the output's QueryIDField column in the same way.
                If InStr(1, flist, iIDQuery & " AS " & _info.QueryIDField & ",") = 0 Then flist &= iIDQuery & " AS " & _info.QueryIDField & ","

                sf &= _info.QueryIDField & ","

            End If

        End If

        'otsesed väärtused

        If Not IsNothing(_info.ConstFields) Then

            With _info

                ' UBound with no dimension argument gives the upper bound of the first dimension,
                ' so i runs over the name/expression pairs.
                For i = 0 To UBound(.ConstFields)

                    If InStr(1, sf, "," & CStr(CType(.ConstFields, Object(,))(i, 0)) & ",") = 0 And _outputOB.Fields.Item(CType(.ConstFields, Object(,))(i, 0)) IsNot Nothing Then

                        ltmp = CStr(CType(.ConstFields, Object(,))(i, 1)) & " AS " & CStr(CType(.ConstFields, Object(,))(i, 0)) & ","

                        If InStr(1, flist, ltmp) = 0 Then flist &= CStr(CType(.ConstFields, Object(,))(i, 1)) & " AS " & CStr(CType(.ConstFields, Object(,))(i, 0)) & ","

                        sf &= CStr(CType(.ConstFields, Object(,))(i, 0)) & ","

                    End If

                Next

            End With

        End If

        ' Strips the leading comma of sf, then the trailing commas of flist and sf. For example,
        ' ",Amount,IDSAFUser," becomes "Amount,IDSAFUser". An empty flist gives Left a negative
        ' length, which raises an error and lands in err_handling.
        sf = Mid(sf, 2)
        flist = Left(flist, Len(flist) - 1)
        sf = Left(sf, Len(sf) - 1)

        If Len(grfld) > 0 Then grfld = Left(grfld, Len(grfld) - 1)
        If Len(rflist) > 0 Then rflist = Left(rflist, Len(rflist) - 1)
        If Len(grsf) > 0 Then grsf = Left(grsf, Len(grsf) - 1)

' IsDirect is reached from above, or by the jump in the simple totals case, where grfld is still
' empty.
IsDirect:

        ' lic marks a grouped query. HAVING columns that are measures become aggregates, so the
        ' HAVING text compares sums: "Amount" becomes "Sum(Amount)".
        If Len(grfld) > 0 Then

            lic = True

            For i = 0 To dmap.Count - 1

                If InStr(dmap.Values.ElementAt(i), "Amount") +
                        InStr(dmap.Values.ElementAt(i), "Quantity") +
                        InStr(dmap.Values.ElementAt(i), "DayCount") +
                        InStr(dmap.Values.ElementAt(i), "HourCount") > 0 Then

                    dmap(dmap.Keys.ElementAt(i)) = "Sum(" & dmap.Values.ElementAt(i) & ")"

                End If

            Next

        End If

        sumfld = ""

        ' Row output first clears OutputTable unless NoDelete is set. It then parses the query
        ' into branches, passing the HAVING field map.
        If Not lgr Then

            If Not CBool(ParamsValue(pParams, "NoDelete")) Then SQLDelete(_mSAFConnect, "DELETE FROM " & _info.OutputTable & If(_info.OutputDelete <> "", " WHERE " & _info.OutputDelete, ""), SQLExecuteEnum.ciSQL_Raw)

            ConstructSQL(iIDQuery, pSwitchDBCR:=CBool(ParamsValue(pParams, "SwitchDB_CR")), pDateFilter:=_info.FilterRenamed, pFieldMap:=dmap)

        Else

            ' In totals mode ordering is not used, so rflist is emptied. The statement condition
            ' rides behind '<<AND>>' and is split off per branch.
            rflist = ""

            ConstructSQL(iIDQuery, pCondition:=If(Len(havf) > 0, " '<<AND>>' " & havf, ""), pDateFilter:=_info.FilterRenamed, pFieldMap:=dmap)

        End If

        ' apos counts the main branches. More than one (lnssf) means they are joined by UNION and
        ' wrapped in an outer select over UT.
        apos = 0

        For i = 0 To UBound(_queryDesc)

            With _queryDesc(i)

                If Not .StatCond AndAlso Not .SubQuery AndAlso Not .IsHaving AndAlso Len(.From) > 0 Then apos += 1

            End With

        Next

        lnssf = apos > 1

        ' A totals query with one branch and no HAVING selects the sums directly.
        If lgr AndAlso Not lnssf AndAlso Not lhp Then flist = sumlist

        ' Grouped row output rebuilds sumlist from flist. Splitting on commas also cuts correlated
        ' subselects into several pieces; lsum tracks that case.
        If lic Then

            If Not lgr Then

                sumlist = ""

                If flist <> "" Then

                    flist1 = Split(flist, ",", , CompareMethod.Binary)

                    For i = 0 To UBound(flist1)

                        If InStr(flist1(i), "Amount") +
                            InStr(flist1(i), "Quantity") +
                            InStr(flist1(i), "DayCount") +
                            InStr(flist1(i), "HourCount") > 0 AndAlso Not Double.TryParse(Right(flist1(i), 1), Nothing) Then

                            'arvutatud väljad

                            If InStr(flist1(i), " AS ") > 0 Then flist1(i) = Left(flist1(i), InStr(flist1(i), " AS ") - 1)

                            ' Example: "<SIGN><ROW_ALIAS>.Amount AS Amount" becomes
                            ' "Sum(<SIGN><ROW_ALIAS>.Amount) AS S_Amount".
                            flist1(i) = "Sum(" & flist1(i) & ") AS S_" & Mid(flist1(i), InStr(1, flist1(i), ".", CompareMethod.Binary) + 1)

                        ElseIf lnssf AndAlso Left(flist1(i), 14) = "(SELECT TOP 1 " Then

                            ' With several branches, a subselect column is referred to from the
                            ' outer UT select by its alias: "...) AS Code43" becomes
                            ' "<ALIAS>.Code43". A piece without " AS " means the subselect text
                            ' held commas, so lsum blanks the following pieces until the one
                            ' carrying the alias.
                            If InStr(flist1(i), " AS ") > 0 Then

                                flist1(i) = "<ALIAS>." & Right(flist1(i), Len(flist1(i)) - InStrRev(flist1(i), " AS ") - 3)

                            Else

                                lsum = True
                                flist1(i) = ""

                            End If

                        ElseIf lnssf Then

                            If lsum Then

                                If InStr(flist1(i), " AS ") > 0 Then

                                    lsum = False
                                    flist1(i) = "<ALIAS>." & Right(flist1(i), Len(flist1(i)) - InStrRev(flist1(i), " AS ") - 3)

                                Else

                                    flist1(i) = ""

                                End If

                            End If

                        End If

                    Next

                    For i = 0 To UBound(flist1)

                        If Trim(flist1(i)) <> "" Then sumlist &= Trim(flist1(i)) & ","

                    Next

                    If Len(sumlist) > 0 Then sumlist = Left(sumlist, Len(sumlist) - 1)

                End If

            End If

            ' Descending measure sort items are pointed at the aggregate names: "SRT.Amount DESC"
            ' becomes "SRT.S_Amount DESC".
            If rflist <> "" Then

                flist1 = Split(rflist, ",", , CompareMethod.Binary)

                For i = 0 To UBound(flist1)

                    If InStr(flist1(i), "Amount") +
                        InStr(flist1(i), "Quantity") +
                        InStr(flist1(i), "DayCount") +
                        InStr(flist1(i), "HourCount") > 0 AndAlso Not Double.TryParse(Right(flist1(i), 1), Nothing) Then

                        'arvutatud väljad

                        If InStr(flist1(i), ".") > 0 Then

                            flist1(i) = Left(flist1(i), InStr(flist1(i), ".") - 1) & ".S_" & Mid(flist1(i), InStr(flist1(i), ".") + 1)

                        Else

                            flist1(i) = "S_" & Trim(flist1(i))

                        End If

                    End If

                Next

                rflist = Join(flist1, ",")

            End If

        End If

        ' Each HAVING entry loses a trailing or lone AND and is added to havfl in parentheses
        ' followed by AND. From the first "'<<" marker on, havfl is cut off.
        For i = 0 To UBound(_queryDesc)

            With _queryDesc(i)

                If .IsHaving Then

                    .Where = Trim(.Where)

                    If Right(.Where, 4) = " AND" Then

                        .Where = Left(.Where, Len(.Where) - 4)

                    ElseIf .Where = "AND" Then

                        .Where = ""

                    End If

                    If Len(.Where) > 0 Then .Where = "(" & .Where & ") AND "

                    havfl &= .Where

                    If InStr(havfl, "'<<") > 0 Then havfl = Left(havfl, InStr(havfl, "'<<") - 1)

                End If

            End With

        Next

        ' The final AND is removed. If havfl then starts with "((" but does not end with "))", one
        ' opening parenthesis is dropped.
        If Right(Trim(havfl), 4) = " AND" Then

            havfl = Trim(Left(Trim(havfl), Len(Trim(havfl)) - 4))

            If (Left(havfl, 2) = "((" And Not Right(havfl, 2) = "))") Then havfl = Mid(havfl, 2)

        End If

        For i = 0 To UBound(_queryDesc)

            With _queryDesc(i)

                ' Each main branch yields one SELECT in each of three texts. sumfld is the real
                ' query; fields is a template with @FieldList and @DateFilter; asis returns every
                ' row column plus booking and account codes.
                If Not .StatCond AndAlso Not .SubQuery AndAlso Not .IsHaving AndAlso Len(.From) > 0 Then

                    hrsf = ""

                    lcond = ""

                    ' lswdccr keeps the flag of the last branch. The single-branch case uses it to
                    ' resolve grfld.
                    lswdccr = .SwitchDBCRFields

                    ' Grouped row output with one branch and no HAVING selects the aggregates
                    ' directly. Otherwise the raw flist is selected and aggregated later in the
                    ' outer UT select.
                    If Not lgr AndAlso Not lnssf AndAlso lic AndAlso Len(havfl) = 0 Then
                        lparse = Replace(sumlist, "<SIGN>", If(.Negate, "-", ""), 1, -1, CompareMethod.Binary)
                    Else
                        lparse = Replace(flist, "<SIGN>", If(.Negate, "-", ""), 1, -1, CompareMethod.Binary)
                    End If

                    ' In a DB-CR branch <DB> becomes IDC_ and <CR> becomes IDD_, so the debit and
                    ' credit columns trade places.
                    lparse = Replace(lparse, "<DB>", If(.SwitchDBCRFields, "IDC_", "IDD_"), 1, -1, CompareMethod.Binary)
                    lparse = Replace(lparse, "<CR>", If(.SwitchDBCRFields, "IDD_", "IDC_"), 1, -1, CompareMethod.Binary)

                    ' The text after the 9-character '<<AND>>' marker is the statement condition
                    ' passed in by MakeQuery. It is taken out here and added back as its own
                    ' parenthesised part.
                    apos = InStr(1, .Where, "'<<AND>>'", CompareMethod.Binary)

                    If apos > 0 Then

                        lcond = Mid(.Where, apos + 9)
                        .Where = Left(.Where, apos - 1)

                    End If

                    If lic OrElse (Len(havfl) > 0) Then

                        ' In totals mode, text from '<<HAVING>>' on is dropped. Text after the
                        ' 14-character '<<GROUP BY>>' is a comma list; each item is selected under
                        ' the alias of the grfld item at the same position, with dots turned to
                        ' underscores ("<ROW_ALIAS>.F" becomes "<ROW_ALIAS>_F").
                        If lgr Then

                            apos = InStr(1, .Where, "'<<HAVING>>'", CompareMethod.Binary)

                            If apos > 0 Then .Where = Left(.Where, apos - 1)

                            apos = InStr(1, .Where, "'<<GROUP BY>>'", CompareMethod.Binary)

                            If apos > 0 Then

                                hrsf = Mid(.Where, apos + 14)
                                .Where = Left(.Where, apos - 1)

                            End If

                            If hrsf <> "" Then

                                flist1 = Split(hrsf, ",", , CompareMethod.Binary)
                                flist2 = Split(grfld, ",", , CompareMethod.Binary)

                                For j = 0 To UBound(flist1)

                                    lparse = lparse & "," & flist1(j) & " AS " & Replace(flist2(j), ".", "_", 1, -1, CompareMethod.Binary)

                                Next

                            End If

                        End If

                    End If

                    .Where = Trim(.Where)

                    If Right(.Where, 4) = " AND" Then

                        .Where = Left(.Where, Len(.Where) - 4)

                    ElseIf .Where = "AND" Then

                        .Where = ""

                    End If

                    ' Each branch gets its own copy of the date filter with its placeholders
                    ' resolved.
                    LastLinkField = _info.FilterRenamed

                    If .From <> "" Then

                        Dim filtr As String()
                        Dim filtrdata As String()

                        ' From is split on commas and then on spaces. An element whose first word,
                        ' stripped of "(", is the header or row table name gives that table's
                        ' alias from its second word. The row alias is also kept in pname and
                        ' lfield for the join below.
                        filtr = Split(.From, ",", , CompareMethod.Binary)

                        For j = 0 To UBound(filtr)

                            filtrdata = Split(filtr(j), " ", , vbTextCompare)

                            If Trim(Replace(filtrdata(0), "(", "", 1, -1, CompareMethod.Binary)) = _info.HeaderTable Then

                                calias = filtrdata(1)
                                lparse = Replace(lparse, "<ALIAS>", calias, 1, -1, CompareMethod.Binary)
                                LastLinkField = Replace(LastLinkField, "<ALIAS>", calias, 1, -1, CompareMethod.Binary)

                            ElseIf Trim(Replace(filtrdata(0), "(", "", 1, -1, CompareMethod.Binary)) = _info.RowTable Then

                                pname = filtrdata(1)
                                lfield = pname
                                lparse = Replace(lparse, "<ROW_ALIAS>", pname, 1, -1, CompareMethod.Binary)
                                LastLinkField = Replace(LastLinkField, "<ROW_ALIAS>", pname, 1, -1, CompareMethod.Binary)

                            End If
                        Next

                    End If

                    ' When header columns are still unresolved, the header table is LEFT JOINed as
                    ' X(i+10) on its ID = row alias.RowIDField; entry 1 gives X11.
                    If InStr(1, lparse, "<ALIAS>", CompareMethod.Binary) > 0 OrElse InStr(1, LastLinkField, "<ALIAS>", CompareMethod.Binary) > 0 OrElse InStr(1, grfld, "<ALIAS>", CompareMethod.Binary) > 0 Then

                        .From = "(" & Trim(.From) & " LEFT JOIN " & _info.HeaderTable & " X" & i + 10 & " ON X" & i + 10 & ".ID = " & lfield & "." & _info.RowIDField & ")"

                        lparse = Replace(lparse, "<ALIAS>", "X" & i + 10, 1, -1, CompareMethod.Binary)
                        LastLinkField = Replace(LastLinkField, "<ALIAS>", "X" & i + 10, 1, -1, CompareMethod.Binary)
                        calias = "X" & i + 10

                    End If

                    ' Each WHERE part is parenthesised and followed by AND. The AND left at the
                    ' end is removed after concatenation. lcond starting with ")(" loses its first
                    ' character.
                    If Len(.JoinRenamed) > 0 Then .JoinRenamed = "(" & .JoinRenamed & ") AND "
                    If Len(.Where) > 0 Then .Where = "(" & .Where & ") AND "
                    If Len(lcond) > 0 Then
                        If Left(lcond, 2) = ")(" Then lcond = Mid(lcond, 2)
                        lcond = "(" & lcond & ") AND "
                    End If
                    If Len(LastLinkField) > 0 Then LastLinkField = "(" & LastLinkField & ") AND "

                    ' Branches are joined by UNION. With several branches, and a select list not
                    ' starting with DISTINCTROW, the row ID comes first; this keeps rows of
                    ' different records apart under UNION's removal of duplicates.
                    sumfld = sumfld & If(Len(sumfld) = 0, "", " " & vbNewLine & "UNION " & vbNewLine) & "SELECT " &
                    If(lnssf AndAlso Left(lparse, 12) <> "DISTINCTROW ", pname & ".ID,", "") &
                    lparse & " " &
                    vbNewLine & "FROM " & .From & " " &
                    vbNewLine & "WHERE " & Trim(.JoinRenamed & .Where & lcond & LastLinkField)

                    If Right(sumfld, 4) = " AND" Then sumfld = Left(sumfld, Len(sumfld) - 4)

                    ' This is the same branch with the @FieldList and @DateFilter tokens in place
                    ' of the select list and the date filter. It is returned as PseudoSQL.
                    fields = fields & If(Len(fields) = 0, "", " " & vbNewLine & "UNION " & vbNewLine) &
                    "SELECT " &
                    If(lnssf AndAlso Left(lparse, 12) <> "DISTINCTROW ", pname & ".ID, ", "") &
                    "@FieldList " &
                    vbNewLine & "FROM " & .From & " " &
                    vbNewLine & "WHERE " & Trim(.JoinRenamed & .Where & lcond & "@DateFilter")

                    If Right(fields, 4) = " AND" Then fields = Left(fields, Len(fields) - 4)

                    ' ID-list branch: every row column plus booking date and number and the debit
                    ' and credit account codes. Amount, AmountBase and AmountRef are negated in
                    ' negated branches. UNION ALL keeps identical rows.
                    asis = asis & If(Len(asis) = 0, "", " " & vbNewLine & "UNION ALL " & vbNewLine) &
                    "SELECT QB.DealDate AS BDealDate, QB.DocNo AS BDocNo, QD.Code AS DCode, QC.Code AS CCode, " & pname & ".*, " &
                    If(Not .Negate, "" & pname & ".Amount AS BAmount, " & pname & ".AmountBase AS BAmountBase, " & pname & ".AmountRef AS BAmountRef ",
                      "-" & pname & ".Amount AS BAmount, -" & pname & ".AmountBase AS BAmountBase, -" & pname & ".AmountRef AS BAmountRef ") &
                    vbNewLine & "FROM " & .From &
                    vbNewLine & "LEFT JOIN BBooking QB ON " & pname & ".IDBBooking = QB.ID " &
                    vbNewLine & "LEFT JOIN BRAccount QD ON " & pname & ".IDD_Account = QD.ID " &
                    vbNewLine & "LEFT JOIN BRAccount QC ON " & pname & ".IDC_Account = QC.ID " &
                    vbNewLine & "WHERE " & Trim(.JoinRenamed & .Where & lcond & LastLinkField)

                    If Right(asis, 4) = " AND" Then asis = Left(asis, Len(asis) - 4)

                End If

            End With

        Next

        _headerOB = Nothing
        _rowOB = Nothing

        ' With several branches or a HAVING part, the branch union becomes derived table UT, and
        ' every placeholder in the outer lists and in grfld points at UT. Signs were already
        ' applied inside the branches, so <SIGN> is removed. The grsf aliases join GROUP BY.
        If lnssf OrElse Len(havfl) > 0 Then

            flist = Replace(flist, "<SIGN>", "", 1, -1, CompareMethod.Binary)
            flist = Replace(flist, "<DB>", "IDD_", 1, -1, CompareMethod.Binary)
            flist = Replace(flist, "<CR>", "IDC_", 1, -1, CompareMethod.Binary)
            flist = Replace(flist, "<ALIAS>", "UT", 1, -1, CompareMethod.Binary)
            flist = Replace(flist, "<ROW_ALIAS>", "UT", 1, -1, CompareMethod.Binary)

            sumlist = Replace(sumlist, "<SIGN>", "", 1, -1, CompareMethod.Binary)
            sumlist = Replace(sumlist, "<DB>", "IDD_", 1, -1, CompareMethod.Binary)
            sumlist = Replace(sumlist, "<CR>", "IDC_", 1, -1, CompareMethod.Binary)
            sumlist = Replace(sumlist, "<ALIAS>", "UT", 1, -1, CompareMethod.Binary)
            sumlist = Replace(sumlist, "<ROW_ALIAS>", "UT", 1, -1, CompareMethod.Binary)

            sumfld = "SELECT " & If(lgr OrElse lic, sumlist, flist) & " FROM (" & sumfld & ") UT "
            fields = "SELECT @FieldList FROM (" & fields & ") UT "
            asis = "SELECT UT.* FROM (" & asis & ") UT "

            If Len(grsf) > 0 Then

                grfld = grfld & ", " & grsf

            End If

            grfld = Replace(grfld, "<DB>", "IDD_", 1, -1, CompareMethod.Binary)
            grfld = Replace(grfld, "<CR>", "IDC_", 1, -1, CompareMethod.Binary)
            grfld = Replace(grfld, "<ALIAS>", "UT", 1, -1, CompareMethod.Binary)
            grfld = Replace(grfld, "<ROW_ALIAS>", "UT", 1, -1, CompareMethod.Binary)

        Else

            ' With a single branch, grfld is resolved against that branch's aliases and its
            ' debit/credit swap.
            grfld = Replace(grfld, "<DB>", If(lswdccr, "IDC_", "IDD_"), 1, -1, CompareMethod.Binary)
            grfld = Replace(grfld, "<CR>", If(lswdccr, "IDD_", "IDC_"), 1, -1, CompareMethod.Binary)
            grfld = Replace(grfld, "<ALIAS>", calias, 1, -1, CompareMethod.Binary)
            grfld = Replace(grfld, "<ROW_ALIAS>", pname, 1, -1, CompareMethod.Binary)

        End If

        ' Grouped output gets GROUP BY and, when present, HAVING on sumfld and fields. asis is not
        ' grouped, so havfl becomes a WHERE or AND condition there.
        If lic Then

            sumfld = sumfld & " GROUP BY " & grfld & If(Len(havfl) > 0, " HAVING " & havfl, "")
            fields = fields & " GROUP BY " & grfld & If(Len(havfl) > 0, " HAVING " & havfl, "")
            If Len(havfl) > 0 Then asis = asis & If(InStr(asis, " WHERE ", CompareMethod.Text) > 0, " AND (" & havfl & ")", " WHERE " & havfl)

        Else

            ' A non-empty havfl means the UT wrapper was added above, so this WHERE filters the UT
            ' rows.
            If Len(havfl) > 0 Then

                sumfld = sumfld & " WHERE " & havfl
                fields = fields & " WHERE " & havfl
                asis = asis & " WHERE " & havfl

            End If

        End If

        ' Ordering wraps the query in derived table SRT. Grouped output selects measure columns by
        ' their S_ names, so "F,Amount" becomes "F,S_Amount". Names ending in a digit keep their
        ' form.
        If Len(rflist) > 0 Then

            If lic Then

                flist1 = Split(sf, ",", , CompareMethod.Binary)

                For i = 0 To UBound(flist1)

                    If InStr(flist1(i), "Amount") +
                            InStr(flist1(i), "Quantity") +
                            InStr(flist1(i), "DayCount") +
                            InStr(flist1(i), "HourCount") > 0 AndAlso Not Double.TryParse(Right(flist1(i), 1), Nothing) Then

                        flist1(i) = "S_" & Trim(flist1(i))

                    End If

                Next

                fld = Join(flist1, ",")

            Else

                fld = sf

            End If

            ' Placeholders left in sort items take the unswapped IDD_/IDC_.
            rflist = Replace(rflist, "<DB>", "IDD_", 1, -1, CompareMethod.Binary)
            rflist = Replace(rflist, "<CR>", "IDC_", 1, -1, CompareMethod.Binary)

            sumfld = "SELECT " & fld & " FROM (" & sumfld & ") SRT ORDER BY " & rflist
            fields = "SELECT @FieldList FROM (" & fields & ") SRT ORDER BY " & rflist

        End If

        ' With SQLOnly, SQL receives the connection's ParseSQL result for the real query and
        ' PseudoSQL receives the template. Nothing is executed.
        If lsq Then

            p_paramsOB = _mSAFConnect.Parent.newISAFParams
            ParamsValue(p_paramsOB, "SQL") = sumfld
            ParamsValue(pParams, "SQL") = _mSAFConnect.Execute("ParseSQL", p_paramsOB)
            ParamsValue(pParams, "PseudoSQL") = fields

        ElseIf Len(Trim(sumfld)) > 0 Then

            If lgr Then

                ' In totals mode each S_ column is added up over all returned rows, one row per
                ' group when grouped, and written to its SumFields Value. No rows sets every Value
                ' to 0.
                rsOB = _mSAFConnect.Parent.InitObject(sumfld)

                If rsOB Is Nothing Then GoTo err_handling

                If rsOB.EOF Then

                    For i = 1 To ParamsCount(pParams, "SumFields")
                        ParamsValue(pParams, "SumFields", i, "Value") = 0
                    Next

                Else

                    acond = ParamsCount(pParams, "SumFields")

                    For i = 1 To acond

                        sumval = 0
                        ffield = "S_" & CStr(ParamsValue(pParams, "SumFields", i, "Name"))
                        rsOB.FirstRec()

                        Do While Not rsOB.EOF

                            sumval += CDec(rsOB.Field(ffield))
                            rsOB.NextRec()

                        Loop

                        ParamsValue(pParams, "SumFields", i, "Value") = sumval

                    Next

                End If

            Else

                ' Row output inserts the result into OutputTable, with sf as the target column
                ' list.
                _mSAFConnect.ExecuteSQL("INSERT INTO " & _info.OutputTable & " (" & sf & ") " & sumfld, SQLExecuteEnum.ciSQL_Raw)

            End If

        End If

        ' The ID-list SQL is set on every successful path, SQLOnly and totals included. IDListSQL
        ' holds the ParseSQL form and IDListSQLGeneric the raw text.
        p_paramsOB = _mSAFConnect.Parent.newISAFParams
        ParamsValue(p_paramsOB, "SQL") = asis
        ParamsValue(pParams, "IDListSQL") = _mSAFConnect.Execute("ParseSQL", p_paramsOB)
        ParamsValue(pParams, "IDListSQLGeneric") = asis
        _headerOB = Nothing
        _rowOB = Nothing
        _outputOB = Nothing
        _mSAFConnect = Nothing

        Return True

' err_handling is reached on runtime errors and when the totals recordset is Nothing. It shows at
' most 100 characters of Err.Description, plus "..." when longer, then releases the module
' references and returns False.
err_handling:

        If cb IsNot Nothing Then

            cb.MsgBox(0, "Viga päringu arvutamisel: " & Left(Err.Description, 100) & If(Len(Err.Description) > 100, "...", ""))

        End If

        _headerOB = Nothing
        _rowOB = Nothing
        _outputOB = Nothing
        _mSAFConnect = Nothing

        Return False

    End Function


    ''' <summary>
    ''' Reads the condition rows of a query, or of a statement when pStatCond is set, in SortNo
    ''' order after pStartRow, and stores them in a new _queryDesc entry. It returns that entry's
    ''' index. Top-level "Or", "+-", "DB-CR" and "HAVING" rows recurse from that row and end the
    ''' current entry, so one query yields UNION branches (negated or debit/credit-swapped) and a
    ''' HAVING entry. "In Query" rows build another query as a subquery entry and leave a
    ''' '&lt;&lt;&lt;...&gt;&gt;&gt;' marker, which is expanded into an Exists clause at the end.
    ''' </summary>
    Private Function ConstructSQL(ByVal pIDQuery As Integer _
                                  , Optional ByVal pStartRow As Integer = 0 _
                                  , Optional ByVal pCondition As String = "" _
                                  , Optional ByVal pStatCond As Boolean = False _
                                  , Optional ByVal pSwitchDBCR As Boolean = False _
                                  , Optional ByVal pNegate As Boolean = False _
                                  , Optional ByVal pSubQuery As Boolean = False _
                                  , Optional ByVal pSwitchDBCRFields As Boolean = False _
                                  , Optional ByVal pDateFilter As String = "" _
                                  , Optional ByVal pHavingPart As Boolean = False _
                                  , Optional pFieldMap As Dictionary(Of String, String) = Nothing) As Integer


        Dim i As Integer
        Dim j As Integer
        Dim fld As Integer
        Dim fldtp As Integer
        Dim dots As Integer
        Dim arg() As String
        Dim fvalue As String
        Dim cond As String
        Dim com As String
        Dim fld1 As String
        Dim fld2 As String
        Dim fldt As SAFDataType
        Dim ldbconn As Boolean
        Dim rsOB As ISAFObject
        Dim p_paramsOB As ISAFParams
        Dim stopindex As Integer
        Dim lrsOB As ISAFObject
        Dim twhere As String = ""

        ' Only a plain call reuses an existing entry. Recursive calls carry a start row, a
        ' condition or the statement flag, so they always add a new one.
        For i = 0 To UBound(_queryDesc)

            If _queryDesc(i).IDQuery = pIDQuery AndAlso pStartRow = 0 AndAlso Len(pCondition) = 0 AndAlso Not pStatCond Then

                ConstructSQL = i
                Exit Function

            End If

        Next

        ' The slot is reserved before any row is read. Recursive calls made during the loop get
        ' higher indexes, and this call still fills stopindex at the end.
        ReDim Preserve _queryDesc(UBound(_queryDesc) + 1)

        stopindex = UBound(_queryDesc)

        Dim llmap As String
        Dim llname As String
        Dim lvalue As String
        Dim llcond As Integer

        ' A zero ID skips the rows entirely. The entry can still get a Where from pCondition or
        ' the date filter.
        If pIDQuery Then

            twhere = "("

            If pStatCond Then

                lrsOB = _mSAFConnect.Parent.InitObject("SELECT ID, Field, Condition, Argument, SortNo FROM " & _info.StatmTable _
                                                        & " WHERE " & _info.StatmIDField & " = " & pIDQuery _
                                                        & If(pStartRow > 0, " AND SortNo > " & pStartRow, "") _
                                                        & " ORDER BY SortNo")

            Else

                lrsOB = _mSAFConnect.Parent.InitObject("SELECT ID, Field, Condition, Argument, SortNo FROM " & _info.QueryRowTable _
                                                        & " WHERE " & _info.QueryIDField & " = " & pIDQuery _
                                                        & If(pStartRow > 0, " AND SortNo > " & pStartRow, "") _
                                                        & " ORDER BY SortNo")

            End If

            With lrsOB

                Do While Not .EOF

                    fld1 = Trim(.Field("Field"))
                    fld2 = Trim(.Field("Condition"))
                    cond = Trim(.Field("Argument"))

                    ' With pSwitchDBCR the D_/C_ field prefixes swap: "D_ACCOUNT.Code" becomes
                    ' "C_ACCOUNT.Code".
                    If pSwitchDBCR Then

                        If Left(fld1, 2) = "D_" Then

                            fld1 = "C_" & Mid(fld1, 3)

                        ElseIf Left(fld1, 2) = "C_" Then

                            fld1 = "D_" & Mid(fld1, 3)

                        End If

                    End If

                    ' Select Case compares strings under Option Compare Text, so "IN" here and
                    ' "In" further down match the same Condition values whatever their case.
                    Select Case fld2

                        Case "=", "<>", "IN", "NOT IN"

                            If fld1 Like "*.Code" OrElse fld1 Like "*.DXCode" Then

                                p_paramsOB = _mSAFConnect.Parent.newISAFParams
                                ParamsValue(p_paramsOB, "Field") = fld1

                                llname = _rowOB.Execute("LastLinkID", p_paramsOB)

                                If Len(llname) > 0 Then fld1 = llname

                            End If

                    End Select

                    Select Case fld2

                        ' llcond counts open parentheses. Only at depth 0 does an Or start a new
                        ' branch.
                        Case "("
                            twhere += "("
                            llcond += 1
                        Case ")"
                            If Right(twhere, 5) = " AND " Then twhere = Left(twhere, Len(twhere) - 5)
                            twhere += ") AND "
                            llcond -= 1
                        Case "Or"

                            ' A top-level Or sends the remaining rows into a separate entry, which
                            ' MakeQuery turns into another UNION branch, so "A Or B" becomes two
                            ' SELECTs. Inside parentheses, or for statement conditions, the Or
                            ' stays inline.
                            If llcond = 0 AndAlso Not pStatCond Then

                                Call ConstructSQL(pIDQuery, CInt(.Field("SortNo")), pCondition, pStatCond, pSwitchDBCR, pNegate, pSubQuery, pSwitchDBCRFields, pDateFilter, pHavingPart, pFieldMap)

                                Exit Do

                            End If

                            If Right(twhere, 5) = " AND " Then twhere = Left(twhere, Len(twhere) - 5)
                            twhere += " Or "
                        Case "+-"

                            ' Inside a subquery "+-" acts as a plain Or. Elsewhere it starts a new
                            ' branch with the sign flipped.
                            If pSubQuery Then

                                If Right(twhere, 5) = " AND " Then twhere = Left(twhere, Len(twhere) - 5)
                                twhere += " Or "

                            Else

                                Call ConstructSQL(pIDQuery, CInt(.Field("SortNo")), pCondition, pStatCond, pSwitchDBCR, Not pNegate, pSubQuery,
                                pSwitchDBCRFields, pDateFilter, pHavingPart, pFieldMap)

                                Exit Do

                            End If


                        Case "DB-CR"

                            ' "DB-CR" likewise acts as Or in a subquery. Elsewhere it starts a
                            ' negated branch that also swaps the debit/credit field placeholders.
                            If pSubQuery Then

                                If Right(twhere, 5) = " AND " Then twhere = Left(twhere, Len(twhere) - 5)
                                twhere += " Or "

                            Else

                                Call ConstructSQL(pIDQuery, CInt(.Field("SortNo")), pCondition, pStatCond, pSwitchDBCR, Not pNegate, pSubQuery, Not pSwitchDBCRFields, pDateFilter, pHavingPart, pFieldMap)

                                Exit Do

                            End If

                        Case "HAVING"

                            ' The rows before HAVING are the WHERE part; with none before it, every row.
                            twhere &= "1 = 1 AND "

                            Call ConstructSQL(pIDQuery, CInt(.Field("SortNo")), pCondition, pStatCond, pSwitchDBCR, pNegate, pSubQuery, pSwitchDBCRFields, pDateFilter, True, pFieldMap)

                            Exit Do

                        Case "Exists", "Not Exists", "In Query", "Not In Query"

                            ' The Exists family needs a dotted path. A link ending in ".ID" adds
                            ' nothing. Exists and Not Exists become an Is Not Null or Is Null test
                            ' of the link column: "Exists" on link L gives "L Is Not Null AND ".
                            If InStr(1, fld1, ".", CompareMethod.Binary) > 0 Then

                                p_paramsOB = _mSAFConnect.Parent.newISAFParams
                                ParamsValue(p_paramsOB, "Field") = fld1

                                lvalue = _rowOB.Execute("LastLinkID", p_paramsOB)

                                If Right(lvalue, 3) = ".ID" Then

                                ElseIf InStr(fld2, "Exists") > 0 Then

                                    twhere &= lvalue & " Is" & If(fld2 = "Not Exists", " ", " Not ") & "Null AND "

                                Else

                                    ' For In Query and Not In Query, the query whose ID is in
                                    ' Argument is built as a subquery with the condition link=1. A
                                    ' marker '<<<[NOT]index#link>>>' is left for the expansion at
                                    ' the end.
                                    i = ConstructSQL(CInt(cond), 0, lvalue & "=1", pStatCond, pSwitchDBCR, pNegate, True, pSwitchDBCRFields, pDateFilter, pHavingPart, pFieldMap)

                                    twhere &= "'<<<" & If(Left(fld2, 3) = "Not", "NOT", "") & i & "#" & lvalue & ">>>' AND "

                                End If

                            End If

                        Case Else

                            p_paramsOB = _mSAFConnect.Parent.newISAFParams

                            ParamsValue(p_paramsOB, "Field") = fld1

                            ' LinkedFieldType decides the quoting: ' for character, memo and
                            ' ftRefStr fields, # for date and time fields, nothing otherwise.
                            ' ftRefStr equality and inequality become Like and Not Like.
                            fldt = _rowOB.Execute("LinkedFieldType", p_paramsOB)

                            Select Case fldt

                                Case SAFDataType.ftCharacter, SAFDataType.ftMemo, SAFDataType.ftRefStr

                                    If fldt = SAFDataType.ftRefStr AndAlso fld2 = "=" Then

                                        fld2 = "Like"

                                    ElseIf fldt = SAFDataType.ftRefStr AndAlso fld2 = "<>" Then

                                        fld2 = "Not Like"

                                    End If

                                    com = "'"

                                Case SAFDataType.ftDate, SAFDataType.ftTime

                                    com = "#"

                                Case Else

                                    com = ""

                            End Select

                            Select Case fld2

                                Case "In", "Between", "Not In", "Not Between"

                                    ' ",," in the argument stands for a literal comma. It is
                                    ' hidden as Chr(1) during the split and restored in each item,
                                    ' and ' is doubled for quoted types. For a character field,
                                    ' "a,,b, c" gives 'a,b','c'. Dates go through DateTime.Parse
                                    ' and SQLDate.
                                    arg = Split(Replace(cond, ",,", Chr(1)), ",", , CompareMethod.Text)

                                    For i = LBound(arg) To UBound(arg)

                                        If fldt = SAFDataType.ftDate OrElse fldt = SAFDataType.ftTime Then

                                            arg(i) = SQLDate(DateTime.Parse(Replace(Trim(arg(i)), Chr(1), ",")))

                                        Else

                                            If com = "'" Then arg(i) = Replace(arg(i), "'", "''")

                                            arg(i) = com & Replace(Trim(arg(i)), Chr(1), ",") & com

                                        End If

                                    Next

                                    cond = Join(arg, ",")

                            End Select

                            Dim criterion As String

                            criterion = fld2

                            Select Case criterion

                                Case "=", "<>", "<", ">", "<=", ">=", "Like", "Not Like"

                                    ' A Like pattern is quoted with ' doubled and ",," turned to
                                    ' ",". * and ? become the SQL wildcards % and _, so "AB*"
                                    ' gives 'AB%'.
                                    If fld2 = "Like" OrElse fld2 = "Not Like" Then

                                        cond = "'" & Replace(Replace(cond, ",,", ","), "'", "''") & "'"
                                        cond = cond.Replace("*", "%").Replace("?", "_")

                                    ElseIf fld2 = "=" AndAlso cond = "0" AndAlso Mid(fld1, 2) = "_ACCOUNT.ID" Then

                                        ' A one-letter-prefixed _ACCOUNT.ID compared with 0
                                        ' becomes a Null test: "D_ACCOUNT.ID = 0" turns into
                                        ' "D_ACCOUNT.ID Is Null", and <> 0 turns into Is Not Null.
                                        fld2 = "Is"
                                        cond = "Null"

                                    ElseIf fld2 = "<>" AndAlso cond = "0" AndAlso Mid(fld1, 2) = "_ACCOUNT.ID" Then

                                        fld2 = "Is Not"
                                        cond = "Null"

                                    Else

                                        If fld2 = "=" OrElse fld2 = "<>" Then

                                            If fld1 = "Code" AndAlso InStr(1, fld1, ".", CompareMethod.Binary) > 0 AndAlso Not pHavingPart Then

                                                p_paramsOB = _mSAFConnect.Parent.newISAFParams

                                                ParamsValue(p_paramsOB, "Field") = fld1

                                                lvalue = _rowOB.Execute("LastLinkID", p_paramsOB)

                                                rsOB = _mSAFConnect.Parent.InitObject("SELECT ID FROM " & CStr(ParamsValue(p_paramsOB, "LastLinkTable")) & " WHERE Code = '" & Replace(Replace(cond, ",,", ","), "'", "''") & "'")

                                                If rsOB.EOF Then

                                                    If fld2 = "=" Then

                                                        fld1 = "0"
                                                        fld2 = "="
                                                        cond = "1"

                                                    Else

                                                        fld1 = "1"
                                                        fld2 = "="
                                                        cond = "1"

                                                    End If

                                                Else

                                                    fld1 = lvalue
                                                    cond = rsOB.Field("ID")

                                                End If

                                                GoTo addcond

                                            End If

                                        End If

                                        ' Numeric types go through SQLDouble, and dates are parsed
                                        ' and formatted by SQLDate. Other values are quoted with '
                                        ' doubled and ",," turned to ",".
                                        Select Case fldt

                                            Case SAFDataType.ftNumeric, SAFDataType.ftCurrency, SAFDataType.ftExpr, SAFDataType.ftInteger, SAFDataType.ftByte

                                                cond = com & SQLDouble(cond) & com

                                            Case Else

                                                If fldt = SAFDataType.ftDate OrElse fldt = SAFDataType.ftTime Then

                                                    cond = SQLDate(DateTime.Parse(cond))

                                                Else

                                                    If com = "'" Then cond = Replace(cond, "'", "''")

                                                    cond = com & Replace(cond, ",,", ",") & com

                                                End If

                                        End Select

                                    End If

                                Case "In", "Not In"

                                    ' In lists are parenthesised: "'a','b'" becomes ('a','b').
                                    cond = "(" & cond & ")"

                                    If fld1 = "Code" AndAlso InStr(1, fld1, ".", CompareMethod.Binary) > 0 AndAlso Not pHavingPart Then

                                        p_paramsOB = _mSAFConnect.Parent.newISAFParams

                                        ParamsValue(p_paramsOB, "Field") = fld1

                                        lvalue = _rowOB.Execute("LastLinkID", p_paramsOB)

                                        rsOB = _mSAFConnect.Parent.InitObject("SELECT ID FROM " & CStr(ParamsValue(p_paramsOB, "LastLinkTable")) & " WHERE Code In " & cond)

                                        If rsOB.EOF Then

                                            If fld2 = "In" Then

                                                fld1 = "0"
                                                fld2 = "="
                                                cond = "1"

                                            Else

                                                fld1 = "1"
                                                fld2 = "="
                                                cond = "1"

                                            End If

                                        Else

                                            fld1 = lvalue
                                            cond = "("

                                            Do While Not rsOB.EOF

                                                cond &= CStr(rsOB.Field("ID")) & ","
                                                rsOB.NextRec()

                                            Loop

                                            cond = Left(cond, Len(cond) - 1) & ")"

                                        End If

                                    End If

                                Case "Between", "Not Between"

                                    ' Between takes the comma position from InWhereStr. Position 0
                                    ' (no separator) gives >= the whole argument, and position 1
                                    ' gives <=. Any other position joins the two bounds with AND:
                                    ' "1,5" gives "F Between 1 AND 5".
                                    fldtp = InWhereStr(cond, ",")

                                    Select Case fldtp
                                        Case 0
                                            fld2 = ">="
                                        Case 1
                                            fld2 = "<="
                                        Case Else

                                            cond = Left(cond, fldtp - 1) & " AND " & Mid(cond, fldtp + 1)

                                    End Select

                            End Select

addcond:

                            ' In the HAVING part, a row's field is replaced by the column
                            ' MakeQuery selected for it, looked up by the query-row ID. Measures
                            ' arrive wrapped in Sum().
                            If pHavingPart AndAlso Not pFieldMap Is Nothing AndAlso pFieldMap.ContainsKey(.Field("ID")) Then

                                fld1 = pFieldMap.Item(.Field("ID"))

                            End If

                            If pHavingPart Then

                                twhere &= fld1 & " " & fld2 & " " & cond & " AND "

                            Else

                                ' The row's Condition as read decides. For negative tests (<>, Not
                                ' In, Not Like, Not Between) on a linked field, rows without a
                                ' link also pass: "((F <> 'x') OR link Is Null)". The link name
                                ' gets the same D_/C_ and IDD_/IDC_ swap as the field.
                                fvalue = Trim(.Field("Condition"))

                                Select Case fvalue

                                    Case "<>", "Not In", "Not Like", "Not Between"

                                        p_paramsOB = _mSAFConnect.Parent.newISAFParams

                                        ParamsValue(p_paramsOB, "Field") = Trim(.Field("Field"))

                                        llname = _rowOB.Execute("LastLinkID", p_paramsOB)


                                        If Trim(llname) = "" Then

                                            twhere &= fld1 & " " & fld2 & " " & cond & " AND "

                                        Else

                                            If pSwitchDBCR Then

                                                If Left(llname, 2) = "D_" Then

                                                    llname = "C_" & Mid(llname, 3)

                                                ElseIf Left(llname, 2) = "C_" Then

                                                    llname = "D_" & Mid(llname, 3)

                                                ElseIf Left(llname, 4) = "IDD_" Then

                                                    llname = "IDC_" & Mid(llname, 5)

                                                ElseIf Left(llname, 4) = "IDC_" Then

                                                    llname = "IDD_" & Mid(llname, 5)

                                                End If

                                            End If

                                            twhere &= "((" & fld1 & " " & fld2 & " " & cond & ") OR " & llname & " Is Null) AND "

                                        End If

                                    Case Else

                                        twhere &= fld1 & " " & fld2 & " " & cond & " AND "

                                End Select

                            End If

                    End Select

                    .NextRec()

                Loop

            End With

            ' The trailing AND is removed and the opening "(" is closed. No conditions leave "()",
            ' which is cleared.
            If Right(twhere, 5) = " AND " Then twhere = Left(twhere, Len(twhere) - 5)

            twhere &= ")"
            If twhere = "()" Then twhere = ""

        End If

        ' Subqueries get the date filter with <ALIAS> replaced by the header table name.
        If pSubQuery AndAlso Len(pDateFilter) > 0 Then

            twhere &= If(Trim(twhere) = "", "", " AND ") & Replace(pDateFilter, "<ALIAS>", _info.HeaderTable, 1, -1, CompareMethod.Text)

        End If

        If Len(pCondition) > 0 Then

            ' In DB-CR branches, D_ and C_ swap at the positions InWhereStr finds. The temporary
            ' <<D_>> and <<C_>> markers keep swapped text from being swapped back, and dots += 4
            ' moves the search past the marker. "D_X = 1 AND C_Y = 2" becomes "C_X = 1 AND D_Y =
            ' 2".
            If pSwitchDBCRFields Then

                llmap = pCondition

                dots = 0

                Do

                    dots = InWhereStr(llmap, "D_", dots + 1)

                    If dots > 0 Then

                        llmap = Left(llmap, dots - 1) & "<<D_>>" & Mid(llmap, dots + 2)
                        dots += 4

                    End If

                Loop While dots > 0

                dots = 0

                Do

                    dots = InWhereStr(llmap, "C_", dots + 1)

                    If dots > 0 Then

                        llmap = Left(llmap, dots - 1) & "<<C_>>" & Mid(llmap, dots + 2)
                        dots += 4

                    End If

                Loop While dots > 0

                llmap = Replace(llmap, "<<D_>>", "C_", 1, -1, CompareMethod.Text)
                llmap = Replace(llmap, "<<C_>>", "D_", 1, -1, CompareMethod.Text)

                twhere &= If(Trim(twhere) = "", "", " AND ") & llmap

            Else

                twhere &= If(Trim(twhere) = "", "", " AND ") & pCondition

            End If

        End If

        ' An empty twhere leaves the slot blank with no From, so MakeQuery does not count it as a
        ' branch.
        If Len(twhere) > 0 Then

            With _queryDesc(stopindex)

                .IDQuery = pIDQuery
                .Negate = pNegate
                .SwitchDBCRFields = pSwitchDBCRFields
                .SubQuery = pSubQuery
                .IsHaving = pHavingPart

                ' Statement and HAVING entries keep the raw text. Other entries go through
                ' ParseFields, prefixed <<<stopindex+10>>> and with LeftJoin and Use1NSubQueries
                ' set; it returns the WHERE and fills From and the join condition.
                If pStatCond Then

                    .StatCond = True
                    .Where = twhere

                ElseIf pHavingPart Then

                    .Where = twhere

                Else

                    p_paramsOB = _mSAFConnect.Parent.newISAFParams
                    ParamsValue(p_paramsOB, "SelectQuery") = "<<<" & stopindex + 10 & ">>>" & twhere
                    ParamsValue(p_paramsOB, "LeftJoin") = True
                    ParamsValue(p_paramsOB, "Use1NSubQueries") = True
                    .Where = _rowOB.Execute("ParseFields", p_paramsOB)

                    .From = ParamsValue(p_paramsOB, "From")
                    .JoinRenamed = ParamsValue(p_paramsOB, "Where")

                End If

                ' Expands the subquery markers. The text between '<<<' and >>>' is
                ' [NOT]index#link. It becomes [Not] Exists (SELECT * FROM sub.From WHERE
                ' sub.JoinRenamed AND (sub.Where minus its last character, plus the outer
                ' column)). The last character dropped is the "1" of the "=1" condition, when that
                ' condition ends the Where.
                If InStr(1, .Where, "'<<<", CompareMethod.Binary) > 0 Then

                    arg = Split(.Where, "'<<<", , CompareMethod.Binary)

                    For j = 0 To UBound(arg)

                        fld = InStr(1, arg(j), ">>>'", CompareMethod.Binary)

                        If fld > 0 Then

                            fvalue = Left(arg(j), fld - 1)
                            arg(j) = Mid(arg(j), fld + 4)
                            fld = InStr(1, fvalue, "#", CompareMethod.Binary)
                            cond = Left(fvalue, fld - 1)
                            If Left(cond, 3) = "NOT" Then llcond = Mid(cond, 4) Else llcond = cond
                            ' A link starting with the header table name refers to the header
                            ' alias. The outer column is X<n>.<field>, with the table prefix
                            ' removed, or A<n>.<link> otherwise, where n = stopindex + 10; entry 2
                            ' gives A12.
                            ldbconn = Left(Mid(fvalue, fld + 1), Len(_info.HeaderTable) + 1) = _info.HeaderTable & "."

                            arg(j) = (If(Left(cond, 3) = "NOT", " Not", "")) & " Exists (SELECT * FROM " & _queryDesc(llcond).From & " WHERE " & _queryDesc(llcond).JoinRenamed &
                                    If(Len(_queryDesc(llcond).JoinRenamed) > 0, " AND (", "(") &
                                    Left(_queryDesc(llcond).Where, Len(_queryDesc(llcond).Where) - 1) &
                                    If(ldbconn, "X", "A") & CStr(stopindex + 10) & "." & If(ldbconn, Mid(fvalue, Len(_info.HeaderTable) + fld + 2), Mid(fvalue, fld + 1)) & "))" & arg(j)

                        End If

                    Next

                    .Where = Join(arg, "")

                End If

            End With

        End If

        ' The result is the reserved slot's index, even when the slot stayed blank.
        ConstructSQL = stopindex

    End Function


    ''' <summary>
    ''' Handles queries that have no condition rows by running their stored DirectSQL text. It
    ''' returns False when ID is 0 or condition rows exist, and MakeQuery then continues. Otherwise
    ''' it returns True, also when the text is missing or a placeholder is malformed; those cases
    ''' are shown through the callback.
    ''' </summary>
    Private Function DirectSQL(ByRef pParams As ISAFParams) As Boolean

        Dim rsOB As ISAFObject
        Dim rs2 As ISAFObject
        Dim rs3 As ISAFField
        Dim sel As String
        Dim lfield As String
        Dim sumf As String
        Dim fld As ISAFField
        Dim idquery As Integer
        Dim cb As ISAFCallback = Nothing
        Dim i, startp As Integer
        Dim psrc As String
        Dim OutputFrom As String
        Dim param As String
        Dim p_paramsOB As ISAFParams
        Dim lsumfield As String

        lsumfield = ""
        sumf = ""
        psrc = ""
        OutputFrom = ""
        sel = ""
        idquery = CInt(ParamsValue(pParams, "ID", "1"))

        If idquery = 0 Then Exit Function

        If pParams.Exists("CallBack") Then cb = ParamsValue(pParams, "CallBack")

        rsOB = _mSAFConnect.Parent.InitObject("SELECT TOP 1 ID FROM " & _info.QueryRowTable & " WHERE " & _info.QueryIDField & " = " & idquery)

        ' No condition rows: the query is taken as stored SQL text.
        If rsOB.EOF Then

            DirectSQL = True

            rsOB = _mSAFConnect.Parent.InitObject("SELECT DirectSQL FROM " & _info.QueryTable & " WHERE ID = " & idquery)

            lfield = Trim(rsOB.Field("DirectSQL"))

            ' With SQLOnly the text is parsed as is, with no placeholder substitution, and the raw
            ' text is also returned as PseudoSQL.
            If Len(lfield) > 0 Then

                If CBool(ParamsValue(pParams, "SQLOnly")) Then

                    p_paramsOB = _mSAFConnect.Parent.newISAFParams
                    ParamsValue(p_paramsOB, "SQL") = lfield
                    ParamsValue(pParams, "SQL") = _mSAFConnect.Execute("ParseSQL", p_paramsOB)
                    ParamsValue(pParams, "PseudoSQL") = lfield

                Else

                    ' Replaces the {name} placeholders. i holds the position of the last "}" (0 at
                    ' the start), and the text between placeholders is copied. For "A{X}B": startp
                    ' is 2, "A" is copied, i becomes 4 and param is "X". After the loop,
                    ' Mid(lfield, 5) copies "B".
                    startp = InStr(1, lfield, "{", CompareMethod.Binary)

                    Do While startp > 0

                        sel &= Mid(lfield, i + 1, startp - i - 1)
                        i = InStr(startp, lfield, "}", CompareMethod.Binary)

                        If i = 0 Then

                            'viga

                            If cb IsNot Nothing Then cb.MsgBox(0, "Vigane SQL päringu parameeter")

                            Exit Function

                        End If

                        param = Mid(lfield, startp + 1, i - startp - 1)

                        ' Parameters missing from pParams are filled where possible: IDSAFUser
                        ' becomes the current user and QueryIDField the query ID. Any other
                        ' missing name is shown through the callback and replaced by nothing.
                        If IsNothing(ParamsValue(pParams, param)) Then

                            If param = "IDSAFUser" Then

                                sel &= _mSAFConnect.UserID

                            ElseIf param = _info.QueryIDField Then

                                sel &= idquery

                            Else

                                If cb IsNot Nothing Then cb.MsgBox(0, "SQL päringu parameetrit '" & param & "' ei eksisteeri")

                            End If

                        Else

                            ' Date parameters go through SQLDate and currency parameters through
                            ' SQLDouble. Others are inserted as text with ' doubled and no quotes
                            ' added, so the template must carry its own quotes.
                            If CInt(ParamsValue(pParams, param, "Type")) = SAFVariantType.ftDate Then

                                sel &= SQLDate(ParamsValue(pParams, param))

                            ElseIf CInt(ParamsValue(pParams, param, "Type")) = SAFVariantType.ftCurrency Then

                                sel &= SQLDouble(ParamsValue(pParams, param))

                            Else

                                sel &= Replace(CStr(ParamsValue(pParams, param)), "'", "''")

                            End If

                        End If

                        startp = i
                        startp = InStr(startp + 1, lfield, "{", CompareMethod.Binary)

                    Loop

                    sel &= Mid(lfield, i + 1)

                    If Len(Trim(sel)) > 0 Then

                        ' Everything from the first "ORDER BY " is cut off, because the text is
                        ' used below as derived table X.
                        If InStr(sel, "ORDER BY ") > 0 Then sel = Left(sel, InStr(sel, "ORDER BY ") - 1)

                        ' In totals mode each SumFields name is summed over the result as S_name
                        ' and written back to its Value. No result row leaves the Values
                        ' unchanged.
                        If ParamsObject(pParams, "SumFields").Count() > 0 Then

                            For i = 1 To ParamsObject(pParams, "SumFields").Count()

                                lsumfield = CStr(ParamsValue(pParams, "SumFields", i, "Name"))

                                sumf &= "Sum(" & lsumfield & ") AS S_" & lsumfield & ","

                            Next

                            sumf = Left(sumf, Len(sumf) - 1)

                            rsOB = _mSAFConnect.Parent.InitObject("SELECT " & sumf & " FROM (" & sel & ") X")
                            If Not rsOB.EOF Then

                                For i = 1 To ParamsObject(pParams, "SumFields").Count()

                                    ParamsValue(pParams, "SumFields", i, "Value") = rsOB.Field("S_" & CStr(ParamsValue(pParams, "SumFields", i, "Name")))

                                Next

                            End If

                        Else

                            If Not CBool(ParamsValue(pParams, "NoDelete")) Then

                                SQLDelete(_mSAFConnect, "DELETE FROM " & _info.OutputTable & If(_info.OutputDelete <> "", " WHERE " & _info.OutputDelete, ""), SQLExecuteEnum.ciSQL_Raw)

                            End If

                            ' WHERE 1 = 0 returns no rows but still supplies the column lists.
                            ' Result columns are matched to output columns by name, with an S_
                            ' prefix dropped (S_Amount matches Amount). Errors during this
                            ' matching are skipped.
                            rsOB = _mSAFConnect.Parent.InitObject("SELECT TOP 1 * FROM (" & sel & ") X WHERE 1 = 0", "", "", "", SAFRecordSetType.adOpenStatic)

                            rs2 = _mSAFConnect.Parent.InitObject("SELECT TOP 1 * FROM " & _info.OutputTable & " WHERE 1 = 0", "", "", "", SAFRecordSetType.adOpenStatic)

                            On Error Resume Next

                            For Each fld In rsOB.Fields

                                If fld.Name Like "S_*" Then

                                    rs3 = rs2.Fields.Item(Mid(fld.Name, 3))

                                Else

                                    rs3 = rs2.Fields.Item(fld.Name)

                                End If

                                If rs3 IsNot Nothing Then

                                    psrc = psrc & fld.Name & ","
                                    OutputFrom = OutputFrom & rs3.Name & ","

                                End If

                            Next

                            ' When no column matched, nothing is inserted.
                            If Len(OutputFrom) > 0 Then

                                If InStr(1, "," & OutputFrom, ",IDSAFUser,") = 0 Then

                                    If rs2.Fields.Item("IDSAFUser") IsNot Nothing Then

                                        psrc = psrc & _mSAFConnect.UserID & " AS IDSAFUser,"
                                        OutputFrom = OutputFrom & "IDSAFUser,"

                                    End If

                                End If

                                If InStr(1, "," & OutputFrom, "," & _info.QueryIDField & ",") = 0 Then

                                    If rs2.Fields.Item(_info.QueryIDField) IsNot Nothing Then

                                        psrc &= idquery & " AS " & _info.QueryIDField & ","
                                        OutputFrom &= _info.QueryIDField & ","

                                    End If

                                End If

                                'konstantsed väljad

                                If Not IsNothing(_info.ConstFields) Then

                                    With _info

                                        For i = 0 To UBound(.ConstFields)

                                            If InStr(1, "," & OutputFrom, "," & CStr(CType(.ConstFields, Object(,))(i, 0)) & ",") = 0 AndAlso
                                                    rs2.Fields.Item(CType(.ConstFields, Object(,))(i, 0)) IsNot Nothing Then

                                                psrc &= CStr(CType(.ConstFields, Object(,))(i, 1)) & " AS " & CStr(CType(.ConstFields, Object(,))(i, 0)) & ","
                                                OutputFrom &= CStr(CType(.ConstFields, Object(,))(i, 0)) & ","

                                            End If

                                        Next

                                    End With

                                End If

                                ' The trailing commas are trimmed, and errors raise normally again
                                ' for the INSERT.
                                psrc = Left(psrc, Len(psrc) - 1)
                                OutputFrom = Left(OutputFrom, Len(OutputFrom) - 1)

                                On Error GoTo 0
                                _mSAFConnect.ExecuteSQL("INSERT INTO " & _info.OutputTable & " (" & OutputFrom & ") SELECT " & psrc & " FROM (" & sel & ") X", SQLExecuteEnum.ciSQL_Raw)

                            End If

                        End If

                    End If

                End If

            Else

                If cb IsNot Nothing Then cb.MsgBox(0, "Puudub SQL päring")

            End If

        End If

    End Function


End Module
