''' <summary>Budgets: BQBudget with its rows BQBudgetRow, formulas, the budget query, the report BPBudget.</summary>
Public Class BudgetTests

    Private Shared Sub Sql(ByVal h As TestHost, ByVal text As String)
        h.Server.Connect.Run(text)
    End Sub

    ''' <summary>Columns of the rows of a SELECT, "|" between columns and ";" between rows (numbers invariant, NULL empty).</summary>
    Private Shared Function Rows(ByVal h As TestHost, ByVal sel As String) As String
        ' Passing a SELECT text alone to InitObject yields a record set, read with EOF and
        ' NextRec.
        Dim r As SAFRecord = CType(h.Server.InitObject(sel), SAFRecord)
        Dim res As New List(Of String)
        Do While Not r.EOF
            ' The invariant culture writes decimals with a point, and a null field becomes an
            ' empty string. For example, the row 150, 420, 120 becomes "150|420|120", and an
            ' all-null row becomes "||".
            res.Add(String.Join("|", r.ColumnNames().Select(Function(c) Convert.ToString(r.Field(c), Globalization.CultureInfo.InvariantCulture))))
            r.NextRec()
        Loop
        Return String.Join(";", res)
    End Function

    ' Accounts 1 Cash, 2 Sales, 3 Costs; January: sales 100 (ref 50), costs 30 (ref 15); February: sales 200 (ref 100),
    ' costs 50 (ref 25). Statement 1: Sales (level 1, credit account 2), Costs (level 2, debit account 3), Profit =
    ' Sales - Costs (level 1). Budget 1 on it with the windows January and February; rows Sales 120/210, Costs 40/60,
    ' Profit empty.
    Private Shared Function NewBudget() As TestHost
        Dim h As New TestHost
        For Each c As String In {"1000", "4000", "5000"}
            ' Accounts get IDs 1 to 3 in this order. The bookings, statement rows and budget rows
            ' below refer to them by these IDs.
            h.Add("BRAccount", "Code", c, "Name", "A" & c)
        Next
        h.Add("BBooking", "DealDate", #1/10/2024#, "DocNo", 1)
        h.Add("BBooking", "DealDate", #2/10/2024#, "DocNo", 2)
        h.Add("BBookingRow", "IDBBooking", 1, "IDD_ACCOUNT", 1, "IDC_ACCOUNT", 2, "Amount", 100D, "AmountBase", 100D, "AmountRef", 50D)
        h.Add("BBookingRow", "IDBBooking", 1, "IDD_ACCOUNT", 3, "IDC_ACCOUNT", 1, "Amount", 30D, "AmountBase", 30D, "AmountRef", 15D)
        h.Add("BBookingRow", "IDBBooking", 2, "IDD_ACCOUNT", 1, "IDC_ACCOUNT", 2, "Amount", 200D, "AmountBase", 200D, "AmountRef", 100D)
        h.Add("BBookingRow", "IDBBooking", 2, "IDD_ACCOUNT", 3, "IDC_ACCOUNT", 1, "Amount", 50D, "AmountBase", 50D, "AmountRef", 25D)
        h.Add("BQStatement", "Code", "ST", "Name", "Result")
        h.Add("BQStatementRow", "IDBQStatement", 1, "SortNo", 1, "Level", 1, "ReportVar", "Sales", "Description", "Sales")
        h.Add("BQStatementRow", "IDBQStatement", 1, "SortNo", 2, "Level", 2, "ReportVar", "Costs", "Description", "Costs")
        h.Add("BQStatementRow", "IDBQStatement", 1, "SortNo", 3, "Level", 1, "ReportVar", "Profit", "Formula", "Sales - Costs", "Description", "Profit")
        ' The conditions belong to statement rows 1 (Sales) and 2 (Costs). Profit has none and is
        ' computed from its formula.
        Sql(h, "INSERT INTO BQStatmCondition (IDBQStatementRow, SortNo, Field, Condition, Argument) VALUES (1, 1, 'C_ACCOUNT.Code', '=', '2'), (2, 1, 'D_ACCOUNT.Code', '=', '3')")
        ' 2024 is a leap year, so the February window ends on the 29th.
        h.Add("BQBudget", "Code", "B24", "Name", "Budget 2024", "IDBQStatement", 1, "B1Begin", #1/1/2024#, "B1End", #1/31/2024#, "B2Begin", #2/1/2024#, "B2End", #2/29/2024#)
        h.Add("BQBudgetRow", "IDBQBudget", 1, "IDBQStatementRow", 1, "SortNo", 1, "B1Amount", 120.0, "B2Amount", 210.0)
        h.Add("BQBudgetRow", "IDBQBudget", 1, "IDBQStatementRow", 2, "SortNo", 2, "B1Amount", 40.0, "B2Amount", 60.0)
        ' The Profit row carries no budget amounts.
        h.Add("BQBudgetRow", "IDBQBudget", 1, "IDBQStatementRow", 3, "SortNo", 3)
        Return h
    End Function

    <Fact>
    Public Sub DefineBudgetWithRowsAndAfterUpdate()
        Using h As TestHost = NewBudget()
            ' Update: a DXCode is made when empty, a given one kept; bit 256 of SYS_FLAGS is cleared; TS set
            Dim b As ISAFObject = h.Add("BQBudget", "Code", "B25", "IDBQStatement", 1, "SYS_FLAGS", 257, "DXCode", "MINE")
            Assert.NotNull(b)
            Assert.Equal("MINE|1", Rows(h, "SELECT DXCode, SYS_FLAGS FROM BQBudget WHERE Code = 'B25'"))
            Assert.NotNull(h.Scalar("SELECT TS FROM BQBudget WHERE Code = 'B25'"))
            ' NewBudget's budget got no DXCode, yet one is stored after saving.
            Assert.NotEqual("", CStr(h.Scalar("SELECT DXCode FROM BQBudget WHERE ID = 1")))
            h.Server.Connect.SetOption(0, "GDocument", "UpdateRegisterXML", True)
            h.Add("BQBudget", "Code", "B26", "IDBQStatement", 1, "DXCode", "OTHER")
            ' With UpdateRegisterXML on, the given DXCode OTHER is replaced by the Code B26.
            Assert.Equal("B26", Rows(h, "SELECT DXCode FROM BQBudget WHERE Code = 'B26'"))
            ' rows come sorted by SortNo
            Dim r As ISAFObject = h.Server.InitObject("BQBudgetRow", "", "IDBQBudget = 1")
            Assert.Equal(3, r.Count) : Assert.Equal(120.0, CDbl(r.Field("B1Amount")))
            Assert.Equal("Sales", CStr(r.Field("BQStatementRow.ReportVar")))
            ' AfterUpdate: reference amounts at the rate of each window's end (the other months at today's rate)
            h.Server.Connect.SetOption(0, "GRCurrency", "BaseCurrency", 1)
            h.Server.Connect.SetOption(0, "GRCurrency", "RefCurrency", 2)
            Sql(h, "INSERT INTO GRCurrency (Code) VALUES ('EUR'), ('USD')")
            ' Currency 2 is the reference currency. It has rate 0.8 from January 15 and 0.5 from
            ' February 10.
            Sql(h, "INSERT INTO GRCurrencyRate (IDGRCurrency, Rate, RateDate) VALUES (2, 0.8, '2024-01-15'), (2, 0.5, '2024-02-10')")
            ' A row of budget 2, used to show that AfterUpdate touches only the budget whose ID it
            ' gets.
            h.Add("BQBudgetRow", "IDBQBudget", 2, "IDBQStatementRow", 1, "B1Amount", 8.0)
            Dim p As ISAFParams = h.Exec("BQBudget", "AfterUpdate", 1)
            Assert.Equal(1, p.ParamsValue("ReturnID"))
            ' Amounts are divided by the rate at each window's end: 120/0.8 = 150 and 40/0.8 = 50
            ' for January, 210/0.5 = 420 and 60/0.5 = 120 for February. The Profit row stays
            ' empty.
            Assert.Equal("150|420|120;50|120|40;||", Rows(h, "SELECT B1AmountRef, B2AmountRef, B1Amount FROM BQBudgetRow WHERE IDBQBudget = 1 ORDER BY ID"))
            Assert.Null(h.Scalar("SELECT B1AmountRef FROM BQBudgetRow WHERE IDBQBudget = 2"))
            ' without an ID nothing is computed
            h.Exec("BQBudget", "AfterUpdate", 0)
            Assert.Null(h.Scalar("SELECT B1AmountRef FROM BQBudgetRow WHERE IDBQBudget = 2"))
            ' deleting a row deletes its report rows, no others
            Sql(h, "INSERT INTO BPBudgetRow (IDBPBudget, IDSAFUser, IDBQBudgetRow) VALUES (1, 1, 1), (1, 1, 2), (2, 1, 2)")
            r = h.Server.InitObject("BQBudgetRow", "", "ID = 2")
            Assert.True(r.Delete())
            ' Report rows pointing at budget row 2 go in both reports, and the one for row 1
            ' stays.
            Assert.Equal("1", Rows(h, "SELECT IDBQBudgetRow FROM BPBudgetRow"))
            Assert.Equal(0, h.Scalar("SELECT COUNT(*) FROM BQBudgetRow WHERE ID = 2"))
        End Using
    End Sub

    <Fact>
    Public Sub CalculateFormulaWritesFormulaRows()
        Using h As TestHost = NewBudget()
            ' Sales gets a reference amount of 60.5 and a B12 amount of -4. Costs has neither, so
            ' these count as 0 in the formulas.
            Sql(h, "UPDATE BQBudgetRow SET B1AmountRef = 60.5, B12Amount = -4 WHERE ID = 1")
            ' A fourth formula row uses Profit, itself a formula, so formulas can build on
            ' computed rows.
            h.Add("BQStatementRow", "IDBQStatement", 1, "SortNo", 4, "Level", 1, "ReportVar", "Margin", "Formula", "Round(Profit / Sales * 100, 1)")
            h.Add("BQBudgetRow", "IDBQBudget", 1, "IDBQStatementRow", 4, "SortNo", 4, "B1Amount", 5.0)
            Dim p As ISAFParams = h.Exec("BQBudget", "CalculateFormula", 1)
            Assert.True(CBool(p.ParamsValue("Result")))
            ' Profit is 120-40 = 80, 210-60 = 150, 60.5-0 = 60.5 and -4-0 = -4. Margin is
            ' Round(80/120*100, 1) = 66.7 and Round(150/210*100, 1) = 71.4, while 60.5/60.5 and
            ' -4/-4 both give 100. The stored 5 is overwritten.
            Assert.Equal("80|150|60.5|-4;66.7|71.4|100|100", Rows(h, "SELECT B1Amount, B2Amount, B1AmountRef, B12Amount FROM BQBudgetRow WHERE ID IN (3, 4) ORDER BY ID"))
            ' an unknown name is a parse error: its message, nothing written
            Sql(h, "UPDATE BQStatementRow SET Formula = 'Sales - Cost' WHERE ID = 3")
            Dim cb As New TestCallback
            p = h.Exec("BQBudget", "CalculateFormula", 1, "CallBack", cb)
            Assert.Null(p.ParamsValue("Result"))
            Assert.Equal("Parse error", cb.Messages.Single())
            ' After the parse error, row 3 keeps the values from the earlier run.
            Assert.Equal("80|150", Rows(h, "SELECT B1Amount, B2Amount FROM BQBudgetRow WHERE ID = 3"))
        End Using
    End Sub

    <Fact>
    Public Sub BudgetQueryNeedsBudgetOrStatementLicence()
        Using h As TestHost = NewBudget()
            Sql(h, "INSERT INTO BPBudgetRow (IDBPBudget, IDSAFUser) VALUES (1, 1)")
            Dim cb As New TestCallback
            ' Without a budget or statement licence, Result stays unset and the callback gets one
            ' message.
            Assert.Null(h.Exec("BQBudget", "MakeQuery", 1, "IDBPBudget", 1, "CallBack", cb).ParamsValue("Result"))
            Assert.Equal("Budgeting not allowed by license", cb.Messages.Single())
            Assert.Null(h.Exec("BQBudget", "MakeQuery", 1, "IDBPBudget", 1).ParamsValue("Result"))
            ' The refused run leaves the report's existing row in place.
            Assert.Equal(1, h.Scalar("SELECT COUNT(*) FROM BPBudgetRow"))
            h.Server.SetLicence(SAFServerAttributeEnum.SAFServerAttributeStatm, True)
            Assert.True(CBool(h.Exec("BQBudget", "MakeQuery", 1, "IDBPBudget", 1).ParamsValue("Result")))
            ' Once the statement licence is on, report 1's old row is replaced by the three
            ' statement rows.
            Assert.Equal(3, h.Scalar("SELECT COUNT(*) FROM BPBudgetRow"))
        End Using
    End Sub

    <Fact>
    Public Sub BudgetQueryFillsAmountsLevelsAndActuals()
        Using h As TestHost = NewBudget()
            h.Server.SetLicence(SAFServerAttributeEnum.SAFServerAttributeBudget, True)
            Const Cols As String = "SELECT IDBQBudgetRow, Level1, Level2, B1Amount, B2Amount, B1FAmount, B1FAmountRef, B2FAmount FROM BPBudgetRow WHERE IDBPBudget = "
            Dim p As ISAFParams = h.Exec("BQBudget", "MakeQuery", 1, "IDBPBudget", 5)
            Assert.True(CBool(p.ParamsValue("Result")))
            ' Sales and Costs are actuals for January (100 and 30, ref 50 and 15) and February
            ' (200 and 50). Level1 counts level-1 rows, and Level2 counts level-2 rows under them.
            ' Profit has no budget and gets actuals of 100-30 = 70, 50-15 = 35 and 200-50 = 150.
            Assert.Equal("1|1|0|120|210|100|50|200;2|1|1|40|60|30|15|50;3|2|0|||70|35|150", Rows(h, Cols & "5 ORDER BY SortNo"))
            ' a run again replaces the report's rows, and leaves other reports' rows alone
            Sql(h, "INSERT INTO BPBudgetRow (IDBPBudget, IDSAFUser) VALUES (1, 1)")
            h.Exec("BQBudget", "MakeQuery", 1, "IDBPBudget", 5)
            ' Report 1 keeps its one row and report 5 has three.
            Assert.Equal("1|3", Rows(h, "SELECT COUNT(*) FROM BPBudgetRow WHERE IDBPBudget IN (1, 5) GROUP BY IDBPBudget ORDER BY IDBPBudget").Replace(";", "|"))
            ' the budget's list and the caller's filter narrow the actuals; REF swaps base and reference amounts
            h.Add("BQList", "Code", "BIG", "Name", "Big")
            Sql(h, "INSERT INTO BQListRow (IDBQList, SortNo, Field, Condition, Argument) VALUES (1, 1, 'Amount', '>', '40')")
            Sql(h, "UPDATE BQBudget SET IDBQList = 1")
            h.Exec("BQBudget", "MakeQuery", 1, "IDBPBudget", 5, "Filter", "<ROW_ALIAS>.Amount < 150", "RptCurMode", "REF")
            ' Amount > 40 and Amount < 150 leave only January sales (100) and February costs (50).
            ' With REF, B1FAmount shows the reference amounts (50 and 0) and B1FAmountRef shows
            ' the base amounts. Profit is 50-0 = 50, 100-0 = 100 and 0-25 = -25.
            Assert.Equal("1|1|0|||50|100|0;2|1|1|||0|0|25;3|2|0|||50|100|-25", Rows(h, Cols & "5 ORDER BY SortNo"))
            ' REF also moves the budget amounts into the reference columns.
            Assert.Equal("120|40|", Rows(h, "SELECT B1AmountRef FROM BPBudgetRow WHERE IDBPBudget = 5 ORDER BY SortNo").Replace(";", "|"))
            ' without windows the first column runs to the end date
            Sql(h, "UPDATE BQBudget SET IDBQList = NULL, B1Begin = NULL, B1End = NULL, B2Begin = NULL, B2End = NULL")
            h.Exec("BQBudget", "MakeQuery", 1, "IDBPBudget", 5, "EndDate", #1/31/2024#)
            ' Without windows, the first column sums all bookings up to January 31: 100, 30 and
            ' 100-30 = 70.
            Assert.Equal("100;30;70", Rows(h, "SELECT B1FAmount FROM BPBudgetRow WHERE IDBPBudget = 5 ORDER BY SortNo"))
        End Using
    End Sub

    <Fact>
    Public Sub BudgetReportRunsTheQueryAndSwitchesAmounts()
        Using h As TestHost = NewBudget()
            h.Add("BPBudget", "IDBQBudget", 1, "EndDate", #12/31/2024#)
            ' Report 2 names list 1, which does not exist yet.
            Assert.NotNull(h.Add("BPBudget", "IDBQBudget", 1, "EndDate", #12/31/2024#, "IDBQList", 1))
            Dim p As ISAFParams = h.Exec("BPBudget", "MakeReport", 1)
            ' Without a budget licence, no ReturnID is set at all.
            Assert.Null(p.ParamsValue("Result")) : Assert.False(p.Exists("ReturnID"))
            h.Server.SetLicence(SAFServerAttributeEnum.SAFServerAttributeBudget, True)
            p = h.Exec("BPBudget", "MakeReport", 1)
            Assert.True(CBool(p.ParamsValue("Result"))) : Assert.Equal(1, p.ParamsValue("ReturnID"))
            ' report 2 filters by its list; running it keeps report 1's rows
            h.Add("BQList", "Code", "BIG", "Name", "Big")
            Sql(h, "INSERT INTO BQListRow (IDBQList, SortNo, Field, Condition, Argument) VALUES (1, 1, 'Amount', '>', '40')")
            Assert.Equal(2, h.Exec("BPBudget", "MakeReport", 2).ParamsValue("ReturnID"))
            Assert.Equal("100|30|70", Rows(h, "SELECT B1FAmount FROM BPBudgetRow WHERE IDBPBudget = 1 ORDER BY SortNo").Replace(";", "|"))
            ' With the list in place, Amount > 40 keeps sales 100 and drops costs 30, so profit is
            ' 100.
            Assert.Equal("100|0|100", Rows(h, "SELECT B1FAmount FROM BPBudgetRow WHERE IDBPBudget = 2 ORDER BY SortNo").Replace(";", "|"))
            ' switching to the reference amounts and back, for this report only; a second REF does not switch again
            h.Exec("BPBudget", "SwitchBaseRefFields", 1, "RptCurMode", "REF")
            h.Exec("BPBudget", "SwitchBaseRefFields", 1, "RptCurMode", "REF")
            ' The second REF leaves the switched values as they are: budget 120 and actual 100 sit
            ' in the reference columns, and the reference actual 50 is in B1FAmount.
            Assert.Equal("|120|50|100", Rows(h, "SELECT B1Amount, B1AmountRef, B1FAmount, B1FAmountRef FROM BPBudgetRow WHERE IDBPBudget = 1 AND SortNo = 1"))
            Assert.Equal("120|", Rows(h, "SELECT B1Amount, B1AmountRef FROM BPBudgetRow WHERE IDBPBudget = 2 AND SortNo = 1"))
            h.Exec("BPBudget", "SwitchBaseRefFields", 1, "RptCurMode", "BASE")
            ' BASE moves the values back to the base columns.
            Assert.Equal("120||100|50", Rows(h, "SELECT B1Amount, B1AmountRef, B1FAmount, B1FAmountRef FROM BPBudgetRow WHERE IDBPBudget = 1 AND SortNo = 1"))
            ' the report's CurrencyMode is used when no RptCurMode is given
            Sql(h, "UPDATE BPBudget SET CurrencyMode = 'REF' WHERE ID = 2")
            Assert.Equal(2, h.Exec("BPBudget", "MakeReport", 2).ParamsValue("ReturnID"))
            Assert.Equal("|120|50|100", Rows(h, "SELECT B1Amount, B1AmountRef, B1FAmount, B1FAmountRef FROM BPBudgetRow WHERE IDBPBudget = 2 AND SortNo = 1"))
            ' a missing report gives no result
            Assert.Null(h.Exec("BPBudget", "MakeReport", 9).ParamsValue("Result"))
        End Using
    End Sub
End Class
