Imports Mellaria.SAF.SAFAccount

' SAFQuery (list queries) and UIStrings keep their state in modules: tests that run them must not run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Closing relations (BQClosingRelation, BQClosingRelationRow), their formula parser (BQExprParser) and the
''' order's CreateBQClosingRelation.</summary>
Public Class ClosingRelationTests

    ''' <summary>
    ''' Builds a parser over new params. SAFServer is always set first. keyValues is then read as
    ''' pairs, a name at each even index and its value just after it, so an odd count would index
    ''' past the end. Init has to succeed, or the test fails here.
    ''' </summary>
    Private Shared Function Parser(h As TestHost, ParamArray keyValues() As Object) As BQExprParser
        Dim p As ISAFParams = h.Server.newISAFParams()
        p.ParamsValue("SAFServer") = h.Server
        For i As Integer = 0 To keyValues.Length - 1 Step 2
            p.ParamsValue(CStr(keyValues(i))) = keyValues(i + 1)
        Next
        Dim q As New BQExprParser
        Assert.True(q.Init(p))
        Return q
    End Function

    <Fact>
    Public Sub ExprParserEvaluatesConstantFormula()
        Using h As New TestHost
            ' Constant 3 is what C() reads, so 2*(3+1) gives 8. Evaluate returns an Object, which
            ' is converted to Decimal for the comparison.
            Assert.Equal(8D, CDec(Parser(h, "Constant", 3).Evaluate("2*(C()+1)")))
        End Using
    End Sub

    <Fact>
    Public Sub ExprParserFunctionsAndErrors()
        Using h As New TestHost
            ' SumAmount and ProportionAmount are the values that S() and P() read in the next
            ' assertion. BeginDate and EndDate cover the year 2024.
            Dim q As BQExprParser = Parser(h, "SumAmount", 100D, "ProportionAmount", 25D, "BeginDate", #1/1/2024#, "EndDate", #12/31/2024#)
            ' S() gives 100 and P() gives 25, and the expected total of 125 means Other(1) must
            ' add nothing.
            Assert.Equal(125D, CDec(q.Evaluate("S() + P() + Other(1)")))
            ' a check only answers 1 for every function
            Assert.Equal(3D, CDec(q.Evaluate("S(X, Y) + Q(X, Y) + C()", True)))
            ' Period P1 now exists, so in the calls below P1 is a known code and NOPE and NOQ are
            ' unknown ones.
            h.Server.Connect.ExecuteSQL("INSERT INTO BRPeriod (Code) VALUES ('P1')")
            Dim pp As ISAFParams = h.Server.newISAFParams()
            pp.ParamsValue("SAFServer") = h.Server
            pp.ParamsValue("BeginDate") = #1/1/2024#
            ' A new parser is built over params the test keeps (pp), so the Error text written by
            ' a failed evaluation can be read back.
            q = New BQExprParser : q.Init(pp)
            ' An unknown second argument makes Evaluate return Nothing and puts that argument's
            ' name into pp's Error.
            Assert.Null(q.Evaluate("S(Q1, NOPE)"))
            Assert.Contains("NOPE", CStr(pp.ParamsValue("Error")))
            ' A failing call inside a larger expression makes the whole result Nothing. The error
            ' names the unknown first argument NOQ but not the known period P1.
            Assert.Null(q.Evaluate("1 + S(NOQ, P1)"))
            Assert.Contains("NOQ", CStr(pp.ParamsValue("Error")))
            Assert.DoesNotContain("P1", CStr(pp.ParamsValue("Error")))
            ' An unclosed bracket is reported as a syntax error, with Evaluate returning Nothing.
            Assert.Null(q.Evaluate("2 * (3"))
            Assert.Contains("')' expected", CStr(pp.ParamsValue("Error")))
        End Using
    End Sub

    <Fact>
    Public Sub CreateBQClosingRelationAsksBeforeOverwritingRows()
        Using h As New TestHost
            ' The order gets two rows before the call, so CreateBQClosingRelation has rows it
            ' would overwrite and must ask first.
            Dim id As Integer = CInt(h.Add("BDBookingO", "DocNo", 1).Field("ID"))
            BookingOrderTests.AddRow(h, id, "Amount", 1)
            BookingOrderTests.AddRow(h, id, "Amount", 2)
            ' The test expects TestCallback to give Answer to every question, with 7 refusing the
            ' overwrite and 6 (set below) accepting it.
            Dim cb As New TestCallback With {.Answer = 7}
            ' Refused: Result stays Nothing, and exactly one question has been asked.
            Assert.Null(h.Exec("BDBookingO", "CreateBQClosingRelation", id, "CallBack", cb).ParamsValue("Result"))
            Assert.Single(cb.Messages)
            ' Yes: the relation's dialog is behind the licence check; the order is after-updated all the same
            cb.Answer = 6
            ' The same order is run again, now with the accepting answer.
            Dim p As ISAFParams = h.Exec("BDBookingO", "CreateBQClosingRelation", id, "CallBack", cb)
            ' Accepted: Result is True, ReturnID gives back the order's ID and NoCostUpdate is set
            ' in the returned params.
            Assert.True(CBool(p.ParamsValue("Result")))
            Assert.Equal(id, CInt(p.ParamsValue("ReturnID")))
            Assert.True(CBool(p.ParamsValue("NoCostUpdate")))
            ' There are three messages in all: the refused run's single question and two more from
            ' the accepted run.
            Assert.Equal(3, cb.Messages.Count)
            ' The two order rows are still present, because the step that would write new rows is
            ' behind the licence check (see the comment above).
            Assert.Equal(2, CInt(h.Scalar("SELECT COUNT(*) FROM BDBookingORow")))
        End Using
    End Sub


    ''' <summary>Booking rows (amount, quantity, project) of 1 March 2024: three with a quantity (list L1) and three
    ''' production rows without (list L2); period P1 (the year of its reference date); order 1; relation CR1 (Type D,
    ''' account 55, amount C(), quantity 10) with a row per given type and formula over L1 (production list L2).</summary>
    Private Shared Function Setup(h As TestHost, ParamArray typeFormulas() As String) As Integer
        ' The booking is inserted by SQL with the fixed ID 1, so the rows below can point at it
        ' directly.
        Dim c As SAFConnect = h.Server.Connect
        c.ExecuteSQL("INSERT INTO BBooking (ID, DocNo, DealDate) VALUES (1, 1, '2024-03-01')")
        ' There are six rows. The three with a quantity (2, 6, 2 on projects 1, 2, 3; amounts 100,
        ' 300, 200; total 600) are the ones L1 takes. The three with quantity 0 (40, 60, 10) are
        ' the ones L2 takes.
        c.ExecuteSQL("INSERT INTO BBookingRow (IDBBooking, Amount, AmountBase, AmountRef, Quantity, IDD_GRProject) VALUES " &
                     "(1,100,100,100,2,1), (1,300,300,300,6,2), (1,200,200,200,2,3), (1,40,40,40,0,1), (1,60,60,60,0,1), (1,10,10,10,0,2)")
        ' Period P1 is built on the beginning YB and is one year long (Length 1Y).
        h.Add("BRPeriodBeginning", "Code", "YB", "BeginTime", "YB")
        h.Add("BRPeriod", "Code", "P1", "IDBeginPeriod", 1, "Length", "1Y")
        h.Add("BQList", "Code", "L1", "Name", "L1")
        ' L1 keeps rows whose Quantity is above 0. Its view on project code gives one result line
        ' per project, which is why each relation row below fans out into three order rows.
        h.Add("BQListRow", "IDBQList", 1, "Field", "Quantity", "Condition", ">", "Argument", "0")
        h.Add("BQListView", "IDBQList", 1, "Field", "D_GRPROJECT.Code")
        h.Add("BQList", "Code", "L2", "Name", "L2")
        h.Add("BQListRow", "IDBQList", 2, "Field", "Quantity", "Condition", "=", "Argument", "0")
        ' The order's document date of 15 May 2024 falls inside P1's year.
        Dim order As Integer = CInt(h.Add("BDBookingO", "DocNo", 1, "DocDate", #5/15/2024#).Field("ID"))
        ' The relation gets ID 1, which every row added below refers to. Account 55 is the
        ' relation's own account.
        h.Add("BQClosingRelation", "Code", "CR1", "Name", "CR1", "Type", "D", "AmountFormula", "C()", "QuantityFormula", "10", "IDBRAccount", 55)
        For Each tf As String In typeFormulas
            ' Each typeFormulas item reads "T formula": the first character is the row type and
            ' everything from the third character on is the formula. For example, "P P() * 0.9"
            ' gives type P and formula "P() * 0.9".
            h.Add("BQClosingRelationRow", "IDBQClosingRelation", 1, "Type", tf.Substring(0, 1), "Formula", tf.Substring(2), "IDBQList", 1, "IDProductionList", 2)
        Next
        Return order
    End Function

    ''' <summary>The order rows as "v/v/.. v/v/..", the columns given.</summary>
    Private Shared Function Rows(h As TestHost, cols As String) As String
        Dim rs As ISAFObject = h.Server.InitObject("SELECT " & cols & " FROM BDBookingORow ORDER BY ID")
        Dim res As New List(Of String)
        Do While Not rs.EOF
            ' Double values are made Decimal before formatting so they print like the Decimal
            ' columns. The invariant culture keeps "." as the decimal separator. A Null field
            ' converts to an empty string, which gives the empty part in "33.33//55/1".
            res.Add(String.Join("/", cols.Split(","c).Select(Function(c) Convert.ToString(If(TypeOf rs.Field(c.Trim()) Is Double, CDec(rs.Field(c.Trim())), rs.Field(c.Trim())), Globalization.CultureInfo.InvariantCulture))))
            rs.NextRec()
        Loop
        Return String.Join(" ", res)
    End Function

    Private Shared Function MakeQuery(h As TestHost, order As Integer, ParamArray more() As Object) As ISAFParams
        ' The defaults are relation 1, query dates over 2024 and constant 1000. The pairs in more
        ' are appended after them.
        Dim kv As New List(Of Object) From {"IDBQClosingRelation", 1, "QueryBDate", #1/1/2024#, "QueryEDate", #12/31/2024#, "Constant", 1000D}
        kv.AddRange(more)
        Return h.Exec("BQClosingRelation", "MakeQuery", order, kv.ToArray())
    End Function

    <Fact>
    Public Sub MakeQueryFillsOrderRowsFromRelation()
        Using h As New TestHost
            Dim order As Integer = Setup(h, "V 100", "P P() * 0.9")
            ' Only row 2 (the P row) gets its own account, 77.
            h.Server.Connect.ExecuteSQL("UPDATE BQClosingRelationRow SET IDBRAccount=77 WHERE ID=2")
            Assert.True(CBool(MakeQuery(h, order).ParamsValue("Result")))
            ' The V row's 100 is split over L1's three projects as 33.33, 33.33, 33.34, the last
            ' taking the rounding remainder. The P row's 450 follows the project amounts
            ' 100:300:200, giving 75, 225, 150. All rows carry the relation's account 55 on the
            ' credit side.
            Assert.Equal("33.33//55/1 33.33//55/2 33.34//55/3 75/77/55/1 225/77/55/2 150/77/55/3", Rows(h, "Amount, IDD_Account, IDC_Account, IDD_GRProject"))
            ' the order's rate (read also when the relation is given) takes the unfinished production off the base amounts
            h.Server.Connect.ExecuteSQL("UPDATE GDocument SET ExchangeRate=1 WHERE ID=" & order)
            ' With rate 1 and UnfinishedProduction 100, the P rows' base amounts become 67.5,
            ' 202.5, 135: still 1:3:2, now 405 in total. The V rows stay the same.
            MakeQuery(h, order, "UnfinishedProduction", 100D)
            Assert.Equal("33.33 33.33 33.34 67.5 202.5 135", Rows(h, "AmountBase"))
        End Using
    End Sub

    <Fact>
    Public Sub MakeQueryDistributesByQuantityAndProduction()
        Using h As New TestHost
            ' Three relation rows: O with a constant 50, U with S()/10, and A with a constant 600.
            Dim order As Integer = Setup(h, "O 50", "U S()/10", "A 600")
            ' a credit relation puts its account on the debit side
            h.Server.Connect.ExecuteSQL("UPDATE BQClosingRelation SET Type='C'")
            MakeQuery(h, order)
            ' O's 50 follows the quantities 2:6:2, giving amounts 10, 30, 10 with equal
            ' quantities. U's 100 follows the amounts 1:3:2, giving 16.67, 50, 33.33, with
            ' quantities as fractions that add up to 1. The last three rows come from A, whose
            ' amounts and quantities each total 600.
            Assert.Equal("10/10/55 30/30/55 10/10/55 16.67/0.166666666666667/55 50/0.5/55 33.33/0.333333333333333/55 40/48/55 60/72/55 500/480/55", Rows(h, "Amount, Quantity, IDD_Account"))
        End Using
    End Sub

    <Fact>
    Public Sub MakeQueryStopsOnFormulaErrorsAndMissingID()
        Using h As New TestHost
            Dim order As Integer = Setup(h, "V 100")
            ' The order gets a row of its own, to see what the failing runs below do to it.
            BookingOrderTests.AddRow(h, order, "Amount", 1)
            ' With ID 0 there is no order, so Result stays Nothing and the existing row is still
            ' counted afterwards.
            Assert.Null(h.Exec("BQClosingRelation", "MakeQuery", 0, "IDBQClosingRelation", 1).ParamsValue("Result"))
            Assert.Equal(1, CInt(h.Scalar("SELECT COUNT(*) FROM BDBookingORow")))
            Dim cb As New TestCallback
            h.Server.Connect.ExecuteSQL("UPDATE BQClosingRelation SET AmountFormula='S(NOQ, P1)'")
            ' An unknown list (NOQ) in the amount formula fails the run, with a message through
            ' the callback.
            Assert.Null(MakeQuery(h, order, "CallBack", cb, "StartAmountBDate", #1/1/2024#).ParamsValue("Result"))
            h.Server.Connect.ExecuteSQL("UPDATE BQClosingRelation SET AmountFormula='S(L1, NOP)'")
            ' An unknown period (NOP) fails the run with a second message.
            MakeQuery(h, order, "CallBack", cb, "StartAmountBDate", #1/1/2024#)
            Assert.Equal(2, cb.Messages.Count)
            Assert.Contains("NOQ", cb.Messages(0))
            Assert.Contains("NOP", cb.Messages(1))
            ' The runs that failed on their formula still left the order with no rows.
            Assert.Equal(0, CInt(h.Scalar("SELECT COUNT(*) FROM BDBookingORow")))
            ' without begin dates the periods give them: P1 for the formula, the row's period for its query
            h.Server.Connect.ExecuteSQL("UPDATE BQClosingRelation SET AmountFormula='S(L1, P1) / 6'")
            h.Server.Connect.ExecuteSQL("UPDATE BQClosingRelationRow SET IDBRPeriod=1")
            ' S(L1, P1) sums L1's rows 100 + 300 + 200 = 600 over P1. Divided by 6 that gives 100,
            ' written as 33.33, 33.33, 33.34.
            h.Exec("BQClosingRelation", "MakeQuery", order, "IDBQClosingRelation", 1, "StartAmountEDate", #12/31/2024#, "QueryEDate", #6/30/2024#)
            Assert.Equal("33.33 33.33 33.34", Rows(h, "Amount"))
        End Using
    End Sub

    <Fact>
    Public Sub MakeQueryDialogChoosesRelationAndChecksDates()
        Using h As New TestHost
            Dim cb As New TestCallback
            ' The licence flag is turned on, so MakeQuery shows its dialog through the callback.
            h.Server.SetLicence(SAFServerAttributeEnum.SAFServerAttrUseBQC, True)
            ' No relation has been set up yet, which gives the first message.
            h.Exec("BQClosingRelation", "MakeQuery", 1, "CallBack", cb)
            Dim order As Integer = Setup(h, "V 100")
            ' the query may not begin before the date bookings are fixed to (option DateFixed, today when unset)
            cb.Values("Query begin") = #1/1/2024#
            ' With DateFixed unset, the check date is today, and a 2024 query begin is refused
            ' (second message).
            h.Exec("BQClosingRelation", "MakeQuery", order, "CallBack", cb)
            ' DateFixed is stored as an OLE Automation date number. At 31 Dec 2023 it lets a 2024
            ' begin pass.
            h.Server.Connect.SetOption(0, "DateFixed", "Booking", #12/31/2023#.ToOADate())
            cb.Values("Query end") = #12/31/2023#
            ' An end date before the begin date gives the third message.
            h.Exec("BQClosingRelation", "MakeQuery", order, "CallBack", cb)
            Assert.Equal(3, cb.Messages.Count)
            Assert.Equal("No closing relations exist", cb.Messages(0))
            Assert.StartsWith("Query begin must be grater than ", cb.Messages(1))
            Assert.Equal("Query end must be grater than Query begin", cb.Messages(2))
            ' None of the three refused runs wrote order rows.
            Assert.Equal(0, CInt(h.Scalar("SELECT COUNT(*) FROM BDBookingORow")))
            ' answered: CR1 (the default), constant 100, for an order in currency 3 at rate 1.25 on its deal date
            cb.Messages.Clear()
            cb.Values("Query end") = #12/31/2024#
            cb.Values("Constant") = 100D
            ' The base currency is 1, and the order is moved to currency 3.
            h.Server.Connect.SetOption(0, "GRCurrency", "BaseCurrency", 1)
            h.Server.Connect.ExecuteSQL("UPDATE GDocument SET IDGRCurrency=3, DealDate='2024-05-15'")
            ' The rate dated 1 May 2024 is the latest one on or before the deal date of 15 May, so
            ' it is the one applied.
            h.Server.Connect.ExecuteSQL("INSERT INTO GRCurrencyRate (IDGRCurrency, Rate, RateDate) VALUES (3, 1.25, '2024-05-01')")
            Assert.True(CBool(h.Exec("BQClosingRelation", "MakeQuery", order, "CallBack", cb).ParamsValue("Result")))
            Assert.Empty(cb.Messages)
            ' AmountBase holds constant 100 split as 33.33, 33.33, 33.34. Amount is the base
            ' divided by 1.25: 33.33/1.25 = 26.664 gives 26.66, and 33.34/1.25 = 26.672 gives
            ' 26.67.
            Assert.Equal("26.66/33.33 26.66/33.33 26.67/33.34", Rows(h, "Amount, AmountBase"))
        End Using
    End Sub

End Class
