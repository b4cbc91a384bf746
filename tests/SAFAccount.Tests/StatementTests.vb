''' <summary>Financial statements: the definition (BQStatement, BQStatementRow, BQStatmCondition), its computation
''' into BPStatmAmount and the statement report (BPStatement).</summary>
Public Class StatementTests

    ' Accounts 1 Cash 1000, 2 Bank 2000, 3 Sales 4000, 4 Costs 5000; bookings 1 (2024-03-01, doc 101): 100 D1/C3, 40 D2/C3;
    ' 2 (2024-04-10, doc 102): 30 D4/C1; 3 (2023-12-20, doc 103): 10 D1/C3. Ref amounts are half. Statement 1 "PL", rows
    ' 1 text "Income" (level 1), 2 Sales (credit 4000), 3 Costs (debit 5000), 4 Cash (debit 1000, BookingType B), 5 Profit
    ' = Sales - Costs (level 1); rows 2 to 4 at level 2.
    Private Shared Function NewStatement() As TestHost
        Dim h As New TestHost
        ' Accounts receive IDs 1 to 4 in this order, and the booking rows below refer to them by
        ' those numbers.
        For Each a As String In {"1000", "2000", "4000", "5000"}
            h.Add("BRAccount", "Code", a, "Name", "A" & a)
        Next
        h.Add("BBooking", "DealDate", #3/1/2024#, "DocNo", 101)
        h.Add("BBooking", "DealDate", #4/10/2024#, "DocNo", 102)
        h.Add("BBooking", "DealDate", #12/20/2023#, "DocNo", 103)
        ' Each string holds a booking ID, a debit account ID, a credit account ID and an amount.
        For Each b As String In {"1 1 3 100", "1 2 3 40", "2 4 1 30", "3 1 3 10"}
            Dim r() As Integer = b.Split(" "c).Select(AddressOf Integer.Parse).ToArray()
            ' Dividing the Integer by a Decimal yields a Decimal, so 30 becomes exactly 15 in
            ' AmountRef.
            h.Add("BBookingRow", "IDBBooking", r(0), "IDD_ACCOUNT", r(1), "IDC_ACCOUNT", r(2), "Amount", CDec(r(3)), "AmountBase", CDec(r(3)), "AmountRef", r(3) / 2D)
        Next
        h.Add("BQStatement", "Code", "PL", "Name", "Profit")
        h.Add("BQStatementRow", "IDBQStatement", 1, "SortNo", 1, "ReportData", "Header", "Description", "Income", "Level", 1)
        ' Each entry holds a ReportVar, a formula, a BookingType, a condition field and a
        ' condition argument. An empty formula makes a level-2 query row, and a formula makes a
        ' level-1 row.
        For Each line As String In {"Sales||F|C_ACCOUNT.Code|3", "Costs||F|D_ACCOUNT.Code|4", "Cash||B|D_ACCOUNT.Code|1", "Profit|Sales - Costs|F||"}
            Dim r() As String = line.Split("|"c)
            ' The COUNT includes the header row already saved, so Sales gets SortNo 2, Costs 3,
            ' Cash 4 and Profit 5.
            Dim row As ISAFObject = h.Add("BQStatementRow", "IDBQStatement", 1, "SortNo", h.Scalar("SELECT COUNT(*) FROM BQStatementRow") + 1, "ReportVar", r(0), "Description", r(0),
                                          "Formula", r(1), "BookingType", r(2), "QuantField", "Amount", "Level", If(r(1) = "", 2, 1))
            ' Profit has no condition field, so only the three query rows get a condition, keyed
            ' by the ID of the row just saved.
            If r(3) <> "" Then h.Add("BQStatmCondition", "IDBQStatementRow", row.Field("ID"), "Field", r(3), "Condition", "=", "Argument", r(4))
        Next
        Return h
    End Function

    ''' <summary>The user's computed rows of statement 1 in SortNo order, one column as text, e.g. "140;30;70;110".</summary>
    Private Shared Function Column(ByVal h As TestHost, ByVal col As String, Optional ByVal where As String = "ReportData <> 'Header'") As String
        ' The filter is appended as raw SQL. The default skips the header row, and callers pass "1
        ' = 1" to include it.
        Dim rs As ISAFObject = h.Server.InitObject("SELECT " & col & " AS V FROM BPStatmAmount WHERE IDSAFUser = 1 AND IDBQStatement = 1 AND " & where & " ORDER BY SortNo")
        Dim res As New List(Of String)
        Do While Not rs.EOF
            ' The invariant culture keeps decimals and dates independent of the machine culture,
            ' so the expected strings stay stable.
            res.Add(Convert.ToString(rs.Field("V"), Globalization.CultureInfo.InvariantCulture))
            rs.NextRec()
        Loop
        Return String.Join(";", res)
    End Function

    <Fact>
    Public Sub DefineStatementWithRowsAndConditions()
        Using h As New TestHost
            h.Add("BRAccount", "Code", "4000", "Name", "Sales")
            ' SYS_FLAGS is given as 257 (256 + 1), and the test expects the 256 bit dropped and 1
            ' kept after saving.
            Dim st As ISAFObject = h.Add("BQStatement", "Code", "PL", "Name", "Profit", "SYS_FLAGS", 257)
            Assert.NotNull(st)
            ' When no DXCode is given, a save fills it with a GUID.
            Assert.True(Guid.TryParse(CStr(st.Field("DXCode")), Nothing))
            Assert.Equal(1, CInt(st.Field("SYS_FLAGS")))
            Assert.Equal(Today, CDate(st.Field("TS")).Date)
            ' saved again under the register-XML option, DXCode takes the code
            h.Server.Connect.SetOption(0, "GDocument", "UpdateRegisterXML", 1)
            st.Field("Name") = "P&L"
            Assert.True(st.Update())
            Assert.Equal("PL", CStr(h.Scalar("SELECT DXCode FROM BQStatement")))
            ' a taken code is refused and the caller reads why
            Dim dup As ISAFObject = h.Server.NewObject("BQStatement")
            ' The lower-case code collides with "PL", so the uniqueness check ignores case, and
            ' the message quotes the code as entered.
            dup.AddNew() : dup.Field("Code") = "pl"
            Assert.False(dup.Update())
            Assert.Contains("'pl' is already used", CStr(dup.Attributes(ISAFObjectAttributeEnum.saErrorDescription)))
            ' rows opened for the statement are numbered on; a row without DXCode gets a GUID, a given one stays
            Dim rows As ISAFObject = h.Server.InitObject("BQStatementRow", "", "IDBQStatement = 1")
            For Each dx As String In {"", "R2"}
                rows.AddNew() : rows.Field("IDBQStatement") = 1 : rows.Field("DXCode") = dx : rows.Field("SYS_FLAGS") = 256
                Assert.True(rows.Update())
            Next
            ' GetRows returns a two-dimensional Object array, and Cast flattens its single column
            ' into row order.
            Assert.Equal("1,2", String.Join(",", CType(h.Server.InitObject("SELECT SortNo FROM BQStatementRow ORDER BY ID").GetRows(-1, Nothing, "SortNo"), Object(,)).Cast(Of Object)))
            Assert.True(Guid.TryParse(CStr(h.Scalar("SELECT DXCode FROM BQStatementRow WHERE ID = 1")), Nothing))
            Assert.Equal("R2", CStr(h.Scalar("SELECT DXCode FROM BQStatementRow WHERE ID = 2")))
            ' Rows saved with SYS_FLAGS 256 are stored with 0.
            Assert.Equal(0, CInt(h.Scalar("SELECT MAX(SYS_FLAGS) FROM BQStatementRow")))
            ' a condition needs Field and Argument unless it is an operator row or an exists form
            Dim cond As ISAFObject = h.Server.InitObject("BQStatmCondition", "", "IDBQStatementRow = 1")
            ' Both comparison conditions lack an Argument and are refused. CancelUpdate discards
            ' the refused record before the next AddNew.
            For Each c As String In {"=", "Like"}
                cond.AddNew() : cond.Field("IDBQStatementRow") = 1 : cond.Field("Field") = "Amount" : cond.Field("Condition") = c
                Assert.False(cond.Update())
                Assert.Equal("Err_FieldAndArgumentNeeded", CStr(cond.Attributes(ISAFObjectAttributeEnum.saErrorDescription)))
                cond.CancelUpdate()
            Next
            ' Operator, bracket and "Not Exists" rows need no Field or Argument. The condition
            ' text is passed as the assertion message to show which one failed.
            For Each c As String In {"Or", "+-", "(", ")", "Not Exists"}
                cond.AddNew() : cond.Field("IDBQStatementRow") = 1 : cond.Field("Condition") = c
                Assert.True(cond.Update(), c)
            Next
            ' Five conditions were saved before this one, so it gets SortNo 6. Its Argument "1" is
            ' the ID of account 4000, the only account here, which the save writes into Codes.
            cond.AddNew() : cond.Field("IDBQStatementRow") = 1 : cond.Field("Field") = "C_ACCOUNT.Code" : cond.Field("Condition") = "=" : cond.Field("Argument") = "1"
            Assert.True(cond.Update())
            Assert.Equal("4000", CStr(h.Scalar("SELECT Codes FROM BQStatmCondition WHERE SortNo = 6")))
            ' moving: the second row up by Execute, the last condition up by its attribute as a form does
            Dim second As ISAFObject = h.Server.InitObject("BQStatementRow", "", "ID = 2")
            ' MoveRow receives the row object under "OB" and swaps it upward, so row 2 takes
            ' SortNo 1.
            Assert.True(CBool(h.Exec("BQStatementRow", "MoveRow", 0, "OB", second, "Direction", SAFConstants.SOA_MOVE_UP).ParamsValue("Result")))
            Assert.Equal(1, h.Scalar("SELECT SortNo FROM BQStatementRow WHERE ID = 2"))
            cond = h.Server.InitObject("BQStatmCondition", "", "IDBQStatementRow = 1")
            cond.LastRec()
            ' Reading the move-up attribute on the current record moves it, so the last condition
            ' goes from SortNo 6 to 5.
            Assert.True(CBool(cond.Attributes(CType(SAFConstants.SOA_MOVE_UP, ISAFObjectAttributeEnum))))
            Assert.Equal(5, h.Scalar("SELECT SortNo FROM BQStatmCondition WHERE Field = 'C_ACCOUNT.Code'"))
            ' Without an "OB" parameter, MoveRow reports False.
            Assert.False(CBool(h.Exec("BQStatementRow", "MoveRow", 0, "Direction", SAFConstants.SOA_MOVE_UP).ParamsValue("Result")))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteUnlinksFormsOfOtherCompanyTypes()
        Using h As New TestHost
            h.Add("BQStatement", "Code", "A", "Name", "A")
            h.Add("BQStatement", "Code", "B", "Name", "B")
            ' The taxonomy period ends in 2024, which the ValidFrom and ValidTo years below are
            ' measured against.
            h.Server.Connect.ExecuteSQL("INSERT INTO FRTaxonomyPeriod (EndDate) VALUES ('2024-12-31')")
            ' Company type 1 maps to role 10, and type 2 maps to role 20.
            h.Server.Connect.ExecuteSQL("INSERT INTO FRCompanyTypeRel (IDFRCompanyType, IDFRRole) VALUES (1, 10), (2, 20)")
            ' kept (type 1, valid), other type, not yet valid, no longer valid, another statement
            h.Server.Connect.ExecuteSQL("INSERT INTO FRDescription (IDBQStatement, IDFRRole, ValidFrom, ValidTo) VALUES (1, 10, 2020, 0), (1, 20, 2020, 0), (1, 10, 2025, 0), (1, 10, 2020, 2023), (2, 20, 2020, 0)")
            ' COALESCE shows an unlinked (NULL) statement as 0, so each description reads as its
            ' statement ID or 0.
            Dim linked As Func(Of String) = Function() String.Join(",", CType(h.Server.InitObject("SELECT COALESCE(IDBQStatement, 0) AS S FROM FRDescription ORDER BY ID").GetRows(-1, Nothing, "S"), Object(,)).Cast(Of Object))
            Dim st As ISAFObject = h.Server.InitObject("BQStatement", "", "ID = 2")
            ' Without a company type option, deleting statement 2 leaves even its own description
            ' row pointing at 2.
            Assert.True(st.Delete())
            Assert.Equal("1,1,1,1,2", linked()) ' no company type: nothing unlinked
            ' Company type 1 is now set. Deleting statement 1 unlinks its descriptions with
            ' another role, a ValidFrom after 2024 or a ValidTo before it, and keeps the role-10
            ' row valid from 2020.
            h.Server.Connect.SetOption(1, "FRDescription", "FRCompanyType", 1)
            st = h.Server.InitObject("BQStatement", "", "ID = 1")
            Assert.True(st.Delete())
            Assert.Equal("1,0,0,0,2", linked())
            Assert.Equal(0, h.Scalar("SELECT COUNT(*) FROM BQStatement"))
        End Using
    End Sub

    <Fact>
    Public Sub AfterUpdateChecksFormulasAndFillsBudgets()
        Using h As TestHost = NewStatement()
            ' The budget is tied to statement 1, so AfterUpdate has budget rows to fill.
            h.Add("BQBudget", "Code", "B1", "Name", "Budget", "IDBQStatement", 1)
            Dim cb As New TestCallback
            h.Exec("BQStatement", "AfterUpdate", 1, "CallBack", cb)
            Assert.Empty(cb.Messages)
            ' There is one budget row per statement row, and each takes its statement row's SortNo
            ' 1 to 5.
            Assert.Equal("1,2,3,4,5", String.Join(",", CType(h.Server.InitObject("SELECT SortNo FROM BQBudgetRow WHERE IDBQBudget = 1 ORDER BY IDBQStatementRow").GetRows(-1, Nothing, "SortNo"), Object(,)).Cast(Of Object)))
            ' a row moved later: no second budget row, its SortNo follows
            h.Server.Connect.ExecuteSQL("UPDATE BQStatementRow SET SortNo = 9 WHERE ID = 1")
            h.Exec("BQStatement", "AfterUpdate", 1)
            Assert.Equal(9, h.Scalar("SELECT SortNo FROM BQBudgetRow WHERE IDBQStatementRow = 1"))
            Assert.Equal(5, h.Scalar("SELECT COUNT(*) FROM BQBudgetRow"))
            ' an unknown name, a broken formula, a formula row whose ReportVar is not a name: each a message, no budget work
            For Each line As String In {"Profit|Sales - Costz|Error in formula definiton: Profit - Variable not defined: Costz",
                                        "Profit|Sales -|Error in formula definiton: Profit - Expected: expression",
                                        "Net profit|Sales|Incorrect formula name: Net profit"}
                Dim f() As String = line.Split("|"c)
                ' Each pass overwrites row 5 (Profit), so every case starts from the previous
                ' broken state rather than the original formula.
                h.Server.Connect.ExecuteSQL("UPDATE BQStatementRow SET ReportVar = '" & f(0) & "', Formula = '" & f(1) & "' WHERE ID = 5")
                h.Exec("BQStatement", "AfterUpdate", 1, "CallBack", cb)
                Assert.Equal(f(2), cb.Messages.Last())
            Next
            ' Only the three broken cases produced messages. The first clean run and the run
            ' without a callback added none.
            Assert.Equal(3, cb.Messages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MakeQueryComputesTextQueryAndFormulaRows()
        Using h As TestHost = NewStatement()
            ' Only bookings 1 and 2 fall in 2024. Sales = 100 + 40 = 140, Costs = 30, Cash = 100 −
            ' 30 = 70, and Profit = 140 − 30 = 110, while booking 3's 10 is excluded.
            Dim p As ISAFParams = h.Exec("BQStatement", "MakeQuery", 1, "BeginDate", #1/1/2024#, "EndDate", #12/31/2024#)
            Assert.True(CBool(p.ParamsValue("Result")))
            ' Cash is debit minus credit (100 - 30); Profit = Sales - Costs
            Assert.Equal("140;30;70;110", Column(h, "Amount"))
            Assert.Equal("70;15;35;55", Column(h, "AmountRef"))
            ' The query rows are marked Query and the Profit row Formula, while the header is
            ' excluded by the default filter.
            Assert.Equal("Query;Query;Query;Formula", Column(h, "ReportData"))
            Assert.Equal("Income", Column(h, "Description", "ReportData = 'Header'"))
            ' With the header included, level-1 rows advance Level1 and level-2 rows count Level2
            ' beneath the last level-1 row.
            Assert.Equal("1,0;1,1;1,2;1,3;2,0", Column(h, "Level1 || ',' || Level2", "1 = 1"))
            Assert.Equal("Profit = Sales - Costs", Column(h, "SQLQuery", "Name = 'Profit'"))
            ' A query row's SQLQuery is runnable SQL: summing its BAmount over 2024 gives Cash's
            ' 70.
            Assert.Equal(70D, CDec(h.Scalar("SELECT SUM(BAmount) FROM (" & Column(h, "SQLQuery", "Name = 'Cash'") & ") X")))
            ' a run again replaces the user's rows; the reference currency mode swaps base and reference
            h.Exec("BQStatement", "MakeQuery", 1, "BeginDate", #1/1/2024#, "EndDate", #12/31/2024#, "RptCurMode", "REF")
            ' After a second run the count is still 5, so the user's earlier rows were replaced,
            ' not appended to.
            Assert.Equal(5, h.Scalar("SELECT COUNT(*) FROM BPStatmAmount"))
            Assert.Equal("70;15;35;55", Column(h, "AmountBase"))
            ' a broken formula stops it with a message
            h.Server.Connect.ExecuteSQL("UPDATE BQStatementRow SET Formula = 'Sales -' WHERE ID = 5")
            Dim cb As New TestCallback
            ' The failed run leaves Result as Nothing. The message shows the formula wrapped in
            ' Round(..., 2).
            Assert.Null(h.Exec("BQStatement", "MakeQuery", 1, "BeginDate", #1/1/2024#, "EndDate", #12/31/2024#, "CallBack", cb).ParamsValue("Result"))
            Assert.Equal("Error in formula definiton: Profit = Round(Sales -, 2)", cb.Messages.Single()) ' one ": " only
        End Using
    End Sub

    <Fact>
    Public Sub MakeQueryTakesColumnPeriodsAndPeriodFormulas()
        Using h As TestHost = NewStatement()
            ' "PY" starts at the year beginning stretched back one year, so period PY covers the
            ' year before period Y.
            h.Add("BRPeriodBeginning", "Code", "YB", "BeginTime", "YB")
            h.Add("BRPeriodBeginning", "Code", "PY", "BeginTime", "YB", "Stretch", "-1Y")
            h.Add("BRPeriod", "Code", "Y", "Name", "Year", "IDBeginPeriod", 1, "Length", "1Y")
            h.Add("BRPeriod", "Code", "PY", "Name", "Previous year", "IDBeginPeriod", 2, "Length", "1Y")
            ' Column 1 uses period Y, column 2 uses period PY, and column 3 is computed as column
            ' 1 minus column 2.
            h.Server.Connect.ExecuteSQL("UPDATE BQStatement SET IDBRPeriod = 1, IDPeriod2 = 2, PFormula3 = '@1 - @2'")
            h.Exec("BQStatement", "MakeQuery", 1, "EndDate", #6/30/2024#)
            Assert.Equal("140;30;70;110", Column(h, "Amount"))
            ' For the year before 2024 only booking 3 counts: Sales 10, Costs 0, Cash 10 and
            ' Profit 10.
            Assert.Equal("10;0;10;10", Column(h, "Amount2"))
            ' Column 3 is column 1 minus column 2, e.g. Sales 140 − 10 = 130 and Cash 70 − 10 =
            ' 60.
            Assert.Equal("130;30;60;100", Column(h, "Amount3"))
            Assert.Equal("65;15;30;50", Column(h, "Amount3Ref"))
            ' The aggregate runs over all rows, so each row carries the same column-2 range, which
            ' is all of 2023.
            Assert.Equal("2023-01-01 00:00:00;2023-12-31 00:00:00", Column(h, "MIN(BeginDate2) || ';' || MAX(EndDate2)"))
            ' dates given for the columns take the place of the periods
            h.Exec("BQStatement", "MakeQuery", 1, "BeginDate1", #1/1/2024#, "EndDate1", #3/31/2024#, "BeginDate2", #4/1/2024#, "EndDate2", #6/30/2024#)
            Assert.Equal("140;0;100;140", Column(h, "Amount"))
            Assert.Equal("0;30;-30;-30", Column(h, "Amount2"))
            ' a broken period formula, then a period that cannot be computed: each stops it with a message
            Dim cb As New TestCallback
            ' The changes accumulate: in the second run the period formula is still broken, yet
            ' the expected message concerns the period.
            For Each change As String In {"PFormula3 = '@1 -'", "IDBRPeriod = 99"}
                h.Server.Connect.ExecuteSQL("UPDATE BQStatement SET " & change)
                Assert.Null(h.Exec("BQStatement", "MakeQuery", 1, "EndDate", #6/30/2024#, "CallBack", cb).ParamsValue("Result"))
            Next
            ' In the message, "@1" appears rewritten as row_1__col_1.
            Assert.Equal({"Error in formula definiton: row_1__col_3 = Round(row_1__col_1 -, 2)", "Incorrect period ''"}, cb.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub StatementReportRunsItsStatementAndNamesColumns()
        Using h As TestHost = NewStatement()
            ' saving a report needs the accounting module, an end date and an ordered period
            Dim save As Func(Of Object, Object, String) = Function(b, e)
                                                              Dim r As ISAFObject = h.Server.NewObject("BPStatement")
                                                              r.AddNew() : r.Field("IDBQStatement") = 1 : r.Field("BeginDate") = b : r.Field("EndDate") = e : r.Field("BeginDate2") = #1/1/2023# : r.Field("EndDate2") = #12/31/2023#
                                                              Return If(r.Update(), "", CStr(r.Attributes(ISAFObjectAttributeEnum.saErrorDescription)))
                                                          End Function
            Assert.Equal("Mes_AccModuleDisabled", save(#1/1/2024#, #12/31/2024#))
            h.Server.SetLicence(SAFServerAttributeEnum.fmsrvAccModule, True)
            Assert.Equal("EndDateErr_MustHaveAValue", save(#1/1/2024#, Nothing))
            ' A begin date after the end date is refused.
            Assert.Equal("Err_IncorrectPeriod", save(#1/1/2025#, #12/31/2024#))
            Assert.Equal("", save(#1/1/2024#, #12/31/2024#))
            ' PeriodName is an expression evaluated against the report, PeriodName2 is plain text,
            ' and the unparsable PeriodName3 is kept as written.
            h.Server.Connect.ExecuteSQL("UPDATE BQStatement SET PeriodName = '""Year "" & Year(DocData.EndDate)', PeriodName2 = 'Previous year', PeriodName3 = 'Year(' ")
            Dim p As ISAFParams = h.Exec("BPStatement", "MakeReport", 1, "CallBack", New TestCallback)
            ' The report saved above has ID 1, and MakeReport returns it.
            Assert.Equal(1, p.ParamsValue("ReturnID"))
            Assert.Equal("140;30;70;110", Column(h, "Amount"))
            Assert.Equal("10;0;10;10", Column(h, "Amount2"))
            Assert.Equal(5, h.Scalar("SELECT COUNT(*) FROM BPStatmAmount WHERE IDBPStatement = 1"))
            Dim names As ISAFObject = h.Server.InitObject("SELECT AmountName, Amount2Name, Amount3Name, Amount4Name FROM BPStatement")
            Assert.Equal({"Year 2024", "Previous year", "Year(", ""}, {CStr(names.Field("AmountName")), CStr(names.Field("Amount2Name")), CStr(names.Field("Amount3Name")), CStr(names.Field("Amount4Name"))})
            ' its list keeps the bookings of document 101: Cash has no credit side then
            h.Add("BQList", "Code", "D101", "Name", "Doc 101")
            ' The list keeps only document 101, i.e. booking 1: Sales 140, Costs 0, Cash 100 and
            ' Profit 140.
            h.Server.Connect.ExecuteSQL("INSERT INTO BQListRow (IDBQList, SortNo, Field, Condition, Argument) VALUES (1, 1, 'BBooking.DocNo', '=', '101')")
            h.Server.Connect.ExecuteSQL("UPDATE BPStatement SET IDBQList = 1")
            h.Exec("BPStatement", "MakeReport", 1)
            Assert.Equal("140;0;100;140", Column(h, "Amount"))
            ' switching: rows counted in base amounts (QuantField not Amount) show the reference amount
            h.Server.Connect.ExecuteSQL("UPDATE BQStatementRow SET QuantField = 'AmountBase' WHERE ID = 2")
            h.Exec("BPStatement", "MakeReport", 1)
            h.Exec("BPStatement", "SwitchBaseRefFields", 1, "RptCurMode", "REF")
            ' After the REF switch AmountBase shows the reference amounts: Sales 140 / 2 = 70,
            ' Cash 100 / 2 = 50.
            Assert.Equal("70;0;50;70", Column(h, "AmountBase"))
            ' Only Sales, whose QuantField is AmountBase, shows its reference amount of 70 in
            ' Amount.
            Assert.Equal("70;0;100;140", Column(h, "Amount"))
            h.Exec("BPStatement", "SwitchBaseRefFields", 1)
            Assert.Equal("140;0;100;140", Column(h, "AmountBase"))
            ' switching a second report of the statement leaves the first one's rows
            Assert.Equal("", save(#1/1/2024#, #12/31/2024#))
            h.Exec("BPStatement", "SwitchBaseRefFields", 2, "RptCurMode", "REF")
            ' Column does not filter by report, so these are report 1's rows, still in base
            ' amounts.
            Assert.Equal("140;0;100;140", Column(h, "AmountBase"))
            ' without an end date the report says so and computes nothing
            h.Server.Connect.ExecuteSQL("UPDATE BPStatement SET EndDate = NULL")
            Dim cb As New TestCallback
            Assert.Null(h.Exec("BPStatement", "MakeReport", 1, "CallBack", cb).ParamsValue("Result"))
            Assert.Equal("EndDateErr_MustHaveAValue", cb.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub StructureUpdatesOnAnOldDatabase()
        Using h As New TestHost
            h.Add("BRAccount", "Code", "1000", "Name", "Cash")
            h.Add("BQStatement", "Code", "A", "Name", "A")
            ' The first row has an empty BookingType and no DXCode. The second uses "DB" and keeps
            ' DXCode "keep".
            h.Server.Connect.ExecuteSQL("INSERT INTO BQStatementRow (IDBQStatement, SortNo, BookingType, AmountMultiplier, DXCode) VALUES (1, 1, '', 5, NULL), (1, 2, 'DB', 3, 'keep')")
            h.Server.Connect.ExecuteSQL("INSERT INTO BQStatmCondition (IDBQStatementRow, SortNo, Field, Condition, Argument) VALUES (1, 1, 'BRAccount.Code', '=', '1'), (2, 1, 'Account', '=', '5'), (1, 2, 'DocNo', '=', '7'), (2, 2, 'D_ACCOUNT.Code', '=', '1')")
            ' A LastStrucChange of 37000 marks the database as old enough for the conversions
            ' below.
            h.Server.Connect.SetOption(0, "Database", "LastStrucChange", 37000)
            Assert.True(CBool(h.Exec("BQStatement", "UpdateTableStruc", 0, "Action", "Update_Table").ParamsValue("Result")))
            ' Old field names are rewritten: "BRAccount.Code" becomes "D_Account.Code", "Account"
            ' becomes "D_Account" and "DocNo" becomes "BBOOKING.DocNo". "D_ACCOUNT.Code" is
            ' already current and stays as it is.
            Assert.Equal("D_Account.Code,D_Account,BBOOKING.DocNo,D_ACCOUNT.Code", String.Join(",", CType(h.Server.InitObject("SELECT Field FROM BQStatmCondition ORDER BY ID").GetRows(-1, Nothing, "Field"), Object(,)).Cast(Of Object)))
            ' An empty BookingType becomes "F" and "DB" becomes "B".
            Assert.Equal("F,B", String.Join(",", CType(h.Server.InitObject("SELECT BookingType FROM BQStatementRow ORDER BY ID").GetRows(-1, Nothing, "BookingType"), Object(,)).Cast(Of Object)))
            For Each t As String In {"BQStatementRow", "BQStatmCondition", "BPStatmAmount"}
                Assert.True(CBool(h.Exec(t, "UpdateTableStruc", 0, "Action", "Update_View").ParamsValue("Result")), t)
            Next
            ' Both multipliers, 5 and 3, are reset to 1.
            Assert.Equal(2, h.Scalar("SELECT COUNT(*) FROM BQStatementRow WHERE AmountMultiplier = 1"))
            Assert.True(Guid.TryParse(CStr(h.Scalar("SELECT DXCode FROM BQStatementRow WHERE ID = 1")), Nothing))
            Assert.Equal("keep", CStr(h.Scalar("SELECT DXCode FROM BQStatementRow WHERE ID = 2")))
            ' With CodeToID off, Codes takes the Argument "1" as it stands.
            Assert.Equal("1", CStr(h.Scalar("SELECT Codes FROM BQStatmCondition WHERE ID = 4")))
            ' with CodeToID the codes come from the IDs; a newer database is left alone
            h.Server.Connect.SetOption(0, "SAFQuery", "CodeToID", 1)
            h.Exec("BQStatmCondition", "UpdateTableStruc", 0, "Action", "Update_View")
            ' With CodeToID on, Argument "1" is read as account ID 1, whose code is 1000.
            Assert.Equal("1000", CStr(h.Scalar("SELECT Codes FROM BQStatmCondition WHERE ID = 4")))
            ' At 39233 the database counts as current, so the multipliers of 2 and the NULL Codes
            ' survive the view updates.
            h.Server.Connect.SetOption(0, "Database", "LastStrucChange", 39233)
            h.Server.Connect.ExecuteSQL("UPDATE BQStatementRow SET AmountMultiplier = 2")
            h.Server.Connect.ExecuteSQL("UPDATE BQStatmCondition SET Codes = NULL")
            For Each t As String In {"BQStatementRow", "BQStatmCondition", "BPStatmAmount"}
                h.Exec(t, "UpdateTableStruc", 0, "Action", "Update_View")
            Next
            Assert.Equal(2, h.Scalar("SELECT COUNT(*) FROM BQStatementRow WHERE AmountMultiplier = 2"))
            Assert.Null(h.Scalar("SELECT MAX(Codes) FROM BQStatmCondition"))
        End Using
    End Sub

End Class
