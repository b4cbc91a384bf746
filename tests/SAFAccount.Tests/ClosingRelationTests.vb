Imports Mellaria.SAF.SAFAccount

' SAFQuery (list queries) and UIStrings keep their state in modules: tests that run them must not run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Closing relations (BQClosingRelation, BQClosingRelationRow), their formula parser (BQExprParser) and the
''' order's CreateBQClosingRelation.</summary>
Public Class ClosingRelationTests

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
            Assert.Equal(8D, CDec(Parser(h, "Constant", 3).Evaluate("2*(C()+1)")))
        End Using
    End Sub

    <Fact>
    Public Sub ExprParserFunctionsAndErrors()
        Using h As New TestHost
            Dim q As BQExprParser = Parser(h, "SumAmount", 100D, "ProportionAmount", 25D, "BeginDate", #1/1/2024#, "EndDate", #12/31/2024#)
            Assert.Equal(125D, CDec(q.Evaluate("S() + P() + Other(1)")))
            ' a check only answers 1 for every function
            Assert.Equal(3D, CDec(q.Evaluate("S(X, Y) + Q(X, Y) + C()", True)))
            h.Server.Connect.ExecuteSQL("INSERT INTO BRPeriod (Code) VALUES ('P1')")
            Dim pp As ISAFParams = h.Server.newISAFParams()
            pp.ParamsValue("SAFServer") = h.Server
            pp.ParamsValue("BeginDate") = #1/1/2024#
            q = New BQExprParser : q.Init(pp)
            Assert.Null(q.Evaluate("S(Q1, NOPE)"))
            Assert.Contains("NOPE", CStr(pp.ParamsValue("Error")))
            Assert.Null(q.Evaluate("1 + S(NOQ, P1)"))
            Assert.Contains("NOQ", CStr(pp.ParamsValue("Error")))
            Assert.DoesNotContain("P1", CStr(pp.ParamsValue("Error")))
            Assert.Null(q.Evaluate("2 * (3"))
            Assert.Contains("')' expected", CStr(pp.ParamsValue("Error")))
        End Using
    End Sub

    <Fact>
    Public Sub CreateBQClosingRelationAsksBeforeOverwritingRows()
        Using h As New TestHost
            Dim id As Integer = CInt(h.Add("BDBookingO", "DocNo", 1).Field("ID"))
            BookingOrderTests.AddRow(h, id, "Amount", 1)
            BookingOrderTests.AddRow(h, id, "Amount", 2)
            Dim cb As New BookingOrderTests.TestCallback With {.Answer = 7}
            Assert.Null(h.Exec("BDBookingO", "CreateBQClosingRelation", id, "CallBack", cb).ParamsValue("Result"))
            Assert.Single(cb.Messages)
            ' Yes: the relation's dialog is behind the licence check; the order is after-updated all the same
            cb.Answer = 6
            Dim p As ISAFParams = h.Exec("BDBookingO", "CreateBQClosingRelation", id, "CallBack", cb)
            Assert.True(CBool(p.ParamsValue("Result")))
            Assert.Equal(id, CInt(p.ParamsValue("ReturnID")))
            Assert.True(CBool(p.ParamsValue("NoCostUpdate")))
            Assert.Equal(3, cb.Messages.Count)
            Assert.Equal(2, CInt(h.Scalar("SELECT COUNT(*) FROM BDBookingORow")))
        End Using
    End Sub

End Class
