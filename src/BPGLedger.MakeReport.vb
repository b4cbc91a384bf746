' Builds a ledger report for one BPGLedger record, in BPGLedgerRow. It copies the debit and credit
' sides of matching booking rows into a per-user temporary table, filtered by the record's dates,
' accounts, dimension lists, category fields and the user's table filters. It merges those rows
' with an opening-balance BPBalance report, adds closing balances from the same balance record
' re-run to the end date, and fills each row with the booking's other-side attributes. It then
' groups the detail rows into summary rows by the fields chosen in BPGLedgerView and deletes the
' detail rows. An optional callback reports progress, and a refusal jumps to the cancel label;
' success, cancel and errors all pass through one cleanup block. Option Compare Text makes the
' string = and <> tests case-insensitive, so mixed-case literals still match the upper-cased field
' names.
Option Compare Text

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class BPGLedger
    Implements ISAFObject

#Region "My Specific Implementation of MakeReport method"

    ''' <summary>
    ''' Reads the ledger ID from Params("ID") and an optional "CallBack". It returns Nothing when
    ''' the ID is missing, the record is not found, the unbooked-document check cancels, or an error
    ''' or cancel occurs. It returns True only after every step has run, and it then writes
    ''' "ReturnID" back into Params. A cancel sets Params("Cancelled") instead.
    ''' </summary>
    Public Function MakeReport(ByRef Params As ISAFParams) As Object
        ' ID of the BPBalance report in use: the opening balance first, later the same or a new
        ' record serving as closing balance. When nonzero it tells the cleanup block which
        ' BPBalanceRow rows to delete.
        Dim IDBPB As Integer
        ' True only when an opening-balance report was built. This picks the merge branch that
        ' joins transactions with balance rows.
        Dim IDBPBNew As Boolean
        ' Set True on success and also on cancel, so the cleanup block shows the error message
        ' only after a real failure.
        Dim ReportOK As Boolean
        ' Date and closing-entry condition on the booking header alias B, shared by every
        ' temp-table insert.
        Dim WhereBPB As String
        ' Category EXISTS conditions for the debit-side inserts; WhereCatCre holds the same tests
        ' against credit-side columns.
        Dim WhereCatDeb As String
        ' Account restriction on alias A, built from the record's AccountIDs and the user's
        ' BRAccount filter.
        Dim WhereAB As String
        Dim WhereCatCre As String
        ' Dimension IN conditions for the debit inserts; WhereBBCre holds the credit-side twins,
        ' so IDD_ columns here match IDC_ columns there.
        Dim WhereBB As String
        Dim WhereBBCre As String
        ' Temp-table column declarations; InsFields holds the matching column list. Both gain one
        ' ID/Req pair for each field ending in IDS.
        Dim DeclFields As String
        Dim FieldCounter As Integer
        ' Zero means no account type is set. Any other value switches every insert and update to
        ' the variants that join BRAccountTypeRel and honour its Req flags.
        Dim fltIDBRAccountType As Integer
        Dim InsFields As String
        ' Credit-side select list for the account-type insert. Each dimension id is kept only
        ' where REL.Req for it is 1, otherwise NULL, followed by that Req flag.
        Dim SelFieldsWhere As String
        Dim Callback As ISAFCallback
        ' Plain select lists for debit and credit rows: each dimension id followed by a literal
        ' Req of 0.
        Dim SelFieldsDeb As String
        Dim SelFieldsCre As String
        ' Debit-side counterpart of SelFieldsWhere for the account-type insert.
        Dim SelFieldsJoin As String
        Dim ReqID As Boolean
        Dim FieldNameLeft As String
        Dim FieldName As String
        Dim Joins As String
        Dim Fields As String
        ' Extra columns for the summary insert when an account type is set. Each Req flag is
        ' grouped with its id, and the id is kept only when Req is 1.
        Dim GroupFields As String
        ' ID of the ledger being built, copied from Params("ID").
        Dim IDBPGL As Integer
        Dim Filter As String
        Dim GroupDeclFields As String
        Dim Rec As ISAFObject
        ' Starts as Nothing so the cleanup block can tell whether a balance record was ever
        ' created.
        Dim RecPB As ISAFObject = Nothing

        WhereBPB = ""
        WhereCatDeb = ""
        WhereAB = ""
        WhereCatCre = ""
        WhereBB = ""
        WhereBBCre = ""
        DeclFields = ""
        InsFields = ""
        SelFieldsDeb = ""
        SelFieldsCre = ""
        SelFieldsJoin = ""
        SelFieldsWhere = ""

        Dim RecFn As ISAFObject
        Dim RecF As ISAFField
        Dim RecFs As ISAFFields
        Dim RecTmp As ISAFObject
        Dim TmpTable As String
        Dim ParamsPB As ISAFParams
        Dim Where As String
        Dim strMaxLevel As String
        Dim FieldsJoin As String
        ' Dimension columns read from balance rows (alias R), used when balance-only rows are
        ' inserted.
        Dim SelFieldsID As String = ""
        ' The same dimension columns read from the temp table (alias T), used when transaction
        ' rows are inserted.
        Dim SelFieldsIB As String = ""
        Dim SafUser As Integer
        ' Per-dimension match between a balance row R and a temp row T. The match holds when R's
        ' Req flag is 0, or when it is 1 and the ids are equal or both NULL.
        Dim WhereAPB As String = ""

        Callback = Nothing
        GroupDeclFields = ""
        GroupFields = ""

        ' Default result; only the success path near the end replaces it with True.
        MakeReport = Nothing
        ' Without an ID the function returns Nothing at once, before any database work or
        ' callback.
        If ParamsCount(Params, "ID") < 1 Then Exit Function
        ' Kept as an integer because it is concatenated into many SQL statements and into the
        ' summary insert.
        IDBPGL = ParamsValue(Params, "ID", 1)

        'Open Business partners general ledger
        Rec = mSAFConnect.Parent.InitObject("BPGLedger", , "ID=" & ParamsValue(Params, "ID", 1), , SAFRecordSetType.SAFSnapShot)
        ' A missing ledger record ends the call quietly, with no callback notify and no error
        ' message.
        If Rec.EOF Then
            Rec = Nothing
            Exit Function
        End If

        ' From here on a runtime error, including an ArgumentException from IDList, jumps to the
        ' cleanup block.
        On Error GoTo ErrorReport
        ' The callback is optional; every later notify is guarded by a Nothing check.
        If Params.Exists("CallBack") Then Callback = ParamsValue(Params, "CallBack")

        If Not Callback Is Nothing Then
            ' A refused start notify exits before anything has been deleted, so the old report
            ' rows stay as they were.
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFStart, , 15) Then Exit Function
        End If

        ' VB's And evaluates both operands, so the user option is read even without a callback.
        ' The unbooked-document check runs only when a callback exists and the option is set.
        If Not Callback Is Nothing And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "CheckUnBookedDoc", 0, False)) Then
            ' Dates at or before 1900 are treated as unset throughout, so EndPeriod is passed only
            ' for a real end date.
            If CDate(Rec.Field("EndDate")) > #1/1/1900# Then
                ParamsValue(Params, "EndPeriod") = Rec.Field("EndDate")
            End If
            RecTmp = mSAFConnect.Parent.NewObject("GDocument")
            ' GDocument's CheckUnBookedDoc works on the same Params object, and it can set
            ' CancelReport there.
            RecTmp.Execute("CheckUnBookedDoc", Params)
            ' Exit Function here skips the cleanup block, so no completion notify is sent for this
            ' cancel.
            If ParamsValue(Params, "CancelReport") Then
                RecTmp = Nothing
                Exit Function
            End If
            RecTmp = Nothing
            ' The progress display is restarted after the check, and refusals now go to the cancel
            ' label.
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFStart, " ", 15) Then GoTo 30300
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , 0) Then GoTo 30300
        End If

        ' Old rows of this ledger are removed before rebuilding. A failed delete is treated as an
        ' error.
        If Not SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & Rec.Field("ID")) Then GoTo ErrorReport
        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
        End If

        'Fields in GL
        RecFs = Rec.Fields

        'begin column and selected accounts
        fltIDBRAccountType = Rec.Field("IDBRAccountType")

        ' An opening balance is needed only for a real begin date. It is computed through the
        ' BPBalance report so that its rows can be joined per account.
        If CDate(Rec.Field("BeginDate")) > #1/1/1900# Then
            'Insert part to add the begin bp amount
            RecPB = mSAFConnect.Parent.NewObject("BPBalance")
            With RecPB
                .Init()
                .AddNew()
                ' The balance ends one day before the period starts, so it covers everything
                ' booked before the first day of the period.
                .Field("EndDate") = CDate(Rec.Field("BeginDate")).AddDays(-1)
                .Field("IDBRAccountType") = fltIDBRAccountType

                'load the balance fields
                For Each RecF In RecFs
                    ' Upper-casing makes the Left and Right suffix tests below independent of how
                    ' the field name is stored.
                    FieldName = UCase(RecF.Name)

                    ' Only dimension lists (names ending IDS) and category fields (ID...CAT) are
                    ' copied, so the balance uses the same filters as the ledger.
                    If Right(FieldName, 3) = "IDS" Or (Left(FieldName, 2) = "ID" And Right(FieldName, 3) = "CAT") Then
                        .Field(FieldName) = Rec.Field(FieldName)
                    End If
                Next

                ' The new balance record is saved before its ID is read and passed to the balance
                ' report.
                .Update()

                'create the  balance report
                ParamsPB = mSAFConnect.Parent.newISAFParams()
                ParamsValue(ParamsPB, "ID", 1) = .Field("ID")
                ' The balance report's rows land in BPBalanceRow under this ID. A False result
                ' aborts through the error path, which deletes them again.
                If Not CBool(.Execute("MakeReport", ParamsPB)) Then GoTo ErrorReport
                ParamsPB = Nothing

                ' Stored for the joins below and for the cleanup block.
                IDBPB = .Field("ID")

                'Reports are different
                IDBPBNew = True
            End With
        End If

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
        End If

        SafUser = mSAFConnect.UserID
        ' One table name per user, so runs by different users do not collide; user 7, for example,
        ' gets tmpGLedger7.
        TmpTable = "tmpGLedger" & SafUser

        ' Four date cases: neither date set means no date filter; only an end date means up to it,
        ' including bookings without a DealDate; only a begin date means from it on; both dates
        ' mean between them, inclusive.
        With Rec
            'where part to the balance report
            If CDate(.Field("BeginDate")) < #1/1/1900# And CDate(.Field("EndDate")) < #1/1/1900# Then
                'all transactions
                WhereBPB = ""
            ElseIf CDate(.Field("BeginDate")) < #1/1/1900# Then
                'transactions from the begin of the time to the end date
                WhereBPB = " AND (B.DealDate <= " & SQLDate(.Field("EndDate")) & " OR B.DealDate IS NULL)"
            ElseIf CDate(.Field("EndDate")) < #1/1/1900# Then
                'transactions after certain date to the end of the time
                WhereBPB = " AND B.DealDate >= " & SQLDate((.Field("BeginDate")))
            Else
                'transactions in a certain period
                WhereBPB = " AND B.DealDate Between " & SQLDate((.Field("BeginDate"))) & " AND " & SQLDate((.Field("EndDate")))
            End If

            ' With DisableClosingEntry set, closing-entry bookings are left out of the flows.
            If .Field("DisableClosingEntry") Then
                WhereBPB = WhereBPB & " and B.ClosingEntry=0"
            End If

            'where part to the balance report
            If Trim(.Field("AccountIDs")) <> "" Then
                ' IDList reduces the stored list to plain comma-separated numbers before it goes
                ' into the IN clause.
                WhereAB = " AND A.ID IN (" & IDList(Trim(.Field("AccountIDs"))) & ")"
            End If

            ' The user's own BRAccount filter is ANDed on top of the chosen accounts.
            Filter = Trim(GetTableFilter(mSAFConnect, "BRAccount"))
            If Filter <> "" Then WhereAB = WhereAB & " AND A.ID IN (" & Filter & ")"

            'fields from GL
            For Each RecF In RecFs
                'get the fieldname
                FieldName = UCase(RecF.Name)

                'Not a system field and...
                If RecF.FType <> 1000 _
                    And FieldName <> "ID" _
                    And FieldName <> "SYS_FLAGS" _
                    And FieldName <> "IDSAFUSER" _
                    And FieldName <> "ACCOUNTIDS" _
                    And FieldName <> "IDSAFShortCut" _
                    And FieldName <> "IDSAFForms" Then

                    'get filter
                    FieldNameLeft = Trim(.Field(FieldName))

                    ' Reset for every field. After the GetTableFilter call the clauses below pick
                    ' their form by ReqID: when True, rows with a NULL id, or with no category at
                    ' all, also pass the filter.
                    ReqID = False

                    ' Dimension list field. The suffix is stripped to get the dimension, so
                    ' GRPROJECTIDS gives GRPROJECT and adds temp columns IDGRPROJECT and
                    ' ReqGRPROJECT.
                    If Right(FieldName, 3) = "IDS" Then
                        'nyt find the table that's in the field
                        strMaxLevel = Mid(FieldName, 1, Len(FieldName) - 3)
                        ' An empty list stays empty, and then no IN condition is added for the
                        ' user's own selection.
                        If FieldNameLeft <> "" Then FieldNameLeft = IDList(FieldNameLeft)
                        ' Declaration, insert list and both select lists grow in the same order.
                        ' The INSERT column lists and SELECT lists must stay aligned pair by pair.
                        DeclFields = DeclFields & ", ID" & strMaxLevel & " int, Req" & strMaxLevel & " tinyint"
                        InsFields = InsFields & ", ID" & strMaxLevel & ", Req" & strMaxLevel
                        SelFieldsID = SelFieldsID & ", R.ID" & strMaxLevel & ", R.Req" & strMaxLevel

                        ' The T-aliased list is used when transaction rows are copied out of the
                        ' temp table.
                        SelFieldsIB = SelFieldsIB & ", T.ID" & strMaxLevel & ", T.Req" & strMaxLevel

                        ' One clause per dimension, ANDed together, so a balance row matches a
                        ' transaction only if every required dimension agrees.
                        WhereAPB = WhereAPB & " AND (R.Req" & strMaxLevel & "=0 OR (R.Req" & strMaxLevel & "=1 AND (R.ID" & strMaxLevel & "=T.ID" & strMaxLevel & " OR (R.ID" & strMaxLevel & " IS NULL AND T.ID" & strMaxLevel & " IS NULL))))"

                        ' Worker and account filters come from their own tables. The other
                        ' dimensions use the table named by the stripped field name.
                        If FieldName = "WORKERIDS" Then
                            Filter = Trim(GetTableFilter(mSAFConnect, "EREmployee", True, "", True, ReqID))
                        ElseIf FieldName = "AccountIDs" Then
                            Filter = Trim(GetTableFilter(mSAFConnect, "BRAccount", True, "", True, ReqID))
                        Else
                            Filter = Trim(GetTableFilter(mSAFConnect, strMaxLevel, True, "", True, ReqID))
                        End If

                        ' These dimensions have a single column on the booking row, and the
                        ' employee branch below reads the booking header. So the debit and credit
                        ' selects read the same column here, unlike the IDD_/IDC_ pairs further
                        ' down.
                        If FieldName = "GRARTICLEIDS" Or FieldName = "GRTAXIDS" Or FieldName = "WORKERIDS" Or Left(FieldName, 10) = "GBREGISTER" Then
                            SelFieldsDeb = SelFieldsDeb & ", R.ID" & strMaxLevel & ", 0"
                            SelFieldsCre = SelFieldsCre & ", R.ID" & strMaxLevel & ", 0"
                            SelFieldsJoin = SelFieldsJoin & ", (case when REL.Req" & strMaxLevel & "=1 then R.ID" & strMaxLevel & " else NULL end), REL.Req" & strMaxLevel
                            SelFieldsWhere = SelFieldsWhere & ", (case when REL.Req" & strMaxLevel & "=1 then R.ID" & strMaxLevel & " else NULL end), REL.Req" & strMaxLevel

                            ' The ledger's own selection restricts both sides with the same list.
                            If FieldNameLeft <> "" Then
                                WhereBB = WhereBB & " AND R.ID" & strMaxLevel & " IN (" & FieldNameLeft & ")"
                                WhereBBCre = WhereBBCre & " AND R.ID" & strMaxLevel & " IN (" & FieldNameLeft & ")"
                            End If

                            ' The user's table filter adds a second restriction; with ReqID it
                            ' also admits rows where the dimension is NULL.
                            If Filter <> "" Then
                                WhereBB = WhereBB & If(ReqID = False, " AND R.ID" & strMaxLevel & " IN (" & Filter & ")", " AND (R.ID" & strMaxLevel & " IS NULL OR R.ID" & strMaxLevel & " IN (" & Filter & "))")
                                WhereBBCre = WhereBBCre & If(ReqID = False, " AND R.ID" & strMaxLevel & " IN (" & Filter & ")", " AND (R.ID" & strMaxLevel & " IS NULL OR R.ID" & strMaxLevel & " IN (" & Filter & "))")
                            End If

                            ' Summary columns for this dimension: its Req flag, and its id only
                            ' where Req is 1.
                            GroupDeclFields = GroupDeclFields & ", Req" & strMaxLevel & ", ID" & strMaxLevel
                            GroupFields = GroupFields & ", A.Req" & strMaxLevel & ", (case when A.Req" & strMaxLevel & "=1 then A.ID" & strMaxLevel & " else NULL end)"
                        ElseIf FieldName = "EREMPLOYEEIDS" Then
                            ' The employee lives on the booking header, so both sides read
                            ' B.IDEREMPLOYEE.
                            SelFieldsDeb = SelFieldsDeb & ", B.ID" & strMaxLevel & ", 0"
                            SelFieldsCre = SelFieldsCre & ", B.ID" & strMaxLevel & ", 0"
                            SelFieldsJoin = SelFieldsJoin & ", (case when REL.Req" & strMaxLevel & "=1 then B.ID" & strMaxLevel & " else NULL end), REL.Req" & strMaxLevel
                            SelFieldsWhere = SelFieldsWhere & ", (case when REL.Req" & strMaxLevel & "=1 then B.ID" & strMaxLevel & " else NULL end), REL.Req" & strMaxLevel

                            If FieldNameLeft <> "" Then
                                WhereBB = WhereBB & " AND B.ID" & strMaxLevel & " IN (" & FieldNameLeft & ")"
                                WhereBBCre = WhereBBCre & " AND B.ID" & strMaxLevel & " IN (" & FieldNameLeft & ")"
                            End If

                            If Filter <> "" Then
                                WhereBB = WhereBB & If(ReqID = False, " AND B.ID" & strMaxLevel & " IN (" & Filter & ")", " AND (B.ID" & strMaxLevel & " IS NULL OR B.ID" & strMaxLevel & " IN (" & Filter & "))")
                                WhereBBCre = WhereBBCre & If(ReqID = False, " AND B.ID" & strMaxLevel & " IN (" & Filter & ")", " AND (B.ID" & strMaxLevel & " IS NULL OR B.ID" & strMaxLevel & " IN (" & Filter & "))")
                            End If

                            GroupDeclFields = GroupDeclFields & ", Req" & strMaxLevel & ", ID" & strMaxLevel
                            GroupFields = GroupFields & ", A.Req" & strMaxLevel & ", (case when A.Req" & strMaxLevel & "=1 then A.ID" & strMaxLevel & " else NULL end)"
                        Else
                            ' All other dimensions have separate debit and credit columns.
                            ' GRPROJECTIDS, for example, reads R.IDD_GRPROJECT in debit inserts
                            ' and R.IDC_GRPROJECT in credit inserts, and SelFieldsJoin and
                            ' SelFieldsWhere follow the same split.
                            SelFieldsDeb = SelFieldsDeb & ", R.IDD_" & strMaxLevel & ", 0"
                            SelFieldsCre = SelFieldsCre & ", R.IDC_" & strMaxLevel & ", 0"
                            SelFieldsJoin = SelFieldsJoin & ", (case when REL.Req" & strMaxLevel & "=1 then R.IDD_" & strMaxLevel & " else NULL end), REL.Req" & strMaxLevel
                            SelFieldsWhere = SelFieldsWhere & ", (case when REL.Req" & strMaxLevel & "=1 then R.IDC_" & strMaxLevel & " else NULL end), REL.Req" & strMaxLevel

                            If FieldNameLeft <> "" Then
                                WhereBB = WhereBB & " AND R.IDD_" & strMaxLevel & " IN (" & FieldNameLeft & ")"
                                WhereBBCre = WhereBBCre & " AND R.IDC_" & strMaxLevel & " IN (" & FieldNameLeft & ")"
                            End If

                            If Filter <> "" Then
                                WhereBB = WhereBB & If(ReqID = False, " AND R.IDD_" & strMaxLevel & " IN (" & Filter & ")", " AND (R.IDD_" & strMaxLevel & " IS NULL OR R.IDD_" & strMaxLevel & " IN (" & Filter & "))")
                                WhereBBCre = WhereBBCre & If(ReqID = False, " AND R.IDC_" & strMaxLevel & " IN (" & Filter & ")", " AND (R.IDC_" & strMaxLevel & " IS NULL OR R.IDC_" & strMaxLevel & " IN (" & Filter & "))")
                            End If

                            GroupDeclFields = GroupDeclFields & ", Req" & strMaxLevel & ", ID" & strMaxLevel
                            GroupFields = GroupFields & ", A.Req" & strMaxLevel & ", (case when A.Req" & strMaxLevel & "=1 then A.ID" & strMaxLevel & " else NULL end)"
                        End If
                    ElseIf (Left(FieldName, 2) = "ID" And Right(FieldName, 3) = "CAT") Then
                        ' Strips the leading ID and trailing CAT. IDGRPROJECTCAT has 14
                        ' characters; Mid from position 3 for 9 characters gives GRPROJECT.
                        strMaxLevel = Mid(FieldName, 3, Len(FieldName) - 5)
                        ' A value of 0 means no category was chosen, and then only the user's
                        ' table filter can restrict this category.
                        If FieldNameLeft <> "0" Then FieldNameLeft = IDList(FieldNameLeft)
                        ' Worker categories are kept in the employee category table, so the filter
                        ' is read for EREmployeeCat.
                        If FieldName = "IDWORKERCAT" Then
                            Filter = Trim(GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, ReqID))
                        Else
                            Filter = Trim(GetTableFilter(mSAFConnect, strMaxLevel & "Cat", True, "", True, ReqID))
                        End If

                        'ADD SQL PART
                        If FieldName = "IDWORKERCAT" Then
                            ' Worker category: the booking row's worker must belong to the chosen
                            ' category in EREmployeeCatRel.
                            If FieldNameLeft <> "0" Then
                                WhereCatDeb = WhereCatDeb & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.ID" & strMaxLevel & "=X.IDEREmployee AND X.IDEREmployeeCat=" & FieldNameLeft & ")"
                                WhereCatCre = WhereCatCre & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.ID" & strMaxLevel & "=X.IDEREmployee AND X.IDEREmployeeCat=" & FieldNameLeft & ")"
                            End If

                            If Filter <> "" Then
                                ' With ReqID the filter also passes rows with no worker, or with a
                                ' worker that has no category.
                                WhereCatDeb = WhereCatDeb & " AND " & If(ReqID = False, "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Filter & "))", "(R.IDWorker IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Filter & ")))")
                                WhereCatCre = WhereCatCre & " AND " & If(ReqID = False, "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Filter & "))", "(R.IDWorker IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Filter & ")))")
                            End If
                        ElseIf FieldName = "IDEREMPLOYEECAT" Then
                            ' Employee category tests the employee on the booking header instead
                            ' of the booking row.
                            If FieldNameLeft <> "0" Then
                                WhereCatDeb = WhereCatDeb & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & strMaxLevel & "=X.IDEREmployee AND X.IDEREmployeeCat=" & FieldNameLeft & ")"
                                WhereCatCre = WhereCatCre & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & strMaxLevel & "=X.IDEREmployee AND X.IDEREmployeeCat=" & FieldNameLeft & ")"
                            End If

                            If Filter <> "" Then
                                WhereCatDeb = WhereCatDeb & " AND " & If(ReqID = False, "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & strMaxLevel & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Filter & "))", "(B.ID" & strMaxLevel & " IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & strMaxLevel & "=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & strMaxLevel & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Filter & ")))")
                                WhereCatCre = WhereCatCre & " AND " & If(ReqID = False, "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & strMaxLevel & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Filter & "))", "(B.ID" & strMaxLevel & " IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & strMaxLevel & "=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & strMaxLevel & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Filter & ")))")
                            End If
                        ElseIf FieldName = "IDBRACCOUNTCAT" Then
                            ' Account category checks the debit account for debit inserts and the
                            ' credit account for credit inserts.
                            If FieldNameLeft <> "0" Then
                                WhereCatDeb = WhereCatDeb & " AND EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDD_Account=X.IDBRAccount AND X.IDBRAccountCat=" & FieldNameLeft & ")"
                                WhereCatCre = WhereCatCre & " AND EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDC_Account=X.IDBRAccount AND X.IDBRAccountCat=" & FieldNameLeft & ")"
                            End If

                            If Filter <> "" Then
                                ' With ReqID, accounts that have no category at all also pass,
                                ' besides those in the filtered categories.
                                WhereCatDeb = WhereCatDeb & " AND (EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDD_Account=X.IDBRAccount AND X.IDBRAccountCat IN (" & Filter & "))" & If(ReqID = False, "", " OR NOT EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDD_Account=X.IDBRAccount)") & ")"
                                WhereCatCre = WhereCatCre & " AND (EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDC_Account=X.IDBRAccount AND X.IDBRAccountCat IN (" & Filter & "))" & If(ReqID = False, "", " OR NOT EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDC_Account=X.IDBRAccount)") & ")"
                            End If
                            'ELSEIF fieldname must be an exception
                        ElseIf FieldName = "IDGRARTICLECAT" Or Left(FieldName, 12) = "IDGBREGISTER" Then
                            ' Article and GB register categories use the single booking-row
                            ' column. The chosen category is matched on a CatRel column named
                            ' exactly like the ledger field.
                            If FieldNameLeft <> "0" Then
                                WhereCatDeb = WhereCatDeb & " AND EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.ID" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X." & FieldName & "=" & FieldNameLeft & ")"
                                WhereCatCre = WhereCatCre & " AND EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.ID" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X." & FieldName & "=" & FieldNameLeft & ")"
                            End If

                            If Filter <> "" Then
                                WhereCatDeb = WhereCatDeb & " AND " & If(ReqID = False, "EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.ID" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X.ID" & strMaxLevel & "Cat IN(" & Filter & "))", "(R.ID" & strMaxLevel & " IS NULL OR NOT EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.ID" & strMaxLevel & "=X.ID" & strMaxLevel & ") OR EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.ID" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X.ID" & strMaxLevel & "Cat IN(" & Filter & ")))")
                                WhereCatCre = WhereCatCre & " AND " & If(ReqID = False, "EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.ID" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X.ID" & strMaxLevel & "Cat IN(" & Filter & "))", "(R.ID" & strMaxLevel & " IS NULL OR NOT EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.ID" & strMaxLevel & "=X.ID" & strMaxLevel & ") OR EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.ID" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X.ID" & strMaxLevel & "Cat IN(" & Filter & ")))")
                            End If
                        Else
                            ' Remaining categories test the per-side columns, IDD_ for debit and
                            ' IDC_ for credit.
                            If FieldNameLeft <> "0" Then
                                WhereCatDeb = WhereCatDeb & " AND EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.IDD_" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X." & FieldName & "=" & FieldNameLeft & ")"
                                WhereCatCre = WhereCatCre & " AND EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.IDC_" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X." & FieldName & "=" & FieldNameLeft & ")"
                            End If

                            If Filter <> "" Then
                                WhereCatDeb = WhereCatDeb & " AND " & If(ReqID = False, "EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.IDD_" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X.ID" & strMaxLevel & "Cat IN(" & Filter & "))", "(R.IDD_" & strMaxLevel & " IS NULL OR NOT EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.IDD_" & strMaxLevel & "=X.ID" & strMaxLevel & ") OR EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.IDD_" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X.ID" & strMaxLevel & "Cat IN(" & Filter & ")))")
                                WhereCatCre = WhereCatCre & " AND " & If(ReqID = False, "EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.IDC_" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X.ID" & strMaxLevel & "Cat IN(" & Filter & "))", "(R.IDC_" & strMaxLevel & " IS NULL OR NOT EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.IDC_" & strMaxLevel & "=X.ID" & strMaxLevel & ") OR EXISTS(SELECT * FROM " & strMaxLevel & "CatRel X WHERE R.IDC_" & strMaxLevel & "=X.ID" & strMaxLevel & " AND X.ID" & strMaxLevel & "Cat IN(" & Filter & ")))")
                            End If
                        End If
                        'END ADD SQL PART
                    End If
                End If
            Next
        End With

        'drop the tmp table
        On Error Resume Next
        ' Any leftover table from an earlier run is dropped; errors from this drop are ignored.
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTable & "', N'U') IS NOT NULL DROP TABLE " & TmpTable, SQLExecuteEnum.SQLDelete)
        ' Errors go to cleanup again before the table is created. Its fixed columns, plus the
        ' DeclFields pairs, keep debit values (DQ, DA...) apart from credit values (CQ, CA...).
        On Error GoTo ErrorReport

        'create the tmp table
        mSAFConnect.ExecuteSQL("CREATE TABLE " & TmpTable & " (BRowID int, DocNo int, SourceDocNo nvarchar(255), DealDate datetime, DocID int, IDBRAccount int, IDGRCurrency int, ReqGRCurrency  tinyint" & DeclFields & ", DQ decimal(19,5), CQ decimal(19,5), DA money, DABase money, DARef money, CA money, CABase money, CARef money)")

        ' No account type: every booking row whose debit account passes the filters becomes one
        ' debit row, with zero credit columns and currency Req 0.
        If fltIDBRAccountType = 0 Then
            'transactions
            mSAFConnect.ExecuteSQL("INSERT INTO " & TmpTable & " (BRowID, DocID, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DQ, CQ, DA, DABase, DARef, CA, CABase, CARef)" & vbNewLine &
             "SELECT R.ID, B.IDDoc, B.DocNo, B.SourceDocNo, B.DealDate, A.ID, B.IDGRCurrency, 0" & SelFieldsDeb & ", R.Quantity, 0, R.Amount, R.AmountBase, R.AmountRef, 0, 0, 0" & vbNewLine &
             "FROM BBooking B, BBookingRow R, BRAccount A" & vbNewLine &
             "WHERE B.ID=R.IDBBooking AND A.ID=R.IDD_Account" & WhereBPB & WhereAB & WhereBB & WhereCatDeb)
            ' Two status steps here give the same number of steps as the two notified inserts of
            ' the account-type branch.
            If Not Callback Is Nothing Then
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            End If

        Else
            ' Accounts linked to the type carry the currency and dimension ids only where the
            ' type's Req flags are 1, otherwise NULL.
            mSAFConnect.ExecuteSQL("INSERT INTO " & TmpTable & " (BRowID, DocID, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DQ, CQ, DA, DABase, DARef, CA, CABase, CARef)" & vbNewLine &
             "SELECT R.ID, B.IDDoc, B.DocNo, B.SourceDocNo, B.DealDate, A.ID, (case when REL.ReqGRCurrency=1 then B.IDGRCurrency else NULL end), REL.ReqGRCurrency" & SelFieldsJoin & ", R.Quantity, 0, R.Amount, R.AmountBase, R.AmountRef, 0, 0, 0" & vbNewLine &
             "FROM BBooking B, BBookingRow R, BRAccount A, BRAccountTypeRel REL" & vbNewLine &
             "WHERE B.ID=R.IDBBooking AND A.ID=R.IDD_Account AND A.ID=REL.IDBRAccount AND REL.IDBRAccountType=" & fltIDBRAccountType & WhereBPB & WhereAB & WhereBB & WhereCatDeb)

            ' The following insert adds debit rows of accounts not linked to the type, with raw
            ' ids and Req 0, so their booking rows are still included.
            If Not Callback Is Nothing Then
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            End If
            'not account types
            mSAFConnect.ExecuteSQL("INSERT INTO " & TmpTable & " (BRowID, DocID, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DQ, CQ, DA, DABase, DARef, CA, CABase, CARef) SELECT R.ID, B.IDDoc, B.DocNo, B.SourceDocNo, B.DealDate, A.ID, B.IDGRCurrency, 0" & SelFieldsDeb & ", R.Quantity, 0, R.Amount, R.AmountBase, R.AmountRef, 0, 0, 0 FROM BBooking B, BBookingRow R, BRAccount A WHERE B.ID=R.IDBBooking AND A.ID=R.IDD_Account AND NOT EXISTS(SELECT * FROM BRAccountTypeRel X WHERE A.ID=X.IDBRAccount AND X.IDBRAccountType=" & fltIDBRAccountType & ")" & WhereBPB & WhereAB & WhereBB & WhereCatDeb)

            If Not Callback Is Nothing Then
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            End If
        End If

        ' The credit side mirrors the debit insert with IDC_Account and the credit filters. A
        ' booking row whose two accounts both pass the filters appears twice, once per side.
        If fltIDBRAccountType = 0 Then
            'transactions
            mSAFConnect.ExecuteSQL("INSERT INTO " & TmpTable & " (BRowID, DocID, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DQ, CQ, DA, DABase, DARef, CA, CABase, CARef) SELECT R.ID, B.IDDoc, B.DocNo, B.SourceDocNo, B.DealDate, A.ID, B.IDGRCurrency, 0" & SelFieldsCre & ", 0, R.Quantity, 0, 0, 0, R.Amount, R.AmountBase, R.AmountRef FROM BBooking B, BBookingRow R, BRAccount A WHERE B.ID=R.IDBBooking AND A.ID=R.IDC_Account" & WhereBPB & WhereAB & WhereBBCre & WhereCatCre)
            ' Two steps again, to match the two inserts of the account-type credit branch.
            If Not Callback Is Nothing Then
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            End If
        Else
            ' Credit rows of linked accounts take their ids through SelFieldsWhere, the IDC_
            ' counterpart of SelFieldsJoin.
            mSAFConnect.ExecuteSQL("INSERT INTO " & TmpTable & " (BRowID, DocID, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DQ, CQ, DA, DABase, DARef, CA, CABase, CARef) SELECT R.ID, B.IDDoc, B.DocNo, B.SourceDocNo, B.DealDate, A.ID, (case when REL.ReqGRCurrency=1 then B.IDGRCurrency else NULL end), REL.ReqGRCurrency" & SelFieldsWhere & ", 0, R.Quantity, 0, 0, 0, R.Amount, R.AmountBase, R.AmountRef FROM BBooking B, BBookingRow R, BRAccount A, BRAccountTypeRel REL WHERE B.ID=R.IDBBooking AND A.ID=R.IDC_Account AND A.ID=REL.IDBRAccount AND REL.IDBRAccountType=" & fltIDBRAccountType & WhereBPB & WhereAB & WhereBBCre & WhereCatCre)
            ' The following insert adds credit rows of unlinked accounts, mirroring the debit
            ' case.
            If Not Callback Is Nothing Then
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            End If

            'not account types
            mSAFConnect.ExecuteSQL("INSERT INTO " & TmpTable & " (BRowID, DocID, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DQ, CQ, DA, DABase, DARef, CA, CABase, CARef) SELECT R.ID, B.IDDoc, B.DocNo, B.SourceDocNo, B.DealDate, A.ID, B.IDGRCurrency, 0" & SelFieldsCre & ", 0, R.Quantity, 0, 0, 0, R.Amount, R.AmountBase, R.AmountRef FROM BBooking B, BBookingRow R, BRAccount A WHERE B.ID=R.IDBBooking AND A.ID=R.IDC_Account AND NOT EXISTS(SELECT * FROM BRAccountTypeRel X WHERE A.ID=X.IDBRAccount AND X.IDBRAccountType=" & fltIDBRAccountType & ")" & WhereBPB & WhereAB & WhereBBCre & WhereCatCre)
            If Not Callback Is Nothing Then
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            End If
        End If

        ' The index helps the joins and NOT EXISTS lookups by account below. Every detail row
        ' written next carries SYS_FLAGS -111, and the grouping step deletes those rows by that
        ' flag.
        mSAFConnect.ExecuteSQL("CREATE INDEX IDBRAccount ON " & TmpTable & " (IDBRAccount)")

        'see if there were balances
        If IDBPBNew Then
            'Insert the parts of  transactions
            'transactions are ok: everything others are diferent
            '1. do the join as you have to
            If fltIDBRAccountType = 0 Then
                'transactions
                mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (SYS_FLAGS, IDBBookingRow, IDBPGLedger, IDGDocument, IDSAFUser, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DebitQIB, CreditQIB, DebitQFlow, CreditQFlow, DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef) SELECT -111, T.BRowID, " & _
                IDBPGL & ", T.DocID, " & SafUser & ", T.DocNo, T.SourceDocNo, T.DealDate, R.IDBRAccount, R.IDGRCurrency, R.ReqGRCurrency" & SelFieldsIB & ", R.DebitQuantity, R.CreditQuantity, T.DQ, T.CQ, R.DebitAmount, R.DebitAmountBase, R.DebitAmountRef, R.CreditAmount, R.CreditAmountBase, R.CreditAmountRef, T.DA, T.DABase, T.DARef, T.CA, T.CABase, T.CARef" & _
                " FROM BPBalanceRow R, " & TmpTable & " T WHERE R.IDBRAccount=T.IDBRAccount AND R.IDBPBalance=" & IDBPB)
                ' Step 1 gave each temp row that has a balance row for its account that account's
                ' opening quantities and amounts in the IB columns. Step 2 adds accounts with an
                ' opening balance but no transactions in the period: no booking row, DocNo 0, an
                ' empty SourceDocNo and SQLDate(0) as date.
                If Not Callback Is Nothing Then
                    If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
                End If
                '2. do the |(other side) outer join with transactions
                mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (SYS_FLAGS, IDBBookingRow, IDBPGLedger, IDGDocument, IDSAFUser, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DebitQIB, CreditQIB, DebitQFlow, CreditQFlow, DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef) SELECT -111, NULL, " & IDBPGL & ", NULL, " & SafUser & ", 0, '', " & SQLDate(0) & ", R.IDBRAccount, R.IDGRCurrency, R.ReqGRCurrency" & SelFieldsID & ", R.DebitQuantity, R.CreditQuantity, 0, 0, R.DebitAmount, R.DebitAmountBase, R.DebitAmountRef, R.CreditAmount, R.CreditAmountBase, R.CreditAmountRef, 0, 0, 0, 0, 0, 0 FROM BPBalanceRow R WHERE R.IDBPBalance=" & IDBPB & " AND NOT EXISTS (SELECT * FROM " & TmpTable & " T WHERE T.IDBRAccount=R.IDBRAccount)")
                ' Step 3 adds temp rows whose account has no balance row, with zero IB columns.
                ' Steps 1 and 3 split the temp rows by whether such a balance row exists.
                If Not Callback Is Nothing Then
                    If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
                End If
                '3. do inner join with transactions
                mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (SYS_FLAGS, IDBBookingRow, IDBPGLedger, IDGDocument, IDSAFUser, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DebitQIB, CreditQIB, DebitQFlow, CreditQFlow, DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef) SELECT -111, T.BRowID, " & IDBPGL & ", T.DocID, " & SafUser & ", T.DocNo, T.SourceDocNo, T.DealDate, T.IDBRAccount, T.IDGRCurrency, T.ReqGRCurrency" & SelFieldsIB & ", 0, 0, T.DQ, T.CQ, 0, 0, 0, 0, 0, 0, T.DA, T.DABase, T.DARef, T.CA, T.CABase, T.CARef FROM " & TmpTable & " T WHERE NOT EXISTS (SELECT * FROM BPBalanceRow R WHERE R.IDBRAccount=T.IDBRAccount AND R.IDBPBalance=" & IDBPB & ")")
            Else
                'Not transactions
                mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (SYS_FLAGS, IDBBookingRow, IDBPGLedger, IDGDocument, IDSAFUser, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DebitQIB, CreditQIB, DebitQFlow, CreditQFlow, DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef) SELECT -111, T.BRowID, " & IDBPGL & ", T.DocID, " & SafUser & ", T.DocNo, T.SourceDocNo, T.DealDate, R.IDBRAccount, R.IDGRCurrency, R.ReqGRCurrency" & SelFieldsID & ", R.DebitQuantity, R.CreditQuantity, T.DQ, T.CQ, R.DebitAmount, R.DebitAmountBase, R.DebitAmountRef, R.CreditAmount, R.CreditAmountBase, R.CreditAmountRef, T.DA, T.DABase, T.DARef, T.CA, T.CABase, T.CARef" & _
                " FROM BPBalanceRow R, " & TmpTable & " T WHERE R.IDBRAccount=T.IDBRAccount AND R.IDBPBalance=" & IDBPB & " AND (R.ReqGRCurrency=0 OR (R.ReqGRCurrency=1 AND (R.IDGRCurrency=T.IDGRCurrency OR (R.IDGRCurrency IS NULL AND T.IDGRCurrency IS NULL))))" & WhereAPB)

                ' With an account type, step 1 also requires the currency and each required
                ' dimension to match through WhereAPB. Currency and dimension ids then come from
                ' the balance row.
                If Not Callback Is Nothing Then
                    If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
                End If
                '2. do the |(other side) outer join with transactions
                mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (SYS_FLAGS, IDBBookingRow, IDBPGLedger, IDGDocument, IDSAFUser, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DebitQIB, CreditQIB, DebitQFlow, CreditQFlow, DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef) SELECT -111, NULL, " & IDBPGL & ", NULL, " & SafUser & ", 0, '', " & SQLDate(0) & ", R.IDBRAccount, R.IDGRCurrency, R.ReqGRCurrency" & SelFieldsID & ", R.DebitQuantity, R.CreditQuantity, 0, 0, R.DebitAmount, R.DebitAmountBase, R.DebitAmountRef, R.CreditAmount, R.CreditAmountBase, R.CreditAmountRef, 0, 0, 0, 0, 0, 0" & _
                " FROM BPBalanceRow R WHERE R.IDBPBalance=" & IDBPB & " AND NOT EXISTS (SELECT * FROM " & TmpTable & " T WHERE T.IDBRAccount=R.IDBRAccount AND (R.ReqGRCurrency=0 OR (R.ReqGRCurrency=1 AND (R.IDGRCurrency=T.IDGRCurrency OR (R.IDGRCurrency IS NULL AND T.IDGRCurrency IS NULL))))" & WhereAPB & ")")
                ' Step 3 uses the same currency and dimension match as step 1, so a temp row left
                ' unmatched by step 1 gets zero opening columns here.
                If Not Callback Is Nothing Then
                    If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
                End If
                '3. do inner join with transactions
                mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (SYS_FLAGS, IDBBookingRow, IDBPGLedger, IDGDocument, IDSAFUser, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DebitQIB, CreditQIB, DebitQFlow, CreditQFlow, DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef) SELECT -111, T.BRowID, " & IDBPGL & ", T.DocID, " & SafUser & ", T.DocNo, T.SourceDocNo, T.DealDate, T.IDBRAccount, T.IDGRCurrency, T.ReqGRCurrency" & SelFieldsIB & ", 0, 0, T.DQ, T.CQ, 0, 0, 0, 0, 0, 0, T.DA, T.DABase, T.DARef, T.CA, T.CABase, T.CARef FROM " & TmpTable & " T WHERE NOT EXISTS (SELECT * FROM BPBalanceRow R WHERE R.IDBRAccount=T.IDBRAccount AND R.IDBPBalance=" & IDBPB & " AND (R.ReqGRCurrency=0 OR (R.ReqGRCurrency=1 AND (R.IDGRCurrency=T.IDGRCurrency OR (R.IDGRCurrency IS NULL AND T.IDGRCurrency IS NULL))))" & WhereAPB & ")")
            End If
        Else
            'Insert the all transactions if there were no balance
            'transactions / not transactions seems the same, but because of |(other side) join, they are differently sorted
            If Not Callback Is Nothing Then
                ' No opening balance: each temp row is copied once with zero IB columns.
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            End If

            mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (SYS_FLAGS, IDBBookingRow, IDBPGLedger, IDGDocument, IDSAFUser, DocNo, SourceDocNo, DealDate, IDBRAccount, IDGRCurrency, ReqGRCurrency" & InsFields & ", DebitQIB, CreditQIB, DebitQFlow, CreditQFlow, DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef) SELECT -111, T.BRowID, " & _
                IDBPGL & ", T.DocID, " & SafUser & ", T.DocNo, T.SourceDocNo, T.DealDate, T.IDBRAccount, T.IDGRCurrency, T.ReqGRCurrency" & SelFieldsIB & ", 0, 0, T.DQ, T.CQ, 0, 0, 0, 0, 0, 0, T.DA, T.DABase, T.DARef, T.CA, T.CABase, T.CARef" & _
                " FROM " & TmpTable & " T")

            If Not Callback Is Nothing Then
                If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            End If
        End If

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
        End If

        'create new balance 
        If CDate(Rec.Field("BeginDate")) < #1/1/1900# Then
            ' Without a begin date no opening balance exists, so a new BPBalance with the ledger's
            ' end date and filter fields is created for the closing balance.
            RecPB = mSAFConnect.Parent.NewObject("BPBalance")
            With RecPB
                .Init()
                .AddNew()
                .Field("EndDate") = Rec.Field("EndDate")
                .Field("IDBRAccountType") = fltIDBRAccountType

                'load the balance fields
                For Each RecF In RecFs
                    FieldName = UCase(RecF.Name)

                    If Right(FieldName, 3) = "IDS" Or (Left(FieldName, 2) = "ID" And Right(FieldName, 3) = "CAT") Then
                        .Field(FieldName) = Rec.Field(FieldName)
                    End If
                Next
            End With
        Else
            ' Otherwise the opening-balance record is reused; moving its EndDate to the ledger's
            ' EndDate turns its report into the closing balance.
            RecPB.Field("EndDate") = Rec.Field("EndDate")
        End If
        ' Saved before its ID is passed to the balance report.
        RecPB.Update()

        'create the  balance report
        ParamsPB = mSAFConnect.Parent.newISAFParams()
        ParamsValue(ParamsPB, "ID", 1) = RecPB.Field("ID")
        ' With closing entries disabled, the balance report is asked to handle them itself, with
        ' the ledger's begin date as the reference date.
        If Rec.Field("DisableClosingEntry") Then
            ParamsValue(ParamsPB, "CountClosingEntry") = True
            ParamsValue(ParamsPB, "ClosingEntryDate") = Rec.Field("BeginDate")
        End If
        ' The closing balance's rows replace nothing in BPGLedgerRow. They are read by the UPDATE
        ' below and deleted in cleanup.
        If Not CBool(RecPB.Execute("MakeReport", ParamsPB)) Then GoTo ErrorReport
        ParamsPB = Nothing
        ' IDBPB now names the closing balance, both for the UPDATE and for cleanup.
        IDBPB = RecPB.Field("ID")

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
        End If

        ' Rows with nothing to show are removed. With HideRefDifference the Ref columns are
        ' ignored, so rows that differ only in Ref amounts also go. Without ShowNullAmounts, rows
        ' with no flow go even if they carry an opening balance; with it, only rows that are zero
        ' in opening and flow columns go.
        If mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "HideRefDifference", 0, False) Then
            If Not CBool(Rec.Field("ShowNullAmounts")) Then
                SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & Rec.Field("ID") & " AND DebitQFlow=0 AND CreditQFlow=0 AND DebitFlow=0 AND DebitFlowBase=0 AND CreditFlow=0 AND CreditFlowBase=0")
            Else
                SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & Rec.Field("ID") & " AND DebitQIB=0 AND CreditQIB=0 AND DebitIB=0 AND DebitIBBase=0 AND CreditIB=0 AND CreditIBBase=0 AND DebitQFlow=0 AND CreditQFlow=0 AND DebitFlow=0 AND DebitFlowBase=0 AND CreditFlow=0 AND CreditFlowBase=0")
            End If
        Else
            If Not CBool(Rec.Field("ShowNullAmounts")) Then
                SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & Rec.Field("ID") & " AND DebitQFlow=0 AND CreditQFlow=0 AND DebitFlow=0 AND DebitFlowBase=0 AND DebitFlowRef=0 AND CreditFlow=0 AND CreditFlowBase=0 AND CreditFlowRef=0")
            Else
                SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & Rec.Field("ID") & " AND DebitQIB=0 AND CreditQIB=0 AND DebitIB=0 AND DebitIBBase=0 AND DebitIBRef=0 AND CreditIB=0 AND CreditIBBase=0 AND CreditIBRef=0 AND DebitQFlow=0 AND CreditQFlow=0 AND DebitFlow=0 AND DebitFlowBase=0 AND DebitFlowRef=0 AND CreditFlow=0 AND CreditFlowBase=0 AND CreditFlowRef=0")
            End If
        End If

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
        End If

        'change diference with another query. Set indbrtype
        If fltIDBRAccountType = 0 Then
            ' Copies the account's closing balance into the FB columns. Type becomes 'C' when both
            ' the opening debit and the closing debit amounts are zero, otherwise 'D'; for
            ' example, an account with credit opening and credit closing balances gets 'C'.
            SQLUpdate(mSAFConnect, "UPDATE R SET DebitQFB=T.DebitQuantity, CreditQFB=T.CreditQuantity, DebitFB=T.DebitAmount, DebitFBBase=T.DebitAmountBase, DebitFBRef=T.DebitAmountRef, CreditFB=T.CreditAmount, CreditFBBase=T.CreditAmountBase, CreditFBRef=T.CreditAmountRef, Type=(case when R.DebitIB=0 AND R.DebitIBBase=0 AND R.DebitIBRef=0 AND T.DebitAmount=0 AND T.DebitAmountBase=0 AND T.DebitAmountRef=0 then 'C' else 'D' end) FROM BPGLedgerRow R, BPBalanceRow T WHERE R.IDSAFUser=" & SafUser & " AND T.IDBPBalance=" & IDBPB & " AND R.IDBPGLedger=" & Rec.Field("ID") & " AND R.IDBRAccount=T.IDBRAccount", , "ID", 50000)
        Else
            ' With an account type the closing balance must also match on currency and required
            ' dimensions, as in the merge steps.
            mSAFConnect.ExecuteSQL("UPDATE R SET DebitQFB=T.DebitQuantity, CreditQFB=T.CreditQuantity, DebitFB=T.DebitAmount, DebitFBBase=T.DebitAmountBase, DebitFBRef=T.DebitAmountRef, CreditFB=T.CreditAmount, CreditFBBase=T.CreditAmountBase, CreditFBRef=T.CreditAmountRef, Type=(case when R.DebitIB=0 AND R.DebitIBBase=0 AND R.DebitIBRef=0 AND T.DebitAmount=0 AND T.DebitAmountBase=0 AND T.DebitAmountRef=0 then 'C' else 'D' end) FROM BPGLedgerRow R, BPBalanceRow T WHERE R.IDSAFUser=" & SafUser & " AND T.IDBPBalance=" & IDBPB & " AND R.IDBPGLedger=" & Rec.Field("ID") & " AND R.IDBRAccount=T.IDBRAccount AND (R.ReqGRCurrency=0 OR (R.ReqGRCurrency=1 AND (R.IDGRCurrency=T.IDGRCurrency OR (R.IDGRCurrency IS NULL AND T.IDGRCurrency IS NULL))))" & WhereAPB)
        End If

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
        End If

        ' Fills the other-side attributes of each detail row from its booking row. A row with zero
        ' DebitFlowBase and DebitQFlow came from the credit side, so its corresponding account is
        ' the debit account, and the reverse. Where ReqGRCurrency is not 1 the base amounts
        ' replace the main ones, so DebitFlow 120 with DebitFlowBase 100 becomes 100. Rows without
        ' a booking row find no join partner and keep their values.
        SQLUpdate(mSAFConnect, "UPDATE R SET IDCorrespBRAccount=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_Account else BR.IDC_Account end), IDCorrespGRCompany=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_GRCompany else BR.IDC_GRCompany end), IDCorrespGRProject=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_GRProject else BR.IDC_GRProject end), IDCorrespGRDepartment=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_GRDepartment else BR.IDC_GRDepartment end), IDCorrespDRStore=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_DRStore else BR.IDC_DRStore end), IDCorrespGRArticle=BR.IDGRArticle, IDCorrespGRTax=BR.IDGRTax, IDCorrespEREmployee=B.IDEREmployee, IDCorrespWorker=BR.IDWorker, IDGRCurrency=(case when R.ReqGRCurrency=1 then R.IDGRCurrency else NULL end), IDCorrespGARegister1=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_GARegister1 else BR.IDC_GARegister1 end), IDCorrespGARegister2=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_GARegister2 else BR.IDC_GARegister2 end), IDCorrespGARegister3=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_GARegister3 else BR.IDC_GARegister3 end), IDCorrespGARegister4=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_GARegister4 else BR.IDC_GARegister4 end), IDCorrespGARegister5=(case when R.DebitFlowBase=0 and R.DebitQFlow=0 then BR.IDD_GARegister5 else BR.IDC_GARegister5 end), IDCorrespGBRegister1=BR.IDGBRegister1, IDCorrespGBRegister2=BR.IDGBRegister2, IDCorrespGBRegister3=BR.IDGBRegister3, IDCorrespGBRegister4=BR.IDGBRegister4, IDCorrespGBRegister5=BR.IDGBRegister5, DebitIB=(case when R.ReqGRCurrency=1 then R.DebitIB else R.DebitIBBase end), CreditIB=(case when R.ReqGRCurrency=1 then R.CreditIB else R.CreditIBBase end), DebitFlow=(case when R.ReqGRCurrency=1 then R.DebitFlow else R.DebitFlowBase end), CreditFlow=(case when R.ReqGRCurrency=1 then R.CreditFlow else R.CreditFlowBase end), DebitFB=(case when R.ReqGRCurrency=1 then R.DebitFB else R.DebitFBBase end), CreditFB=(case when R.ReqGRCurrency=1 then R.CreditFB else R.CreditFBBase end) FROM BPGLedgerRow R, BBookingRow BR, BBooking B WHERE IDBPGLedger=" & Rec.Field("ID") & " AND BR.ID=R.IDBBookingRow AND B.ID=BR.IDBBooking", , "ID", 50000)

        If Not Callback Is Nothing Then
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
        End If

        '##GU - summary grouping part
        Fields = ""
        ' Summary builders: FieldsJoin is the select list, InsFields the target columns, and
        ' Fields the GROUP BY extras. Joins starts from the account so the result can be ordered
        ' by account code.
        FieldsJoin = ""
        InsFields = ""
        Joins = "(BPGLedgerRow A INNER JOIN BRAccount BRA ON BRA.ID=A.IDBRAccount)"
        Fields = ", BRA.Code"
        ' Despite its name, Where holds the ORDER BY clause appended at the end of the summary
        ' statement.
        Where = " ORDER BY BRA.Code"

        ' With an account type, currency is part of each summary group.
        If fltIDBRAccountType <> 0 Then
            'add rel accounttype fields to the fields
            InsFields = ", ReqGRCurrency, IDGRCurrency"
            FieldsJoin = ", A.ReqGRCurrency, A.IDGRCurrency"
            Fields = Fields & ", A.ReqGRCurrency, A.IDGRCurrency"
        End If

        'summary grouping part
        FieldCounter = 0

        ' The view lists the report's fields with a grouping flag and a sort number, read in
        ' SortNo order.
        RecFn = mSAFConnect.Parent.InitObject("SELECT Field as FieldName, IsGrouping, SortNo FROM BPGLedgerView WHERE IDBPGLedger=" & IDBPGL & " ORDER BY SortNo")

        With RecFn
            While Not .EOF
                FieldName = .Field("FieldName")
                ' Each grouped field adds its id column to the select, insert and GROUP BY lists
                ' once. GRProject.Code and GRProject.Name both map to IDCorrespGRProject, and the
                ' InStr check stops a second copy.
                If .Field("IsGrouping") Then
                    'a section of (almost) the same code as in DeclFields can be found here
                    If FieldName = "Worker.SurName" Or FieldName = "EREmployee.SurName" Then
                        ' Removing the 8 characters of ".SurName" turns Worker.SurName into
                        ' IDCorrespWorker.
                        If InStr(1, FieldsJoin, ", A.IDCorresp" & Left(FieldName, Len(FieldName) - 8), CompareMethod.Text) = 0 Then
                            Fields = Fields & ", A.IDCorresp" & Left(FieldName, Len(FieldName) - 8)
                            FieldsJoin = FieldsJoin & ", A.IDCorresp" & Left(FieldName, Len(FieldName) - 8)
                            InsFields = InsFields & ", IDCorresp" & Left(FieldName, Len(FieldName) - 8)
                        End If
                    ElseIf Right(FieldName, 5) = ".Code" Or Right(FieldName, 5) = ".Name" Then
                        If InStr(1, FieldsJoin, ", A.IDCorresp" & Left(FieldName, Len(FieldName) - 5), CompareMethod.Text) = 0 Then
                            Fields = Fields & ", A.IDCorresp" & Left(FieldName, Len(FieldName) - 5)
                            FieldsJoin = FieldsJoin & ", A.IDCorresp" & Left(FieldName, Len(FieldName) - 5)
                            InsFields = InsFields & ", IDCorresp" & Left(FieldName, Len(FieldName) - 5)
                        End If
                    ElseIf FieldName = "DocNo" Then
                        ' Grouping by document number also groups by the document id, which the
                        ' Description and DocNo sorts rely on.
                        Fields = Fields & ", A.IDGDocument, A.DocNo"
                        FieldsJoin = FieldsJoin & ", A.IDGDocument, A.DocNo"
                        InsFields = InsFields & ", IDGDocument, DocNo"
                    ElseIf FieldName = "Description" Then
                    Else
                        ' Any other field is taken as a BPGLedgerRow column of the same name.
                        If InStr(1, FieldsJoin, ", A." & FieldName, CompareMethod.Text) = 0 Then
                            Fields = Fields & ", A." & FieldName
                            FieldsJoin = FieldsJoin & ", A." & FieldName
                            InsFields = InsFields & ", " & FieldName
                        End If
                    End If
                End If
                .NextRec()
            End While

            'Setting the sort of the report
            .FirstRec()
            ' Second pass: each field with a nonzero SortNo raises FieldCounter, giving join
            ' aliases X1, X2 and so on. Sorting on a field is added only when its id is already in
            ' Fields, and only once.
            While Not .EOF
                FieldName = .Field("FieldName")

                If CInt(.Field("SortNo")) <> 0 Then
                    FieldCounter = FieldCounter + 1
                    ' For the third sort field GRTax.Code this adds LEFT JOIN GRTax X3 ON
                    ' X3.ID=A.IDCorrespGRTax and puts X3.Code into both GROUP BY and ORDER BY.
                    If FieldName = "GRArticle.Code" Or FieldName = "GRArticle.Name" Or FieldName = "GRTax.Code" Or FieldName = "GRTax.Name" Or FieldName = "EREmployee.Code" Or FieldName = "EREmployee.Name" Then
                        If InStr(1, Fields, Left(FieldName, Len(FieldName) - 5), CompareMethod.Text) <> 0 And InStr(1, Where, ", X" & FieldCounter & Right(FieldName, 5), CompareMethod.Text) = 0 Then
                            Where = Where & ", X" & FieldCounter & Right(FieldName, 5)
                            Fields = Fields & ", X" & FieldCounter & Right(FieldName, 5)
                            Joins = Joins & " LEFT JOIN " & Left(FieldName, Len(FieldName) - 5) & " X" & FieldCounter & " ON X" & FieldCounter & ".ID=A.IDCorresp" & Left(FieldName, Len(FieldName) - 5)
                        End If
                    ElseIf FieldName = "Worker.SurName" Or FieldName = "EREmployee.SurName" Then
                        ' Surnames of both workers and employees come from the EREmployee table.
                        If InStr(1, Fields, Left(FieldName, Len(FieldName) - 8), CompareMethod.Text) <> 0 And InStr(1, Where, ", X" & FieldCounter & ".SurName", CompareMethod.Text) = 0 Then
                            Where = Where & ", X" & FieldCounter & ".SurName"
                            Fields = Fields & ", X" & FieldCounter & ".SurName"
                            Joins = Joins & " LEFT JOIN EREmployee X" & FieldCounter & " ON X" & FieldCounter & ".ID=A.IDCorresp" & Left(FieldName, Len(FieldName) - 8)
                        End If
                    ElseIf FieldName = "Worker.Code" Or FieldName = "Worker.Name" Then
                        ' Worker code and name are also read from EREmployee, through
                        ' IDCorrespWorker.
                        If InStr(1, Fields, "Worker", CompareMethod.Text) <> 0 And InStr(1, Where, ", X" & FieldCounter & Right(FieldName, 5), CompareMethod.Text) = 0 Then
                            Where = Where & ", X" & FieldCounter & Right(FieldName, 5)
                            Fields = Fields & ", X" & FieldCounter & Right(FieldName, 5)
                            Joins = Joins & " LEFT JOIN EREmployee X" & FieldCounter & " ON X" & FieldCounter & ".ID=A.IDCorrespWorker"
                        End If
                    ElseIf Right(FieldName, 5) = ".Code" Or Right(FieldName, 5) = ".Name" Then
                        ' Other code and name fields join the table named by their prefix.
                        If InStr(1, Fields, Left(FieldName, Len(FieldName) - 5), CompareMethod.Text) <> 0 And InStr(1, Where, ", X" & FieldCounter & Right(FieldName, 5), CompareMethod.Text) = 0 Then
                            Where = Where & ", X" & FieldCounter & Right(FieldName, 5)
                            Fields = Fields & ", X" & FieldCounter & Right(FieldName, 5)
                            Joins = Joins & " LEFT JOIN " & Left(FieldName, Len(FieldName) - 5) & " X" & FieldCounter & " ON X" & FieldCounter & ".ID=A.IDCorresp" & Left(FieldName, Len(FieldName) - 5)
                        End If
                    ElseIf FieldName = "DocNo" Then
                        ' Sorting by document number needs the document id to be grouped.
                        If InStr(1, Fields, "IDGDocument", CompareMethod.Text) <> 0 And InStr(1, Where, ", A.DocNo", CompareMethod.Text) = 0 Then
                            Where = Where & ", A.DocNo, A.IDGDocument"
                        End If
                    ElseIf FieldName = "Description" Then
                        ' Description is cast to nvarchar(4000) so it can appear in GROUP BY and
                        ' ORDER BY. If the document id is not grouped, one id per group is kept
                        ' through MAX.
                        Joins = Joins & " LEFT JOIN GDocument X" & FieldCounter & " ON X" & FieldCounter & ".ID=A.IDGDocument"
                        Fields = Fields & ", cast(X" & FieldCounter & ".Description as nvarchar(4000))"
                        Where = Where & ", cast(X" & FieldCounter & ".Description as nvarchar(4000))"
                        If InStr(1, Fields, "IDGDocument", CompareMethod.Text) = 0 Then
                            InsFields = InsFields & ", IDGDocument"
                            FieldsJoin = FieldsJoin & ", MAX(A.IDGDocument)"
                        End If
                    Else
                        ' Plain fields are sorted only when they are already selected.
                        If InStr(1, Fields, FieldName, CompareMethod.Text) <> 0 And InStr(1, Where, ", A." & FieldName, CompareMethod.Text) = 0 Then
                            If Not (FieldName = "DocNo" And InStr(1, Fields, "A." & FieldName, CompareMethod.Text) = 0) Then
                                Where = Where & ", A." & FieldName
                            End If
                        End If
                    End If
                End If
                .NextRec()
            End While
        End With

        ' The summary insert groups the rows of this ledger. Flows are summed, while the opening
        ' and closing columns are part of each group and pass through unchanged. It writes no
        ' SYS_FLAGS, and the following delete removes only the detail rows flagged -111.
        RecFn = Nothing

        'ühestamoodi kasutusel
        mSAFConnect.ExecuteSQL("INSERT INTO BPGLedgerRow (IDBPGLedger, IDSAFUser, IDBRAccount, Type" & InsFields & ", DebitQIB, CreditQIB, DebitQFlow, CreditQFlow, DebitQFB, CreditQFB, DebitIB, DebitIBBase, DebitIBRef, CreditIB, CreditIBBase, CreditIBRef, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlow, CreditFlowBase, CreditFlowRef, DebitFB, DebitFBBase, DebitFBRef, CreditFB, CreditFBBase, CreditFBRef" & If(fltIDBRAccountType = 0, "", GroupDeclFields) & ") SELECT " & IDBPGL & ", " & SafUser & ", A.IDBRAccount, A.Type" & FieldsJoin & ", A.DebitQIB, A.CreditQIB, SUM(A.DebitQFlow), SUM(A.CreditQFlow), A.DebitQFB, A.CreditQFB, A.DebitIB, A.DebitIBBase, A.DebitIBRef, A.CreditIB, A.CreditIBBase, A.CreditIBRef, SUM(A.DebitFlow), SUM(A.DebitFlowBase), SUM(A.DebitFlowRef), SUM(A.CreditFlow), SUM(A.CreditFlowBase), SUM(A.CreditFlowRef), A.DebitFB, A.DebitFBBase, A.DebitFBRef, A.CreditFB, A.CreditFBBase, A.CreditFBRef" & If(fltIDBRAccountType = 0, "", GroupFields) & " FROM " & Joins & " WHERE A.IDBPGLedger=" & IDBPGL & " GROUP BY A.IDBRAccount, A.Type" & Fields & ", A.DebitQIB, A.CreditQIB, A.DebitQFB, A.CreditQFB, A.DebitIB, A.DebitIBBase, A.DebitIBRef, A.CreditIB, A.CreditIBBase, A.CreditIBRef, A.DebitFB, A.DebitFBBase, A.DebitFBRef, A.CreditFB, A.CreditFBBase, A.CreditFBRef" & If(fltIDBRAccountType = 0, "", GroupFields) & Where, SQLExecuteEnum.SQLDelete)

        'delete the package report
        SQLDelete(mSAFConnect, "DELETE FROM BPGLedgerRow WHERE IDBPGLedger=" & IDBPGL & " AND SYS_FLAGS=-111")

        '##GU - end of summary grouping part

        If Not Callback Is Nothing Then
            ' The two steps close the grouping stage of the progress display.
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
            If Not Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing) Then GoTo 30300
        End If

        'drop temp tables
        If Trim(TmpTable) <> "" Then mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TmpTable & "', N'U') IS NOT NULL DROP TABLE " & TmpTable, SQLExecuteEnum.SQLDelete)

        'Switching the temporary fields
        If Not SwitchCurFields(mSAFConnect, "BPGLedgerRow", Params, "IDBPGLedger=" & IDBPGL) Then GoTo ErrorReport
        ' Tells the caller which ledger to show; the connection attribute names the row table to
        ' display.
        ParamsValue(Params, "ReturnID") = Rec.Field("ID")
        mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFShowRowsTable) = "BPGLedgerRow"
        ' Only a run that reaches this point returns True.
        MakeReport = True
        ReportOK = True

