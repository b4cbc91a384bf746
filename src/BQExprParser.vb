' Evaluates formula strings for a COM caller: an Expression object parses the text and calls back
' into ComputeFunction for each named function it meets. Init must run first, since it stores the
' params bag, the server and the query table name that later calls rely on. Evaluate resets the
' shared error text, evaluates, and on any parser or callback error returns Nothing and writes
' both messages into the params "Error" entry. Sum and quantity functions run a query over a named
' table and period, while proportional and constant functions read amounts straight from the
' params. Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

<System.Runtime.InteropServices.ProgId("BQExprParser_NET.BQExprParser")>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class BQExprParser
    Implements ISAFParserCallback
    Private mSAFServer As ISAFServer
    ''' <summary>
    ''' Set by Evaluate for each call and read by ComputeFunction, so a syntax check never touches
    ''' the database.
    ''' </summary>
    Private mCheckOnly As Boolean
    ''' <summary>
    ''' Callbacks record failures here and return 0 instead of raising, so Evaluate must check it
    ''' besides the parser's own flag.
    ''' </summary>
    Private mError As String
    Private mParams As ISAFParams
    Private mQueryTable As String


    ''' <summary>
    ''' Any exception jumps to err_ and yields False, and fields already assigned before the failure
    ''' stay set.
    ''' </summary>
    Public Function Init(ByRef pParams As ISAFParams) As Boolean
        On Error GoTo err_
        Init = True
        mParams = pParams
        mSAFServer = SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "SAFServer")
        mQueryTable = SAF.ServFunctions.SAFServFunctions.ParamsValue(pParams, "QueryTable")
        ' An empty or absent QueryTable falls back to BQList.
        If mQueryTable = "" Then mQueryTable = "BQList"
        gSAFLanguage = mSAFServer.Attributes(SAFServerAttributeEnum.SAFLanguage)
        LoadSAFStrings()
        Exit Function
err_:
        Init = False
    End Function


    Public Function Evaluate(ByVal pExpression As String, Optional ByVal pCheckOnly As Boolean = False) As Object
        Dim oExpr As Expression
        oExpr = New Expression(Me)
        mCheckOnly = pCheckOnly
        mError = ""
        Evaluate = oExpr.Evaluate(pExpression)
        ' Either error source discards the numeric result; the messages are joined with parser
        ' text first.
        If oExpr.IsError OrElse mError <> "" Then
            Evaluate = Nothing
            SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "Error") = oExpr.ErrMsg & mError
        End If
    End Function

    Public Function ComputeFunction(ByVal name As String, ByVal ParamArray paramValues() As String) As Object Implements ISAFParserCallback.ComputeFunction
        If mCheckOnly = True Then
            ComputeFunction = 1
            Exit Function
        End If

        Select Case name.ToUpper
            'ELT:<sum>
            Case "S", "SUM", "SUMMA", "Q", "QUANTITY", "K", "KOGUS"

                ' Called with no arguments, every sum or quantity name returns the caller's
                ' SumAmount as is.
                If paramValues.Count = 0 Then
                    Return CDec(SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "SumAmount"))
                End If
                ' One argument means no period code, so the error names an empty period.
                If paramValues.Count < 2 Then
                    mError = SStr(safStrings.str_ErrBRPeriodNotFound, "")
                    Return 0
                End If

                ' Find BRPeriod record
                Dim oBRPeriod As ISAFObject
                Dim oBRPeriodFilter As ISAFParams
                ' Single quotes are doubled, so a code O'X becomes the filter Code = 'O''X'.
                oBRPeriod = mSAFServer.InitObject("BRPeriod", "", "Code = '" & Replace(Trim(paramValues(1)), "'", "''") & "'", "", SAFRecordSetType.RecordSet)
                If oBRPeriod.EOF = True Then
                    mError = SStr(safStrings.str_ErrBRPeriodNotFound, Trim(paramValues(1)))
                    Return 0
                End If
                oBRPeriodFilter = mSAFServer.newISAFParams
                SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "ID", "1") = oBRPeriod.Field("ID")

                ' Pre-1900 begin dates or the WQList table take the period from CalcPeriod
                ' relative to EndDate; otherwise the caller's own BeginDate and EndDate are used.
                ' The function's return slot briefly holds this two-date array.
                If CDate(SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "BeginDate")) < #1/1/1900# Or mQueryTable = "WQList" Then
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "RefDate") = SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "EndDate")
                    ComputeFunction = oBRPeriod.Execute("CalcPeriod", oBRPeriodFilter, 0)

                    ' Anything other than an array from CalcPeriod counts as an invalid period.
                    If Not IsArray(ComputeFunction) Then
                        mError = SStr(safStrings.str_ErrInvalidBRPeriod, Trim(paramValues(1)))
                        Return 0
                    End If
                Else
                    Dim bpds(1) As Object
                    bpds(0) = SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "BeginDate")
                    bpds(1) = SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "EndDate")
                    ComputeFunction = bpds
                End If

                Dim oQueryTable As ISAFObject
                oQueryTable = mSAFServer.InitObject(mQueryTable, "", "Code = '" & Replace(Trim(paramValues(0)), "'", "''") & "'", "", SAFRecordSetType.RecordSet)
                If oQueryTable.EOF = True Then
                    mError = SStr(safStrings.str_ErrBQListNotFound, Trim(paramValues(0)))
                    Return 0
                End If
                ' A fresh params object replaces the period filter before building the query.
                oBRPeriodFilter = mSAFServer.newISAFParams
                SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "ID", "1") = oQueryTable.Field("ID")
                SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "BeginDate") = CDate(CType(ComputeFunction, Object())(0))
                SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "BeginDate", "Type") = SAFDataType.SAFDateFld
                SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "EndDate") = CDate(CType(ComputeFunction, Object())(1))
                SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "EndDate", "Type") = SAFDataType.SAFDateFld
                SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "SwitchDB_CR") = False

                ' S, SUM and SUMMA total the configured AmountField; Q, QUANTITY, K and KOGUS
                ' total Quantity.
                If name.ToUpper = "S" OrElse name.ToUpper = "SUM" OrElse name.ToUpper = "SUMMA" Then
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "SumFields", "1", "Name") = SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "AmountField")
                Else
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "SumFields", "1", "Name") = "Quantity"
                End If

                ' Only WQList queries receive the caller's person IDs and extra filter.
                If mQueryTable = "WQList" Then
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "WRPersonIDs") = SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "WRPersonIDs")
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "Filter") = SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "Filter")
                End If

                oQueryTable.Execute("MakeQuery", oBRPeriodFilter, 0)
                ' The total is read from the same SumFields entry that named the field, after
                ' MakeQuery runs.
                Return CDec(SAF.ServFunctions.SAFServFunctions.ParamsValue(oBRPeriodFilter, "SumFields", "1", "Value"))

            Case "P", "PROPORTSIOON", "PROPORTIONAL"
                Return CDec(SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "ProportionAmount"))

            Case "C", "CONST", "CONSTANT"
                Return CDec(SAF.ServFunctions.SAFServFunctions.ParamsValue(mParams, "Constant"))

            ' Unknown function names give 0 and set no error, so Evaluate reports success.
            Case Else
                Return 0
        End Select
    End Function
End Class
