Imports Mellaria.SAF.SAFAccount

''' <summary>List queries (BQList, BQListRow, BQListView with SAFQuery) and the booking-list report (BPBooking).</summary>
Public Class ListQueryTests

    ' Accounts 1 (1000), 2 (2000), 3 (4000); bookings 1 (2024-03-01) and 2 (2024-04-10); rows
    ' 100: D1/C3 qty 2 with article, 40: D2/C3 qty 1, 7.5: D1/C2 qty 0 (booking 2).
    Private Shared Function NewBooks() As TestHost
        ' The accounts get IDs 1, 2, 3 in this order, and the rows and list arguments below use
        ' those IDs.
        Dim h As New TestHost
        h.Add("BRAccount", "Code", "1000", "Name", "Cash")
        h.Add("BRAccount", "Code", "2000", "Name", "Bank")
        h.Add("BRAccount", "Code", "4000", "Name", "Sales")
        ' The article is added by parameterised SQL and gets ID 1.
        h.Server.Connect.Run("INSERT INTO GRArticle (Code, Name) VALUES (@c, @n)", New Dictionary(Of String, Object) From {{"@c", "ART1"}, {"@n", "Widget"}})
        h.Add("BBooking", "DealDate", #3/1/2024#, "DocNo", 101)
        h.Add("BBooking", "DealDate", #4/10/2024#, "DocNo", 102)
        h.Add("BBookingRow", "IDBBooking", 1, "IDD_ACCOUNT", 1, "IDC_ACCOUNT", 3, "Amount", 100D, "AmountBase", 100D, "AmountRef", 50D, "Quantity", 2.0, "IDGRArticle", 1)
        h.Add("BBookingRow", "IDBBooking", 1, "IDD_ACCOUNT", 2, "IDC_ACCOUNT", 3, "Amount", 40D, "AmountBase", 40D, "AmountRef", 20D, "Quantity", 1.0)
        h.Add("BBookingRow", "IDBBooking", 2, "IDD_ACCOUNT", 1, "IDC_ACCOUNT", 2, "Amount", 7.5D, "AmountBase", 7.5D, "AmountRef", 3D, "Quantity", 0.0)
        Return h
    End Function

    ''' <summary>A list with these condition rows ("Field|Condition|Argument"), numbered in order; its ID.</summary>
    Private Shared Function List(ByVal h As TestHost, ByVal code As String, ByVal ParamArray rows() As String) As Integer
        Dim id As Integer = CInt(h.Add("BQList", "Code", code, "Name", code).Field("ID"))
        ' SortNo is i + 1, so conditions are numbered in the order given. They are inserted by
        ' SQL, so BQListRow's own validation and numbering do not run.
        For i As Integer = 0 To rows.Length - 1
            Dim r() As String = rows(i).Split("|"c)
            h.Server.Connect.Run("INSERT INTO BQListRow (IDBQList, SortNo, Field, Condition, Argument) VALUES (@l, @s, @f, @c, @a)",
                New Dictionary(Of String, Object) From {{"@l", id}, {"@s", i + 1}, {"@f", r(0)}, {"@c", r(1)}, {"@a", r(2)}})
        Next
        Return id
    End Function

    ''' <summary>Runs the list for 2024 and gives the amounts it wrote for the user, sorted, e.g. "7.5;100".</summary>
    Private Shared Function Amounts(ByVal h As TestHost, ByVal id As Integer, ByVal ParamArray more() As Object) As String
        ' The fixed arguments span 2024. The pairs in more are appended after them, so a test can
        ' add an argument such as a different EndDate.
        Dim args As New List(Of Object) From {"BeginDate", #1/1/2024#, "BeginDate/Type", 8, "EndDate", #12/31/2024#, "EndDate/Type", 8}
        args.AddRange(more)
        h.Exec("BQList", "MakeQuery", id, args.ToArray())
        Dim res As New List(Of Decimal)
        ' Only rows written for user 1 and this list are read. The amounts are sorted afterwards,
        ' so the order of writing does not matter.
        Dim rs As ISAFObject = h.Server.InitObject("SELECT Amount FROM BPBookingRow WHERE IDSAFUser = 1 AND IDBQList = " & id)
        Do While Not rs.EOF
            res.Add(CDec(rs.Field("Amount")))
            rs.NextRec()
        Loop
        res.Sort()
        Return String.Join(";", res.Select(Function(d) d.ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    <Fact>
    Public Sub DefineListQueryWithRowsAndViews()
        Using h As New TestHost
            h.Add("BRAccount", "Code", "1000", "Name", "Cash")
            Dim q As ISAFObject = h.Add("BQList", "Code", "Q1", "Name", "Cash debit")
            Assert.NotNull(q)
            Dim dup As ISAFObject = h.Server.NewObject("BQList")
            ' The duplicate check ignores case: "q1" is refused because "Q1" exists.
            dup.AddNew() : dup.Field("Code") = "q1"
            Assert.False(dup.Update())
            Assert.Contains("'q1' is already used", CStr(dup.Attributes(ISAFObjectAttributeEnum.saIsValidError)))
            ' Field and Argument are needed unless the condition is an operator row or an exists form
            Dim rows As ISAFObject = h.Server.InitObject("BQListRow", "", "IDBQList = 1")
            ' Each of these conditions needs both Field and Argument. CancelUpdate drops the
            ' refused new row before the next AddNew.
            For Each c As String In {"=", "Like", "In Query"}
                rows.AddNew() : rows.Field("IDBQList") = 1 : rows.Field("Field") = "Amount" : rows.Field("Condition") = c
                Assert.False(rows.Update())
                Assert.Equal("Err_FieldAndArgumentNeeded", CStr(rows.Attributes(ISAFObjectAttributeEnum.saIsValidError)))
                rows.CancelUpdate()
            Next
            ' These seven conditions are saved with neither Field nor Argument.
            For Each c As String In {"Or", "+-", "DB-CR", "HAVING", "(", ")", "Not Exists"}
                rows.AddNew() : rows.Field("IDBQList") = 1 : rows.Field("Condition") = c
                Assert.True(rows.Update(), c)
            Next
            rows.AddNew() : rows.Field("IDBQList") = 1 : rows.Field("Field") = "Amount"
            Assert.False(rows.Update()) ' no condition: not saved
            ' The argument "1" is account ID 1. On saving, Codes is filled with that account's
            ' code, 1000, as the next assertion checks.
            rows.AddNew() : rows.Field("IDBQList") = 1 : rows.Field("Field") = "D_ACCOUNT.Code" : rows.Field("Condition") = "=" : rows.Field("Argument") = "1"
            Assert.True(rows.Update())
            Assert.Equal("1000", CStr(h.Scalar("SELECT Codes FROM BQListRow WHERE Field = 'D_ACCOUNT.Code'")))
            ' All eight saved rows are numbered 1 to 8 in the order they were saved.
            Assert.Equal("1,2,3,4,5,6,7,8", String.Join(",", CType(h.Server.InitObject("SELECT SortNo FROM BQListRow ORDER BY ID").GetRows(-1, Nothing, "SortNo"), Object(,)).Cast(Of Object)))
            ' the last row moves up one place
            Dim last As ISAFObject = h.Server.InitObject("BQListRow", "", "IDBQList = 1")
            last.LastRec()
            ' Reading the SOA_MOVE_UP attribute on the last row (SortNo 8) moves it to 7.
            Assert.True(CBool(last.Attributes(CType(SAFConstants.SOA_MOVE_UP, ISAFObjectAttributeEnum))))
            Assert.Equal(7, h.Scalar("SELECT SortNo FROM BQListRow WHERE Field = 'D_ACCOUNT.Code'"))
            Dim views As ISAFObject = h.Server.InitObject("BQListView", "", "IDBQList = 1")
            For Each f As String In {"D_ACCOUNT.Code", "Amount"}
                ' Only the code view groups. Amount is a plain view, and as the second view it
                ' gets SortNo 2.
                views.AddNew() : views.Field("IDBQList") = 1 : views.Field("Field") = f : views.Field("IsGrouping") = (f <> "Amount")
                Assert.True(views.Update())
            Next
            Assert.Equal(2, h.Scalar("SELECT SortNo FROM BQListView WHERE Field = 'Amount'"))
        End Using
    End Sub

    <Fact>
    Public Sub MakeQueryFillsTheUsersRowsByConditions()
        Using h As TestHost = NewBooks()
            ' Debit account 1 and an amount above 5 match the 100 row of booking 1 and the 7.5 row
            ' of booking 2.
            Dim q As Integer = List(h, "Q1", "D_ACCOUNT.Code|=|1", "Amount|>|5")
            Dim p As ISAFParams = h.Exec("BQList", "MakeQuery", q, "BeginDate", #1/1/2024#, "EndDate", #12/31/2024#)
            Assert.True(CBool(p.ParamsValue("Result")))
            ' Sorted by amount, the 7.5 row comes first. The booking's ID, document number and
            ' deal date are copied onto it.
            Dim r As ISAFObject = h.Server.InitObject("SELECT * FROM BPBookingRow WHERE IDBQList = " & q & " ORDER BY Amount")
            Assert.Equal(2, r.Count)
            Assert.Equal(2, r.Field("IDBBooking")) : Assert.Equal(102, r.Field("DocNo")) : Assert.Equal(#4/10/2024#, r.Field("DealDate"))
            r.NextRec()
            ' The second row is the 100 row: credit account 3, quantity 2, written for user 1.
            Assert.Equal(3, r.Field("IDC_Account")) : Assert.Equal(2.0, CDbl(r.Field("Quantity"))) : Assert.Equal(1, r.Field("IDSAFUser"))
            ' a list run again replaces the user's rows; the date range narrows them
            Assert.Equal("100", Amounts(h, q, "EndDate", #3/31/2024#))
            ' Each case pairs the sorted amounts it expects with its condition rows. Between
            ' includes 7.5 and 40. Only the 100 row has an article. "+-" negates what the part
            ' after it takes (7.5). The bracketed Or is then joined by an And on credit account 3,
            ' which drops 7.5 (credit 2). DB-CR negates account 2's 40.
            Dim cases = New (String, String())() {
                ("40", {"D_ACCOUNT.Code|<>|1"}), ("7.5;100", {"D_ACCOUNT.Code|Like|1*"}), ("40", {"D_ACCOUNT.Code|Not Like|1*"}),
                ("40;100", {"D_ACCOUNT.Code|In|1,2", "C_ACCOUNT.Code|Not In|2"}), ("7.5;40", {"Amount|Between|5,50"}),
                ("100", {"Amount|Not Between|5,50"}), ("7.5", {"BBooking.DealDate|=|2024-04-10"}), ("40;100", {"BBooking.DocNo|=|101"}),
                ("100", {"GRARTICLE.Code|Exists|"}), ("7.5;40", {"GRARTICLE.Code|Not Exists|"}), ("100", {"GRARTICLE.Name|Like|wid*"}),
                ("7.5;100", {"Amount|>|50", "|Or|", "Quantity|=|0"}), ("-7.5;100", {"Amount|>|50", "|+-|", "Quantity|=|0"}),
                ("100", {"(|(|", "Amount|>|50", "|Or|", "Quantity|=|0", ")|)|", "C_ACCOUNT.Code|=|3"}),
                ("-40;7.5;100", {"D_ACCOUNT.Code|=|1", "|DB-CR|", "D_ACCOUNT.Code|=|2"}), ("", {"D_ACCOUNT.ID|=|0"})}
            ' Each case gets a new list of its own (K0, K1, ...), so earlier lists do not
            ' interfere.
            For i As Integer = 0 To cases.Length - 1
                Assert.Equal(cases(i).Item1, Amounts(h, List(h, "K" & i, cases(i).Item2)))
            Next
            ' DB-CR also swaps the sides of the rows it takes
            Assert.Equal(3, h.Scalar("SELECT IDD_Account FROM BPBookingRow WHERE Amount = -40"))
            ' In Query takes rows whose account is among the other list's
            Dim big As Integer = List(h, "BIG", "Amount|>|50")
            Assert.Equal("7.5;100", Amounts(h, List(h, "IN", "D_ACCOUNT.Code|In Query|" & big)))
            Assert.Equal("40", Amounts(h, List(h, "NOTIN", "D_ACCOUNT.Code|Not In Query|" & big)))
            ' a list that cannot run says so and fails
            Dim cb As New TestCallback
            ' "abc" cannot be compared with Amount. MakeQuery returns False and sends exactly one
            ' message through the callback.
            Assert.False(CBool(h.Exec("BQList", "MakeQuery", List(h, "BAD", "Amount|>|abc"), "CallBack", cb).ParamsValue("Result")))
            Assert.StartsWith("Viga päringu arvutamisel", cb.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub GroupingViewsAndHavingSumTheRows()
        Using h As TestHost = NewBooks()
            Dim q As Integer = List(h, "G", "Amount|>|0")
            h.Add("BQListView", "IDBQList", q, "Field", "D_ACCOUNT.Code", "IsGrouping", True, "SortNo", 1)
            ' Grouping by debit code sums account 1's 100 + 7.5 = 107.5 and leaves account 2's 40.
            Assert.Equal("40;107.5", Amounts(h, q))
            ' Quantities are summed too: 2 + 0 = 2 for account 1.
            Assert.Equal(2.0, CDbl(h.Scalar("SELECT Quantity FROM BPBookingRow WHERE IDD_Account = 1")))
            ' Conditions after the HAVING row filter the grouped sums, so Amount > 50 keeps only
            ' 107.5.
            h.Server.Connect.Run("INSERT INTO BQListRow (IDBQList, SortNo, Field, Condition, Argument) VALUES (@l, 2, '', 'HAVING', ''), (@l, 3, 'Amount', '>', '50')", New Dictionary(Of String, Object) From {{"@l", q}})
            Assert.Equal("107.5", Amounts(h, q))
            ' HAVING as the first condition row: every row is grouped, then the sums are filtered
            Dim hv As Integer = List(h, "H", "|HAVING|", "Amount|>|50")
            h.Add("BQListView", "IDBQList", hv, "Field", "D_ACCOUNT.Code", "IsGrouping", True, "SortNo", 1)
            Assert.Equal("107.5", Amounts(h, hv))
            ' With SumFields asked and no dates given, the Amount sum over the grouped,
            ' HAVING-filtered list is 107.5.
            Dim p As ISAFParams = h.Exec("BQList", "MakeQuery", q, "SumFields/1/Name", "Amount")
            Assert.Equal(107.5D, CDec(p.ParamsValue("SumFields", 1, "Value")))
            ' views that do not group sort the rows: credit account code, then amount descending
            Dim s As Integer = List(h, "S", "Amount|>|0")
            h.Add("BQListView", "IDBQList", s, "Field", "C_ACCOUNT.Code", "IsGrouping", False, "SortNo", 1)
            h.Add("BQListView", "IDBQList", s, "Field", "Amount", "IsGrouping", False, "SortNo", 2)
            Amounts(h, s)
            ' Sorting by credit code puts 7.5 (credit 2000) first. Among the credit-4000 rows,
            ' amount descending gives 100 before 40. The ID order of the written rows shows this.
            Assert.Equal("7.5,100,40", String.Join(",", CType(h.Server.InitObject("SELECT Amount FROM BPBookingRow WHERE IDBQList = " & s & " ORDER BY ID").GetRows(-1, Nothing, "Amount"), Object(,)).Cast(Of Object).Select(Function(x) CDec(x).ToString(Globalization.CultureInfo.InvariantCulture))))
        End Using
    End Sub

    <Fact>
    Public Sub SumFieldsAndSQLOnlyAsStatementsAskThem()
        Using h As TestHost = NewBooks()
            Dim q As Integer = List(h, "Q", "D_ACCOUNT.Code|=|1")
            ' When SumFields is asked, the sums come back in the params and no rows are written
            ' (see the count after).
            Dim p As ISAFParams = h.Exec("BQList", "MakeQuery", q, "BeginDate", #1/1/2024#, "BeginDate/Type", 8, "EndDate", #12/31/2024#, "EndDate/Type", 8,
                                         "SumFields/1/Name", "Amount", "SumFields/2/Name", "AmountRef", "SumFields/3/Name", "Quantity")
            ' Account 1's rows give Amount 100 + 7.5 = 107.5, AmountRef 50 + 3 = 53 and Quantity 2
            ' + 0 = 2.
            Assert.Equal({107.5D, 53D, 2D}, {1, 2, 3}.Select(Function(i) CDec(p.ParamsValue("SumFields", i, "Value"))).ToArray())
            Assert.Equal(0, h.Scalar("SELECT COUNT(*) FROM BPBookingRow"))
            ' a statement row's own conditions narrow the sum; SwitchDB_CR reads them for the other side
            h.Server.Connect.Run("INSERT INTO BQStatmCondition (IDBQStatementRow, SortNo, Field, Condition, Argument) VALUES (7, 1, 'C_ACCOUNT.Code', '=', '3')")
            For Each sw As Boolean In {False, True}
                ' "Amount > 50 Or Quantity = 1" takes 100 and 40, both credited to account 3, so
                ' the sum is 140. With SwitchDB_CR the condition is read for the debit side, where
                ' no row has account 3, so the sum is 0.
                p = h.Exec("BQList", "MakeQuery", List(h, "OR" & sw.ToString(), "Amount|>|50", "|Or|", "Quantity|=|1"), "IDBQStatementRow", 7, "SwitchDB_CR", sw, "SumFields/1/Name", "Amount")
                Assert.Equal(If(sw, 0D, 140D), CDec(p.ParamsValue("SumFields", 1, "Value")))
            Next
            ' SQLOnly gives the SQL and the ID list, runs nothing
            p = h.Exec("BQList", "MakeQuery", q, "EndDate", #3/31/2024#, "SQLOnly", True)
            Assert.Contains("@FieldList", CStr(p.ParamsValue("PseudoSQL")))
            Assert.Equal(0, h.Scalar("SELECT COUNT(*) FROM BPBookingRow"))
            ' The returned SQL runs as a subquery. With EndDate in March and debit account 1, only
            ' the 100 row is left.
            Assert.Equal(100D, CDec(h.Scalar("SELECT SUM(AMOUNT) FROM (" & CStr(p.ParamsValue("SQL")) & ") X")))
            ' IDListSQL selects row IDs, and only row 1 (the 100 row) is in it.
            Assert.Equal(1, h.Scalar("SELECT MAX(ID) FROM (" & CStr(p.ParamsValue("IDListSQL")) & ") X"))
            ' The generic ID-list SQL exposes the amount as BAmount.
            Assert.Equal(100D, CDec(h.Scalar("SELECT BAmount FROM (" & CStr(p.ParamsValue("IDListSQLGeneric")) & ") X")))
        End Using
    End Sub

    <Fact>
    Public Sub DirectSQLRunsInEachMode()
        Using h As TestHost = NewBooks()
            ' {Min}, {BeginDate} and {IDBQList} are filled from the call's params and the list
            ' itself. The S_AmountBase column is the one the test reads back as AmountBase.
            Dim q As Integer = CInt(h.Add("BQList", "Code", "D", "Name", "Direct", "DirectSQL",
                "SELECT R.IDBBooking, R.IDD_Account, R.Amount, R.Amount AS S_AmountBase FROM BBookingRow R INNER JOIN BBooking B ON B.ID = R.IDBBooking WHERE R.Amount > {Min} AND B.DealDate >= {BeginDate} AND {IDBQList} > 0 ORDER BY R.ID").Field("ID"))
            h.Exec("BQList", "MakeQuery", q, "Min", 5, "BeginDate", #1/1/2024#, "BeginDate/Type", 8)
            ' With Min 5 and a 2024 begin, all three rows are written: 100 + 40 + 7.5 = 147.5.
            Assert.Equal(147.5D, CDec(h.Scalar("SELECT SUM(AmountBase) FROM BPBookingRow WHERE IDSAFUser = 1 AND IDBQList = " & q)))
            ' A begin of 1 April leaves only booking 2's 7.5 in the sum.
            Dim p As ISAFParams = h.Exec("BQList", "MakeQuery", q, "Min", 5, "BeginDate", #4/1/2024#, "BeginDate/Type", 8, "SumFields/1/Name", "Amount")
            Assert.Equal(7.5D, CDec(p.ParamsValue("SumFields", 1, "Value")))
            ' In SQLOnly mode, SQL and PseudoSQL are both the statement with its placeholders
            ' filled.
            p = h.Exec("BQList", "MakeQuery", q, "SQLOnly", True)
            Assert.StartsWith("SELECT R.IDBBooking", CStr(p.ParamsValue("SQL")))
            Assert.Equal(p.ParamsValue("SQL"), p.ParamsValue("PseudoSQL"))
            Dim cb As New TestCallback
            ' Without Min the placeholder cannot be filled: one message, and nothing is run.
            h.Exec("BQList", "MakeQuery", q, "BeginDate", #1/1/2024#, "BeginDate/Type", 8, "CallBack", cb)
            Assert.Equal("SQL päringu parameetrit 'Min' ei eksisteeri", cb.Messages.Single())
            ' A list with neither DirectSQL nor condition rows gives a further message.
            h.Exec("BQList", "MakeQuery", List(h, "EMPTY"), "CallBack", cb)
            Assert.Equal("Puudub SQL päring", cb.Messages.Last())
            ' rows that fail to be written fail the query
            h.Server.Connect.Run("UPDATE BBooking SET Description = 'Sale' WHERE ID = 1")
            Dim bad As Integer = CInt(h.Add("BQList", "Code", "DB", "Name", "Dates", "DirectSQL", "SELECT R.IDBBooking, R.Amount FROM BBookingRow R INNER JOIN BBooking B ON B.ID = R.IDBBooking WHERE YEAR(B.Description) > 2000").Field("ID"))
            ' The select fails while its rows are being written, and Result is False.
            Assert.False(CBool(h.Exec("BQList", "MakeQuery", bad).ParamsValue("Result")))
        End Using
    End Sub

    <Fact>
    Public Sub BookingReportRunsItsListsIntoItsRows()
        Using h As TestHost = NewBooks()
            ' DocNo > 0 takes every booking row, including the zero-amount row added below.
            Dim q As Integer = List(h, "ALL", "BBooking.DocNo|>|0")
            ' The additional query keeps debit accounts 1 or 2 with a quantity above 0, which are
            ' the 100 and 40 rows.
            Dim addq As Integer = List(h, "ADD", "D_ACCOUNT.Code|In|1,2", "Quantity|>|0")
            h.Add("BBookingRow", "IDBBooking", 2, "IDD_ACCOUNT", 2, "IDC_ACCOUNT", 1, "Amount", 0D, "AmountBase", 0D, "AmountRef", 5D, "Quantity", 0.0)
            Dim rep As Integer = CInt(h.Add("BPBooking", "Name", "R", "IDBQList", q, "BeginDate", #1/1/2024#, "EndDate", #12/31/2024#).Field("ID"))
            ' The second report also uses the additional query and sets CurrencyMode REF.
            Dim ref As Integer = CInt(h.Add("BPBooking", "Name", "R2", "IDBQList", q, "IDAddQuery", addq, "BeginDate", #1/1/2024#, "EndDate", #12/31/2024#, "CurrencyMode", "REF").Field("ID"))
            Dim p As ISAFParams = h.Exec("BPBooking", "MakeReport", rep, "CallBack", New TestCallback)
            Assert.Equal(rep, p.ParamsValue("ReturnID"))
            ' The first report writes four rows: the three from NewBooks and the zero row.
            Assert.Equal(4, h.Scalar("SELECT COUNT(*) FROM BPBookingRow WHERE IDBQList = " & q & " AND IDBPBooking = " & rep))
            h.Exec("BPBooking", "MakeReport", ref)
            Dim r As ISAFObject = h.Server.InitObject("SELECT * FROM BPBookingRow WHERE IDBPBooking = " & ref & " ORDER BY Amount")
            Assert.Equal(2, r.Count)
            ' Only the two additional-query rows remain. In REF mode, the 40 row's AmountBase
            ' shows its reference amount 20 and AmountRef shows 40.
            Assert.Equal({40D, 20D, 40D}, {CDec(r.Field("Amount")), CDec(r.Field("AmountBase")), CDec(r.Field("AmountRef"))})
            ' Running the second report did not remove the first report's rows.
            Assert.Equal(4, h.Scalar("SELECT COUNT(*) FROM BPBookingRow WHERE IDBPBooking = " & rep)) ' the other report's rows stay
            ' Switching back to BASE puts the base amount into AmountBase again, so the 100 row
            ' shows 100.
            h.Exec("BPBooking", "SwitchBaseRefFields", ref, "RptCurMode", "BASE")
            Assert.Equal(100D, CDec(h.Scalar("SELECT AmountBase FROM BPBookingRow WHERE IDBPBooking = " & ref & " AND Amount = 100")))
            ' zero rows are dropped when the user hides them
            h.Server.Connect.SetOption(1, "Reports", "HideRefDifference", 1)
            h.Exec("BPBooking", "MakeReport", rep)
            Assert.Equal(3, h.Scalar("SELECT COUNT(*) FROM BPBookingRow WHERE IDBPBooking = " & rep))
            ' Report ID 99 does not exist, so Result stays Nothing.
            Assert.Null(h.Exec("BPBooking", "MakeReport", 99).ParamsValue("Result"))
            ' without dates the additional query still filters (no stray AND before it)
            Dim nodates As Integer = CInt(h.Add("BPBooking", "Name", "R3", "IDBQList", q, "IDAddQuery", addq).Field("ID"))
            ' Without dates the additional query still applies, giving 100 + 40 = 140.
            h.Exec("BPBooking", "MakeReport", nodates)
            Assert.Equal(140D, CDec(h.Scalar("SELECT SUM(Amount) FROM BPBookingRow WHERE IDBPBooking = " & nodates)))
        End Using
    End Sub

    <Fact>
    Public Sub StructureUpdateCarriesOldSortAndCodes()
        Using h As New TestHost
            h.Add("BRAccount", "Code", "1000", "Name", "Cash")
            Dim q As Integer = List(h, "Q", "D_ACCOUNT.Code|=|1", "Amount|>|5")
            ' The table is set up in the older layout: a Sort column, with SortNo and Codes
            ' emptied. The LastStrucChange of 37000 is lower than the 39149 used further down.
            h.Server.Connect.ExecuteSQL("ALTER TABLE BQListRow ADD Sort int")
            h.Server.Connect.ExecuteSQL("UPDATE BQListRow SET Sort = 10 * ID, SortNo = NULL, Codes = NULL")
            h.Server.Connect.SetOption(0, "Database", "LastStrucChange", 37000)
            For Each a As String In {"Update_Table", "Update_View"}
                ' Update_Table runs first, then Update_View. After them SortNo holds the old Sort
                ' (10 and 20), Codes holds each row's Argument ("1" and "5"), and the helper table
                ' tmpBQListRow is gone.
                h.Exec("BQListRow", "UpdateTableStruc", 0, "Action", a)
            Next
            Assert.Equal("1", CStr(h.Scalar("SELECT Codes FROM BQListRow WHERE SortNo = 10")))
            Assert.Equal("5", CStr(h.Scalar("SELECT Codes FROM BQListRow WHERE SortNo = 20")))
            Assert.False(SAFServFunctions.ExistsTable(h.Server.Connect, "tmpBQListRow"))
            ' with CodeToID the codes come from the IDs; a newer database is left alone
            h.Server.Connect.SetOption(0, "SAFQuery", "CodeToID", 1)
            h.Exec("BQListRow", "UpdateTableStruc", 0, "Action", "Update_View")
            Assert.Equal("1000", CStr(h.Scalar("SELECT Codes FROM BQListRow WHERE SortNo = 10")))
            h.Server.Connect.SetOption(0, "Database", "LastStrucChange", 39149)
            h.Server.Connect.ExecuteSQL("UPDATE BQListRow SET Codes = NULL")
            ' With the higher LastStrucChange, Update_View leaves the emptied Codes empty.
            h.Exec("BQListRow", "UpdateTableStruc", 0, "Action", "Update_View")
            Assert.Null(h.Scalar("SELECT MAX(Codes) FROM BQListRow"))
        End Using
    End Sub

End Class