' This is reached both after success and on error. Balance rows are deleted only when IDBPB is
' set. The BPBalance record itself is deleted only when its IDSAFUser is 0. The error message
' appears only when ReportOK is False, and the enuSAFComplete notify ends the progress display.
ErrorReport:
        ' Errors during cleanup are ignored, so each step below is attempted.
        On Error Resume Next
        If Not RecPB Is Nothing Then
            ' Balance rows exist only after a balance report has run and IDBPB was set.
            If IDBPB <> 0 Then
                'delete balance report
                SQLDelete(mSAFConnect, "DELETE FROM BPBalanceRow WHERE IDBPBalance=" & IDBPB)
            End If

            ' The balance record is removed only when it is still positioned on a row and its
            ' IDSAFUser is 0.
            If Not RecPB.EOF Then
                If CInt(RecPB.Field("IDSAFUser")) = 0 Then
                    RecPB.Delete()
                End If
            End If
            RecPB = Nothing
        End If

        ' Progress is closed for success, cancel and error alike. The message appears only when
        ' ReportOK is False.
        If Not Callback Is Nothing Then
            Callback.Notify(1001, enuSAFNotifies.enuSAFSetStatus, , Nothing)
            If Not ReportOK Then
                Callback.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError"), SAFMsgBoxStyle.SAFMsgExclamation)
            End If
            Callback.Notify(1001, enuSAFNotifies.enuSAFComplete, , Nothing)
        End If

        ' Stops the success and error paths from running into the cancel label.
        Exit Function

