' Builds the general-ledger report rows for one BPGLedger record by generating and running a chain
' of SQL statements against the booking tables. The ledger's date range, account list,
' per-dimension ID lists and category fields are turned into SQL fragments. A per-user scratch
' table is then filled with balance rows from before the begin date and with one debit or credit
' row per booking row inside the range. Those rows become flagged detail rows in BPGLedgerRow, get
' closing totals and correspondent accounts, and are regrouped by the fields listed in
' BPGLedgerView, after which the flagged rows are deleted. An optional callback gets status
' notifications between steps and can cancel, and every path after the error handler is set ends
' in one cleanup block. Option Compare Text makes the string comparisons here, such as those on
' view field names, case-insensitive.
Option Compare Text

Imports Microsoft.VisualBasic
Imports System
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParserLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices


Partial Public Class BPGLedger
    Implements SAFTypeLibNET.ISAFObject

#Region "Make report"
    ''' <summary>
    ''' Params must carry an "ID" naming the BPGLedger record to build, and may carry a "CallBack"
    ''' that receives progress and can cancel. On completion "ReturnID" is set to that ID, and on
    ''' cancellation "Cancelled" is set to True. Without an ID, or without a matching record, the
    ''' function returns Nothing before any table is touched.
    ''' </summary>
    Public Function MakeReportNew(ByRef Params As ISAFParams)
        Dim tmpTable As String = ""
        Dim CallBack As ISAFCallback = Nothing
        Dim FilterBBooking As String
        Dim FilterFrom As String
        Dim FilterTo As String
        Dim FilterBRAccount As String
        Dim FilterBRCategories As String
        Dim FilterCatRel As String
        Dim ID As Integer
        Dim UserID As Integer
        Dim FieldName As String
        Dim WhereClause As String
        Dim FieldList As String
        Dim FldConditions, FldConditionsIDC As String
        Dim FldValues, FldValuesInner As String
        Dim GroupClause, GroupClauseOutter As String
        Dim GroupClauseInner As String

        Dim BPGLedgerRowGroupFieldList As String
        Dim Name As String
        Dim ValueList As String

        Dim AllFieldList, AllFieldListView As String
        Dim ViewTables As String
        Dim OrderByFields As String
        Dim MaxRows As Integer

        Dim ViewField As String
        Dim CurrFieldListFlow, CurrFieldListFlowView As String
        Dim BPGLedgerRowView As ISAFObject
        Dim LedgerView As ISAFObject
        Dim RowFields As ISAFFields


        ' The scratch table name is this prefix followed by the user ID, so each user gets one
        ' fixed name: user 42 gets tmpGLedger42.
        Const TMP_TABLE_PREFIX As String = "tmpGLedger"

        MakeReportNew = False

        If ParamsCount(Params, "ID") < 1 Then
            Return Nothing
        Else
            ID = ParamsValue(Params, "ID", 1)
        End If

        ' The filter record is only read in place and never rewound, so a forward-only recordset
        ' is enough.
        BPGLedgerRowView = mSAFConnect.Parent.InitObject("BPGLedger", "", "ID=" & ID, "", SAFRecordSetType.SAFRecordSetTypeForwardOnly)

        If (BPGLedgerRowView.EOF) Then
            BPGLedgerRowView = Nothing
            Return Nothing
        End If

        ' From here any runtime error jumps to the cleanup at L4, so the scratch table is dropped
        ' and the callback is told the run is complete. This includes the Err.Raise(5) calls that
        ' reject malformed ID lists or field names.
        On Error GoTo L4
        UserID = mSAFConnect.UserID

        If Params.Exists("CallBack") = True Then CallBack = ParamsValue(Params, "CallBack")

        If CallBack IsNot Nothing Then
            ' A False from the start notification goes straight to cleanup without setting
            ' Cancelled. A False from any later status notification goes through L5, which sets
            ' Cancelled first.
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFStart, "", 15)) = False Then GoTo L4
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' Removes every row left by an earlier run of this ledger, so the report is rebuilt from
        ' scratch. If the delete fails, nothing else runs.
        If Not SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & ID, SQLExecuteEnum.enuSQLDefaultLocation) Then GoTo L4

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' Each fragment starts empty because later code only appends to it or tests it against an
        ' empty string, and an empty fragment drops out of the SQL.
        FilterTo = ""
        FilterBBooking = ""
        FilterFrom = ""
        FldConditions = ""
        FilterBRAccount = ""
        FldConditionsIDC = ""
        FilterBRCategories = ""
        FilterCatRel = ""
        GroupClauseInner = ""
        GroupClauseOutter = ""
        CurrFieldListFlow = ""
        WhereClause = ""
        AllFieldList = ""
        AllFieldListView = ""

        ' RowFields drives the per-dimension loop below, where each non-system field of the ledger
        ' record becomes a filter, a grouping dimension or both.
        RowFields = BPGLedgerRowView.Fields

        With BPGLedgerRowView

            ' A date before 1900 means that end of the range is open, and with both ends open
            ' FilterBBooking is 1=1. FilterTo, the before-begin filter for balance rows, is set
            ' only when the begin date is real, so without a begin date no balance rows are built.
            If CDate(.Field("BeginDate")) < #1/1/1900# And _
                CDate(.Field("EndDate")) < #1/1/1900# Then

                FilterBBooking = "1=1"

            ElseIf CDate(.Field("BeginDate")) < #1/1/1900# Then

                FilterBBooking = "B.DealDate <= " & SQLDate(.Field("EndDate"), False, True)
                FilterFrom = FilterBBooking

            ElseIf CDate(.Field("EndDate")) < #1/1/1900# Then

                FilterBBooking = "B.DealDate >= " & SQLDate(.Field("BeginDate"), False, True)
                ' With a begin date, bookings strictly before it feed the balance rows and
                ' bookings from it onward feed the flow rows, so no booking is counted in both.
                FilterTo = "B.DealDate < " & SQLDate(.Field("BeginDate"), False, True)
            Else

                FilterBBooking = "B.DealDate BETWEEN " & SQLDate(.Field("BeginDate"), False, True) & _
                    " AND " & SQLDate(.Field("EndDate"), False, True)
                FilterFrom = "B.DealDate <= " & SQLDate(.Field("EndDate"), False, True)
                FilterTo = "B.DealDate < " & SQLDate(.Field("BeginDate"), False, True)

            End If

            ' AccountIDs may hold only digits, commas, whitespace and hyphens, or error 5 ends the
            ' run. An empty list adds no account filter.
            If Not Regex.IsMatch(Trim(.Field("AccountIDs")), "^[0-9,\s-]*$") Then Err.Raise(5)
            If Trim(.Field("AccountIDs")) <> "" Then FilterBRAccount = " AND A.ID IN (" & Trim(.Field("AccountIDs")) & ")"

            ' Currency and employee are always dimension columns, and the loop appends one ID/Req
            ' pair per ID-list field. FieldList declares them for the scratch table,
            ' BPGLedgerRowGroupFieldList names them for inserts, and CurrFieldListFlowView names
            ' them on alias A.
            FieldList = ", IDGRCurrency int, ReqGRCurrency  tinyint, IDEREmployee int, ReqEREmployee  tinyint"
            BPGLedgerRowGroupFieldList = ", IDGRCurrency, ReqGRCurrency, IDEREmployee, ReqEREmployee"
            CurrFieldListFlowView = ", A.IDGRCurrency, A.ReqGRCurrency, A.IDEREmployee, A.ReqEREmployee"


            ' Account type 0 means no type-specific dimensions: currency and employee are filled
            ' with NULL and Req 0, and no join to BRAccountTypeRel is made.
            If CInt(.Field("IDBRAccountType")) = 0 Then
                FldValues = ", NULL, 0, NULL, 0"
                FldValuesInner = ", NULL, 0, NULL, 0"
            Else

                ' For a real account type, WhereClause first collects RQ columns. Each is 1 when
                ' BRAccountTypeRel marks the dimension required for an account, else NULL; after
                ' the loop the list is wrapped into the REL join.
                WhereClause = ", (case when ReqGRCurrency=1 then 1 else NULL end) AS RQGRCurrency, " & _
                    "(case when ReqEREmployee=1 then 1 else NULL end) AS RQEREmployee"

                ' A dimension value is kept only when the account's type requires it; otherwise it
                ' becomes NULL with Req 0, so unrequired dimensions collapse into one group. The
                ' inner GROUP BY must repeat exactly these expressions.
                FldValues = ", (case when REL.RQGRCurrency is null then NULL else B.IDGRCurrency end) AS IDGRCurrency, " & _
                    "(case when REL.RQGRCurrency is null then 0 else 1 end) AS ReqGRCurrency, " & _
                    "(case when REL.RQEREmployee is null then NULL else B.IDEREmployee end) AS IDEREmployee, " & _
                    "(case when REL.RQEREmployee is null then 0 else 1 end) AS ReqEREmployee"

                GroupClauseInner = ", (case when REL.RQGRCurrency is null then NULL else B.IDGRCurrency end), " & _
                    "(case when REL.RQGRCurrency is null then 0 else 1 end), " & _
                    "(case when REL.RQEREmployee is null then NULL else B.IDEREmployee end), " & _
                    "(case when REL.RQEREmployee is null then 0 else 1 end)"

                FldValuesInner = FldValues : GroupClauseOutter = GroupClauseInner
                ' CurrFieldListFlow compares rows on every dimension and treats two NULLs as
                ' equal. A balance row and a flow row therefore join only when all their dimension
                ' values agree.
                CurrFieldListFlow = " AND (A.IDGRCurrency=B.IDGRCurrency OR (A.IDGRCurrency IS NULL AND B.IDGRCurrency IS NULL))" & _
                    " AND (A.IDEREmployee=B.IDEREmployee OR (A.IDEREmployee IS NULL AND B.IDEREmployee IS NULL))"

            End If
            Dim fld As ISAFField
            For Each fld In RowFields
                ' Upper-casing lets the suffix and name tests below match however the field is
                ' spelled.
                FieldName = UCase(fld.Name)

                If fld.FType <> SAFFieldTypes.SAFSystemField And _
                    FieldName <> "ID" And _
                    FieldName <> "SYS_FLAGS" And _
                    FieldName <> "IDSAFUSER" And _
                    FieldName <> "ACCOUNTIDS" Then

                    ValueList = Trim(.Field(FieldName))
                    ' A field ending in IDS lists the allowed IDs for one dimension. GRARTICLEIDS,
                    ' for example, gives Name GRARTICLE and the columns IDGRARTICLE and
                    ' ReqGRARTICLE.
                    If Right(FieldName, 3) = "IDS" Then

                        Name = Mid(FieldName, 1, Len(FieldName) - 3)
                        If Not Regex.IsMatch(ValueList, "^[0-9,\s-]*$") Then Err.Raise(5)
                        ' Each dimension adds an int ID column and a tinyint Req column to the
                        ' scratch table and to every insert, plus a NULL-safe equality test to
                        ' CurrFieldListFlow.
                        FieldList = FieldList & ", ID" & Name & " int, Req" & Name & " tinyint"
                        BPGLedgerRowGroupFieldList = BPGLedgerRowGroupFieldList & ", ID" & Name & ", Req" & Name
                        CurrFieldListFlowView = CurrFieldListFlowView & ", A.ID" & Name & ", A.Req" & Name
                        CurrFieldListFlow = CurrFieldListFlow & " AND (A.ID" & Name & "=B.ID" & Name & _
                            " OR (A.ID" & Name & " IS NULL AND B.ID" & Name & " IS NULL))"

                        ' Article, worker and GBREGISTER dimensions have a single column
                        ' R.ID<Name> on the booking row, shared by both sides. Every other
                        ' dimension has a debit-side R.IDD_<Name> and a credit-side R.IDC_<Name>.
                        If FieldName = "GRARTICLEIDS" Or FieldName = "WORKERIDS" Or _
                            Left(FieldName, 10) = "GBREGISTER" Then

                            ' With account type 0 the raw column is grouped and Req is 0.
                            ' Otherwise the same REL-gated expressions as for currency and
                            ' employee are used, and the dimension is added to AllFieldList so the
                            ' final summary keeps it.
                            If CInt(.Field("IDBRAccountType")) = 0 Then

                                FldValues = FldValues & ", R.ID" & Name & ", 0 AS Req" & Name
                                FldValuesInner = FldValuesInner & ", R.ID" & Name & ", 0 AS Req" & Name

                                GroupClauseInner = GroupClauseInner & ", R.ID" & Name
                                GroupClauseOutter = GroupClauseOutter & ", R.ID" & Name
                            Else
                                WhereClause = WhereClause & ", (case when Req" & Name & "=1 then 1 else NULL end) AS RQ" & Name

                                FldValues = FldValues & ", (case when REL.RQ" & Name & " is null then NULL else R.ID" & Name & _
                                    " end) AS ID" & Name & ", (case when REL.RQ" & Name & " is null then 0 else 1 end) AS Req" & Name
                                FldValuesInner = FldValuesInner & ", (case when REL.RQ" & Name & " is null then NULL else R.ID" & Name & _
                                    " end) AS ID" & Name & ", (case when REL.RQ" & Name & " is null then 0 else 1 end) AS Req" & Name

                                GroupClauseInner = GroupClauseInner & ", (case when REL.RQ" & Name & " is null then NULL else R.ID" & Name & " end), " & _
                                    "(case when REL.RQ" & Name & " is null then 0 else 1 end)"
                                GroupClauseOutter = GroupClauseOutter & ", (case when REL.RQ" & Name & " is null then NULL else R.ID" & Name & " end), " & _
                                    "(case when REL.RQ" & Name & " is null then 0 else 1 end)"

                                AllFieldList = AllFieldList & ", ID" & Name
                                AllFieldListView = AllFieldListView & ", A.ID" & Name
                            End If

                            ' A non-empty list restricts both the debit and the credit queries to
                            ' booking rows whose dimension value is in it. An empty list leaves
                            ' the dimension unfiltered.
                            If ValueList <> "" Then
                                FilterBRCategories = FilterBRCategories & " AND R.ID" & Name & " IN (" & ValueList & ")"
                                FilterCatRel = FilterCatRel & " AND R.ID" & Name & " IN (" & ValueList & ")"
                            End If

                        Else
                            ' FldValues and GroupClauseInner feed the debit-side query, while
                            ' FldValuesInner and GroupClauseOutter feed the credit-side query, so
                            ' each side reads its own IDD_ or IDC_ column.
                            If CInt(.Field("IDBRAccountType")) = 0 Then

                                FldValues = FldValues & ", R.IDD_" & Name & ", 0 AS Req" & Name
                                FldValuesInner = FldValuesInner & ", R.IDC_" & Name & ", 0 AS Req" & Name

                                GroupClauseInner = GroupClauseInner & ", R.IDD_" & Name
                                GroupClauseOutter = GroupClauseOutter & ", R.IDC_" & Name
                            Else
                                WhereClause = WhereClause & ", (case when Req" & Name & "=1 then 1 else NULL end) AS RQ" & Name
                                FldValues = FldValues & ", (case when REL.RQ" & Name & " is null then NULL else R.IDD_" & Name & _
                                    " end) AS ID" & Name & ", (case when REL.RQ" & Name & " is null then 0 else 1 end) AS Req" & Name
                                FldValuesInner = FldValuesInner & ", (case when REL.RQ" & Name & " is null then NULL else R.IDC_" & Name & _
                                    " end) AS ID" & Name & ", (case when REL.RQ" & Name & " is null then 0 else 1 end) AS Req" & Name

                                GroupClauseInner = GroupClauseInner & ", (case when REL.RQ" & Name & " is null then NULL else R.IDD_" & Name & " end), " & _
                                    "(case when REL.RQ" & Name & " is null then 0 else 1 end)"
                                GroupClauseOutter = GroupClauseOutter & ", (case when REL.RQ" & Name & " is null then NULL else R.IDC_" & Name & " end), " & _
                                    "(case when REL.RQ" & Name & " is null then 0 else 1 end)"

                                AllFieldList = AllFieldList & ", ID" & Name
                                AllFieldListView = AllFieldListView & ", A.ID" & Name
                            End If

                            ' The debit filter checks IDD_<Name> and the credit filter checks
                            ' IDC_<Name>, so a row counts on a side only if that side's value is
                            ' listed.
                            If ValueList <> "" Then
                                FilterBRCategories = FilterBRCategories & " AND R.IDD_" & Name & " IN (" & ValueList & ")"
                                FilterCatRel = FilterCatRel & " AND R.IDC_" & Name & " IN (" & ValueList & ")"
                            End If

                        End If
                    ElseIf Left(FieldName, 2) = "ID" And Right(FieldName, 3) = "CAT" And _
                        ValueList <> "0" Then

                        ' A category field ID<Name>CAT with a value other than 0 adds an EXISTS
                        ' test. Mid strips the leading ID and the trailing CAT, so IDBRACCOUNTCAT
                        ' gives BRACCOUNT. The value is compared with =.
                        Name = Mid(FieldName, 3, Len(FieldName) - 5)
                        If Not Regex.IsMatch(ValueList, "^[0-9,\s-]*$") Then Err.Raise(5)
                        ' Worker categories live in EREmployeeCatRel keyed by IDEREmployee, so the
                        ' single column R.IDWORKER is tested on both sides.
                        If FieldName = "IDWORKERCAT" Then

                            FldConditions = FldConditions & " AND EXISTS(SELECT * FROM EREmployeeCatRel WHERE R.ID" & _
                                Name & "=EREmployeeCatRel.IDEREmployee AND EREmployeeCatRel.IDEREmployeeCat=" & _
                                ValueList & ")"
                            FldConditionsIDC = FldConditionsIDC & " AND EXISTS(SELECT * FROM EREmployeeCatRel WHERE R.ID" & _
                                Name & "=EREmployeeCatRel.IDEREmployee AND EREmployeeCatRel.IDEREmployeeCat=" & _
                                ValueList & ")"

                        ElseIf FieldName = "IDBRACCOUNTCAT" Then

                            ' Account categories test the debit account on the debit side and the
                            ' credit account on the credit side.
                            FldConditions = FldConditions & " AND EXISTS(SELECT * FROM BRAccountCatRel WHERE R.IDD_Account" & _
                                "=BRAccountCatRel.IDBRAccount AND BRAccountCatRel.IDBRAccountCat=" & ValueList & ")"
                            FldConditionsIDC = FldConditionsIDC & " AND EXISTS(SELECT * FROM BRAccountCatRel WHERE R.IDC_Account" & _
                                "=BRAccountCatRel.IDBRAccount AND BRAccountCatRel.IDBRAccountCat=" & ValueList & ")"

                        ElseIf FieldName = "IDGRARTICLECAT" Or Left(FieldName, 12) = "IDGBREGISTER" Then
                            ' Article and GBREGISTER categories use the single R.ID<Name> column
                            ' and a <Name>CatRel table. Its category column has the same name as
                            ' the ledger field, for example GRARTICLECatRel.IDGRARTICLECAT.
                            FldConditions = FldConditions & " AND EXISTS(SELECT * FROM " & Name & "CatRel WHERE R.ID" & _
                                Name & "=" & Name & "CatRel.ID" & Name & " AND " & Name & "CatRel." & FieldName & _
                                "=" & ValueList & ")"
                            FldConditionsIDC = FldConditionsIDC & " AND EXISTS(SELECT * FROM " & Name & "CatRel WHERE R.ID" & _
                                Name & "=" & Name & "CatRel.ID" & Name & " AND " & Name & "CatRel." & FieldName & _
                                "=" & ValueList & ")"
                        Else

                            ' All other categories follow the same table pattern, but test
                            ' IDD_<Name> for debits and IDC_<Name> for credits.
                            FldConditions = FldConditions & " AND EXISTS(SELECT * FROM " & Name & "CatRel WHERE R.IDD_" & _
                                Name & "=" & Name & "CatRel.ID" & Name & " AND " & Name & "CatRel." & FieldName & _
                                "=" & ValueList & ")"
                            FldConditionsIDC = FldConditionsIDC & " AND EXISTS(SELECT * FROM " & Name & "CatRel WHERE R.IDC_" & _
                                Name & "=" & Name & "CatRel.ID" & Name & " AND " & Name & "CatRel." & FieldName & _
                                "=" & ValueList & ")"
                        End If
                    End If
                End If
            Next


            ' Only a non-zero account type ever fills WhereClause, so the REL join exists exactly
            ' when the REL-gated expressions refer to it. Accounts with no row for the type get
            ' NULL RQ values and so drop all type dimensions.
            If WhereClause <> "" Then WhereClause = " LEFT JOIN " & _
                "(SELECT IDBRAccount " & WhereClause & " FROM BRAccountTypeRel WHERE IDBRAccountType=" & CStr(.Field("IDBRAccountType")) & ") REL ON A.ID=REL.IDBRAccount"

        End With

        tmpTable = TMP_TABLE_PREFIX & UserID

        ' The scratch table holds both balance rows (IsBalance 1) and flow rows from booking rows
        ' (IsBalance 0). The dimension columns from FieldList sit between the fixed columns and
        ' the amount columns.
        mSAFConnect.ExecuteSQL( _
            "CREATE TABLE " & tmpTable & " (IsBalance tinyint, BRowID int, DocNo int, SourceDocNo nvarchar(255), DealDate datetime, DocID int, IDBRAccount int, Type nvarchar(1)" & FieldList & _
            ", DebitIB money, DebitIBBase money, DebitIBRef money, CreditIB money, CreditIBBase money, CreditIBRef money" & _
            ", DebitFlow money, DebitFlowBase money, DebitFlowRef money, CreditFlow money, CreditFlowBase money, CreditFlowRef money)", _
            SQLExecuteEnum.enuSQLIsolate)

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        If FilterTo <> "" Then
            ' Balance rows are built only when a begin date is set. The inner UNION sums
            ' debit-side and credit-side amounts before the begin date; the outer query nets them
            ' by type. Type A puts debit minus credit in the debit columns, and type L puts credit
            ' minus debit in the credit columns. Type B puts the positive net on the larger side,
            ' so DA 500 and CA 200 gives DebitIB 300 and CreditIB 0. With account type 0 the
            ' dimensions are left out, so balances are per account only.
            mSAFConnect.ExecuteSQL( _
                    "INSERT INTO " & tmpTable & " (IsBalance, IDBRAccount, Type" & _
                    If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", BPGLedgerRowGroupFieldList) & _
                    ", DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef" & _
                    ", DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef)" & vbCrLf & _
                    "SELECT 1, A.ID, A.Type" & _
                    If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", CurrFieldListFlowView) & _
                    ", 0, 0, 0, 0, 0, 0" & vbCrLf & _
                    vbTab & ", case when A.Type=N'A' OR (A.Type=N'B' AND SUM(A.DA)>=SUM(A.CA)) then SUM(A.DA)-SUM(A.CA) else 0 end" & vbCrLf & _
                    vbTab & ", case when A.Type=N'A' OR (A.Type=N'B' AND SUM(A.DABase)>=SUM(A.CABase)) then SUM(A.DABase)-SUM(A.CABase) else 0 end" & vbCrLf & _
                    vbTab & ", case when A.Type=N'A' OR (A.Type=N'B' AND SUM(A.DARef)>=SUM(A.CARef)) then SUM(A.DARef)-SUM(A.CARef) else 0 end" & vbCrLf & _
                    vbTab & ", case when A.Type=N'L' OR (A.Type=N'B' AND SUM(A.CA)>SUM(A.DA)) then SUM(A.CA)-SUM(A.DA) else 0 end" & vbCrLf & _
                    vbTab & ", case when A.Type=N'L' OR (A.Type=N'B' AND SUM(A.CABase)>SUM(A.DABase)) then SUM(A.CABase)-SUM(A.DABase) else 0 end" & vbCrLf & _
                    vbTab & ", case when A.Type=N'L' OR (A.Type=N'B' AND SUM(A.CARef)>SUM(A.DARef)) then SUM(A.CARef)-SUM(A.DARef) else 0 end" & vbCrLf & _
                    "FROM (SELECT A.ID, A.Type" & _
                    If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", FldValues) & _
                    ", SUM(R.Amount) AS DA, SUM(R.AmountBase) AS DABase, SUM(R.AmountRef) AS DARef, 0 AS CA, 0 AS CABase, 0 AS CARef" & vbCrLf & _
                    vbTab & vbTab & "FROM ((BBooking B INNER JOIN BBookingRow R ON B.ID=R.IDBBooking)" & vbCrLf & _
                    vbTab & vbTab & vbTab & "INNER JOIN BRAccount A ON A.ID=R.IDD_Account)" & _
                    WhereClause & vbCrLf & _
                    vbTab & vbTab & "WHERE " & FilterTo & _
                    FilterBRAccount & _
                    FilterBRCategories & _
                    FldConditions & vbCrLf & _
                    vbTab & vbTab & "GROUP BY A.ID, A.Type" & _
                    If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", GroupClauseInner) & vbCrLf & _
                    vbTab & vbTab & "UNION SELECT A.ID, A.Type" & _
                    If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", FldValuesInner) & _
                    ", 0 AS DA, 0 AS DABase, 0 AS DARef, SUM(R.Amount) AS CA, SUM(R.AmountBase) AS CABase, SUM(R.AmountRef) AS CARef" & vbCrLf & _
                    vbTab & vbTab & "FROM ((BBooking B INNER JOIN BBookingRow R ON B.ID=R.IDBBooking)" & vbCrLf & _
                    vbTab & vbTab & vbTab & "INNER JOIN BRAccount A ON A.ID=R.IDC_Account)" & _
                    WhereClause & vbCrLf & _
                    vbTab & vbTab & "WHERE " & FilterTo & _
                    FilterBRAccount & _
                    FilterCatRel & _
                    FldConditionsIDC & vbCrLf & _
                    vbTab & vbTab & "GROUP BY A.ID, A.Type" & _
                    If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", GroupClauseOutter) & _
                    ") A" & vbCrLf & _
                    "GROUP BY A.ID, A.Type" & _
                    If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", CurrFieldListFlowView), _
                    SQLExecuteEnum.enuSQLIsolate)

        End If

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' Adds one flow row per in-range booking row whose debit account passes the filters, with
        ' amounts in the debit flow columns and zero balances. The dimension columns are always
        ' written here; for type 0 they get the NULL, 0 fillers.
        mSAFConnect.ExecuteSQL( _
            "INSERT INTO " & tmpTable & " (IsBalance, BRowID, DocID, DocNo, SourceDocNo, DealDate, IDBRAccount, Type" & BPGLedgerRowGroupFieldList & _
                ", DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef)" & vbCrLf & _
                "SELECT 0, R.ID, B.IDDoc, B.DocNo, B.SourceDocNo, B.DealDate, A.ID, A.Type" & _
                FldValues & ", 0, 0, 0, 0, 0, 0, R.Amount, R.AmountBase, R.AmountRef, 0, 0, 0" & vbCrLf & _
                "FROM ((BBooking B INNER JOIN BBookingRow R ON B.ID=R.IDBBooking)" & vbCrLf & _
                vbTab & "INNER JOIN BRAccount A ON A.ID=R.IDD_Account)" & WhereClause & vbCrLf & _
                "WHERE " & FilterBBooking & _
                FilterBRAccount & _
                FilterBRCategories & _
                FldConditions, _
                SQLExecuteEnum.enuSQLIsolate)

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' This is the mirror insert for the credit side, using the credit account, FldValuesInner,
        ' FilterCatRel and FldConditionsIDC, with amounts in the credit flow columns. A booking
        ' row thus yields two flow rows when both of its accounts pass.
        mSAFConnect.ExecuteSQL( _
            "INSERT INTO " & tmpTable & " (IsBalance, BRowID, DocID, DocNo, SourceDocNo, DealDate, IDBRAccount, Type" & BPGLedgerRowGroupFieldList & _
                ", DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef)" & vbCrLf & _
                "SELECT 0, R.ID, B.IDDoc, B.DocNo, B.SourceDocNo, B.DealDate, A.ID, A.Type" & _
                FldValuesInner & ", 0, 0, 0, 0, 0, 0, 0, 0, 0, R.Amount, R.AmountBase, R.AmountRef" & vbCrLf & _
                "FROM ((BBooking B INNER JOIN BBookingRow R ON B.ID=R.IDBBooking)" & vbCrLf & _
                vbTab & "INNER JOIN BRAccount A ON A.ID=R.IDC_Account)" & WhereClause & vbCrLf & _
                "WHERE " & FilterBBooking & _
                FilterBRAccount & _
                FilterCatRel & _
                FldConditionsIDC, _
            SQLExecuteEnum.enuSQLIsolate)

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' The index serves the self-joins on IDBRAccount in the next statement.
        mSAFConnect.ExecuteSQL("CREATE INDEX IDBRAccount ON " & tmpTable & " (IDBRAccount)", SQLExecuteEnum.enuSQLDefaultLocation)
        ' Writes detail rows flagged SYS_FLAGS -111. Each flow row takes the balance of its
        ' account, and for a real type that of its matching dimensions. Balances with no flow row
        ' are added once, with DocNo 0 and the date SQLDate(0). Type A becomes D and every other
        ' type becomes C. Balances repeat on each detail row, which is why the final summary
        ' groups by them instead of summing them.
        mSAFConnect.ExecuteSQL( _
            "INSERT INTO BPGLedgerRow (SYS_FLAGS, IDBBookingRow, IDBPGLedger, IDGDocument, IDSAFUser, DocNo, SourceDocNo, DealDate, Type, IDBRAccount" & BPGLedgerRowGroupFieldList & _
                ", DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef)" & vbCrLf & _
                "SELECT -111, A.BRowID, " & CStr(ID) & ", A.DocID, " & CStr(UserID) & ", A.DocNo, A.SourceDocNo, A.DealDate, (case when A.Type=N'A' then N'D' else N'C' end), A.IDBRAccount" & _
                CurrFieldListFlowView & _
                ", SUM(A.DebitIB), SUM(A.DebitIBBase), SUM(A.DebitIBRef), SUM(A.CreditIB), SUM(A.CreditIBBase), SUM(A.CreditIBRef)" & _
                ", SUM(A.DebitFlow), SUM(A.DebitFlowBase), SUM(A.DebitFlowRef), SUM(A.CreditFlow), SUM(A.CreditFlowBase), SUM(A.CreditFlowRef)" & vbCrLf & _
                "FROM (SELECT A.BRowID, A.DocID, A.DocNo, A.SourceDocNo, A.Type, A.DealDate, A.IDBRAccount" & CurrFieldListFlowView & _
                ", ISNULL(B.DebitIB,0) AS DebitIB, ISNULL(B.DebitIBBase,0) AS DebitIBBase, ISNULL(B.DebitIBRef,0) AS DebitIBRef" & _
                ", ISNULL(B.CreditIB,0) AS CreditIB, ISNULL(B.CreditIBBase,0) AS CreditIBBase, ISNULL(B.CreditIBRef,0) AS CreditIBRef" & _
                ", A.DebitFlow, A.DebitFlowBase, A.DebitFlowRef, A.CreditFlow, A.CreditFlowBase, A.CreditFlowRef" & vbCrLf & _
                vbTab & vbTab & "FROM " & tmpTable & " A" & vbCrLf & _
                vbTab & vbTab & vbTab & "LEFT JOIN (SELECT * FROM " & tmpTable & " WHERE IsBalance=1) B ON A.IDBRAccount=B.IDBRAccount" & _
                If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", CurrFieldListFlow) & vbCrLf & _
                vbTab & vbTab & "WHERE A.IsBalance=0" & vbCrLf & _
                vbTab & vbTab & "UNION SELECT NULL AS BRowID, NULL AS DocID, 0 AS DocNo, '' AS SourceDocNo, A.Type, " & SQLDate(0, False, True) & " AS DealDate, A.IDBRAccount" & _
                CurrFieldListFlowView & _
                ", A.DebitIB, A.DebitIBBase, A.DebitIBRef, A.CreditIB, A.CreditIBBase, A.CreditIBRef" & _
                ", 0 AS DebitFlow, 0 AS DebitFlowBase, 0 AS DebitFlowRef, 0 AS CreditFlow, 0 AS CreditFlowBase, 0 AS CreditFlowRef" & vbCrLf & _
                vbTab & vbTab & "FROM " & tmpTable & " A" & vbCrLf & _
                vbTab & vbTab & "WHERE A.IsBalance=1 AND NOT EXISTS(SELECT * FROM " & tmpTable & " B WHERE A.IDBRAccount=B.IDBRAccount AND B.IsBalance=0" & _
                If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", CurrFieldListFlow) & ")" & vbCrLf & _
                vbTab & vbTab & ") A" & vbCrLf & _
                "GROUP BY A.BRowID, A.DocID, A.DocNo, A.SourceDocNo, A.DealDate, (case when A.Type=N'A' then N'D' else N'C' end), A.IDBRAccount" & _
                CurrFieldListFlowView, _
            SQLExecuteEnum.enuSQLIsolate)

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If


        ' Without ShowNullAmounts, rows whose debit, credit and base flows are all zero are
        ' deleted even if they carry a balance. With it, only rows that are zero in both balances
        ' and flows are deleted. The Ref columns are not part of either test.
        If Not CBool(BPGLedgerRowView.Field("ShowNullAmounts")) Then
            SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & ID & _
                    " AND DebitFlow=0 AND DebitFlowBase=0 AND CreditFlow=0 AND CreditFlowBase=0", SQLExecuteEnum.enuSQLDefaultLocation)
        Else
            SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & ID & _
                " AND DebitIB=0 AND DebitIBBase=0 AND CreditIB=0 AND CreditIBBase=0" & _
                " AND DebitFlow=0 AND DebitFlowBase=0 AND CreditFlow=0 AND CreditFlowBase=0", SQLExecuteEnum.enuSQLDefaultLocation)
        End If


        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' The scratch table is dropped and recreated with a narrower layout that holds the net
        ' flow per account.
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpTable & "', N'U') IS NOT NULL DROP TABLE " & tmpTable, SQLExecuteEnum.enuSQLIsolate)

        mSAFConnect.ExecuteSQL( _
        "CREATE TABLE " & tmpTable & " (IDBRAccount int" & FieldList & _
        ", DebitFlow money, DebitFlowBase money, DebitFlowRef money, CreditFlow money, CreditFlowBase money, CreditFlowRef money)", SQLExecuteEnum.enuSQLIsolate)

        ' Nets each account's remaining detail flows by its D/C type. A D account with debit flow
        ' 700 and credit flow 250 gets DebitFlow 450 and CreditFlow 0. Dimensions are kept only
        ' for a real account type, which matches how the update below joins.
        mSAFConnect.ExecuteSQL( _
            "INSERT INTO " & tmpTable & _
            "(IDBRAccount" & If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", BPGLedgerRowGroupFieldList) & _
            ", DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef)" & vbCrLf & _
            "SELECT A.IDBRAccount" & If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", CurrFieldListFlowView) & vbCrLf & _
            vbTab & ", case when A.Type=N'D' then SUM(A.DebitFlow)-SUM(A.CreditFlow) else 0 end, case when A.Type=N'D' then SUM(A.DebitFlowBase)-SUM(A.CreditFlowBase) else 0 end, case when A.Type=N'D' then SUM(A.DebitFlowRef)-SUM(A.CreditFlowRef) else 0 end" & vbCrLf & _
            vbTab & ", case when A.Type=N'C' then SUM(A.CreditFlow)-SUM(A.DebitFlow) else 0 end, case when A.Type=N'C' then SUM(A.CreditFlowBase)-SUM(A.DebitFlowBase) else 0 end, case when A.Type=N'C' then SUM(A.CreditFlowRef)-SUM(A.DebitFlowRef) else 0 end" & vbCrLf & _
            "FROM BPGLedgerRow A" & vbCrLf & _
            "WHERE A.IDBPGLedger=" & CStr(ID) & vbCrLf & _
            "GROUP BY A.Type, A.IDBRAccount" & If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", CurrFieldListFlowView), SQLExecuteEnum.enuSQLDefaultLocation)

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' Sets closing totals as balance plus net flow, so DebitIB 300 with DebitFlow 450 gives
        ' DebitFB 750. A row whose DebitFlowBase is 0 is treated as credit-side, so its
        ' correspondent fields take the booking row's debit account and dimensions; other rows
        ' take the credit ones. Balance-only rows have no booking row, so the LEFT JOIN leaves
        ' their correspondent fields NULL.
        SAFServFunctions.SQLUpdate(mSAFConnect, _
            "UPDATE A SET DebitFB=A.DebitIB+B.DebitFlow, DebitFBBase=A.DebitIBBase+B.DebitFlowBase" & _
            ", DebitFBRef=A.DebitIBRef+B.DebitFlowRef, CreditFB=A.CreditIB+B.CreditFlow" & _
            ", CreditFBBase=A.CreditIBBase+B.CreditFlowBase, CreditFBRef=A.CreditIBRef+B.CreditFlowRef" & _
            ", IDCorrespBRAccount=(case when A.DebitFlowBase=0 then R.IDD_Account else R.IDC_Account end)" & _
            ", IDCorrespGRCompany=(case when A.DebitFlowBase=0 then R.IDD_GRCompany else R.IDC_GRCompany end)" & _
            ", IDCorrespGRProject=(case when A.DebitFlowBase=0 then R.IDD_GRProject else R.IDC_GRProject end)" & _
            ", IDCorrespGRDepartment=(case when A.DebitFlowBase=0 then R.IDD_GRDepartment else R.IDC_GRDepartment end)" & _
            ", IDCorrespDRStore=(case when A.DebitFlowBase=0 then R.IDD_DRStore else R.IDC_DRStore end)" & _
            " FROM (BPGLedgerRow A INNER JOIN " & tmpTable & " B ON A.IDBRAccount=B.IDBRAccount" & _
                If(CInt(BPGLedgerRowView.Field("IDBRAccountType")) = 0, "", CurrFieldListFlow) & _
                ") LEFT JOIN BBookingRow R on R.ID=A.IDBBookingRow" & _
            " WHERE A.IDBPGLedger=" & CStr(ID), _
            SQLExecuteEnum.enuSQLDefaultLocation, "ID", 50000)

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' The same variables are now reused for the view phase. GroupClause, CurrFieldListFlowView
        ' and BPGLedgerRowGroupFieldList list the grouping fields from BPGLedgerView, and
        ' ViewTables grows by one lookup join per sorted code field.
        GroupClause = "" : OrderByFields = ""
        GroupClause = ""
        CurrFieldListFlowView = ""
        BPGLedgerRowGroupFieldList = ""
        ViewTables = "BPGLedgerRow A"
        MaxRows = 0

        ' A static recordset is needed because the rows are read twice, the second time after
        ' FirstRec rewinds them.
        LedgerView = mSAFConnect.Parent.InitObject("SELECT Field as FieldName, IsGrouping, SortNo" & _
            " FROM BPGLedgerView" & _
            " WHERE IDBPGLedger=" & CStr(ID) & _
            " ORDER BY SortNo", "", "", "", SAFRecordSetType.adOpenStatic)

        With LedgerView
            Do While Not .EOF
                ViewField = CStr(.Field("FieldName"))
                ' View field names go into the SQL as written, so only letters, digits, underscore
                ' and dot are accepted; anything else raises error 5.
                If Not Regex.IsMatch(ViewField, "^[A-Za-z0-9_.]*$") Then Err.Raise(5)
                If CBool(.Field("IsGrouping")) Then
                    ' A code field is grouped by the ID behind it, so GRArticle.Code groups by
                    ' A.IDGRArticle. A correspondent code drops its five-character .Code suffix,
                    ' so GRProject.Code groups by A.IDCorrespGRProject. Any other name is used
                    ' directly as a BPGLedgerRow column.
                    If ViewField = "GRArticle.Code" Then

                        GroupClause = GroupClause & ", A.IDGRArticle"
                        CurrFieldListFlowView = CurrFieldListFlowView & ", A.IDGRArticle"
                        BPGLedgerRowGroupFieldList = BPGLedgerRowGroupFieldList & ", IDGRArticle"
                    ElseIf ViewField = "BRAccount.Code" Or ViewField = "GRCompany.Code" Or ViewField = "GRProject.Code" Or ViewField = "GRDepartment.Code" Or ViewField = "DRStore.Code" Then

                        GroupClause = GroupClause & ", A.IDCorresp" & _
                                        Left(ViewField, Len(ViewField) - 5)
                        CurrFieldListFlowView = CurrFieldListFlowView & ", A.IDCorresp" & _
                                        Left(ViewField, Len(ViewField) - 5)
                        BPGLedgerRowGroupFieldList = BPGLedgerRowGroupFieldList & ", IDCorresp" & _
                                        Left(ViewField, Len(ViewField) - 5)
                    Else

                        GroupClause = GroupClause & ", A." & ViewField
                        CurrFieldListFlowView = CurrFieldListFlowView & ", A." & ViewField
                        BPGLedgerRowGroupFieldList = BPGLedgerRowGroupFieldList & ", " & ViewField
                    End If
                End If
                .NextRec()
            Loop
            ' Rewinds so that the second pass can build the ordering from the same rows in SortNo
            ' order.
            .FirstRec()

            Do While Not .EOF
                ViewField = CStr(.Field("FieldName"))
                ' Only grouping fields with a nonzero SortNo are sorted on. MaxRows numbers the
                ' lookup aliases X1, X2 and so on.
                If CInt(.Field("SortNo")) <> 0 And CBool(.Field("IsGrouping")) Then
                    MaxRows = MaxRows + 1

                    ' Each sorted code field joins its table under the next alias, and orders and
                    ' groups by that alias's Code. With GRArticle.Code then BRAccount.Code sorted,
                    ' this gives X1 joined on A.IDGRArticle, X2 joined on A.IDCorrespBRAccount,
                    ' and the order X1.Code, X2.Code.
                    If ViewField = "GRArticle.Code" Then
                        OrderByFields = OrderByFields & ", X" & MaxRows & ".Code"
                        GroupClause = GroupClause & ", X" & MaxRows & ".Code"

                        ViewTables = "(" & ViewTables & ") LEFT JOIN GRArticle X" & MaxRows & _
                           " ON X" & MaxRows & ".ID=A.IDGRArticle"
                    ElseIf ViewField = "BRAccount.Code" Or ViewField = "GRCompany.Code" Or ViewField = "GRProject.Code" Or ViewField = "GRDepartment.Code" Or ViewField = "DRStore.Code" Then
                        OrderByFields = OrderByFields & ", X" & MaxRows & ".Code"
                        GroupClause = GroupClause & ", X" & MaxRows & ".Code"

                        ViewTables = "(" & ViewTables & ") LEFT JOIN " & _
                                    Left(ViewField, Len(ViewField) - 5) & " X" & MaxRows & _
                                    " ON X" & MaxRows & ".ID=A.IDCorresp" & _
                                    Left(ViewField, Len(ViewField) - 5)
                    Else

                        ' A plain column is already in GroupClause from the first pass, so it is
                        ' only added to the ordering.
                        OrderByFields = OrderByFields & ", A." & ViewField
                    End If
                End If

                .NextRec()
            Loop
        End With
        LedgerView = Nothing

        ' Mid from position 3 drops the leading comma and space, so ", X1.Code, A.DocNo" becomes
        ' ORDER BY X1.Code, A.DocNo. With no sorted field there is no ORDER BY.
        If OrderByFields <> "" Then OrderByFields = " ORDER BY " & Mid(OrderByFields, 3)
        ' Inserts the summary rows without the -111 flag. Flows are summed per account, type and
        ' chosen grouping. The balance and closing-total columns are grouped on and copied rather
        ' than summed, so their repeats from the detail stage count once. AllFieldList keeps the
        ' type-specific dimension columns for a real account type.
        mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (IDBPGLedger, IDSAFUser, IDBRAccount, Type" & _
                            BPGLedgerRowGroupFieldList & ", DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef" & _
                            ", DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef" & _
                            ", DebitFB, DebitFBBase, DebitFBRef, CreditFB, CreditFBBase, CreditFBRef" & _
                            AllFieldList & ") SELECT " & CStr(ID) & ", " & CStr(UserID) & ", A.IDBRAccount, A.Type" & _
                            CurrFieldListFlowView & _
                            ", A.DebitIB, A.DebitIBBase, A.DebitIBRef, A.CreditIB, A.CreditIBBase, A.CreditIBRef" & _
                            ", SUM(A.DebitFlow) AS DebitFlow, SUM(A.DebitFlowBase) AS DebitFlowBase, SUM(A.DebitFlowRef) AS DebitFlowRef" & _
                            ", SUM(A.CreditFlow) AS CreditFlow, SUM(A.CreditFlowBase) AS CreditFlowBase, SUM(A.CreditFlowRef) AS CreditFlowRef" & _
                            ", A.DebitFB, A.DebitFBBase, A.DebitFBRef, A.CreditFB, A.CreditFBBase, A.CreditFBRef" & _
                            AllFieldListView & _
                            " FROM " & ViewTables & _
                            " WHERE A.IDBPGLedger=" & CStr(ID) & _
                            " GROUP BY A.IDBRAccount, A.Type" & GroupClause & _
                            ", A.DebitIB, A.DebitIBBase, A.DebitIBRef, A.CreditIB, A.CreditIBBase, A.CreditIBRef" & _
                            ", A.DebitFB, A.DebitFBBase, A.DebitFBRef, A.CreditFB, A.CreditFBBase, A.CreditFBRef" & _
                            AllFieldListView & OrderByFields, SQLExecuteEnum.enuSQLIsolate)

        ' Removes the -111 detail rows, leaving only the summary rows as the report.
        SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & CStr(ID) & " AND SYS_FLAGS=-111", SQLExecuteEnum.enuSQLDefaultLocation)

        If CallBack IsNot Nothing Then
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
            If CBool(CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)) = False Then GoTo L5
        End If

        ' This is reached only when every step has run, because the cancel and error paths jump
        ' straight to cleanup, so ReturnID is set only on completion.
        ParamsValue(Params, "ReturnID") = ID

        mSAFConnect.Attributes(ISAFConnectAttributeEnum.enuSQLLastTable) = "BPGLedgerRow"

' Cleanup shared by the completed, error and cancel paths. Errors are ignored from here so that
' every step runs: the scratch table is dropped if it exists, and the callback gets a final status
' and the completion notice.
L4:
        On Error Resume Next
        If tmpTable <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & tmpTable & "', N'U') IS NOT NULL DROP TABLE " & tmpTable, SQLExecuteEnum.enuSQLIsolate)
        If CallBack IsNot Nothing Then
            CallBack.Notify(1001, enuSAFNotifies.enuSAFSetStatus, "", Nothing)
            CallBack.Notify(1001, enuSAFNotifies.enuSAFComplete, "", Nothing)
        End If
        Exit Function
' Cancellation marks Params and then runs the same cleanup.
L5:
        ParamsValue(Params, "Cancelled") = True
        GoTo L4
    End Function
#End Region

End Class
