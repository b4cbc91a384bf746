' The account registers and periods: saves, merges and period computation through the module's classes.
Public Class RegisterTests

    ''' <summary>AddNew, fields, Update through the class; "" when saved, else the error text the caller reads
    ''' (the class's error attribute, else its engine's, as the console start does).</summary>
    Private Shared Function Save(ByVal obj As ISAFObject, ByVal ParamArray fv() As Object) As String
        ' The object is saved in place, so a refused save can be retried with more fields on the
        ' same object, and the next Update reports only its own refusal.
        If obj.BOF Then obj.AddNew() ' a new object; an opened one is edited on its row
        ' fv holds name/value pairs: even indexes are field names and odd indexes are their
        ' values. For example, ("Code", "1000", "Name", "Cash") sets Code and then Name. An
        ' odd-length list throws on the missing value.
        For i As Integer = 0 To fv.Length - 1 Step 2
            obj.Field(CStr(fv(i))) = fv(i + 1)
        Next
        ' A successful Update becomes "", so each test can compare the result against an empty
        ' string or against an error text.
        If obj.Update() Then Return ""
        ' A missing attribute arrives as Nothing. The If turns it into "" before CStr, so the
        ' engine fallback below takes over.
        Dim t As String = CStr(If(obj.Attributes(CType(1, ISAFObjectAttributeEnum)), ""))
        ' When the class left no text, the message is read from the engine that SAFRecord.EngineOf
        ' returns for this object.
        Return If(t <> "", t, SAFRecord.EngineOf(obj).ErrorText)
    End Function

    ''' <summary>
    ''' Runs BRPeriod's CalcPeriod for record id, passing kv as parameters. It formats the two-date
    ''' Result as "begin..end" and returns Nothing when there is no Result. For example, 1 May and
    ''' 31 May 2024 give "2024-05-01..2024-05-31".
    ''' </summary>
    Private Shared Function Period(ByVal h As TestHost, ByVal id As Integer, ByVal ParamArray kv() As Object) As String
        ' Result is indexed late-bound: element 0 is the begin date and element 1 is the end date.
        Dim r As Object = h.Exec("BRPeriod", "CalcPeriod", id, kv).ParamsValue("Result")
        If r Is Nothing Then Return Nothing
        Return CDate(r(0)).ToString("yyyy-MM-dd") & ".." & CDate(r(1)).ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' With id 0 and CalculationType CheckBeginning, no stored period is read and only the anchor
    ''' code is resolved. The first 10 characters keep the begin date, so "2024-03-01..2024-03-01"
    ''' gives "2024-03-01".
    ''' </summary>
    Private Shared Function Anchor(ByVal h As TestHost, ByVal code As String, ByVal refDate As Date) As String
        Dim r As String = Period(h, 0, "CalculationType", "CheckBeginning", "BegTime", code, "RefDate", refDate)
        Return If(r Is Nothing, Nothing, r.Substring(0, 10))
    End Function

    <Fact>
    Public Sub SaveAccountFillsCodesAndRefusesTakenCodes()
        Using h As New TestHost
            ' SYS_FLAGS is given as 300 but read back below as 44, so the class rewrites the flags
            ' on save instead of storing them as given.
            Dim a As ISAFObject = h.Add("BRAccount", "Code", "1000", "Name", "Cash", "Type", "A", "SYS_FLAGS", 300)
            Assert.NotNull(a)
            Assert.Equal(44, CInt(h.Scalar("SELECT SYS_FLAGS FROM BRAccount WHERE Code='1000'")))
            ' DXCode and ExportCode were not given, so the save must have filled both.
            Assert.NotEqual("", CStr(a.Field("DXCode")))
            Assert.NotEqual("", CStr(a.Field("ExportCode")))
            Assert.NotNull(h.Scalar("SELECT TS FROM BRAccount WHERE Code='1000'"))
            ' the same Code, or the same DXCode, is refused by CheckUniqueFields with its text; no Code by IsValid
            Assert.Contains("'1000' is already used", Save(h.Server.NewObject("BRAccount"), "Code", "1000", "Name", "Again"))
            ' The DXCode is copied from the saved account, so only the DXCode collides here, not
            ' the Code. The refusal names the field in capitals.
            Assert.Contains("DXCODE", Save(h.Server.NewObject("BRAccount"), "Code", "2000", "DXCode", a.Field("DXCode")))
            Dim noCode As ISAFObject = h.Server.NewObject("BRAccount")
            Assert.Equal("CodeErr_MustHaveAValue", Save(noCode, "Name", "No code"))
            ' given a taken Code next, the same object tells of that, not of the earlier refusal
            Assert.Contains("'1000' is already used", Save(noCode, "Code", "1000"))
            ' None of the refused saves wrote a row, so only account 1000 exists.
            Assert.Equal(1, CInt(h.Scalar("SELECT COUNT(*) FROM BRAccount")))
            ' a given DXCode is kept, or replaced by Code when GDocument/UpdateRegisterXML is on
            Assert.Equal("", Save(h.Server.NewObject("BRAccount"), "Code", "2000", "DXCode", "X2"))
            ' The option is set after the X2 save, so only the 3000 save sees it. That is why X2
            ' is kept but 3000 replaces X3.
            h.Server.Connect.SetOption(0, "GDocument", "UpdateRegisterXML", True)
            Assert.Equal("", Save(h.Server.NewObject("BRAccount"), "Code", "3000", "DXCode", "X3"))
            Assert.Equal("X2", CStr(h.Scalar("SELECT DXCode FROM BRAccount WHERE Code='2000'")))
            Assert.Equal("3000", CStr(h.Scalar("SELECT DXCode FROM BRAccount WHERE Code='3000'")))
        End Using
    End Sub

    <Fact>
    Public Sub MergeAccountsMovesReferencesRemovesSourcesAndLogs()
        Using h As New TestHost
            For Each c As String In {"1000", "2000", "3000"}
                h.Add("BRAccount", "Code", c, "Name", "N" & c)
            Next
            ' A booking row debits account 2 and credits account 3, and account 3 belongs to
            ' category 7. The merge has to repoint all three references to the target.
            h.Server.Connect.Run("INSERT INTO BBookingRow (IDD_ACCOUNT, IDC_ACCOUNT) VALUES (2, 3); INSERT INTO BRAccountCatRel (IDBRAccount, IDBRAccountCat) VALUES (3, 7)")
            ' Sets the audit option for BRAccount so that the merge writes a SAFLog entry.
            h.Server.Connect.SetOption(0, "Audit", "REGISTER.BRAccount", 4)
            ' Two sources are passed, ID 2 and "ID/2" 3, with account 1 as the target. Afterwards
            ' only code 1000 remains, both booking sides read 1, and the category relation belongs
            ' to account 1.
            Assert.True(CBool(h.Exec("BRAccount", "AggregateRecords", 2, "ID/2", 3, "TargetID", 1).ParamsValue("Result")))
            Assert.Equal("1000", CStr(h.Scalar("SELECT group_concat(Code) FROM BRAccount")))
            Assert.Equal("1,1", CStr(h.Scalar("SELECT IDD_ACCOUNT || ',' || IDC_ACCOUNT FROM BBookingRow")))
            Assert.Equal(1, CInt(h.Scalar("SELECT IDBRAccount FROM BRAccountCatRel")))
            ' The log entry names the target, giving its ID (1) and its Code (1000), not the
            ' removed sources.
            Assert.Equal("BRAccount Aggregated/Updated 1 1000", CStr(h.Scalar("SELECT Description || ' ' || RecID || ' ' || Name FROM SAFLog")))
            ' a missing target or a missing source merges nothing and returns Nothing; the log entry is written
            ' whenever the target exists, merged or not
            h.Add("BRAccount", "Code", "4000")
            ' Target 99 does not exist, so account 4 stays.
            Assert.Null(h.Exec("BRAccount", "AggregateRecords", 4, "TargetID", 99).ParamsValue("Result"))
            ' Source 42 does not exist but target 1 does. This call still logs, which is why
            ' SAFLog holds two entries while accounts 1000 and 4000 both remain.
            Assert.Null(h.Exec("BRAccount", "AggregateRecords", 42, "TargetID", 1).ParamsValue("Result"))
            Assert.Equal(2, CInt(h.Scalar("SELECT COUNT(*) FROM BRAccount")))
            Assert.Equal(2, CInt(h.Scalar("SELECT COUNT(*) FROM SAFLog")))
        End Using
    End Sub

    <Fact>
    Public Sub SaveCategoryChecksCodeAndDuplicateCategoryAndMerges()
        Using h As New TestHost
            Assert.NotNull(h.Add("BRAccountCat", "Code", "C1", "Name", "Assets", "Category", "Balance", "SYS_FLAGS", 256))
            Assert.NotNull(h.Add("BRAccountCat", "Code", "C2", "Name", "Liabilities", "Category", "Balance"))
            ' SYS_FLAGS is given as 256 but stored as 0, so this class also rewrites the flags.
            Assert.Equal(0, CInt(h.Scalar("SELECT SYS_FLAGS FROM BRAccountCat WHERE ID=1")))
            Assert.Contains("'C1' is already used", Save(h.Server.NewObject("BRAccountCat"), "Code", "C1"))
            Assert.Equal("CodeErr_MustHaveAValue", Save(h.Server.NewObject("BRAccountCat"), "Name", "No code"))
            ' account 5 sits in both categories of group Balance: saving either of them is refused
            h.Server.Connect.Run("INSERT INTO BRAccountCatRel (IDBRAccount, IDBRAccountCat) VALUES (4, 1), (5, 1), (5, 2)")
            ' Even a change to the Name alone is refused while the conflict exists. Both error
            ' keys come back joined by one space.
            Assert.Equal("Err_CatName Err_CatRel", Save(h.Server.InitObject("BRAccountCat", "", "ID=2", ""), "Name", "Debts"))
            ' Changing the group with plain SQL bypasses the class checks, which makes the next
            ' save of category 2 legal.
            h.Server.Connect.Run("UPDATE BRAccountCat SET Category='Other' WHERE ID=2")
            Assert.Equal("", Save(h.Server.InitObject("BRAccountCat", "", "ID=2", ""), "Name", "Debts"))
            ' moving category 2 back into account 5's group is refused, into a group of its own saved
            Assert.Equal("Err_CatName Err_CatRel", Save(h.Server.InitObject("BRAccountCat", "", "ID=2", ""), "Category", "Balance"))
            Assert.Equal("", Save(h.Server.InitObject("BRAccountCat", "", "ID=2", ""), "Category", "Shape"))
            Assert.Equal("Shape", CStr(h.Scalar("SELECT Category FROM BRAccountCat WHERE ID=2")))
            ' merge category 2 into 1, logged in the forced audit mode; a missing target merges nothing
            h.Server.Connect.SetOption(0, "Audit", "REGISTER.BRAccountCat", 4)
            ' Target 9 is missing, so category 2 and its relation stay for the merge that follows.
            Assert.Null(h.Exec("BRAccountCat", "AggregateRecords", 2, "TargetID", 9).ParamsValue("Result"))
            Assert.True(CBool(h.Exec("BRAccountCat", "AggregateRecords", 2, "TargetID", 1).ParamsValue("Result")))
            Assert.Equal(1, CInt(h.Scalar("SELECT COUNT(*) FROM BRAccountCat")))
            ' Account 5's relations to categories 1 and 2 both now point to category 1. Only
            ' relations outside category 1 are counted, so none remain.
            Assert.Equal(0, CInt(h.Scalar("SELECT COUNT(*) FROM BRAccountCatRel WHERE IDBRAccountCat<>1")))
            ' As with accounts, the log entry carries the target's Code (C1) under the target's
            ' RecID.
            Assert.Equal("C1", CStr(h.Scalar("SELECT Name FROM SAFLog WHERE SAFType='BRAccountCat' AND RecID=1")))
        End Using
    End Sub

    <Fact>
    Public Sub RelateAccountToOneCategoryPerGroup()
        Using h As New TestHost
            h.Add("BRAccount", "Code", "1000")
            h.Add("BRAccountCat", "Code", "C1", "Category", "Balance")
            ' " balance " differs from "Balance" only in case and surrounding spaces, yet the
            ' relation to C2 is refused below. Group names are therefore compared without case or
            ' padding.
            h.Add("BRAccountCat", "Code", "C2", "Category", " balance ")
            h.Add("BRAccountCat", "Code", "C3", "Category", "Other")
            Assert.Equal("", Save(h.Server.NewObject("BRAccountCatRel"), "IDBRAccount", 1, "IDBRAccountCat", 1))
            Assert.Equal("Err_CatRel", Save(h.Server.NewObject("BRAccountCatRel"), "IDBRAccount", 1, "IDBRAccountCat", 2))
            ' C3 is in group Other, so a second relation is allowed, and the count below is 2.
            Assert.Equal("", Save(h.Server.NewObject("BRAccountCatRel"), "IDBRAccount", 1, "IDBRAccountCat", 3))
            Assert.Equal(2, CInt(h.Scalar("SELECT COUNT(*) FROM BRAccountCatRel")))
        End Using
    End Sub

    <Fact>
    Public Sub SaveAndMergeAccountTypes()
        Using h As New TestHost
            For Each c As String In {"T1", "T2", "T3"}
                Assert.NotNull(h.Add("BRAccountType", "Code", c, "Name", "Type " & c))
            Next
            Assert.Contains("'T1' is already used", Save(h.Server.NewObject("BRAccountType"), "Code", "T1"))
            Assert.Equal("CodeErr_MustHaveAValue", Save(h.Server.NewObject("BRAccountType"), "Name", "No code"))
            ' Each account uses a different type (1 to 2, 2 to 3, 3 to 1), so the merge has
            ' relations to move from both sources.
            h.Server.Connect.Run("INSERT INTO BRAccountTypeRel (IDBRAccount, IDBRAccountType) VALUES (1, 2), (2, 3), (3, 1)")
            Assert.True(CBool(h.Exec("BRAccountType", "AggregateRecords", 2, "ID/2", 3, "TargetID", 1).ParamsValue("Result")))
            Assert.Equal("T1", CStr(h.Scalar("SELECT group_concat(Code) FROM BRAccountType")))
            Assert.Equal(0, CInt(h.Scalar("SELECT COUNT(*) FROM BRAccountTypeRel WHERE IDBRAccountType<>1")))
            ' Source 1 exists, but target 9 is missing, so nothing is merged.
            Assert.Null(h.Exec("BRAccountType", "AggregateRecords", 1, "TargetID", 9).ParamsValue("Result"))
        End Using
    End Sub

    <Fact>
    Public Sub RelateAccountToTypeWithFlagsAndUpdateTableStruc()
        Using h As New TestHost
            Assert.NotNull(h.Add("BRAccountTypeRel", "IDBRAccount", 1, "IDBRAccountType", 1, "Type", "D", "ReqQuantity", True, "ReqGRCurrency", True))
            Assert.NotNull(h.Add("BRAccountTypeRel", "IDBRAccount", 2, "IDBRAccountType", 1, "Type", "C", "ReqQuantity", False))
            Dim r As ISAFObject = h.Server.InitObject("BRAccountTypeRel", "", "IDBRAccount=1", "")
            Assert.True(CBool(r.Field("ReqQuantity")) AndAlso CBool(r.Field("ReqGRCurrency")) AndAlso r.Field("Type") = "D")
            ' The table is dropped directly in the database. UpdateTableStruc with Action
            ' "Update_Table" has to rebuild it from the class definition.
            h.Server.Connect.Run("DROP TABLE BRACCOUNTTYPEREL")
            Assert.True(CBool(h.Exec("BRAccountTypeRel", "UpdateTableStruc", 0, "Action", "Update_Table").ParamsValue("Result")))
            ' Column names are compared in capitals. IsSupersetOf allows the rebuilt table to have
            ' extra columns.
            Assert.True(h.Server.Connect.ColumnsOf("BRACCOUNTTYPEREL").IsSupersetOf({"ID", "TYPE", "REQQUANTITY", "REQDRSTORE", "IDBRACCOUNTTYPE", "IDBRACCOUNT"}))
        End Using
    End Sub

    <Fact>
    Public Sub AccountingYearsGiveTheFiscalYearAnchors()
        Using h As New TestHost
            For Each d As Date In {#12/31/2022#, #12/31/2023#, #12/31/2024#}
                Assert.NotNull(h.Add("BRAccountingYear", "AccYearBegin", d))
            Next
            Assert.Equal("2024-01-01", Anchor(h, "FB", #5/15/2024#))
            Assert.Equal("2024-12-31", Anchor(h, "FE", #5/15/2024#))
            ' For a reference date in 2025, no stored accounting year gives an end, so the result
            ' is Nothing.
            Assert.Null(Anchor(h, "FE", #5/15/2025#))
        End Using
    End Sub

    <Fact>
    Public Sub SavePeriodAnchorAndPeriod()
        Using h As New TestHost
            ' SYS_FLAGS is given as 257 but stored as 1.
            Dim b As ISAFObject = h.Add("BRPeriodBeginning", "Code", "MB", "Name", "Month", "BeginTime", "MB", "SYS_FLAGS", 257)
            Assert.NotNull(b)
            Assert.NotEqual("", CStr(b.Field("DXCode")))
            Assert.Equal(1, CInt(h.Scalar("SELECT SYS_FLAGS FROM BRPeriodBeginning")))
            Assert.Equal("CodeErr_MustHaveAValue", Save(h.Server.NewObject("BRPeriodBeginning"), "BeginTime", "D"))
            Dim p As ISAFObject = h.Add("BRPeriod", "Code", "M", "Name", "Month", "IDBeginPeriod", 1, "Length", "1M")
            Assert.NotNull(p)
            Assert.NotEqual("", CStr(p.Field("DXCode")))
            Assert.Equal("CodeErr_MustHaveAValue", Save(h.Server.NewObject("BRPeriod"), "Name", "No code"))
            ' a taken Code is refused by the unique index the class declares
            Assert.Null(h.Add("BRPeriod", "Code", "m", "Name", "Again"))
            Assert.Null(h.Add("BRPeriodBeginning", "Code", "MB", "BeginTime", "ME"))
            Assert.Equal(1, CInt(h.Scalar("SELECT COUNT(*) FROM BRPeriod")))
        End Using
    End Sub

    <Fact>
    Public Sub CalcPeriodFromTheStoredPeriod()
        Using h As New TestHost
            h.Add("BRPeriodBeginning", "Code", "MB", "BeginTime", "MB")
            h.Add("BRPeriodBeginning", "Code", "PY", "BeginTime", "YB", "Stretch", "-1Y")
            h.Add("BRPeriodBeginning", "Code", "QE", "BeginTime", "QE")
            h.Add("BRPeriod", "Code", "M", "IDBeginPeriod", 1, "Length", "1M")
            ' Period PY begins at YB moved back one year (-1Y), then runs +1Y. For 15 May 2024
            ' that gives 2023-01-01 to 2023-12-31.
            h.Add("BRPeriod", "Code", "PY", "IDBeginPeriod", 2, "Length", "+1Y")
            ' Q2 has only an end anchor. For 15 May 2024, QE gives 30 June, and 2M back gives 1
            ' May.
            h.Add("BRPeriod", "Code", "Q2", "IDEndPeriod", 3, "Length", "2M")
            ' MQ has both anchors and no Length. MB gives 1 May and QE gives 30 June.
            h.Add("BRPeriod", "Code", "MQ", "IDBeginPeriod", 1, "IDEndPeriod", 3)
            Assert.Equal("2024-05-01..2024-05-31", Period(h, 1, "RefDate", #5/15/2024#))
            Assert.Equal("2023-01-01..2023-12-31", Period(h, 2, "RefDate", #5/15/2024#))
            Assert.Equal("2024-05-01..2024-06-30", Period(h, 3, "RefDate", #5/15/2024#))
            Assert.Equal("2024-05-01..2024-06-30", Period(h, 4, "RefDate", #5/15/2024#))
            ' There is no period 9, so CalcPeriod gives no Result.
            Assert.Null(Period(h, 9, "RefDate", #5/15/2024#))
            ' one opened instance, as BQStatement keeps it, finds a later and then an earlier period
            Dim o As ISAFObject = h.Server.InitObject("BRPeriod", "", "", "")
            For Each id As Integer In {2, 1}
                Dim p As ISAFParams = h.Server.newISAFParams()
                ' The ID is passed as the second ParamsValue argument with index 1, the same way
                ' Exec passes the id.
                p.ParamsValue("ID", 1) = id
                p.ParamsValue("RefDate") = #2/10/2024#
                Assert.NotNull(o.Execute("CalcPeriod", p, 0))
            Next
            ' CheckPeriod reads the anchors by ID; no anchor at all gives Nothing
            Assert.Equal("2024-05-01..2024-06-30", Period(h, 0, "CalculationType", "CheckPeriod", "IDBeginPeriod", 1, "IDEndPeriod", 3, "RefDate", #5/15/2024#))
            ' The end anchor is QE (30 June) with Length 3M, so the period begins on 1 April.
            Assert.Equal("2024-04-01..2024-06-30", Period(h, 0, "CalculationType", "CheckPeriod", "IDEndPeriod", 3, "Length", "3M", "RefDate", #5/15/2024#))
            Assert.Null(Period(h, 0, "CalculationType", "CheckPeriod", "RefDate", #5/15/2024#))
        End Using
    End Sub

    <Fact>
    Public Sub CalcPeriodAnchorCodes()
        Using h As New TestHost
            ' 15 May 2024 is a Wednesday.
            Dim wed As Date = #5/15/2024#
            Dim expected As New Dictionary(Of String, String) From {
                {"D", "2024-05-15"}, {"TB", "2024-05-11"}, {"TE", "2024-05-20"}, {"YB", "2024-01-01"}, {"YE", "2024-12-31"},
                {"MB", "2024-05-01"}, {"ME", "2024-05-31"}, {"QB", "2024-04-01"}, {"QE", "2024-06-30"},
                {"WB", "2024-05-13"}, {"WE", "2024-05-19"}, {"SB", "2024-01-01"}, {"2024-03-01", "2024-03-01"}}
            ' Each message includes the code, so a failure names the anchor that went wrong.
            For Each kv In expected
                Assert.Equal(kv.Key & " " & kv.Value, kv.Key & " " & Anchor(h, kv.Key, wed))
            Next
            ' WB of Sunday 19 May gives 13 May, and WE of Monday 13 May gives 19 May. The week
            ' therefore runs Monday to Sunday.
            Assert.Equal("2024-05-13 2024-05-19", Anchor(h, "WB", #5/19/2024#) & " " & Anchor(h, "WE", #5/13/2024#))
            Assert.Equal("2024-12-31", Anchor(h, "TE", #12/31/2024#))
            ' MB gives 1 May, and BegStretch -2M moves it to 1 March. Without a length, the period
            ' is that single day.
            Assert.Equal("2024-03-01..2024-03-01", Period(h, 0, "CalculationType", "CheckBeginning", "BegTime", "MB", "BegStretch", "-2M", "RefDate", wed))
            Assert.Null(Anchor(h, "nodate", wed))
            ' SB: the first booking; CB/CE: the accounting-year options (OLE dates), else the current year
            h.Server.Connect.Run("INSERT INTO BBooking (DealDate) VALUES ('2021-03-04 00:00:00'), ('2022-01-01 00:00:00')")
            ' SB returns the earliest DealDate, 2021-03-04, instead of the 2024-01-01 it returned
            ' before any booking existed.
            Assert.Equal("2021-03-04", Anchor(h, "SB", wed))
            ' This expected value follows the real clock, not the reference date.
            Assert.Equal(Today.Year & "-01-01", Anchor(h, "CB", wed))
            ' The accounting-year options are stored as OLE Automation dates, so ToOADate is used
            ' to write them.
            h.Server.Connect.SetOption(0, "GRDocSeries", "AccountingYearBegin", #4/1/2024#.ToOADate())
            h.Server.Connect.SetOption(0, "GRDocSeries", "AccountingYearEnd", #3/31/2025#.ToOADate())
            Assert.Equal("2024-04-01 2025-03-31", Anchor(h, "CB", wed) & " " & Anchor(h, "CE", wed))
        End Using
    End Sub

End Class