30300:
        'Cancelled
        ParamsValue(Params, "Cancelled") = True
        ' A cancel counts as handled, so cleanup runs without the error message.
        ReportOK = True
        GoTo ErrorReport
    End Function

    ''' <summary>
    ''' Splits on commas, skips blank parts, and parses each part as a Long with an optional leading
    ''' sign in the invariant culture, then rejoins with commas. " 12, ,+5,-3" gives "12,5,-3", and
    ''' an empty string gives an empty result. Any other text throws ArgumentException, which
    ''' MakeReport's error handler sends to cleanup.
    ''' </summary>
    Private Shared Function IDList(ByVal Value As String) As String
        Dim Parts As New System.Collections.Generic.List(Of String)
        Dim Num As Long
        For Each Part As String In Value.Split(","c)
            If Trim(Part) <> "" Then
                ' Trimming before parsing accepts spaces around each number, but "1 2" is still
                ' rejected because only a leading sign is allowed.
                If Not Long.TryParse(Trim(Part), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, Num) Then
                    Throw New ArgumentException("Invalid ID list: " & Value)
                End If
                ' Writing the parsed number back removes signs such as "+" and leading zeros, so
                ' "007" becomes "7".
                Parts.Add(Num.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        ' Gives an empty string when no non-blank parts were found.
        Return String.Join(",", Parts)
    End Function

#End Region

End Class
