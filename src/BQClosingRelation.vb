' Fills the rows of a booking order by spreading totals computed from a closing relation, and
' otherwise acts as a COM-visible record object that forwards the ISAFObject members to an inner
' data object. The inner object mData is created, and given its field schema, the first time
' SAFConnect is assigned, so that property must be set before any other member is used. MakeQuery,
' reached through Execute, first reads the relation header and its rows and evaluates the header
' formulas to get target totals. It then runs one list query per row into scratch BPBookingRow
' records tagged with SYS_FLAGS masks, and writes scaled copies of those records into
' BDBookingORow. Progress and messages go through an optional callback, and Option Compare Text
' makes the string comparisons and InStr searches in this file case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM registration: no class interface is generated, ISAFObject is the default interface, and the
''' ProgId is the name COM clients use to create the object. Every ISAFObject member below is
''' implemented as Private, so callers reach them only through that interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))>
<ComVisible(True)>
<ProgId("BQClosingRelation_NET.BQClosingRelation")>
Public Class BQClosingRelation
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Connection stored by the SAFConnect setter. MakeQuery opens recordsets, runs SQL and reads
    ''' options through it, so it has to be assigned before Execute is called.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records and the field schema. Nearly every ISAFObject
    ''' member forwards to it, and it is created only once, in the SAFConnect setter.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Parent object; it is only stored and returned by the Parent property.
    ''' </summary>
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Returned for the DataMessage attribute; it starts as an empty string.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Reports every instance as valid without looking at the data.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' Fills the rows of the booking order whose ID is the first ID parameter. An
    ''' IDBQClosingRelation of 0 opens an input dialog through the CallBack; any other value
    ''' supplies the relation ID, the three date pairs, Constant and UnfinishedProduction directly
    ''' in pParams. Old order rows are deleted before the new ones are built, so a run that stops
    ''' midway leaves the order partly filled.
    ''' </summary>
    Public Function MakeQuery(ByRef pParams As SAFParamsTypeLib.ISAFParams)

        Dim Constant As Decimal
        Dim BQDate, DealDate As Date
        Dim DateFixed As Date

        Dim IDCurrency As Integer
        Dim ExchangeRate, ExchangeRateRef As Double
        Dim CurrencyRate As Double
        Dim CurrencyChanged As Boolean
        Dim ShowEEKFrom As Date
        Dim BaseCurrency, RefCurrency As Integer

        Dim QueryBDate, QueryEDate As Date
        Dim ProductionBDate, ProductionEDate As Date
        Dim SeparateRegisters As Boolean
        Dim p As SAFParamsTypeLib.ISAFParams
        Dim v As Object
        Dim vPeriod As Object
        Dim Fld As String
        Dim Sum, SumBase, SumRef As Decimal
        Dim SumQ As Double
        Dim UnfinishedProduction As Decimal
        Dim SumAmount, SumAmountBase, SumAmountRef As Decimal
        Dim SumQuantity As Double

        Dim I As Integer
        Dim Q As BQExprParser
        Dim Q1 As ISAFObject
        Dim Q2 As ISAFObject
        Dim BPRow As ISAFObject

        Dim RS As ISAFObject

        Dim ProbFld As ISAFField
        Dim Fields As String
        Dim Cond As String
        Dim TDesc As String
        Dim FSumAmount, FSumAmountBase, FSumAmountRef, FSumQuantity As String
        Dim Proportion, ProportionBase, ProportionRef As Decimal
        Dim ProportionQ As Double

        Dim ProductionPeriodBegin, ProductionPeriodEnd As Date
        Dim Arr() As String
        Dim FD, FC As String

        Dim IDBDBookingO As Integer
        Dim IDBQClosingRelation As Integer

        Dim BRPeriodBegin, BRPeriodEnd As Date
        Dim Mask As Integer
        Dim BQList As ISAFObject
        Dim BRPeriod As ISAFObject

        Dim RowAmount, RowAmountBase, RowAmountRef As Decimal
        Dim RowQuantity As Double
        Dim RowCount As Integer

        Dim SumAmountC, SumAmountBaseC, SumAmountRefC As Decimal
        Dim SumQuantityC As Double
        Dim C As Integer

        ' Optional progress and message callback taken from the CallBack parameter; it stays
        ' Nothing when the caller passes none.
        Dim CB As ISAFCallback = Nothing


        ' Nothing remains the result for every exit that jumps to Exit_Handler without an explicit
        ' True or False, such as a failed check or a missing relation.
        MakeQuery = Nothing
        On Error GoTo Error_Handler
        With pParams
            ' Without at least one ID value there is no order to fill, so the function returns
            ' Nothing before touching any data.
            If .ParamsCount("ID") < 1 Then Exit Function

            IDBDBookingO = .ParamsValue("ID", 1)

            If pParams.Exists("CallBack") Then CB = .ParamsValue("CallBack")

            ' Set and Load locale
            gSAFLanguage = mSAFConnect.Parent.Attributes(SAFTypeLibNET.SAFServerAttributeEnum.SAFServerAttrLanguage)
            ' SStr reads the strings loaded here, so the language has to be set and LoadSAFStrings
            ' called before the first message box below.
            LoadSAFStrings()

            ' The order's currency, rates and dates are read for both branches below.
            RS = mSAFConnect.Parent.InitObject("SELECT IDGRCurrency, ExchangeRate, ExchangeRateRef, DocDate, DealDate FROM GDocument WHERE ID = " & IDBDBookingO,
                                                    "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
            ' When the order is not found, the currency and both rates stay zero and the dates
            ' stay blank. The later currency selection and the zero ExchangeRateRef case then
            ' apply.
            If Not RS.EOF Then
                IDCurrency = RS.Field("IDGRCurrency")
                ExchangeRate = RS.Field("ExchangeRate")
                ExchangeRateRef = RS.Field("ExchangeRateRef")
                BQDate = RS.Field("DocDate")
                DealDate = RS.Field("DealDate")
            End If
            RS = Nothing

            ' IDBQClosingRelation 0 asks the user for the relation and dates. Any other value
            ' takes them from pParams. This branch calls CB without checks, so a CallBack is
            ' required here.
            If CInt(.ParamsValue("IDBQClosingRelation")) = 0 Then
                ' Perform partial closes of BQClosingRelation

                If Not (CBool(mSAFConnect.Parent.Attributes(SAFTypeLibNET.SAFServerAttributeEnum.SAFServerAttrUseBQC)) Or CBool(mSAFConnect.Parent.Attributes(SAFTypeLibNET.SAFServerAttributeEnum.SAFServerAttrIESEnabled))) Then
                    ' Module BQ not enabled
                    CB.MsgBox(1000, SStr(safStrings.str_ErrBQCNotEnabled), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgOKOnly, "", "", 0)
                    GoTo Exit_Handler
                End If

                ' Builds the dialog: a list of relation codes with the first as default, zero
                ' Constant and UnfinishedProduction, and six fields flagged as dates.
                p = mSAFConnect.Parent.newISAFParams
                RS = mSAFConnect.Parent.InitObject("SELECT Code FROM BQClosingRelation ORDER BY Code", "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
                If RS.EOF Then
                    CB.MsgBox(1001, SStr(safStrings.str_NoBQClosingRelation), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                    GoTo Exit_Handler
                End If

                ReDim Arr(RS.Count - 1)
                Do While Not RS.EOF
                    Arr(I) = Trim(RS.Field("Code"))
                    I = I + 1
                    RS.NextRec()
                Loop
                RS = Nothing

                p.ParamsValue(SStr(safStrings.str_BQClosingRelation)) = Arr
                p.ParamsValue(SStr(safStrings.str_BQClosingRelation), "DefaultValue") = Arr(0)
                p.ParamsValue(SStr(safStrings.str_BQC_Constant)) = 0
                p.ParamsValue(SStr(safStrings.str_BQC_UnfinishedProduction)) = 0

                ' DateFixed is read from the Booking options and defaults to today. Begin dates
                ' earlier than it are rejected after the dialog.
                DateFixed = Date.FromOADate(mSAFConnect.GetOption(0, "DateFixed", "Booking", Today.ToOADate, False))

                ' The end dates default to the order date, or, when the order has none, to the
                ' last day of the current month. Example: in month 3, the first of the year plus
                ' three months is the first of month 4, and one day less is the last day of month
                ' 3.
                ProductionPeriodEnd = BQDate
                If ProductionPeriodEnd < #1/1/1900# Then
                    ProductionPeriodEnd = Date.Parse("1/1/" & Today.Year).AddMonths(Today.Month).AddDays(-1)
                End If

                p.ParamsValue(SStr(safStrings.str_BQC_StartAmountBDate), "DateFormat") = True
                p.ParamsValue(SStr(safStrings.str_BQC_StartAmountEDate), "DateFormat") = True
                p.ParamsValue(SStr(safStrings.str_BQC_StartAmountEDate)) = ProductionPeriodEnd

                p.ParamsValue(SStr(safStrings.str_BQC_QueryBDate), "DateFormat") = True
                p.ParamsValue(SStr(safStrings.str_BQC_QueryEDate), "DateFormat") = True
                p.ParamsValue(SStr(safStrings.str_BQC_QueryEDate)) = ProductionPeriodEnd

                p.ParamsValue(SStr(safStrings.str_BQC_ProductionBDate), "DateFormat") = True
                p.ParamsValue(SStr(safStrings.str_BQC_ProductionEDate), "DateFormat") = True
                p.ParamsValue(SStr(safStrings.str_BQC_ProductionEDate)) = ProductionPeriodEnd

                ' Resets the end to the blank date after the dialog defaults are set. If the
                ' dialog returns no readable StartAmountEDate, the first check below then reports
                ' a missing value.
                ProductionPeriodEnd = #12/31/1899#

                ' A False answer means the user cancelled; the Else branch then returns True
                ' without doing any work.
                If CB.InputBox(1001, p, SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgOKCancel, "") Then

                    ' Only values that parse as dates replace the locals. Anything else leaves the
                    ' blank default, which the checks below treat as not entered.
                    If IsDate(p.ParamsValue(SStr(safStrings.str_BQC_StartAmountBDate))) Then
                        ProductionPeriodBegin = p.ParamsValue(SStr(safStrings.str_BQC_StartAmountBDate))
                    End If
                    If IsDate(p.ParamsValue(SStr(safStrings.str_BQC_StartAmountEDate))) Then
                        ProductionPeriodEnd = p.ParamsValue(SStr(safStrings.str_BQC_StartAmountEDate))
                    End If
                    If IsDate(p.ParamsValue(SStr(safStrings.str_BQC_QueryBDate))) Then
                        QueryBDate = p.ParamsValue(SStr(safStrings.str_BQC_QueryBDate))
                    End If
                    If IsDate(p.ParamsValue(SStr(safStrings.str_BQC_QueryEDate))) Then
                        QueryEDate = p.ParamsValue(SStr(safStrings.str_BQC_QueryEDate))
                    End If
                    If IsDate(p.ParamsValue(SStr(safStrings.str_BQC_ProductionBDate))) Then
                        ProductionBDate = p.ParamsValue(SStr(safStrings.str_BQC_ProductionBDate))
                    End If
                    If IsDate(p.ParamsValue(SStr(safStrings.str_BQC_ProductionEDate))) Then
                        ProductionEDate = p.ParamsValue(SStr(safStrings.str_BQC_ProductionEDate))
                    End If

                    ' The three date pairs follow the same rules. A blank end date, or an end
                    ' before the begin, stops with a message. A blank begin snaps the end to the
                    ' last day of its month, and a begin before DateFixed stops. A blank begin
                    ' stays blank and is handled where it is used.
                    If ProductionPeriodEnd < #1/1/1900# Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_EnterValue, SStr(safStrings.str_BQC_StartAmountEDate)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    ElseIf ProductionPeriodEnd < ProductionPeriodBegin Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_GreaterValueNeeded, SStr(safStrings.str_BQC_StartAmountEDate), SStr(safStrings.str_BQC_StartAmountBDate)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    End If
                    If ProductionPeriodBegin < #1/1/1900# Then
                        ProductionPeriodEnd = Date.Parse("1/1/" & ProductionPeriodEnd.Year).AddMonths(ProductionPeriodEnd.Month).AddDays(-1)
                    ElseIf ProductionPeriodBegin < DateFixed Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_GreaterValueNeeded, SStr(safStrings.str_BQC_StartAmountBDate), CStr(DateFixed)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    End If

                    If QueryEDate < #1/1/1900# Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_EnterValue, SStr(safStrings.str_BQC_QueryEDate)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    ElseIf QueryEDate < QueryBDate Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_GreaterValueNeeded, SStr(safStrings.str_BQC_QueryEDate), SStr(safStrings.str_BQC_QueryBDate)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    End If
                    If QueryBDate < #1/1/1900# Then
                        QueryEDate = Date.Parse("1/1/" & QueryEDate.Year).AddMonths(QueryEDate.Month).AddDays(-1)
                    ElseIf QueryBDate < DateFixed Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_GreaterValueNeeded, SStr(safStrings.str_BQC_QueryBDate), CStr(DateFixed)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    End If

                    If ProductionEDate < #1/1/1900# Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_EnterValue, SStr(safStrings.str_BQC_ProductionEDate)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    ElseIf ProductionEDate < ProductionBDate Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_GreaterValueNeeded, SStr(safStrings.str_BQC_ProductionEDate), SStr(safStrings.str_BQC_ProductionBDate)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    End If
                    If ProductionBDate < #1/1/1900# Then
                        ProductionEDate = Date.Parse("1/1/" & ProductionEDate.Year).AddMonths(ProductionEDate.Month).AddDays(-1)
                    ElseIf ProductionBDate < DateFixed Then
                        CB.MsgBox(1001, SStr(safStrings.str_BQC_GreaterValueNeeded, SStr(safStrings.str_BQC_ProductionBDate), CStr(DateFixed)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    End If

                    ' Constant and UnfinishedProduction come back as entered. An entry that cannot
                    ' convert to Decimal raises an error that lands in Error_Handler.
                    Constant = p.ParamsValue(SStr(safStrings.str_BQC_Constant))
                    UnfinishedProduction = p.ParamsValue(SStr(safStrings.str_BQC_UnfinishedProduction))

                    ' The chosen code is trimmed and its single quotes are doubled before it goes
                    ' into the SQL literal. A code with no match stops with a message.
                    RS = mSAFConnect.Parent.InitObject("SELECT ID FROM BQClosingRelation WHERE Code = '" &
                                                                    Replace(Trim(p.ParamsValue(SStr(safStrings.str_BQClosingRelation))), "'", "''") & "'", "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
                    If RS.EOF Then
                        CB.MsgBox(1001, SStr(safStrings.str_NoSuchObject, SStr(safStrings.str_BQClosingRelation)), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        GoTo Exit_Handler
                    End If
                    IDBQClosingRelation = RS.Field("ID")
                    RS = Nothing

                Else
                    MakeQuery = True
                    GoTo Exit_Handler
                End If

            Else

                ' Non-dialog branch: the values are taken as given, without the date checks and
                ' month-end adjustments of the dialog branch.
                IDBQClosingRelation = .ParamsValue("IDBQClosingRelation")
                ProductionPeriodBegin = .ParamsValue("StartAmountBDate")
                ProductionPeriodEnd = .ParamsValue("StartAmountEDate")
                QueryBDate = .ParamsValue("QueryBDate")
                QueryEDate = .ParamsValue("QueryEDate")
                ProductionBDate = .ParamsValue("ProductionBDate")
                ProductionEDate = .ParamsValue("ProductionEDate")
                Constant = .ParamsValue("Constant")
                UnfinishedProduction = .ParamsValue("UnfinishedProduction")
                SeparateRegisters = .ParamsValue("SeparateRegisters")
            End If
        End With

        p = Nothing

        ' A False answer from the callback here goes to Error_Handler, so the result is False.
        ' Refusals at the later single steps go to Exit_Handler instead.
        If Not CB Is Nothing Then
            If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing) Then GoTo Error_Handler
        End If

        ' Q1 holds the relation header (formulas, Type, dimension IDs and Req flags) and Q2 holds
        ' its rows. Both stay open for the rest of the run, and Q2 is walked twice.
        Q1 = mSAFConnect.Parent.InitObject("SELECT * FROM BQClosingRelation WHERE ID = " & IDBQClosingRelation, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)

        Q2 = mSAFConnect.Parent.InitObject("SELECT * FROM BQClosingRelationRow WHERE IDBQClosingRelation = " & IDBQClosingRelation, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)

        If Not CB Is Nothing Then
            If Not Q2.EOF Then
                ' Progress maximum: one tick per relation row in each of the two row loops, plus a
                ' fixed allowance for the single steps.
                If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifySetMax, "", 2 * Q2.Count + 5) Then GoTo Exit_Handler
            End If
        End If

        If Not CB Is Nothing Then
            If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing) Then GoTo Exit_Handler
        End If

        ' Clean BDBookingORow
        mSAFConnect.ExecuteSQL("DELETE FROM BDBookingORow WHERE IDBDBookingO = " & IDBDBookingO, SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)

        If Not CB Is Nothing Then
            If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing) Then GoTo Exit_Handler
        End If

        ' Parser parameters for the header formulas: the server, Constant and the StartAmount
        ' period. AmountField is changed on this same params object between evaluations of one
        ' formula, so each pass reads a different amount column.
        p = mSAFConnect.Parent.newISAFParams

        p.ParamsValue("SAFServer") = mSAFConnect.Parent
        p.ParamsValue("Constant") = Constant
        p.ParamsValue("BeginDate") = ProductionPeriodBegin
        p.ParamsValue("EndDate") = ProductionPeriodEnd

        Q = New BQExprParser
        Q.Init(p)

        ' A blank AmountFormula leaves Sum, SumBase and SumRef at zero. An evaluation that returns
        ' Nothing stops with the Error text taken from the params.
        If Trim(Q1.Field("AmountFormula")) <> "" Then
            p.ParamsValue("AmountField") = "Amount"
            v = Q.Evaluate(Q1.Field("AmountFormula"), False)
            If IsNothing(v) Then
                If Not CB Is Nothing Then
                    CB.MsgBox(1001, SStr(safStrings.str_ErrCompute, p.ParamsValue("Error")), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                End If
                GoTo Exit_Handler
            End If

            ' Each total is the formula result minus the unfinished production in its currency.
            ' Base subtracts UnfinishedProduction times ExchangeRate, rounded to cents. Ref
            ' divides that amount by ExchangeRateRef, and subtracts nothing when that rate is
            ' zero, which avoids dividing by it. Example: 100 unfinished, ExchangeRate 2 and
            ' ExchangeRateRef 4 give deductions of 100, 200 and 50.
            Sum = CDec(v) - UnfinishedProduction
            If ExchangeRateRef = 0 Then
                p.ParamsValue("AmountField") = "AmountBase"
                v = Q.Evaluate(Q1.Field("AmountFormula"), False)
                SumBase = CDec(v) - CDec(Round(UnfinishedProduction * ExchangeRate, 2))
                p.ParamsValue("AmountField") = "AmountRef"
                v = Q.Evaluate(Q1.Field("AmountFormula"), False)
                SumRef = CDec(v) - 0
            Else
                p.ParamsValue("AmountField") = "AmountBase"
                v = Q.Evaluate(Q1.Field("AmountFormula"), False)
                SumBase = CDec(v) - CDec(Round(UnfinishedProduction * ExchangeRate, 2))
                p.ParamsValue("AmountField") = "AmountRef"
                v = Q.Evaluate(Q1.Field("AmountFormula"), False)
                SumRef = CDec(v) - CDec(Round(UnfinishedProduction * ExchangeRate / ExchangeRateRef, 2))
            End If
        End If

        ' The quantity formula is evaluated once. A blank formula leaves SumQ at zero, and a
        ' failed evaluation stops with a message.
        If Trim(Q1.Field("QuantityFormula")) <> "" Then
            v = Q.Evaluate(Q1.Field("QuantityFormula"), False)
            If IsNothing(v) Then
                If Not CB Is Nothing Then
                    CB.MsgBox(1001, SStr(safStrings.str_ErrCompute, p.ParamsValue("Error")), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                End If
                GoTo Exit_Handler
            End If
            SumQ = v
        End If

        Q = Nothing
        p = Nothing

        If Not CB Is Nothing Then
            If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing) Then GoTo Exit_Handler
        End If

        ' Clean BPBookingRow
        mSAFConnect.ExecuteSQL("DELETE FROM BPBookingRow WHERE IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, SAFTypeLibNET.SQLExecuteEnum.SAFDelGarbage)
        ' BPBookingRow records with no IDBPBooking and the current user's ID are this run's
        ' scratch area. The delete above empties it, so only rows produced below are counted.
        ' BQList fills the scratch area and BRPeriod computes period bounds.
        BQList = mSAFConnect.Parent.NewObject("BQList")
        BRPeriod = mSAFConnect.Parent.InitObject("BRPeriod", "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
        With Q2
            I = 0
            Do While Not .EOF
                If Not CB Is Nothing Then
                    If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing) Then GoTo Error_Handler
                End If

                ' Row period: with an explicit QueryBDate, every row uses the query range. With a
                ' blank begin, a row without IDBRPeriod covers everything up to QueryEDate. A row
                ' with an IDBRPeriod asks CalcPeriod for bounds relative to QueryEDate and expects
                ' an array of begin and end; anything else stops with a message.
                If QueryBDate < #1/1/1900# Then
                    If CInt(.Field("IDBRPeriod")) = 0 Then
                        BRPeriodBegin = #12/31/1899#
                        BRPeriodEnd = QueryEDate
                    Else
                        p = mSAFConnect.Parent.newISAFParams
                        p.ParamsValue("ID", 1) = .Field("IDBRPeriod")
                        p.ParamsValue("RefDate") = QueryEDate
                        vPeriod = BRPeriod.Execute("CalcPeriod", p, 0)
                        If Not IsArray(vPeriod) Then
                            If Not CB Is Nothing Then
                                CB.MsgBox(1001, SStr(safStrings.str_ErrBRPeriodNotFound, ""), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                            End If
                            GoTo Exit_Handler
                        End If
                        BRPeriodBegin = CType(vPeriod, Object())(0)
                        BRPeriodEnd = CType(vPeriod, Object())(1)
                        p = Nothing
                    End If
                Else
                    BRPeriodBegin = QueryBDate
                    BRPeriodEnd = QueryEDate
                End If

                ' Runs the row's list into the scratch table for that period. NoDelete keeps the
                ' rows from earlier iterations. The UPDATE then tags the new rows, those still at
                ' SYS_FLAGS 0, with 1000 plus the row index; for example, the third row (I = 2)
                ' gets 1002.
                p = mSAFConnect.Parent.newISAFParams
                p.ParamsValue("ID", 1) = .Field("IDBQList")
                p.ParamsValue("BeginDate") = BRPeriodBegin
                p.ParamsValue("BeginDate", "Type") = SAFTypeLibNET.SAFDataType.SAFDate
                p.ParamsValue("EndDate") = BRPeriodEnd
                p.ParamsValue("EndDate", "Type") = SAFTypeLibNET.SAFDataType.SAFDate
                p.ParamsValue("SwitchDB_CR") = False
                p.ParamsValue("NoDelete") = True
                BQList.Execute("MakeQuery", p, 0)
                mSAFConnect.ExecuteSQL("UPDATE BPBookingRow SET SYS_FLAGS = 1000 + " & I & " WHERE SYS_FLAGS = 0 AND IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, SAFTypeLibNET.SQLExecuteEnum.SAFDelGarbage)
                I = I + 1
                .NextRec()
            Loop
        End With

        If Not CB Is Nothing Then
            If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing) Then GoTo Exit_Handler
        End If

        ' Grand totals over all tagged scratch rows. They are the denominators for each row's
        ' share in the second loop.
        RS = mSAFConnect.Parent.InitObject("SELECT Sum(Amount) AS A, Sum(AmountBase) AS ABase, Sum(AmountRef) AS ARef, Sum(Quantity) AS Q FROM BPBookingRow WHERE IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
        SumAmount = RS.Field("A")
        SumAmountBase = RS.Field("ABase")
        SumAmountRef = RS.Field("ARef")
        SumQuantity = RS.Field("Q")
        RS = Nothing

        ' Header Type D puts a row's own dimension values on the IDD_ side and the counterpart on
        ' the IDC_ side; any other Type swaps them. FD and FC are used when the column list is
        ' built.
        If CStr(Q1.Field("Type")) = "D" Then
            FD = "IDD_"
            FC = "IDC_"
        Else
            FD = "IDC_"
            FC = "IDD_"
        End If

        ' A second parser for the row formulas, on the query period. SumAmount and
        ' ProportionAmount are set on its params before each evaluation.
        p = mSAFConnect.Parent.newISAFParams
        p.ParamsValue("SAFServer") = mSAFConnect.Parent

        p.ParamsValue("BeginDate") = QueryBDate
        p.ParamsValue("EndDate") = QueryEDate
        Q = New BQExprParser
        Q.Init(p)

        With Q2
            I = 0
            .FirstRec()
            Do While Not .EOF
                If Not CB Is Nothing Then
                    If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing) Then GoTo Error_Handler
                End If

                ' Count and totals of only this row's tagged scratch rows.
                RS = mSAFConnect.Parent.InitObject("SELECT Count(*) AS C, Sum(Amount) AS A, Sum(AmountBase) AS ABase, Sum(AmountRef) AS ARef, Sum(Quantity) AS Q FROM BPBookingRow WHERE SYS_FLAGS = 1000 + " & I & " AND IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
                RowAmount = RS.Field("A")
                RowAmountBase = RS.Field("ABase")
                RowAmountRef = RS.Field("ARef")
                RowQuantity = RS.Field("Q")
                RowCount = RS.Field("C")
                RS = Nothing

                ' The row Formula is evaluated four times, with SumAmount set to the header total
                ' for amount, base, ref and quantity, and ProportionAmount set to this row's share
                ' of that total. Example: a row amount of 300 out of 1200, with Sum 400, gives
                ' ProportionAmount 100. A zero grand total gives a share of 0 instead of dividing
                ' by zero. The amount result rounds to 2 places and the others to 10.
                If Trim(.Field("Formula")) <> "" Then
                    p.ParamsValue("SumAmount") = Sum
                    If SumAmount = 0 Then
                        p.ParamsValue("ProportionAmount") = 0
                    Else
                        p.ParamsValue("ProportionAmount") = RowAmount / SumAmount * Sum
                    End If
                    v = Q.Evaluate(.Field("Formula"), False)
                    If IsNothing(v) Then
                        If Not CB Is Nothing Then
                            CB.MsgBox(1001, SStr(safStrings.str_ErrCompute, p.ParamsValue("Error")), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                        End If
                        GoTo Exit_Handler
                    End If
                    Proportion = Round(v, 2)

                    p.ParamsValue("SumAmount") = SumBase
                    If SumAmountBase = 0 Then
                        p.ParamsValue("ProportionAmount") = 0
                    Else
                        p.ParamsValue("ProportionAmount") = RowAmountBase / SumAmountBase * SumBase
                    End If
                    v = Q.Evaluate(.Field("Formula"), False)
                    ProportionBase = Round(v, 10)

                    p.ParamsValue("SumAmount") = SumRef
                    If SumAmountRef = 0 Then
                        p.ParamsValue("ProportionAmount") = 0
                    Else
                        p.ParamsValue("ProportionAmount") = RowAmountRef / SumAmountRef * SumRef
                    End If
                    v = Q.Evaluate(.Field("Formula"), False)
                    ProportionRef = Round(v, 10)

                    p.ParamsValue("SumAmount") = SumQ
                    If SumQuantity = 0 Then
                        p.ParamsValue("ProportionAmount") = 0
                    Else
                        p.ParamsValue("ProportionAmount") = RowQuantity / SumQuantity * SumQ
                    End If
                    v = Q.Evaluate(.Field("Formula"), False)
                    ProportionQ = Round(v, 10)
                Else
                    ' A blank Formula gives zero targets, so every guard below fails and the
                    ' expressions keep their zero defaults.
                    Proportion = 0
                    ProportionBase = 0
                    ProportionRef = 0
                    ProportionQ = 0
                End If

                ' Each F string is a SQL expression plus a trailing comma for the INSERT select
                ' list. The literal 0 stays whenever a guard below fails, and the guards also keep
                ' every divisor non-zero. Mask selects which tagged scratch rows are copied.
                FSumAmount = "0,"
                FSumAmountBase = "0,"
                FSumAmountRef = "0,"
                FSumQuantity = "0,"
                Mask = 1000 + I

                Select Case CStr(.Field("Type"))
                    ' P scales each scratch row so that the set sums to the target: Amount is
                    ' divided by RowAmount/Proportion. Example: RowAmount 300 and Proportion 60
                    ' give a divisor of 5, so a row of 150 becomes 30. Base, ref and quantity
                    ' scale the same way against their own totals.
                    Case "P"
                        If RowAmount <> 0 And Proportion <> 0 Then
                            FSumAmount = "round(Amount / " & SQLDouble(RowAmount / Proportion) & ", 2),"
                        End If
                        If RowAmountBase <> 0 And ProportionBase <> 0 Then
                            FSumAmountBase = "round(AmountBase / " & SQLDouble(RowAmountBase / ProportionBase) & ", 2),"
                        End If
                        If RowAmountRef <> 0 And ProportionRef <> 0 Then
                            FSumAmountRef = "round(AmountRef / " & SQLDouble(RowAmountRef / ProportionRef) & ", 2),"
                        End If
                        If RowQuantity <> 0 And ProportionQ <> 0 Then
                            FSumQuantity = "Quantity / " & SQLDouble(RowQuantity / ProportionQ) & ","
                        End If
                    ' V ignores the source values and gives every scratch row an equal part of
                    ' each target: Proportion 100 over 4 rows is 25 each. With no rows, all four
                    ' columns stay at zero.
                    Case "V"
                        If RowCount > 0 Then
                            FSumAmount = "round(" & SQLDouble(Proportion / RowCount) & ", 2),"
                            FSumAmountBase = "round(" & SQLDouble(ProportionBase / RowCount) & ", 2),"
                            FSumAmountRef = "round(" & SQLDouble(ProportionRef / RowCount) & ", 2),"
                            FSumQuantity = SQLDouble(ProportionQ / RowCount) & ","
                        End If
                    ' U scales the amounts like P but derives the quantity from AmountBase, so
                    ' quantity follows the base-amount weights.
                    Case "U"
                        If RowAmount <> 0 And Proportion <> 0 Then
                            FSumAmount = "round(Amount / " & SQLDouble(RowAmount / Proportion) & ", 2),"
                        End If
                        If RowAmountBase <> 0 And ProportionBase <> 0 Then
                            FSumAmountBase = "round(AmountBase / " & SQLDouble(RowAmountBase / ProportionBase) & ", 2),"
                        End If
                        If RowAmountRef <> 0 And ProportionRef <> 0 Then
                            FSumAmountRef = "round(AmountRef / " & SQLDouble(RowAmountRef / ProportionRef) & ", 2),"
                        End If
                        If RowAmountBase <> 0 And ProportionQ <> 0 Then
                            FSumQuantity = "AmountBase / " & SQLDouble(RowAmountBase / ProportionQ) & ","
                        End If
                    ' O weights all three amount columns and the quantity by each row's Quantity,
                    ' so the amounts follow quantities.
                    Case "O"
                        If RowQuantity <> 0 And Proportion <> 0 Then
                            FSumAmount = "round(Quantity / " & SQLDouble(RowQuantity / Proportion) & ", 2),"
                        End If
                        If RowQuantity <> 0 And ProportionBase <> 0 Then
                            FSumAmountBase = "round(Quantity / " & SQLDouble(RowQuantity / ProportionBase) & ", 2),"
                        End If
                        If RowQuantity <> 0 And ProportionRef <> 0 Then
                            FSumAmountRef = "round(Quantity / " & SQLDouble(RowQuantity / ProportionRef) & ", 2),"
                        End If
                        If RowQuantity <> 0 And ProportionQ <> 0 Then
                            FSumQuantity = "Quantity / " & SQLDouble(RowQuantity / ProportionQ) & ","
                        End If
                    Case "A", "K"
                        Mask = 2000 + I
                        If ProductionBDate < #1/1/1900# Then
                            If CInt(.Field("IDProductionPeriod")) = 0 Then
                                BRPeriodBegin = Date.FromOADate(0)
                                BRPeriodEnd = ProductionEDate
                            Else
                                p = mSAFConnect.Parent.newISAFParams
                                p.ParamsValue("ID", 1) = .Field("IDProductionPeriod")
                                p.ParamsValue("RefDate") = ProductionEDate
                                vPeriod = BRPeriod.Execute("CalcPeriod", p, 0)
                                If Not IsArray(vPeriod) Then
                                    If Not CB Is Nothing Then
                                        CB.MsgBox(1001, SStr(safStrings.str_ErrBRPeriodNotFound, ""), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                                    End If
                                    GoTo Exit_Handler
                                End If
                                BRPeriodBegin = CType(vPeriod, Object())(0)
                                BRPeriodEnd = CType(vPeriod, Object())(1)
                                p = Nothing
                            End If
                        Else
                            BRPeriodBegin = ProductionBDate
                            BRPeriodEnd = ProductionEDate
                        End If

                        p = mSAFConnect.Parent.newISAFParams
                        p.ParamsValue("ID", 1) = .Field("IDProductionList")
                        p.ParamsValue("BeginDate") = BRPeriodBegin
                        p.ParamsValue("BeginDate", "Type") = SAFTypeLibNET.SAFDataType.SAFDate
                        p.ParamsValue("EndDate") = BRPeriodEnd
                        p.ParamsValue("EndDate", "Type") = SAFTypeLibNET.SAFDataType.SAFDate
                        p.ParamsValue("SwitchDB_CR") = False
                        p.ParamsValue("NoDelete") = True
                        BQList.Execute("MakeQuery", p, 0)
                        mSAFConnect.ExecuteSQL("UPDATE BPBookingRow SET SYS_FLAGS = 2000 + " & I & " WHERE SYS_FLAGS = 0 AND IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, SAFTypeLibNET.SQLExecuteEnum.SAFDelGarbage)

                        ' For each source row tagged 1000 plus I, a condition is built from the
                        ' row's list-view fields, so that only production rows with the same
                        ' dimension values are adjusted. The view fields are read again for each
                        ' source row.
                        BPRow = mSAFConnect.Parent.InitObject("SELECT * FROM BPBookingRow  WHERE SYS_FLAGS = 1000 + " & I & " AND IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
                        Do While Not BPRow.EOF
                            Cond = ""
                            RS = mSAFConnect.Parent.InitObject("SELECT Field FROM BQListView WHERE IDBQList = " & CStr(.Field("IDBQList")), "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
                            With RS
                                .FirstRec()
                                Do While Not .EOF
                                    Fld = .Field("Field")
                                    ' Only view fields that contain a dot and do not mention
                                    ' Amount or Quantity become conditions. The part before the
                                    ' dot maps to an ID column: D_ becomes IDD_, C_ becomes IDC_,
                                    ' and anything else gets an ID prefix, so D_BRAccount.Code
                                    ' gives IDD_BRAccount. Zero IDs add no condition, and each
                                    ' condition ends with AND so the fixed filter can follow it.
                                    If InStr(Fld, "Amount") = 0 And
                                    InStr(Fld, "Quantity") = 0 And
                                    InStr(Fld, ".") > 0 Then
                                        Fld = Left(Fld, InStr(Fld, ".") - 1)
                                        If Left(Fld, 2) = "D_" Then
                                            Fld = "IDD_" & Mid(Fld, 3)
                                        ElseIf Left(Fld, 2) = "C_" Then
                                            Fld = "IDC_" & Mid(Fld, 3)
                                        Else
                                            Fld = "ID" & Fld
                                        End If
                                        If CInt(BPRow.Field(Fld)) <> 0 Then
                                            Cond = Cond & Fld & " = " & CStr(BPRow.Field(Fld)) & " AND "
                                        End If
                                    End If
                                    .NextRec()
                                Loop
                            End With
                            RS = Nothing

                            ' Totals of the matching production rows; they serve as the weight
                            ' denominators in the expressions below.
                            RS = mSAFConnect.Parent.InitObject("SELECT Count(*) AS C, Sum(Amount) AS A, Sum(AmountBase) AS ABase, Sum(AmountRef) AS ARef, Sum(Quantity) AS Q FROM BPBookingRow WHERE " &
                                                                    Cond & " SYS_FLAGS = 2000 + " & I & " AND IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, "", "", "",
                                                                    SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
                            SumAmountC = RS.Field("A")
                            SumAmountBaseC = RS.Field("ABase")
                            SumAmountRefC = RS.Field("ARef")
                            SumQuantityC = RS.Field("Q")
                            C = RS.Field("C")
                            RS = Nothing

                            ' Calculate quantity coefficient
                            If CStr(.Field("Type")) = "A" Then
                                ' Type A takes the source row's share of the target, its value
                                ' divided by RowAmount/Proportion, and splits it over the matching
                                ' production rows by their Amount; quantity is split by
                                ' AmountBase. Example: a source row of 150 with RowAmount 300 and
                                ' Proportion 60 gives a share of 30. A production row of 50, among
                                ' matching rows totalling 200, then gets 7.5.
                                If RowAmount <> 0 And Proportion <> 0 And SumAmountC <> 0 Then
                                    FSumAmount = "round(Amount / " & SQLDouble(SumAmountC) & " * " & SQLDouble(CDec(BPRow.Field("Amount")) / (RowAmount / Proportion)) & ", 2),"
                                End If
                                If RowAmountBase <> 0 And ProportionBase <> 0 And SumAmountBaseC <> 0 Then
                                    FSumAmountBase = "round(AmountBase / " & SQLDouble(SumAmountBaseC) & " * " & SQLDouble(CDec(BPRow.Field("AmountBase")) / (RowAmountBase / ProportionBase)) & ", 2),"
                                End If
                                If RowAmountRef <> 0 And ProportionRef <> 0 And SumAmountRefC <> 0 Then
                                    FSumAmountRef = "round(AmountRef / " & SQLDouble(SumAmountRefC) & " * " & SQLDouble(CDec(BPRow.Field("AmountRef")) / (RowAmountRef / ProportionRef)) & ", 2),"
                                End If
                                If RowQuantity <> 0 And ProportionQ <> 0 And SumAmountBaseC <> 0 Then
                                    FSumQuantity = "AmountBase / " & SQLDouble(SumAmountBaseC) & " * " & SQLDouble(CDec(BPRow.Field("Quantity")) / (RowQuantity / ProportionQ)) & ","
                                End If
                            Else
                                ' Type K splits every column's share by the production rows'
                                ' Quantity instead.
                                If RowAmount <> 0 And Proportion <> 0 And SumQuantityC <> 0 Then
                                    FSumAmount = "round(Quantity / " & SQLDouble(SumQuantityC) & " * " & SQLDouble(CDec(BPRow.Field("Amount")) / (RowAmount / Proportion)) & ", 2),"
                                End If
                                If RowAmountBase <> 0 And ProportionBase <> 0 And SumQuantityC <> 0 Then
                                    FSumAmountBase = "round(Quantity / " & SQLDouble(SumQuantityC) & " * " & SQLDouble(CDec(BPRow.Field("AmountBase")) / (RowAmountBase / ProportionBase)) & ", 2),"
                                End If
                                If RowAmountRef <> 0 And ProportionRef <> 0 And SumQuantityC <> 0 Then
                                    FSumAmountRef = "round(Quantity / " & SQLDouble(SumQuantityC) & " * " & SQLDouble(CDec(BPRow.Field("AmountRef")) / (RowAmountRef / ProportionRef)) & ", 2),"
                                End If
                                If RowQuantity <> 0 And ProportionQ <> 0 And SumQuantityC <> 0 Then
                                    FSumQuantity = "Quantity / " & SQLDouble(SumQuantityC) & " * " & SQLDouble(CDec(BPRow.Field("Quantity")) / (RowQuantity / ProportionQ)) & ","
                                End If
                            End If
                            ' Calculate amounts
                            mSAFConnect.ExecuteSQL("UPDATE BPBookingRow SET Amount = " & FSumAmount & " AmountBase = " & FSumAmountBase & "AmountRef = " & FSumAmountRef & " Quantity = " & Left(FSumQuantity, Len(FSumQuantity) - 1) & " WHERE " & Cond & " SYS_FLAGS = 2000 + " & I & " AND IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, SAFTypeLibNET.SQLExecuteEnum.SAFDelGarbage)
                            BPRow.NextRec()
                        Loop
                        BPRow = Nothing

                        ' The production rows now hold their final values, so the INSERT below
                        ' copies these columns unchanged.
                        FSumAmount = "Amount,"
                        FSumAmountBase = "AmountBase,"
                        FSumAmountRef = "AmountRef,"
                        FSumQuantity = "Quantity,"
                End Select

                ' Construct list of fields
                Fields = ""
                TDesc = ""
                ' Builds the INSERT column list (Fields) and the matching select list (TDesc) from
                ' the relation row's ID columns. A column gets the row's fixed ID, or, when that
                ' ID is zero, the same-named column of the scratch row. The row's own key and link
                ' IDs are skipped.
                For Each ProbFld In .Fields
                    Fld = ProbFld.Name
                    ' Option Compare Text makes these name tests case-insensitive, so the cases
                    ' below match the field names however they are cased.
                    If Left(Fld, 2) = "ID" Then
                        Select Case Fld
                            Case "ID", "IDBQClosingRelation", "IDProductionPeriod", "IDBRPeriod", "IDBQList", "IDProductionList"
                            ' An employee ID is written to the IDWorker column, taken either from
                            ' the row or from the scratch row's IDWorker.
                            Case "IDEREmployee"
                                Fields = Fields & "IDWorker, "
                                If CInt(.Field(Fld)) = 0 Then
                                    TDesc = TDesc & "IDWorker, "
                                Else
                                    TDesc = TDesc & CStr(.Field(Fld)) & ", "
                                End If
                            Case "IDGRArticle", "IDGRTax", "IDGBRegister1", "IDGBRegister2", "IDGBRegister3", "IDGBRegister4", "IDGBRegister5"
                                Fields = Fields & Fld & ", "
                                If CInt(.Field(Fld)) = 0 Then
                                    TDesc = TDesc & Fld & ", "
                                Else
                                    TDesc = TDesc & CStr(.Field(Fld)) & ", "
                                End If
                            ' The account fills both sides: the own side comes from the row or the
                            ' scratch data, and the counterpart always comes from the header's
                            ' IDBRAccount.
                            Case "IDBRAccount"
                                Fields = Fields & FD & "Account, " & FC & "Account, "
                                If CInt(.Field(Fld)) = 0 Then
                                    TDesc = TDesc & FD & "Account, "
                                Else
                                    TDesc = TDesc & CStr(.Field(Fld)) & ", "
                                End If
                                TDesc = TDesc & CStr(Q1.Field(Fld)) & ", "
                            ' Other dimensions also fill both sides. The counterpart is the
                            ' header's ID when that is set. Otherwise it is the scratch row's
                            ' counterpart column when the header's Req flag for the dimension is
                            ' zero, or its own-side column when the flag is set. Example, Type D
                            ' with IDGRProject: the columns are IDD_GRProject and IDC_GRProject; a
                            ' row value of 0 selects the column IDD_GRProject, and a header value
                            ' of 7 selects 7.
                            Case Else
                                Fields = Fields & FD & Mid(Fld, 3) & ", " & FC & Mid(Fld, 3) & ", "
                                If CInt(.Field(Fld)) = 0 Then
                                    TDesc = TDesc & FD & Mid(Fld, 3) & ", "
                                Else
                                    TDesc = TDesc & CStr(.Field(Fld)) & ", "
                                End If
                                If CInt(Q1.Field(Fld)) <> 0 Then
                                    TDesc = TDesc & CStr(Q1.Field(Fld)) & ", "
                                ElseIf CInt(Q1.Field("Req" & Mid(Fld, 3))) = 0 Then
                                    TDesc = TDesc & FC & Mid(Fld, 3) & ", "
                                Else
                                    TDesc = TDesc & FD & Mid(Fld, 3) & ", "
                                End If
                        End Select
                    End If
                Next ProbFld

                ' Copies the scratch rows selected by Mask into the order. SYS_FLAGS is copied
                ' too, so the rows added for this relation row can be found again in the rounding
                ' step.
                mSAFConnect.ExecuteSQL("INSERT INTO BDBookingORow (" &
                                   Fields &
                                   "Amount, AmountBase, AmountRef, Quantity, SYS_FLAGS, IDBDBookingO) SELECT " &
                                   TDesc &
                                   FSumAmountBase &
                                   FSumAmountBase &
                                   FSumAmountRef &
                                   FSumQuantity &
                                   "SYS_FLAGS, " & IDBDBookingO &
                                   " FROM BPBookingRow WHERE SYS_FLAGS = " & Mask & " AND IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)
                ' Rows whose four values are all zero are removed, across the whole order.
                mSAFConnect.ExecuteSQL("DELETE FROM BDBookingORow WHERE IDBDBookingO = " & IDBDBookingO & " AND Amount = 0 AND AmountBase = 0 AND AmountRef = 0 AND Quantity = 0", SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)
                ' Max(ID) picks one row of this relation row's set to absorb the rounding
                ' differences.
                RS = mSAFConnect.Parent.InitObject("SELECT Max(ID) AS M, Sum(Amount) AS A, Sum(AmountBase) AS ABase, Sum(AmountRef) AS ARef, Sum(Quantity) AS Q FROM BDBookingORow WHERE SYS_FLAGS = " & Mask & " AND IDBDBookingO = " & IDBDBookingO, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFStaticRecordset)
                If ProportionBase <> CDec(RS.Field("A")) Then
                    mSAFConnect.ExecuteSQL("UPDATE BDBookingORow SET Amount = Amount + " & SQLDouble(ProportionBase - CDec(RS.Field("A"))) & " WHERE ID = " & CStr(RS.Field("M")), SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)
                End If
                ' Each total that differs from its target has the difference added to that single
                ' row, so the set sums exactly. Example: three rows of 33.33 against a base target
                ' of 100 leave 0.01 to be added to the highest ID.
                If ProportionBase <> CDec(RS.Field("ABase")) Then
                    mSAFConnect.ExecuteSQL("UPDATE BDBookingORow SET AmountBase = AmountBase + " & SQLDouble(ProportionBase - CDec(RS.Field("ABase"))) & " WHERE ID = " & CStr(RS.Field("M")), SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)
                End If
                If ProportionRef <> CDec(RS.Field("ARef")) Then
                    mSAFConnect.ExecuteSQL("UPDATE BDBookingORow SET AmountRef = AmountRef + " & SQLDouble(ProportionRef - CDec(RS.Field("ARef"))) & " WHERE ID = " & CStr(RS.Field("M")), SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)
                End If
                If ProportionQ <> CDec(RS.Field("Q")) Then
                    mSAFConnect.ExecuteSQL("UPDATE BDBookingORow SET Quantity = Quantity + " & SQLDouble(ProportionQ - CDec(RS.Field("Q"))) & " WHERE ID = " & CStr(RS.Field("M")), SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)
                End If
                RS = Nothing

                I = I + 1
                .NextRec()
            Loop
        End With

        Q = Nothing

        p = Nothing

        'Changing currency

        If Not CB Is Nothing Then
            If Not CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing) Then GoTo Exit_Handler
        End If

        ' The scratch rows are no longer needed. SYS_FLAGS on the order rows goes back to 0 once
        ' the masks have served the rounding step.
        mSAFConnect.ExecuteSQL("DELETE FROM BPBookingRow WHERE IDBPBooking Is Null AND IDSAFUser = " & mSAFConnect.UserID, SAFTypeLibNET.SQLExecuteEnum.SAFDelGarbage)
        mSAFConnect.ExecuteSQL("UPDATE BDBookingORow SET SYS_FLAGS = 0 WHERE IDBDBookingO = " & IDBDBookingO, SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)

        ' Currency options: whether the currency changed, the user's switch date, and the base and
        ' reference currency IDs.
        CurrencyChanged = mSAFConnect.GetOption(0, "GRCurrency", "CurrencyChanged", 0, False)
        ShowEEKFrom = Date.FromOADate(mSAFConnect.GetUserOption(0, "EURReady", "ShowEEKFrom", 0, False))
        BaseCurrency = mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0, False)
        RefCurrency = mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False)

        ' An order without a currency gets one. When the switch date has a year after 2000 (a zero
        ' option gives an earlier year), the base currency is used for orders before the switch
        ' with no change, for orders on or after it with the change, or when there is no reference
        ' currency. Other orders get the reference currency. Without a switch date, the base
        ' currency is used.
        If IDCurrency = 0 Then
            If Year(ShowEEKFrom) > 2000 Then
                If BQDate < ShowEEKFrom And Not CurrencyChanged Or BQDate >= ShowEEKFrom And CurrencyChanged Or RefCurrency = 0 Then
                    IDCurrency = BaseCurrency
                Else
                    IDCurrency = RefCurrency
                End If
            Else
                IDCurrency = BaseCurrency
            End If
        End If
        ' The Amount column is rewritten for currencies other than the base. The reference
        ' currency copies AmountRef; any other currency divides AmountBase by the rate for
        ' DealDate and rounds to cents, so AmountBase 100 at rate 4 becomes 25. A zero rate stops
        ' with a message.
        If IDCurrency <> BaseCurrency Then

            If IDCurrency = RefCurrency Then
                ' Use AmountRef instead of Amount
                mSAFConnect.ExecuteSQL("UPDATE BDBookingORow SET Amount = AmountRef WHERE IDBDBookingO = " & IDBDBookingO, SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)
            Else

                CurrencyRate = SAFServFunctions.CurRate(mSAFConnect, IDCurrency, DealDate)
                If CurrencyRate = 0 Then
                    CB.MsgBox(1001, mSAFConnect.Parent.Translate("Err_CurRateMissing", SAFTypeLibNET.SAFLanguageEnum.SAFLNGSource, SAFTypeLibNET.SAFLanguageEnum.SAFLNGDestination), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgExclamation, "", "", 0)
                    GoTo Exit_Handler
                End If

                mSAFConnect.ExecuteSQL("UPDATE BDBookingORow SET Amount = round(AmountBase / " & SQLDouble(CurrencyRate) & ", 2) WHERE IDBDBookingO = " & IDBDBookingO, SAFTypeLibNET.SQLExecuteEnum.SAFExecSQLStatement)
            End If
        End If


        MakeQuery = True

Exit_Handler:
        ' From here on, errors are ignored, so a failing notification cannot enter the handler
        ' again. When a callback exists, every path through this label sends a last progress tick
        ' and Done.
        On Error Resume Next
        If Not CB Is Nothing Then
            CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProgress, "", Nothing)
            CB.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyDone, "", Nothing)
        End If
        Exit Function

' Runtime errors raised under On Error GoTo arrive here and continue at Error_Message.
Error_Handler:
        GoTo Error_Message
        Resume
Error_Message:
        If Not CB Is Nothing Then
            CB.MsgBox(0, SStr(safStrings.str_ErrCompute, Err.Description), SAFTypeLibNET.SAFMsgBoxStyle.SAFMsgError, "", "", 0)
        End If

        ' Errors are reported through CB and return False.
        MakeQuery = False
        GoTo Exit_Handler
    End Function


    ''' <summary>
    ''' Dispatch: MakeQuery runs in this class, and any other name goes to the inner object with an
    ''' ID of 0. Without params, a new set is created that holds pID as the first ID when pID is
    ''' non-zero, so MakeQuery can be invoked with only an ID.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then params.ParamsValue("ID", 1) = pID
        End If
        Select Case name
            Case "MakeQuery"
                Execute = MakeQuery(params)
            Case Else
                Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Defines the stored field schema on the inner object, clearing any earlier fields first, and
    ''' sets its base query to the BQCLOSINGRELATION table. The REQ byte fields match the Req
    ''' lookups in MakeQuery, and the ID fields match the dimension columns it maps.
    ''' </summary>
    Private Sub InitFields()
        Dim fs As SAFTypeLibNET.ISAFFields
        Dim F As SAFTypeLibNET.ISAFField

        fs = mData.Fields
        fs.Clear()

        F = fs.newField
        With F
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ISAFFieldAttrClustered) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexClustered
        End With : fs.Add(F)

        ' SYS_FLAGS, TYPE and TS are system fields. Update stamps TS and clears one bit of
        ' SYS_FLAGS before every save.
        F = fs.newField
        With F
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.SAFSYS_FLAGS
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "TYPE"
            .FType = SAFTypeLibNET.SAFDataType.SAFCHAR
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "TS"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "SAFINDEX"
            .FType = SAFTypeLibNET.SAFDataType.SAFCHAR
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrPrimary) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
        End With : fs.Add(F)

        ' Additional requirement fields
        F = fs.newField
        With F
            .Name = "REQGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "REQGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "REQGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "REQGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "REQGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "REQGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "REQGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "REQGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "REQDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.SAFBYTE
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "QUANTITYFORMULA"
            .FType = SAFTypeLibNET.SAFDataType.SAFTEXT
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "NAME"
            .FType = SAFTypeLibNET.SAFDataType.SAFCHAR
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrPrimary) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        ' DXCODE and CODE both have unique indexes. Update fills DXCODE when it is blank, and the
        ' MakeQuery dialog lists and looks up relations by CODE.
        F = fs.newField
        With F
            .Name = "DXCODE"
            .FType = SAFTypeLibNET.SAFDataType.SAFCHAR
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrPrimary) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexUnique
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "CODE"
            .FType = SAFTypeLibNET.SAFDataType.SAFCHAR
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrPrimary) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexUnique
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "AMOUNTFORMULA"
            .FType = SAFTypeLibNET.SAFDataType.SAFTEXT
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrRequired) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexNonClustered
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDBRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIndexNonClustered
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "IDDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrIndexed) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttrForeignKey) = True
        End With : fs.Add(F)

        ' Child collection link: the BQCLOSINGRELATIONROW records whose IDBQCLOSINGRELATION equals
        ' this record's ID, matching the member entry returned by Attributes.
        F = fs.newField
        With F
            .Name = "BQCLOSINGRELATIONROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "BQCLOSINGRELATIONROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkQueryEX + SAFTypeLibNET.LinkAttributeEnum.SAFLinkRequiredEX
            .LinkQuery = "IDBQCLOSINGRELATION=<?>"
            With .LinkProperty
                .Name = "IDBQCLOSINGRELATION"
                .Value = "ID"
            End With
        End With : fs.Add(F)

        ' Lookup links: each one loads the related record whose ID equals the matching ID field of
        ' this record.
        F = fs.newField
        With F
            .Name = "GAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "GAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "GAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "GAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "GAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "GRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "BRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "GRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "GRPROJECT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "GRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With
        End With : fs.Add(F)

        F = fs.newField
        With F
            .Name = "DRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkAutoKeyEX
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With : fs.Add(F)

        mData.Query = "SELECT * FROM BQCLOSINGRELATION"
    End Sub


    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "BQClosingRelation"
        End Get
    End Property

    ''' <summary>
    ''' This and the record methods below pass straight through to the inner object and return its
    ''' result.
    ''' </summary>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    ''' <summary>
    ''' Before saving, a null or empty DXCode is generated by GetDXCode. Otherwise, when the user
    ''' option UpdateRegisterXML is on, DXCode is replaced by Code.
    ''' </summary>
    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' Clears bit 256 of SYS_FLAGS and keeps the other bits, using x And (x Xor 256). Example:
        ' 257 gives 257 And 1 = 1, and 3 gives 3 And 259 = 3.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDefault) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field property, so the same setter rules apply to both entry points.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Setter rules: object values other than strings are assigned as references. A dotted name
    ''' such as BRACCOUNT.CODE turns on direct changes in the inner object and sets CODE on the
    ''' linked BRACCOUNT object. All other values go through let_Field. The dot test uses binary
    ''' comparison.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ' Field Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal pValue As Object)
            ' Field Set
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                mData.Field(pIndex) = pValue
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttrDirectChanges, True)
                Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                With CType(mData.Field(Left(pIndex, pos - 1)), SAFTypeLibNET.ISAFObject)
                    .Field(Mid(pIndex, pos + 1)) = pValue
                End With
            Else
                mData.let_Field(pIndex, pValue)
            End If
        End Set
    End Property

    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property


    Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Answers several attributes itself and passes every other index to the inner object.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' Attributes Get
            Select Case index
                ' Index description: ID is clustered and primary, DXCODE and CODE have unique
                ' indexes, and IDGRCOMPANY and IDBRACCOUNT have plain ones. Each index is keyed by
                ' its name, with Field_1 naming its column.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttrCollations
                    Dim rv As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    With rv
                        .ParamsValue("Clustered") = "ID"
                        .ParamsValue("Primary") = "ID"

                        .ParamsValue("U_BQClosingRelation_DXCODE", "Unique") = True
                        .ParamsValue("U_BQClosingRelation_DXCODE", "Field_1") = "DXCODE"
                        .ParamsValue("U_BQClosingRelation_CODE", "Unique") = True
                        .ParamsValue("U_BQClosingRelation_CODE", "Field_1") = "CODE"
                        .ParamsValue("I_BQClosingRelation_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                        .ParamsValue("I_BQClosingRelation_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    End With
                    Attributes = rv
                ' Member list: one row naming the child type, its link field, and False as the
                ' third element.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAttrMembers
                    Dim rv(0, 2) As Object
                    rv(0, 0) = "BQClosingRelationRow"
                    rv(0, 1) = "IDBQCLOSINGRELATION"
                    rv(0, 2) = False

                    Attributes = rv

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAttrDataMessage
                    Attributes = mErrorDescription

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAttrDateFormat
                    Attributes = False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAttrLookupSQL
                    Attributes = False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjAttrIdentifyAllObjects
                    Attributes = 3054

                Case Else
                    ' Pass all other attributes to the internal object.
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal pValue As Object)
            ' Attributes Set
            If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
                ' As in Field, object values are assigned as references and all other values go
                ' through let_Attributes.
                mData.Attributes(index) = pValue
            Else
                mData.let_Attributes(index, pValue)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ' SAFConnect Get
            SAFConnect = mSAFConnect
        End Get

        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' Only the first assignment creates the inner object, links it back to this wrapper
            ' and builds its fields. Later assignments change mSAFConnect but leave mData bound to
            ' the first connection.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            ' Parent Get
            Parent = mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            ' Parent Set
            mParent = value
        End Set
    End Property
End Class
