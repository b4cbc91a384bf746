''' <summary>Balance, general ledger and daybook reports (BPBalance, BPGLedger, BPDaybook, their rows and views) on bookings made here.</summary>
Public Class ReportTests

    ''' <summary>Accounts 1 Cash 100 (A), 2 Bank 200 (A), 3 Revenue 300 (L), 4 Clearing 400 (B); category K1 "Liquid" on Cash and Bank;
    ''' projects 1, 2; bookings (ref = half the amount):
    '''   doc 1  2024-01-10  Cash/Revenue 100
    '''   doc 2  2024-02-15  Bank/Cash 30 (qty 3); Clearing/Revenue 20 (debit project 1, credit project 2)
    '''   doc 3  2024-03-20  Revenue/Clearing 50</summary>
    Private Shared Function Journal(ByVal licensed As Boolean) As TestHost
        Dim h As New TestHost
        If licensed Then Licence(h)
        For Each a As String In {"100 A", "200 A", "300 L", "400 B"}
            h.Add("BRAccount", "Code", a.Split(" "c)(0), "Name", "Account " & a, "Type", a.Split(" "c)(1))
        Next
        h.Server.Connect.Run("INSERT INTO GRProject (Code, Name) VALUES ('P1','One'), ('P2','Two'); INSERT INTO BRAccountCat (Code, Name, Category) VALUES ('K1','Liquid','Cash and bank'); INSERT INTO BRAccountCatRel (IDBRAccountCat, IDBRAccount) VALUES (1,1), (1,2); INSERT INTO BRAccountingYear (AccYearBegin) VALUES ('2024-01-01 00:00:00')")
        Book(h, 1, #1/10/2024#, {1, 3, 100})
        Book(h, 2, #2/15/2024#, {2, 1, 30, "Quantity", 3}, {4, 3, 20, "IDD_GRProject", 1, "IDC_GRProject", 2})
        Book(h, 3, #3/20/2024#, {3, 4, 50})
        Return h
    End Function

    Private Shared Sub Licence(ByVal h As TestHost)
        h.Server.SetLicence(SAFServerAttributeEnum.saAccountModule, True)
        h.Server.SetLicence(SAFServerAttributeEnum.attrAccountingModuleEnabled, True)
    End Sub

    ''' <summary>A booking in currency 1 (or "IDGRCurrency"/"ClosingEntry" in head); each row {debit, credit, amount, field, value ...}.</summary>
    Private Shared Sub Book(ByVal h As TestHost, ByVal docNo As Integer, ByVal dealDate As Date, ByVal ParamArray rows()() As Object)
        Book(h, docNo, dealDate, {}, rows)
    End Sub

    Private Shared Sub Book(ByVal h As TestHost, ByVal docNo As Integer, ByVal dealDate As Date, ByVal head() As Object, ByVal rows()() As Object)
        Dim b As New Dictionary(Of String, Object) From {{"DocNo", docNo}, {"DealDate", dealDate}, {"IDGRCurrency", 1}, {"ClosingEntry", False}}
        For i As Integer = 0 To head.Length - 1 Step 2 : b(CStr(head(i))) = head(i + 1) : Next
        h.Server.Connect.Run(Insert("BBooking", b), Params(b))
        Dim id As Object = h.Scalar("SELECT MAX(ID) FROM BBooking")
        For Each r As Object() In rows
            Dim f As New Dictionary(Of String, Object) From {{"IDBBooking", id}, {"IDD_Account", r(0)}, {"IDC_Account", r(1)}, {"Amount", r(2)}, {"AmountBase", r(2)}, {"AmountRef", r(2) / 2}}
            For i As Integer = 3 To r.Length - 1 Step 2 : f(CStr(r(i))) = r(i + 1) : Next
            h.Server.Connect.Run(Insert("BBookingRow", f), Params(f))
        Next
    End Sub

    Private Shared Function Insert(ByVal table As String, ByVal f As Dictionary(Of String, Object)) As String
        Return "INSERT INTO " & table & " (" & String.Join(",", f.Keys) & ") VALUES (" & String.Join(",", f.Keys.Select(Function(k) "@" & k)) & ")"
    End Function

    Private Shared Function Params(ByVal f As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Return f.ToDictionary(Function(kv) "@" & kv.Key, Function(kv) kv.Value)
    End Function

    ''' <summary>Relates an account to account type 1 (made when missing), every Req flag False but those named.</summary>
    Private Shared Sub Rel(ByVal h As TestHost, ByVal account As Integer, ByVal type As String, ByVal ParamArray reqs() As String)
        If h.Scalar("SELECT ID FROM BRAccountType") Is Nothing Then h.Add("BRAccountType", "Code", "T1", "Name", "By currency")
        Dim r As ISAFObject = h.Server.NewObject("BRAccountTypeRel")
        r.AddNew()
        For Each f As ISAFField In r.Fields
            If f.Name.StartsWith("REQ") Then r.Field(f.Name) = reqs.Contains(f.Name.Substring(3), StringComparer.OrdinalIgnoreCase)
        Next
        r.Field("IDBRAccountType") = 1 : r.Field("IDBRAccount") = account : r.Field("Type") = type
        Assert.True(r.Update())
    End Sub

    ''' <summary>The rows of a SELECT, values blank-separated, rows "; "-separated ("-" for NULL).</summary>
    Private Shared Function Rows(ByVal h As TestHost, ByVal sql As String) As String
        Dim r As SAFRecord = CType(h.Server.InitObject(sql), SAFRecord)
        Dim res As New List(Of String)
        While Not r.EOF
            res.Add(String.Join(" ", r.ColumnNames().Select(Function(c) If(r.Field(c) Is Nothing, "-", Convert.ToString(r.Field(c), Globalization.CultureInfo.InvariantCulture)))))
            r.NextRec()
        End While
        Return String.Join("; ", res)
    End Function

    Private Shared Function Report(ByVal h As TestHost, ByVal type As String, ByVal ParamArray fields() As Object) As Integer
        Dim d As ISAFObject = h.Add(type, fields)
        Assert.NotNull(d)
        Dim id As Integer = CInt(d.Field("ID"))
        Dim p As ISAFParams = h.Exec(type, "MakeReport", id)
        Assert.True(CBool(p.ParamsValue("Result")))
        Assert.Equal(id, CInt(p.ParamsValue("ReturnID")))
        Return id
    End Function

    Private Const BalanceCols As String = "SELECT IDBRAccount, DebitAmount, DebitAmountBase, DebitAmountRef, CreditAmount, CreditAmountBase, CreditAmountRef FROM BPBalanceRow WHERE IDBPBalance="

    Private Shared Function ErrorOf(ByVal o As ISAFObject) As String
        Return CStr(o.Attributes(ISAFObjectAttributeEnum.SAFLastErrorDescription))
    End Function

    ' ---- saving a definition, AfterUpdate ----------------------------------------------------------

    <Fact>
    Public Sub DefinitionsSaveBehindTheLicenceAndKeepIDsAndCodesInStep()
        Using h As TestHost = Journal(False)
            Dim bal As ISAFObject = h.Server.NewObject("BPBalance")
            bal.AddNew() : bal.Field("EndDate") = #2/29/2024#
            Dim gl As ISAFObject = h.Server.NewObject("BPGLedger")
            gl.AddNew() : gl.Field("BeginDate") = #3/1/2024# : gl.Field("EndDate") = #2/29/2024#
            Assert.False(bal.Update()) : Assert.Equal("Mes_AccModuleDisabled", ErrorOf(bal))
            Assert.False(gl.Update()) : Assert.Equal("Mes_AccModuleDisabled", ErrorOf(gl))
            ' the daybook has no licence check; Update turns the codes typed (CUSE on) into the ID list
            h.Add("BPDaybook", "EndDate", #2/29/2024#, "AccountCUse", True, "AccountCodes", "100,300")
            Assert.Equal("1,3", CStr(h.Scalar("SELECT AccountIDs FROM BPDaybook")))
            Licence(h)
            Assert.False(gl.Update()) : Assert.Equal("Err_IncorrectPeriod", ErrorOf(gl))
            bal.Field("EndDate") = Nothing
            Assert.False(bal.Update()) : Assert.Equal("EndDateErr_MustHaveAValue", ErrorOf(bal))
            bal.Field("EndDate") = #2/29/2024# : bal.Field("AccountIDs") = "2,4"
            Assert.True(bal.Update())
            ' AfterUpdate fills the codes from the ID lists
            Dim p As ISAFParams = h.Exec("BPBalance", "AfterUpdate", CInt(bal.Field("ID")))
            Assert.Equal(CInt(bal.Field("ID")), CInt(p.ParamsValue("ReturnID")))
            Assert.Equal("200,400", CStr(h.Scalar("SELECT AccountCodes FROM BPBalance")))
            Assert.False(h.Exec("BPGLedger", "AfterUpdate", 99).Exists("ReturnID"))
        End Using
    End Sub

    ' ---- the balance --------------------------------------------------------------------------------

    <Fact>
    Public Sub BalanceNetsEachAccountByItsTypeUpToTheEndDate()
        Using h As TestHost = Journal(True)
            Dim id As Integer = Report(h, "BPBalance", "EndDate", #2/29/2024#)
            ' Cash A: 100-30 debit; Bank A: 30; Revenue L: 100+20 credit; Clearing B: 20 on the larger side
            Assert.Equal("1 70 70 35 0 0 0; 2 30 30 15 0 0 0; 3 0 0 0 120 120 60; 4 20 20 10 0 0 0", Rows(h, BalanceCols & id & " ORDER BY IDBRAccount"))
            Assert.Null(h.Scalar("SELECT name FROM sqlite_master WHERE name='tmpBPBalance1'"))
            ' a run again replaces the rows; an unknown definition gives Nothing
            h.Exec("BPBalance", "MakeReport", id)
            Assert.Equal(4, CInt(h.Scalar("SELECT COUNT(*) FROM BPBalanceRow")))
            Assert.Null(h.Exec("BPBalance", "MakeReport", 99).ParamsValue("Result"))
        End Using
    End Sub

    <Fact>
    Public Sub BalanceFiltersClosingEntriesAndDropsZeroRows()
        Using h As TestHost = Journal(True)
            Book(h, 4, #12/31/2024#, {"ClosingEntry", True}, {New Object() {3, 2, 30}})
            Dim q As String = "SELECT IDBRAccount, DebitAmount, CreditAmount FROM BPBalanceRow WHERE IDBPBalance="
            ' year end: the closing entry empties Bank, whose all-zero row goes; Clearing B turns to credit
            Dim id As Integer = Report(h, "BPBalance", "EndDate", #12/31/2024#)
            Assert.Equal("1 70 0; 3 0 40; 4 0 30", Rows(h, q & id & " ORDER BY IDBRAccount"))
            ' closing entries after the last accounting year start left out
            id = Report(h, "BPBalance", "EndDate", #12/31/2024#, "DisableClosingEntry", True)
            Assert.Equal("1 70 0; 2 30 0; 3 0 70; 4 0 30", Rows(h, q & id & " ORDER BY IDBRAccount"))
            ' ... or from the date the caller gives
            h.Exec("BPBalance", "MakeReport", 1, "CountClosingEntry", True, "ClosingEntryDate", #12/1/2024#)
            Assert.Equal("1 70 0; 2 30 0; 3 0 70; 4 0 30", Rows(h, q & "1 ORDER BY IDBRAccount"))
            ' account list, account category, category name, register list (each side by its own column)
            id = Report(h, "BPBalance", "EndDate", #2/29/2024#, "AccountIDs", "1,3")
            Assert.Equal("1 70 0; 3 0 120", Rows(h, q & id & " ORDER BY IDBRAccount"))
            id = Report(h, "BPBalance", "EndDate", #2/29/2024#, "IDBRAccountCat", 1)
            Assert.Equal("1 70 0; 2 30 0", Rows(h, q & id & " ORDER BY IDBRAccount"))
            id = Report(h, "BPBalance", "EndDate", #2/29/2024#, "BRAccountCtgr", "Cash and bank", "AccountIDs", "2,3")
            Assert.Equal("2 30 0", Rows(h, q & id))
            id = Report(h, "BPBalance", "EndDate", #2/29/2024#, "GRProjectIDs", "1")
            Assert.Equal("4 20 0", Rows(h, q & id))
            id = Report(h, "BPBalance", "EndDate", #2/29/2024#, "GRProjectIDs", "2")
            Assert.Equal("3 0 20", Rows(h, q & id))
            ' the user's access filter on account categories; with AllowEmpty accounts without a category stay in
            h.Server.Connect.SetOption(1, "TableFilter", "BRAccountCat", "1")
            id = Report(h, "BPBalance", "EndDate", #2/29/2024#)
            Assert.Equal("1 70 0; 2 30 0", Rows(h, q & id & " ORDER BY IDBRAccount"))
            h.Server.Connect.SetOption(1, "TableFilter", "BRAccountCat.AllowEmpty", True)
            h.Exec("BPBalance", "MakeReport", id)
            Assert.Equal("1 70 0; 2 30 0; 3 0 120; 4 20 0", Rows(h, q & id & " ORDER BY IDBRAccount"))
        End Using
    End Sub

    <Fact>
    Public Sub BalanceGroupsByCurrencyQuantityAndRegistersPerAccountType()
        Using h As TestHost = Journal(True)
            ' Cash in currency 2: amount 10, base 12, ref 6, quantity 2
            Book(h, 5, #2/20/2024#, {"IDGRCurrency", 2}, {New Object() {1, 3, 10, "AmountBase", 12, "AmountRef", 6, "Quantity", 2}})
            Rel(h, 1, "", "GRCurrency", "Quantity")
            Rel(h, 4, "L", "GRProject")
            Dim id As Integer = Report(h, "BPBalance", "EndDate", #2/29/2024#, "IDBRAccountType", 1, "GRProjectIDs", "", "CurrencyMode", "REF")
            ' Cash split by currency with its quantity (credit 3 nets on the debit side of an A account); Clearing taken as L
            ' per project; the other accounts ungrouped; base and reference columns switched by the currency mode
            Assert.Equal("1 1 1 - 70 35 70 0 0 0 -3; 1 2 1 - 10 6 12 0 0 0 2; 2 - 0 - 30 15 30 0 0 0 0; 3 - 0 - 0 0 0 132 66 132 0; 4 - 0 1 0 0 0 -20 -10 -20 0",
                         Rows(h, "SELECT IDBRAccount, IDGRCurrency, ReqGRCurrency, IDGRProject, DebitAmount, DebitAmountBase, DebitAmountRef, CreditAmount, CreditAmountBase, CreditAmountRef, DebitQuantity FROM BPBalanceRow WHERE IDBPBalance=" & id & " ORDER BY IDBRAccount, IDGRCurrency"))
        End Using
    End Sub

    ' ---- the general ledger ---------------------------------------------------------------------------

    Private Const LedgerCols As String = "SELECT IDBRAccount, IDGRCurrency, Type, IDCorrespBRAccount, DebitIB, CreditIB, DebitFlow, CreditFlow, DebitFB, CreditFB FROM BPGLedgerRow WHERE IDBPGLedger="

    <Fact>
    Public Sub LedgerGivesOpeningFlowsClosingAndCorrespondingAccounts()
        Using h As TestHost = Journal(True)
            h.Add("BPGLedger", "BeginDate", #2/1/2024#, "EndDate", #2/29/2024#)
            h.Add("BPGLedgerView", "IDBPGLedger", 1, "Field", "BRAccount.Code", "IsGrouping", True, "SAFIndex", "a", "SortNo", 1)
            Dim p As ISAFParams = h.Exec("BPGLedger", "MakeReport", 1)
            Assert.True(CBool(p.ParamsValue("Result"))) : Assert.Equal(1, CInt(p.ParamsValue("ReturnID")))
            ' opening at 31 January, February's flows per corresponding account, closing at 29 February
            Assert.Equal("1 - D 2 100 0 0 30 70 0; 2 - D 1 0 0 30 0 30 0; 3 - C 4 0 100 0 20 0 120; 4 - D 3 0 0 20 0 20 0", Rows(h, LedgerCols & "1 ORDER BY ID"))
            ' the helper balance, its rows, the detail rows and the scratch table are gone
            Assert.Equal("0 0 0", Rows(h, "SELECT (SELECT COUNT(*) FROM BPBalance), (SELECT COUNT(*) FROM BPBalanceRow), (SELECT COUNT(*) FROM BPGLedgerRow WHERE SYS_FLAGS=-111)"))
            Assert.Null(h.Scalar("SELECT name FROM sqlite_master WHERE name='tmpGLedger1'"))
            Assert.Null(h.Exec("BPGLedger", "MakeReport", 0).ParamsValue("Result"))
            ' cancelled once the opening balance is made: that balance goes, no error shows and the progress closes
            Dim cb As New TestCallback With {.CancelAt = 3}
            Assert.Equal(True, h.Exec("BPGLedger", "MakeReport", 1, "CallBack", cb).ParamsValue("Cancelled"))
            Assert.Empty(cb.Messages)
            Assert.Equal(0, cb.Kinds.Last())
            Assert.Equal("0 0", Rows(h, "SELECT (SELECT COUNT(*) FROM BPBalance), (SELECT COUNT(*) FROM BPBalanceRow)"))
        End Using
    End Sub

    <Fact>
    Public Sub LedgerSplitsByAccountTypeAndHandlesClosingEntriesAndEmptyFlows()
        Using h As TestHost = Journal(True)
            Book(h, 5, #2/20/2024#, {"IDGRCurrency", 2}, {New Object() {1, 3, 10, "AmountBase", 12}})
            Book(h, 4, #12/31/2024#, {"ClosingEntry", True}, {New Object() {3, 2, 30}})
            Rel(h, 1, "", "GRCurrency")
            ' no begin date: everything up to the end, Cash per currency (the currency amount for currency 2)
            h.Add("BPGLedger", "EndDate", #2/29/2024#, "IDBRAccountType", 1, "AccountIDs", "1")
            Assert.True(CBool(h.Exec("BPGLedger", "MakeReport", 1).ParamsValue("Result")))
            Assert.Equal("1 1 D - 0 0 100 30 70 0; 1 2 D - 0 0 10 0 10 0", Rows(h, LedgerCols & "1 ORDER BY IDGRCurrency"))
            ' Bank in March has no flow: its row goes unless ShowNullAmounts
            Dim id As Integer = Report(h, "BPGLedger", "BeginDate", #3/1/2024#, "EndDate", #3/31/2024#, "AccountIDs", "2")
            Assert.Equal("", Rows(h, LedgerCols & id))
            id = Report(h, "BPGLedger", "BeginDate", #3/1/2024#, "EndDate", #3/31/2024#, "AccountIDs", "2", "ShowNullAmounts", True)
            Assert.Equal("2 - D - 30 0 0 0 30 0", Rows(h, LedgerCols & id))
            ' December: the closing entry empties Bank (its zero closing balance row is dropped, so FB and Type stay empty),
            ' unless closing entries are left out of the flows and of the closing balance
            id = Report(h, "BPGLedger", "BeginDate", #12/1/2024#, "EndDate", #12/31/2024#, "AccountIDs", "2")
            Assert.Equal("2 - - - 30 0 0 30 - -", Rows(h, LedgerCols & id))
            id = Report(h, "BPGLedger", "BeginDate", #12/1/2024#, "EndDate", #12/31/2024#, "AccountIDs", "2", "ShowNullAmounts", True, "DisableClosingEntry", True)
            Assert.Equal("2 - D - 30 0 0 0 30 0", Rows(h, LedgerCols & id))
        End Using
    End Sub

    <Fact>
    Public Sub LedgerOutsideTheLicenceFailsWithAMessageAndLeavesNothing()
        Using h As TestHost = Journal(False)
            h.Server.Connect.Run("INSERT INTO BPGLedger (BeginDate, EndDate) VALUES ('2024-02-01 00:00:00', '2024-02-29 00:00:00'); INSERT INTO BPBalance (EndDate) VALUES ('2024-02-29 00:00:00')")
            Dim cb As New TestCallback
            Assert.Null(h.Exec("BPGLedger", "MakeReport", 1, "CallBack", cb).ParamsValue("Result"))
            Assert.Equal({"Mes_ReportError"}, cb.Messages.Select(Function(m) m.Trim()))
            ' the refused helper balance is discarded; the balance definition that was there stays
            Assert.Equal("1 0", Rows(h, "SELECT (SELECT COUNT(*) FROM BPBalance), (SELECT COUNT(*) FROM BPGLedgerRow)"))
        End Using
    End Sub

    ' ---- the daybook ----------------------------------------------------------------------------------

    <Fact>
    Public Sub DaybookGroupsAndSortsTheBookingLinesPerView()
        Using h As TestHost = Journal(False)
            Dim d As ISAFObject = h.Add("BPDaybook", "BeginDate", #2/1/2024#, "EndDate", #3/31/2024#, "AccountCodes", "300")
            Dim i As Integer = 0
            For Each f As String In {"C_Account.Code", "D_Account.Code", "Bad;Name"}
                i += 1
                h.Add("BPDaybookView", "IDBPDaybook", d.Field("ID"), "Field", f, "IsGrouping", True, "SAFIndex", f, "SortNo", i)
            Next
            Dim p As ISAFParams = h.Exec("BPDaybook", "MakeReport", CInt(d.Field("ID")))
            Assert.True(CBool(p.ParamsValue("Result"))) : Assert.Equal(1, CInt(p.ParamsValue("ReturnID")))
            ' lines on Revenue (either side) from February on, by credit then debit account code; the bad view name is skipped
            Assert.Equal("4 3 - 20 20 10; 3 4 - 50 50 25", Rows(h, "SELECT IDD_Account, IDC_Account, IDGDocument, Amount, AmountBase, AmountRef FROM BPDaybookRow ORDER BY ID"))
            ' a register filter and no view: one total line
            Dim id As Integer = Report(h, "BPDaybook", "EndDate", #12/31/2024#, "GRProjectIDs", "2")
            Assert.Equal("20 -", Rows(h, "SELECT Amount, Quantity FROM BPDaybookRow WHERE IDBPDaybook=" & id))
            Assert.Null(h.Exec("BPDaybook", "MakeReport", 99).ParamsValue("Result"))
        End Using
    End Sub

    ' ---- base and reference amounts switched ----------------------------------------------------------

    <Fact>
    Public Sub SwitchBaseRefFieldsSwapsTheAmountsOfEachReportOnce()
        Using h As TestHost = Journal(True)
            Report(h, "BPBalance", "EndDate", #2/29/2024#, "AccountIDs", "1")
            Report(h, "BPGLedger", "EndDate", #2/29/2024#, "AccountIDs", "2")
            Report(h, "BPDaybook", "EndDate", #1/31/2024#)
            Const q As String = "SELECT (SELECT DebitAmountBase FROM BPBalanceRow), (SELECT DebitFlowBase FROM BPGLedgerRow), (SELECT DebitFBRef FROM BPGLedgerRow), (SELECT AmountBase FROM BPDaybookRow)"
            Assert.Equal("70 30 15 100", Rows(h, q))
            For Each mode As String In {"REF", "REF", "BASE"}
                For Each t As String In {"BPBalance", "BPGLedger", "BPDaybook"}
                    h.Exec(t, "SwitchBaseRefFields", 1, "RptCurMode", mode)
                Next
                Assert.Equal(If(mode = "REF", "35 15 30 50", "70 30 15 100"), Rows(h, q))
            Next
        End Using
    End Sub

    ' ---- view rows ---------------------------------------------------------------------------------------

    <Fact>
    Public Sub ViewRowsAreNumberedOpenedInOrderAndMoved()
        Using h As New TestHost
            Licence(h)
            For Each t As String In {"BPDaybook", "BPGLedger"}
                h.Add(t, "BeginDate", #2/1/2024#, "EndDate", #2/29/2024#)
                ' the definition's view rows as the host opens them; AddNew numbers SortNo after the last row
                Dim views As ISAFObject = CType(h.Server.InitObject(t, "", "ID=1", "").Field(t & "View"), ISAFObject)
                For Each f As String In {"DocNo", "DealDate", "Amount"}
                    views.AddNew() : views.Field("ID" & t) = 1 : views.Field("Field") = f : views.Field("SAFIndex") = f
                    Assert.True(views.Update())
                Next
                Assert.Equal("DocNo 1; DealDate 2; Amount 3", Rows(h, "SELECT Field, SortNo FROM " & t & "View ORDER BY ID"))
                ' the host's move actions on the current row: 4 up (Amount), 5 down (DocNo)
                views.LastRec()
                Assert.True(CBool(views.Attributes(CType(4, ISAFObjectAttributeEnum))))
                views.FirstRec()
                Assert.True(CBool(views.Attributes(CType(5, ISAFObjectAttributeEnum))))
                ' Init opens the rows by SortNo
                Dim opened As ISAFObject = h.Server.InitObject(t & "View", "", "ID" & t & "=1", "")
                Dim order As New List(Of String)
                While Not opened.EOF
                    order.Add(CStr(opened.Field("Field"))) : opened.NextRec()
                End While
                Assert.Equal("Amount DocNo DealDate", String.Join(" ", order))
                ' MoveRow with no row to move changes nothing
                Assert.False(CBool(h.Exec(t & "View", "MoveRow", 0, "Direction", 4).ParamsValue("Result")))
            Next
        End Using
    End Sub

    ' ---- flow rows ----------------------------------------------------------------------------------------

    <Fact>
    Public Sub FlowRowsSaveAsRecords()
        Using h As New TestHost
            Assert.NotNull(h.Add("BPFlowRow", "IDBPFlow", 1, "IDBRAccount", 1, "DebitIB", 5D, "ReqGRProject", "X"))
            Assert.NotNull(h.Add("BPFlowRow", "IDBPFlow", 1, "IDBRAccount", 2, "CreditFB", 7.5D))
            Assert.Equal("1 5 - X; 2 - 7.5 -", Rows(h, "SELECT IDBRAccount, DebitIB, CreditFB, ReqGRProject FROM BPFlowRow WHERE IDBPFlow=1 ORDER BY ID"))
        End Using
    End Sub

End Class
