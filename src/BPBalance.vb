Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Wraps an inner ISAFObject for "BPBalance" records as a COM-visible object, forwarding
''' navigation, persistence, field and attribute access to it while adding validation and a balance
''' report. Assigning SAFConnect must come first: it creates the inner object, points it back at
''' this wrapper and defines the field list, and every other member dereferences that inner object.
''' MakeReport reads one BPBalance record and turns its ID-list, category and date fields, plus the
''' user's table filters, into SQL fragments. It sums booking rows into a per-user work table and
''' then aggregates that table into BPBalanceRow rows for the record. Execute dispatches the named
''' procedures MakeReport, AfterUpdate and SwitchBaseRefFields and passes any other name to the
''' inner object, while IsValid writes its failure text into a field that the Attributes getter
''' returns for saObjError.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("BPBalance_NET.BPBalance")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class BPBalance
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect property. MakeReport and the other procedures use
    ''' it for SQL execution, user options, translations and the current user ID, and use its Parent
    ''' to create and load other objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the record set and the field definitions. It is created once, in the
    ''' SAFConnect setter, and after that nearly every ISAFObject member here forwards to it. Until
    ''' SAFConnect is assigned it is Nothing, so any forwarding member fails when called.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent object as set by the caller; the class only stores it and returns it, and reads it
    ''' nowhere else.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Validation message read back through Attributes(saObjError). Only the failing branches of
    ''' IsValid write it, so a later successful check leaves the previous text in place rather than
    ''' clearing it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' The checks run in a fixed order, and the first failing one decides the message: inner-object
    ''' validity, then the module flags on the server, then EndDate. The module-flag branch assigns
    ''' no return value, so it yields the Boolean default False, the same result as the False set by
    ''' the other failing branches.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner object's own validation runs first and its error text is copied over, so
            ' messages from the inner object take priority over the checks below.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saObjError)
                IsValid = False
            ElseIf Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.saGlobalModule)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.saAccountModule)) Then
                ' Reached only when neither saGlobalModule nor saAccountModule converts to True.
                ' Either flag being set is enough to pass this check.
                mErrorDescription = mSAFConnect.Parent.Translate("Mes_AccModuleDisabled", SAFLanguageEnum.saLEisDomestic, SAFLanguageEnum.saLEuserLogged)
            ElseIf CDate(mData.Field("EndDate")) < #1/1/1900# Then
                ' An EndDate before 1900 counts as unset. The message is the translated field
                ' label followed by the translated must-have-a-value text. A date of exactly the
                ' first day of 1900 passes here, yet MakeReport's strict greater-than tests treat
                ' that same value as no end date.
                mErrorDescription = mSAFConnect.Parent.Translate("EndDate", SAFLanguageEnum.saLEisDomestic, SAFLanguageEnum.saLEuserLogged) & _
                            mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.saLEisDomestic, SAFLanguageEnum.saLEuserLogged)
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the balance rows for the BPBalance record whose ID is the first ID parameter. It
    ''' returns True on success and Nothing on early exits, errors and cancellation; on success it
    ''' also sets ReturnID in params. A CallBack parameter enables progress notifications, the
    ''' optional unbooked-document check and error dialogs; without one the method runs silently.
    ''' Existing BPBalanceRow rows for the record are deleted before the new ones are written.
    ''' </summary>
    Public Function MakeReport(ByRef params As ISAFParams)
        Dim sSQL_Filter As String = ""
        Dim sSQL_CatFilter As String = ""
        Dim sSQL_AccFilter As String = ""
        Dim sSQL_CatFilter2 As String = ""
        Dim sSQL_Tmp As String = ""
        Dim sSQL_Tmp2 As String = ""
        Dim sSQL_Create As String = ""
        Dim sSQL_Group As String = ""
        Dim sSQL_Amount As String = ""
        Dim sSQL_Group2 As String = ""
        Dim sSQL_Select As String = ""
        Dim sSQL_Insert As String = ""
        Dim sSQL As String

        Dim sTmp As String
        Dim sTmp2 As String
        Dim sFilter As String
        Dim sFieldName As String
        Dim sErrDescription As String

        Dim bInFilter As Boolean
        Dim bReportDone As Boolean

        Dim DateTmp As Date

        Dim oBPBalance As ISAFObject
        Dim oClosingDate As ISAFObject
        Dim oGDocument As ISAFObject

        Dim IDField As ISAFField
        Dim IDFields As ISAFFields

        Dim sNTmpBPBalance As String
        ' Extra work-table columns for the debit and credit quantities and for the account type
        ' letter that the final aggregation switches on.
        Const cSQLCurrentAmount = ", DQ decimal(19,5), CQ decimal(19,5), Type nvarchar(1)"

        Dim oCallBack As ISAFCallback = Nothing

        ' Early Exit Function statements therefore return Nothing rather than False; only the
        ' completed path sets True.
        MakeReport = Nothing
        ' From here on, any runtime error jumps to MakeReportError, including a failed CLng or
        ' CDate conversion of a parameter or field. That label reports Err.Description through the
        ' callback and ends with the return value still Nothing.
        On Error GoTo MakeReportError
        If params.Exists("CallBack") = True Then
            ' When the parameter is absent oCallBack stays Nothing, and every notification, dialog
            ' and the unbooked-document check below are skipped.
            oCallBack = ParamsValue(params, "CallBack")
        End If

        'Controllo che il Context sia di Saf Explorer
        If oCallBack IsNot Nothing Then
            ' A False reply from the callback ends the method with Nothing before the work table
            ' or any rows are touched.
            If oCallBack.Notify(1001, enuSAFNotifies.saNotifyInitProgressBar, "", 8) = False Then Exit Function
        End If

        'Creo il nome della tabella di appoggio Temp
        sNTmpBPBalance = "tmpBPBalance" & CStr(mSAFConnect.UserID)

        ' Without at least one ID value there is no record to report on, so the method returns
        ' Nothing.
        If ParamsCount(params, "ID") < 1 Then Exit Function

        ' Loads the record with a dynamic scroll record set. CLng makes the ID numeric before it
        ' is concatenated into the filter, so a non-numeric ID raises an error that lands in
        ' MakeReportError.
        oBPBalance = mSAFConnect.Parent.InitObject("BPBalance", "", "ID=" & CStr(CLng(ParamsValue(params, "ID", 1))), "", SAFRecordSetType.saRSTypeDynamicScroll)
        ' An unknown ID yields an empty record set, and the method returns Nothing without
        ' touching any table.
        If oBPBalance.EOF Then
            oBPBalance = Nothing
            Exit Function
        End If
        ' The unbooked-document check runs only with a callback and only when the user option
        ' CheckUnBookedDoc is set. Because And does not short-circuit, GetUserOption is read even
        ' when there is no callback.
        If oCallBack IsNot Nothing And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "CheckUnBookedDoc", 0, False)) Then
            ' Eseguo controllo documenti non contabilizzati
            If CDate(oBPBalance.Field("EndDate")) > #1/1/1900# Then
                ' EndPeriod is passed to the GDocument check only when the record has a real end
                ' date, using the same post-1900 test as the movement filter below.
                ParamsValue(params, "EndPeriod") = oBPBalance.Field("EndDate")
            End If
            oGDocument = mSAFConnect.Parent.NewObject("GDocument")
            ' CheckUnBookedDoc receives the same params collection, so a CancelReport flag it sets
            ' is read back from params on the next line.
            oGDocument.Execute("CheckUnBookedDoc", params, 0)
            ' Cancellation by the check exits with Nothing before any filter is built, and without
            ' setting the Cancelled flag.
            If ParamsValue(params, "CancelReport") Then
                oGDocument = Nothing
                Exit Function
            End If
            oGDocument = Nothing
            ' The progress bar is set up again after the document check. If either notification
            ' returns False, the code jumps to MakeReportError rather than CanceledByUser, so
            ' Cancelled is not set, and with bReportDone still False the report-error dialog is
            ' shown.
            If oCallBack.Notify(1001, enuSAFNotifies.saNotifyInitProgressBar, " ", 8) = False Then GoTo MakeReportError
            If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", 0) = False Then GoTo MakeReportError
        End If
        ' Inside this block every filter fragment is built from the record's fields. Each fragment
        ' begins with AND, so fragments can be appended in any combination after the fixed join
        ' conditions of the insert statements.
        With oBPBalance
            'Prepara filtro data movimetazione
            If CDate(.Field("EndDate")) > #1/1/1900# Then
                ' Movement filter: bookings dated on or before EndDate, plus bookings with no date
                ' at all. With no end date the fragment stays empty and every booking date is
                ' included.
                sSQL_Filter = " AND (B.DealDate <= " & SQLDate(.Field("EndDate"), False, True) & " OR B.DealDate Is Null)"
            End If

            ' When closing entries are disabled, the latest accounting-year start before EndDate
            ' is looked up; an unset EndDate stored as the 1899-12-30 value matches every year.
            ' Bookings up to that start count in full, and later ones count only when ClosingEntry
            ' is 0.
            If .Field("DisableClosingEntry") Then
                sSQL = "select max(Y.AccYearBegin) as AccYearBegin" & vbCrLf & _
              "from BPBalance B with (nolock) inner join BRAccountingYear Y with (nolock) on Y.AccYearBegin<B.EndDate or B.EndDate=cast('1899-12-30T00:00:00' as datetime)" & vbCrLf & _
              "where B.ID=" & CStr(CLng(ParamsValue(params, "ID", 1)))
                ' InitObject is given the SQL text itself with a forward-only record set, since
                ' only the single aggregate row is read.
                oClosingDate = mSAFConnect.Parent.InitObject(sSQL, "", "", "", SAFRecordSetType.saRSTypeForwardOnly)
                If oClosingDate.EOF = False Then
                    ' With no row, DateTmp keeps its Date default, which fails the post-1900 test
                    ' below.
                    DateTmp = CDate(oClosingDate.Field("AccYearBegin"))
                End If
                If DateTmp > #1/1/1900# Then
                    ' Example: if the latest year start found is day S, rows dated on or before S
                    ' all count, and rows after S count only when ClosingEntry is 0.
                    sSQL_Filter &= " and (B.DealDate<=" & SQLDate(DateTmp, False, False) & " or (B.DealDate>" & SQLDate(DateTmp, False, False) & " and B.ClosingEntry=0))"
                Else
                    ' No usable year start was found, so every closing entry is excluded whatever
                    ' its date.
                    sSQL_Filter &= " and B.ClosingEntry=0"
                End If
            End If
            ' The CountClosingEntry parameter adds a second, independent cut at ClosingEntryDate:
            ' rows strictly before it count in full, and rows on or after it count only when
            ' ClosingEntry is 0. This cut uses strict less-than, while the accounting-year cut
            ' above uses less-or-equal; both can be active at once and are combined with AND.
            If ParamsValue(params, "CountClosingEntry") Then sSQL_Filter &= " and (B.DealDate<" & SQLDate(CDate(ParamsValue(params, "ClosingEntryDate")), False, False) & " or (B.DealDate>=" & SQLDate(CDate(ParamsValue(params, "ClosingEntryDate")), False, False) & " and B.ClosingEntry=0))"

            'Prepara filtro conti
            If Trim(CStr(.Field("AccountIDs"))) <> "" Then sSQL_AccFilter = " AND A.ID IN (" & IDList(Trim(CStr(.Field("AccountIDs")))) & ")"

            'Prepara filtro classe conto
            sTmp = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "BRAccount", True, "", True, False))
            ' The user's table filter for BRAccount, when not empty, restricts accounts further.
            ' It is ANDed with the explicit AccountIDs list set just above, so an account must
            ' pass both.
            If sTmp <> "" Then sSQL_AccFilter &= " AND A.ID IN (" & sTmp & ")"

            ' A single account category chosen on the record requires a matching BRAccountCatRel
            ' row; 0 means no category filter.
            If CInt(.Field("IDBRAccountCat")) <> 0 Then
                sSQL_AccFilter &= " AND EXISTS(SELECT * FROM BRAccountCatRel X WHERE A.ID=X.IDBRAccount AND X.IDBRAccountCat=" & CStr(.Field("IDBRAccountCat")) & ")"
            End If

            ' User table filter on account categories. When GetTableFilter leaves bInFilter True,
            ' accounts without any category relation are also accepted, not only accounts in one
            ' of the listed categories.
            sTmp = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "BRAccountCat", True, "", True, bInFilter))
            If sTmp <> "" Then
                sSQL_AccFilter &= " AND (EXISTS(SELECT * FROM BRAccountCatRel X WHERE A.ID=X.IDBRAccount AND X.IDBRAccountCat IN(" & sTmp & "))" & If(bInFilter, " OR NOT EXISTS(SELECT * FROM BRAccountCatRel X WHERE A.ID=X.IDBRAccount)", "") & ")"
            End If

            ' The category text is trimmed and its single quotes are doubled before being embedded
            ' in the N'' literal. Accounts must belong to some category whose Category column
            ' equals it.
            If Trim(CStr(.Field("BRAccountCtgr"))) <> "" Then
                sSQL_AccFilter &= " AND EXISTS (SELECT * FROM BRAccountCatRel X INNER JOIN BRAccountCat Y ON Y.ID=X.IDBRAccountCat" & _
                                                                " WHERE X.IDBRAccount=A.ID AND Y.Category=N'" & _
                                                                Replace(Trim(CStr(.Field("BRAccountCtgr"))), "'", "''") & "')"
            End If
            ' Every field of the record is scanned, and the kind of filter a field produces
            ' depends only on its upper-cased name. Adding a field in InitFields that ends in IDS,
            ' or that starts with ID and ends in CAT, therefore changes the generated SQL and the
            ' work-table layout.
            IDFields = .Fields
            For Each IDField In IDFields
                ' Option Compare Text already makes the comparisons below case-insensitive. That
                ' is why mixed-case names such as IDSAFShortCut in the exclusion list still match
                ' this upper-cased value.
                sFieldName = UCase(IDField.Name)
                ' Reset for each field, so a True left by a previous GetTableFilter call does not
                ' leak into this field's fragments.
                bInFilter = False

                ' Linked object fields, the key, system and owner fields, the shortcut and form
                ' references, and ACCOUNTIDS (already handled above) never become dimension
                ' filters.
                If IDField.FType <> SAFDataType.saDTObject And sFieldName <> "ID" And sFieldName <> "SYS_FLAGS" And sFieldName <> "IDSAFUSER" And _
                    sFieldName <> "ACCOUNTIDS" And sFieldName <> "IDSAFShortCut" And sFieldName <> "IDSAFForms" Then
                    ' The field's value as trimmed text. For ID-list fields this is the
                    ' comma-separated selection; for category fields it is a single category ID.
                    sFilter = Trim(CStr(.Field(sFieldName)))

                    ' ID-list fields become report dimensions. Example: GRPROJECTIDS gives the
                    ' prefix GRPROJECT and the work-table columns IDGRPROJECT int and ReqGRPROJECT
                    ' tinyint. It also adds that column pair to the grouping of the final
                    ' BPBalanceRow insert.
                    If Right(sFieldName, 3) = "IDS" Then

                        ' IDList normalises the selection to plain integers and raises an error
                        ' for any non-numeric entry.
                        sFilter = IDList(sFilter)
                        sTmp2 = Mid(sFieldName, 1, Len(sFieldName) - 3)

                        ' sSQL_Insert and sSQL_Select grow in step. The inserts for accounts
                        ' without an account type fill only the Req column, with the constant 0,
                        ' and leave the ID column NULL, so those rows are never split by this
                        ' dimension.
                        sSQL_Insert &= ", Req" & sTmp2
                        sSQL_Select &= ", 0"
                        ' The work table gets both columns for every ID-list field, whichever
                        ' insert path is used later.
                        sSQL_Create &= ", ID" & sTmp2 & " int, Req" & sTmp2 & " tinyint"

                        ' sSQL_Group names the same columns for the typed inserts and for the
                        ' SELECT and GROUP BY of the final aggregation. Its column order must stay
                        ' aligned with sSQL_Amount and sSQL_Group2.
                        sSQL_Group &= ", ID" & sTmp2 & ", Req" & sTmp2

                        'Leggo nel SAFUserOption qual è la tabella
                        If sFieldName = "WORKERIDS" Then
                            ' Worker selections take their user table filter from EREmployee;
                            ' every other ID-list field uses the table named by its prefix.
                            sTmp = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "EREmployee", True, "", True, bInFilter))
                        Else
                            sTmp = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, sTmp2, True, "", True, bInFilter))
                        End If
                        ' These dimensions are stored in a single booking-row column,
                        ' R.ID<prefix>, shared by the debit and credit sides, so the debit and
                        ' credit fragments come out identical.
                        If sFieldName = "GRARTICLEIDS" Or sFieldName = "GRTAXIDS" Or sFieldName = "WORKERIDS" Or Left(sFieldName, 10) = "GBREGISTER" Then 'gestisco solo con l'array
                            ' The dimension value is kept only when the account-type relation
                            ' requires it (REL.Req<prefix> = 1); otherwise it becomes NULL, so
                            ' rows collapse into one line per account. sSQL_Amount feeds the debit
                            ' inserts and sSQL_Group2 the credit inserts.
                            sSQL_Amount &= ", case when REL.Req" & sTmp2 & "=1 then R.ID" & sTmp2 & " else NULL end, REL.Req" & sTmp2
                            sSQL_Group2 &= ", case when REL.Req" & sTmp2 & "=1 then R.ID" & sTmp2 & " else NULL end, REL.Req" & sTmp2

                            ' An explicit selection on the record restricts both sides to the
                            ' listed IDs.
                            If sFilter <> "" Then
                                sSQL_Tmp &= " AND R.ID" & sTmp2 & " IN (" & sFilter & ")"
                                sSQL_Tmp2 &= " AND R.ID" & sTmp2 & " IN (" & sFilter & ")"
                            End If
                            ' The user's table filter restricts the dimension as well. When
                            ' bInFilter is True, rows with no value in the column also pass.
                            If sTmp <> "" Then
                                sSQL_Tmp &= If(bInFilter = False, " AND R.ID" & sTmp2 & " IN (" & sTmp & ")", _
                                                                    " AND (R.ID" & sTmp2 & " IS NULL OR R.ID" & sTmp2 & " IN (" & sTmp & "))")

                                sSQL_Tmp2 &= If(bInFilter = False, " AND R.ID" & sTmp2 & " IN (" & sTmp & ")", _
                                                                    " AND (R.ID" & sTmp2 & " IS NULL OR R.ID" & sTmp2 & " IN (" & sTmp & "))")
                            End If

                        ElseIf sFieldName = "EREMPLOYEEIDS" Then
                            ' Employees are read from the booking header column B.IDEREMPLOYEE
                            ' instead of the row, again with one column for both sides.
                            sSQL_Amount &= ", case when REL.Req" & sTmp2 & "=1 then B.ID" & sTmp2 & " else NULL end, REL.Req" & sTmp2
                            sSQL_Group2 &= ", case when REL.Req" & sTmp2 & "=1 then B.ID" & sTmp2 & " else NULL end, REL.Req" & sTmp2

                            If sFilter <> "" Then
                                sSQL_Tmp &= " AND B.ID" & sTmp2 & " IN (" & sFilter & ")"
                                sSQL_Tmp2 &= " AND B.ID" & sTmp2 & " IN (" & sFilter & ")"
                            End If
                            If sTmp <> "" Then
                                sSQL_Tmp &= If(bInFilter = False, " AND B.ID" & sTmp2 & " IN (" & sTmp & ")", _
                                                                    " AND (B.ID" & sTmp2 & " IS NULL OR B.ID" & sTmp2 & " IN (" & sTmp & "))")

                                sSQL_Tmp2 &= If(bInFilter = False, " AND B.ID" & sTmp2 & " IN (" & sTmp & ")", _
                                                                    " AND (B.ID" & sTmp2 & " IS NULL OR B.ID" & sTmp2 & " IN (" & sTmp & "))")
                            End If
                        Else
                            ' The remaining dimensions have a separate row column for each side:
                            ' IDD_<prefix> for the debit account and IDC_<prefix> for the credit
                            ' account. Example: GRPROJECT puts R.IDD_GRPROJECT in sSQL_Amount and
                            ' the debit filters, and R.IDC_GRPROJECT in sSQL_Group2 and the credit
                            ' filters.
                            sSQL_Amount &= ", case when REL.Req" & sTmp2 & "=1 then R.IDD_" & sTmp2 & " else NULL end, REL.Req" & sTmp2
                            sSQL_Group2 &= ", case when REL.Req" & sTmp2 & "=1 then R.IDC_" & sTmp2 & " else NULL end, REL.Req" & sTmp2

                            If sFilter <> "" Then
                                sSQL_Tmp &= " AND R.IDD_" & sTmp2 & " IN (" & sFilter & ")"
                                sSQL_Tmp2 &= " AND R.IDC_" & sTmp2 & " IN (" & sFilter & ")"
                            End If
                            If sTmp <> "" Then
                                sSQL_Tmp &= If(bInFilter = False, " AND R.IDD_" & sTmp2 & " IN (" & sTmp & ")", _
                                                                    " AND (R.IDD_" & sTmp2 & " IS NULL OR R.IDD_" & sTmp2 & " IN (" & sTmp & "))")

                                sSQL_Tmp2 &= If(bInFilter = False, " AND R.IDC_" & sTmp2 & " IN (" & sTmp & ")", _
                                                                    " AND (R.IDC_" & sTmp2 & " IS NULL OR R.IDC_" & sTmp2 & " IN (" & sTmp & "))")
                            End If

                        End If

                    ElseIf Left(sFieldName, 2) = "ID" And Right(sFieldName, 3) = "CAT" And sFieldName <> "IDBRACCOUNTCAT" Then

                        ' Category fields filter through a <prefix>CatRel table instead of adding
                        ' work-table columns.
                        sFilter = IDList(sFilter)
                        ' Strips the leading ID and the trailing CAT. IDGRPROJECTCAT has 14
                        ' characters, so this takes the 9 characters from position 3, giving
                        ' GRPROJECT; IDWORKERCAT gives WORKER.
                        sTmp2 = Mid(sFieldName, 3, Len(sFieldName) - 5)

                        'Leggo nel SAFUserOption qual è la tabella
                        If sFieldName = "IDWORKERCAT" Then
                            ' Worker categories use the EREmployeeCat table filter, because
                            ' workers are linked to categories through EREmployeeCatRel.
                            sTmp = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, bInFilter))
                        Else
                            sTmp = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, sTmp2 & "Cat", True, "", True, bInFilter))
                        End If

                        'Inserisco il filtro sulla categoria
                        If sFieldName = "IDWORKERCAT" Then
                            ' A category value of 0 means none was chosen on the record, so only
                            ' the user's table filter, if there is one, applies.
                            If sFilter <> "0" Then
                                ' Workers are matched on R.IDWORKER, a single row column, so the
                                ' debit and credit fragments are the same.
                                sSQL_CatFilter &= " AND EXISTS(SELECT * FROM EREmployeeCatRel WHERE R.ID" & sTmp2 & "=EREmployeeCatRel.IDEREmployee AND EREmployeeCatRel.IDEREmployeeCat=" & sFilter & ")"
                                sSQL_CatFilter2 &= " AND EXISTS(SELECT * FROM EREmployeeCatRel WHERE R.ID" & sTmp2 & "=EREmployeeCatRel.IDEREmployee AND EREmployeeCatRel.IDEREmployeeCat=" & sFilter & ")"
                            End If
                            If sTmp <> "" Then
                                ' With bInFilter True, the filter also accepts rows with no worker
                                ' and rows whose worker has no category relation, besides workers
                                ' in the permitted categories.
                                sSQL_CatFilter &= " AND " & If(bInFilter, "(R.IDWorker IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & sTmp & ")))", "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & sTmp & "))")
                                sSQL_CatFilter2 &= " AND " & If(bInFilter, "(R.IDWorker IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & sTmp & ")))", "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & sTmp & "))")
                            End If
                        ElseIf sFieldName = "IDGRARTICLECAT" Or Left(sFieldName, 12) = "IDGBREGISTER" Then
                            If sFilter <> "0" Then
                                ' Article and GB register categories follow the single-column
                                ' pattern: R.ID<prefix> is joined to <prefix>CatRel on its
                                ' ID<prefix> column, and the category column there is named after
                                ' the field itself.
                                sSQL_CatFilter &= " AND EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.ID" & sTmp2 & "=X.ID" & sTmp2 & " AND X." & sFieldName & "=" & sFilter & ")"
                                sSQL_CatFilter2 &= " AND EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.ID" & sTmp2 & "=X.ID" & sTmp2 & " AND X." & sFieldName & "=" & sFilter & ")"
                            End If
                            If sTmp <> "" Then
                                sSQL_CatFilter &= " AND " & If(bInFilter, "(R.ID" & sTmp2 & " IS NULL OR NOT EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.ID" & sTmp2 & "=X.ID" & sTmp2 & ") OR EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.ID" & sTmp2 & "=X.ID" & sTmp2 & " AND X.ID" & sTmp2 & "Cat IN(" & sTmp & ")))", "EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.ID" & sTmp2 & "=X.ID" & sTmp2 & " AND X.ID" & sTmp2 & "Cat IN(" & sTmp & "))")
                                sSQL_CatFilter2 &= " AND " & If(bInFilter, "(R.ID" & sTmp2 & " IS NULL OR NOT EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.ID" & sTmp2 & "=X.ID" & sTmp2 & ") OR EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.ID" & sTmp2 & "=X.ID" & sTmp2 & " AND X.ID" & sTmp2 & "Cat IN(" & sTmp & ")))", "EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.ID" & sTmp2 & "=X.ID" & sTmp2 & " AND X.ID" & sTmp2 & "Cat IN(" & sTmp & "))")
                            End If
                        ElseIf sFieldName = "IDEREMPLOYEECAT" Then
                            ' Employee categories join on the header column B.IDEREMPLOYEE,
                            ' mirroring the EREMPLOYEEIDS handling.
                            If sFilter <> "0" Then
                                sSQL_CatFilter &= " AND EXISTS(SELECT * FROM " & sTmp2 & "CatRel WHERE B.ID" & sTmp2 & "=" & sTmp2 & "CatRel.ID" & sTmp2 & " AND " & sTmp2 & "CatRel." & sFieldName & "=" & sFilter & ")"
                                sSQL_CatFilter2 &= " AND EXISTS(SELECT * FROM " & sTmp2 & "CatRel WHERE B.ID" & sTmp2 & "=" & sTmp2 & "CatRel.ID" & sTmp2 & " AND " & sTmp2 & "CatRel." & sFieldName & "=" & sFilter & ")"
                            End If
                            If sTmp <> "" Then
                                sSQL_CatFilter &= " AND " & If(bInFilter, "(B.ID" & sTmp2 & " IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & sTmp2 & "=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & sTmp2 & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & sTmp & ")))", "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & sTmp2 & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & sTmp & "))")
                                sSQL_CatFilter2 &= " AND " & If(bInFilter, "(B.ID" & sTmp2 & " IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & sTmp2 & "=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & sTmp2 & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & sTmp & ")))", "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & sTmp2 & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & sTmp & "))")
                            End If
                        Else
                            If sFilter <> "0" Then
                                ' The default category handling mirrors the per-side dimensions:
                                ' the debit fragment tests R.IDD_<prefix> and the credit fragment
                                ' tests R.IDC_<prefix>.
                                sSQL_CatFilter &= " AND EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.IDD_" & sTmp2 & "=X.ID" & sTmp2 & " AND X." & sFieldName & "=" & sFilter & ")"
                                sSQL_CatFilter2 &= " AND EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.IDC_" & sTmp2 & "=X.ID" & sTmp2 & " AND X." & sFieldName & "=" & sFilter & ")"
                            End If
                            If sTmp <> "" Then
                                sSQL_CatFilter &= " AND " & If(bInFilter, "(R.IDD_" & sTmp2 & " IS NULL OR NOT EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.IDD_" & sTmp2 & "=X.ID" & sTmp2 & ") OR EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.IDD_" & sTmp2 & "=X.ID" & sTmp2 & " AND X.ID" & sTmp2 & "Cat IN(" & sTmp & ")))", "EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.IDD_" & sTmp2 & "=X.ID" & sTmp2 & " AND X.ID" & sTmp2 & "Cat IN(" & sTmp & "))")
                                sSQL_CatFilter2 &= " AND " & If(bInFilter, "(R.IDC_" & sTmp2 & " IS NULL OR NOT EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.IDC_" & sTmp2 & "=X.ID" & sTmp2 & ") OR EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.IDC_" & sTmp2 & "=X.ID" & sTmp2 & " AND X.ID" & sTmp2 & "Cat IN(" & sTmp & ")))", "EXISTS(SELECT * FROM " & sTmp2 & "CatRel X WHERE R.IDC_" & sTmp2 & "=X.ID" & sTmp2 & " AND X.ID" & sTmp2 & "Cat IN(" & sTmp & "))")
                            End If
                        End If
                    End If
                End If
            Next
        End With

        'Comincio a fare la query

        'Cancello la tabella temporanea
        On Error Resume Next
        ' Errors are ignored while dropping a work table left over from an earlier run, for
        ' example one that was cancelled or failed. The table name is built from the user ID, so
        ' every run by the same user uses the same table.
        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sNTmpBPBalance & "', N'U') IS NOT NULL DROP TABLE " & sNTmpBPBalance, SQLExecuteEnum.saSQLExecuteTryWithoutTransaction)
        ' Normal error handling resumes before the work table is created and the old report rows
        ' of the record are deleted.
        On Error GoTo MakeReportError

        'Creo la tabella temporanea
        mSAFConnect.ExecuteSQL("CREATE TABLE " & sNTmpBPBalance & " (IDBRAccount int, IDGRCurrency int, ReqGRCurrency tinyint" & _
                                    sSQL_Create & ", DA money, DABase money, DARef money, CA money, CABase money, CARef money" & cSQLCurrentAmount & ")", SQLExecuteEnum.saSQLExecuteWithTransaction)
        'Cancello i record se già sono stati eseguiti dei conteggi precedentemente
        If SQLDelete(mSAFConnect, "DELETE FROM BPBalanceRow WHERE IDBPBalance=" & CStr(oBPBalance.Field("ID")), SQLExecuteEnum.saSQLExecuteWithTransaction) = False Then GoTo MakeReportError

        ' If the user cancels here, the record's report rows have already been deleted.
        If oCallBack IsNot Nothing AndAlso oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser

        'Inserisco il saldo iniziale senza dividere per Richiesta Valuta di Origine
        If CInt(oBPBalance.Field("IDBRAccountType")) = 0 Then

            ' Debit pass without an account type. Booking rows are summed per debit account
            ' (R.IDD_Account) into DA, DABase and DARef, with the credit amounts and quantities
            ' set to 0. IDGRCurrency is not listed, so it stays NULL, and ReqGRCurrency is 0.
            mSAFConnect.ExecuteSQL("INSERT INTO " & sNTmpBPBalance & " (IDBRAccount, Type, ReqGRCurrency" & sSQL_Insert & _
                                    ", DA, DABase, DARef, CA, CABase, CARef, DQ, CQ)" & _
                                " SELECT A.ID, A.Type, 0" & sSQL_Select & _
                                    ", SUM(R.Amount), SUM(R.AmountBase), SUM(R.AmountRef), 0, 0, 0, 0, 0" & _
                                " FROM BBooking B, BBookingRow R, BRAccount A WHERE B.ID=R.IDBBooking AND A.ID=R.IDD_Account" & sSQL_Filter & sSQL_AccFilter & sSQL_Tmp & sSQL_CatFilter & _
                                           " GROUP BY A.ID, A.Type", SQLExecuteEnum.saSQLExecuteWithTransaction)

            ' The two notifications here balance the other branch, which runs two inserts with one
            ' notification each, so both paths advance the progress bar the same number of times.
            If oCallBack IsNot Nothing Then
                If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser
                If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser
            End If

        Else
            'Inserisco il saldo iniziale in Dare, Avere di valuta di conto
            'GESTISCO L'INSERIMENTO DI BRACCOUNT CON TIPOLOGIA GESTIONALE
            mSAFConnect.ExecuteSQL("INSERT INTO " & sNTmpBPBalance & " (IDBRAccount, Type, IDGRCurrency, ReqGRCurrency" & sSQL_Group & _
                                    ", DQ, CQ, DA, DABase, DARef, CA, CABase, CARef)" & _
                                " SELECT A.ID, case when REL.Type=N'' then A.Type else REL.Type end, case when REL.ReqGRCurrency=1 then B.IDGRCurrency else NULL end, REL.ReqGRCurrency" & sSQL_Amount & _
                                    ", SUM(case when REL.ReqQuantity=1 then R.Quantity else 0 end), 0, SUM(R.Amount), SUM(R.AmountBase), SUM(R.AmountRef), 0, 0, 0" & _
                                " FROM BBooking B, BBookingRow R, BRAccount A, BRAccountTypeRel REL WHERE B.ID=R.IDBBooking AND A.ID=R.IDD_Account AND A.ID=REL.IDBRAccount AND REL.IDBRAccountType=" & CStr(oBPBalance.Field("IDBRAccountType")) & sSQL_Filter & sSQL_AccFilter & sSQL_Tmp & sSQL_CatFilter & _
                                           " GROUP BY A.ID, case when REL.Type=N'' then A.Type else REL.Type end, case when REL.ReqGRCurrency=1 then B.IDGRCurrency else NULL end, REL.ReqGRCurrency" & sSQL_Amount, SQLExecuteEnum.saSQLExecuteWithTransaction)

            ' The typed debit pass above joins BRAccountTypeRel for the record's account type.
            ' Type comes from the relation unless that is an empty string, the booking currency is
            ' kept only when REL.ReqGRCurrency is 1, and quantities are summed into DQ only when
            ' REL.ReqQuantity is 1.
            If oCallBack IsNot Nothing Then
                If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser
            End If

            'GESTISCO L'INSERIMENTO DI BRACCOUNT SENZA TIPOLOGIA GESTIONALE
            mSAFConnect.ExecuteSQL("INSERT INTO " & sNTmpBPBalance & " (IDBRAccount, Type, ReqGRCurrency" & sSQL_Insert & _
                                    ", DA, DABase, DARef, CA, CABase, CARef, DQ, CQ)" & _
                                " SELECT A.ID, A.Type, 0" & sSQL_Select & _
                                    ", SUM(R.Amount), SUM(R.AmountBase), SUM(R.AmountRef), 0, 0, 0, 0, 0" & _
                                " FROM BBooking B, BBookingRow R, BRAccount A WHERE B.ID=R.IDBBooking AND A.ID=R.IDD_Account AND NOT EXISTS(SELECT * FROM BRAccountTypeRel X" & _
                                            " WHERE X.IDBRAccount=A.ID AND X.IDBRAccountType=" & CStr(oBPBalance.Field("IDBRAccountType")) & ")" & sSQL_Filter & sSQL_AccFilter & sSQL_Tmp & sSQL_CatFilter & _
                                      " GROUP BY A.ID, A.Type", SQLExecuteEnum.saSQLExecuteWithTransaction)

            ' The second typed-path insert above takes the accounts with no relation to the chosen
            ' type, using the same column layout as the untyped path. Its NOT EXISTS keeps each
            ' account in exactly one of the two inserts.
            If oCallBack IsNot Nothing Then
                If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser
            End If
        End If

        ' Credit pass, the mirror of the debit pass. Rows are joined on R.IDC_Account and filtered
        ' with the credit fragments sSQL_Tmp2 and sSQL_CatFilter2, and the sums go to CA, CABase,
        ' CARef and, on the typed path, CQ.
        If CInt(oBPBalance.Field("IDBRAccountType")) = 0 Then
            'Inserisco il saldo iniziale senza dividere per Richiesta Valuta di Origine
            mSAFConnect.ExecuteSQL("INSERT INTO " & sNTmpBPBalance & " (IDBRAccount, Type, ReqGRCurrency" & sSQL_Insert & _
                                    ", DA, DABase, DARef, CA, CABase, CARef, DQ, CQ)" & _
                                " SELECT A.ID, A.Type, 0" & sSQL_Select & _
                                    ", 0, 0, 0, SUM(R.Amount), SUM(R.AmountBase), SUM(R.AmountRef), 0, 0" & _
                                " FROM BBooking B, BBookingRow R, BRAccount A WHERE B.ID=R.IDBBooking AND A.ID=R.IDC_Account" & sSQL_Filter & sSQL_AccFilter & sSQL_Tmp2 & sSQL_CatFilter2 & _
                                              " GROUP BY A.ID, A.Type", SQLExecuteEnum.saSQLExecuteWithTransaction)

            ' Two notifications again, to match the typed branch.
            If oCallBack IsNot Nothing Then
                If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser
                If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser
            End If

        Else
            'Inserisco il saldo iniziale in Dare, Avere di valuta di conto
            'GESTISCO L'INSERIMENTO Dello stato patrimoniale con tipologia gestionale
            mSAFConnect.ExecuteSQL("INSERT INTO " & sNTmpBPBalance & " (IDBRAccount, Type, IDGRCurrency, ReqGRCurrency" & sSQL_Group & _
                                    ", DQ, CQ, DA, DABase, DARef, CA, CABase, CARef)" & _
                                " SELECT A.ID, case when REL.Type=N'' then A.Type else REL.Type end, case when REL.ReqGRCurrency=1 then B.IDGRCurrency else NULL end, REL.ReqGRCurrency" & sSQL_Group2 & _
                                    ", 0, SUM(case when REL.ReqQuantity=1 then R.Quantity else 0 end), 0, 0, 0, SUM(R.Amount), SUM(R.AmountBase), SUM(R.AmountRef)" & _
                                " FROM BBooking B, BBookingRow R, BRAccount A, BRAccountTypeRel REL WHERE B.ID=R.IDBBooking AND A.ID=R.IDC_Account AND A.ID=REL.IDBRAccount AND REL.IDBRAccountType=" & CStr(oBPBalance.Field("IDBRAccountType")) & sSQL_Filter & sSQL_AccFilter & sSQL_Tmp2 & sSQL_CatFilter2 & _
                                           " GROUP BY A.ID, case when REL.Type=N'' then A.Type else REL.Type end, case when REL.ReqGRCurrency=1 then B.IDGRCurrency else NULL end, REL.ReqGRCurrency" & sSQL_Group2, SQLExecuteEnum.saSQLExecuteWithTransaction)

            ' In the typed credit pass above, sSQL_Group2 uses the IDC_ columns, so credit rows
            ' are grouped by the credit-side dimension values.
            If oCallBack IsNot Nothing Then
                If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser
            End If

            'GESTISCO L'INSERIMENTO Dello stato patrimoniale senza tipologia gestionale
            mSAFConnect.ExecuteSQL("INSERT INTO " & sNTmpBPBalance & " (IDBRAccount, Type, ReqGRCurrency" & sSQL_Insert & _
                                    ", DA, DABase, DARef, CA, CABase, CARef, DQ, CQ)" & _
                                " SELECT A.ID, A.Type, 0" & sSQL_Select & _
                                    ", 0, 0, 0, SUM(R.Amount), SUM(R.AmountBase), SUM(R.AmountRef), 0, 0" & _
                                " FROM BBooking B, BBookingRow R, BRAccount A WHERE B.ID=R.IDBBooking AND A.ID=R.IDC_Account AND NOT EXISTS(SELECT * FROM BRAccountTypeRel X" & _
                                            " WHERE X.IDBRAccount=A.ID AND X.IDBRAccountType=" & CStr(oBPBalance.Field("IDBRAccountType")) & ")" & sSQL_Filter & sSQL_AccFilter & sSQL_Tmp2 & sSQL_CatFilter2 & _
                                             " GROUP BY A.ID, A.Type", SQLExecuteEnum.saSQLExecuteWithTransaction)

            If oCallBack IsNot Nothing Then
                If oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser
            End If
        End If

        If oCallBack IsNot Nothing AndAlso oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser

        ' Collapses the work table into one BPBalanceRow per Type, account, currency, Req flag and
        ' dimension, merging the debit and credit pass rows. Type A puts the net debit in the
        ' debit columns, L puts the net credit in the credit columns, and B uses whichever side is
        ' larger, with a tie going to debit as 0. Example: Type B with DA 100 and CA 150 gives
        ' DebitAmount 0 and CreditAmount 50, while Type A with the same sums gives DebitAmount
        ' -50. Any other letter gives all zeros.
        mSAFConnect.ExecuteSQL("INSERT INTO BPBalanceRow (IDBPBalance, IDSAFUser, IDBRAccount, IDGRCurrency, ReqGRCurrency" & sSQL_Group & _
                        ", DebitAmount, DebitAmountBase, DebitAmountRef, CreditAmount, CreditAmountBase, CreditAmountRef, DebitQuantity, CreditQuantity) SELECT " & CStr(oBPBalance.Field("ID")) & "," & CStr(mSAFConnect.UserID) & ", IDBRAccount, IDGRCurrency, ReqGRCurrency" & sSQL_Group & _
                        ",case when Type=N'A' OR (Type=N'B' AND SUM(DA)>=SUM(CA)) then case when ReqGRCurrency=1 then SUM(DA)-SUM(CA) else SUM(DABase)-SUM(CABase) end else 0 end" & _
                        ",case when Type=N'A' OR (Type=N'B' AND SUM(DABase)>=SUM(CABase)) then SUM(DABase)-SUM(CABase) else 0 end" & _
                        ",case when Type=N'A' OR (Type=N'B' AND SUM(DARef)>=SUM(CARef)) then SUM(DARef)-SUM(CARef) else 0 end" & _
                        ",case when Type=N'L' OR (Type=N'B' AND SUM(CA)>SUM(DA)) then case when ReqGRCurrency=1 then SUM(CA)-SUM(DA) else SUM(CABase)-SUM(DABase) end else 0 end" & _
                        ",case when Type=N'L' OR (Type=N'B' AND SUM(CABase)>SUM(DABase)) then SUM(CABase)-SUM(DABase) else 0 end" & _
                        ",case when Type=N'L' OR (Type=N'B' AND SUM(CARef)>SUM(DARef)) then SUM(CARef)-SUM(DARef) else 0 end" & _
                        ",case when Type=N'A' OR (Type=N'B' AND SUM(DQ)>=SUM(CQ)) then SUM(DQ)-SUM(CQ) else 0 end" & _
                        ",case when Type=N'L' OR (Type=N'B' AND SUM(CQ)>SUM(DQ)) then SUM(CQ)-SUM(DQ) else 0 end" & _
                    " FROM " & sNTmpBPBalance & _
                    " GROUP BY Type, IDBRAccount, IDGRCurrency, ReqGRCurrency" & sSQL_Group, SQLExecuteEnum.saSQLExecuteWithTransaction)

        ' The B comparison above is made separately for the currency, base, ref and quantity sums,
        ' so one row can have its base difference on the debit side and its ref difference on the
        ' credit side. DebitAmount and CreditAmount take the DA/CA sums only when ReqGRCurrency is
        ' 1; otherwise they take the base sums.
        If oCallBack IsNot Nothing AndAlso oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing) = False Then GoTo CanceledByUser

        ' Rows that net to zero are removed. With HideRefDifference set, the ref columns are
        ' ignored, so a row whose only non-zero values are ref differences is deleted too.
        If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "HideRefDifference", 0, False)) Then
            mSAFConnect.ExecuteSQL("DELETE FROM BPBalanceRow" & vbCrLf & _
                                            "WHERE IDBPBalance=" & CStr(oBPBalance.Field("ID")) & _
                                            " AND DebitAmount=0 AND DebitAmountBase=0 AND CreditAmount=0 AND CreditAmountBase=0 AND DebitQuantity=0 AND CreditQuantity=0", SQLExecuteEnum.saSQLExecuteWithTransaction)
        Else
            mSAFConnect.ExecuteSQL("DELETE FROM BPBalanceRow" & vbCrLf & _
                                            "WHERE IDBPBalance=" & CStr(oBPBalance.Field("ID")) & _
                                            " AND DebitAmount=0 AND DebitAmountBase=0 AND DebitAmountRef=0 AND CreditAmount=0 AND CreditAmountBase=0 AND CreditAmountRef=0 AND DebitQuantity=0 AND CreditQuantity=0", SQLExecuteEnum.saSQLExecuteWithTransaction)
        End If

        'Cancello la tabella temporanea
        If Trim(sNTmpBPBalance) <> "" Then
            ' The work table is dropped only on this completed path; after an error or a
            ' cancellation it stays until the next run drops it at the start.
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & sNTmpBPBalance & "', N'U') IS NOT NULL DROP TABLE " & sNTmpBPBalance, SQLExecuteEnum.saSQLExecuteTryWithoutTransaction)
        End If

        'Converto i record in valuta di conto e in valuta di riferimento
        If SwitchCurFields(mSAFConnect, "BPBalanceRow", params, "IDBPBalance=" & CStr(oBPBalance.Field("ID"))) = False Then GoTo MakeReportError

        'Ritorno l'ID
        ParamsValue(params, "ReturnID") = oBPBalance.Field("ID")

        oBPBalance = Nothing

        ' The connection's user-table attribute is set to BPBalanceRow only after the rows have
        ' been written and converted.
        mSAFConnect.Attributes(ISAFConnectAttributeEnum.saConnectUserTable) = "BPBalanceRow"

        ' True is set only after every step above has succeeded; if SwitchCurFields returns False,
        ' control jumps to MakeReportError instead.
        MakeReport = True

        ' Falling through into MakeReportError with bReportDone True closes the progress bar
        ' without showing the error dialog.
        bReportDone = True

' Shared exit for success and failure. On the success path Err.Description is empty; on failure
' the translated report-error text and the description are shown. In both cases the progress bar
' is advanced and then hidden.
MakeReportError:
        sErrDescription = Err.Description
        If oCallBack IsNot Nothing Then
            oCallBack.Notify(1001, enuSAFNotifies.saNotifyAddToProgressBar, "", Nothing)
            If Not bReportDone Then oCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.saLEisDomestic, SAFLanguageEnum.saLEuserLogged) & vbCrLf & sErrDescription _
                                                , SAFMsgBoxStyle.saExclamation, "", "", 0)
            oCallBack.Notify(1001, enuSAFNotifies.saNotifyNoProgressBar, "", Nothing)
        End If
        ' Keeps the success and error paths from running into the cancellation code.
        Exit Function

' Reached when a progress notification returns False after the work has started. Cancelled is set
' in params, the return value stays Nothing, and the work table and the progress bar are left as
' they are.
CanceledByUser:
        ParamsValue(params, "Cancelled") = True
    End Function

    ''' <summary>
    ''' Reloads the record named by the first ID parameter and passes it to FillCodes; ReturnID is
    ''' set only when FillCodes returns True. vResult is never assigned, so the function returns
    ''' Nothing in every case.
    ''' </summary>
    Public Function AfterUpdate(ByRef Params As ISAFParams)
        Dim vResult As Object = Nothing

        Dim oBPBalance As ISAFObject

        oBPBalance = mSAFConnect.Parent.InitObject(SAFType, "", "ID=" & CStr(CLng(ParamsValue(Params, "ID", 1))), "", SAFRecordSetType.saRSTypeDynamicScroll)
        If FillCodes(oBPBalance) Then ParamsValue(Params, "ReturnID") = oBPBalance.Field("ID")

        oBPBalance = Nothing

        Return vResult
    End Function

    ''' <summary>
    ''' Recomputes the currency fields of the record's BPBalanceRow rows through SwitchCurFields. On
    ''' Error Resume Next swallows any failure, including a missing ID, and the result is discarded,
    ''' so callers always get Nothing.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
        On Error Resume Next

        Dim lBPBalance As Integer

        lBPBalance = ParamsValue(pParams, "ID", 1)

        SwitchCurFields(mSAFConnect, "BPBalanceRow", pParams, "IDBPBalance=" & CStr(lBPBalance))
    End Function

    ''' <summary>
    ''' Rewrites a comma-separated ID list with each non-blank entry converted through CLng.
    ''' Example: "5, 07 ,,12" becomes "5,7,,12". Blank entries are kept unchanged, an empty input
    ''' returns an empty string, and a non-numeric entry raises a conversion error.
    ''' </summary>
    Private Shared Function IDList(ByVal pList As String) As String
        Dim sParts() As String = Split(pList, ",")
        For i As Integer = 0 To UBound(sParts)
            If Trim(sParts(i)) <> "" Then sParts(i) = CStr(CLng(Trim(sParts(i))))
        Next
        Return Join(sParts, ",")
    End Function

    'Esegue una procedura del SAF
    Private Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' When no params are passed, a new collection is created and, for a non-zero pID, given
        ' that value as ID. Since params is ByRef, the caller receives this collection along with
        ' any values the procedure writes, such as ReturnID.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", 1) = pID
        End If

        ' Under Option Compare Text the procedure name is matched case-insensitively.
        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "MakeReport" : Return MakeReport(params)
            Case "SwitchBaseRefFields" : Return SwitchBaseRefFields(params)
            ' Unknown names go to the inner object with ID 0, because any pID was already placed
            ' in params above.
            Case Else : Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list and base query; the SAFConnect setter calls it when
    ''' the inner object is first created. MakeReport derives its SQL from these names: fields
    ''' ending in IDS become dimensions and ID...CAT fields become category filters. The CUSE, CODES
    ''' and other fields match neither pattern and produce no filter.
    ''' </summary>
    Private Sub InitFields()
        Dim IDField As ISAFField
        Dim IDFields As ISAFFields

        IDFields = mData.Fields

        With IDFields

            'Svuoto la collezioni per evitare eventuali doppioni
            .Clear()

            ' Auto-increment clustered key that cannot be updated. The dynamic-properties
            ' attribute reports the same ID as both the clustered and the primary key.
            IDField = .newField
            With IDField
                .Name = "ID"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .IndexType = IndexTypeEnum.saIndexClustered
            End With
            .Add(IDField)

            ' System field, excluded from MakeReport's field scan by name.
            IDField = .newField
            With IDField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saDTLongInteger
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
            End With
            .Add(IDField)

            ' Worker selection. It filters on R.IDWORKER and takes its user table filter from
            ' EREmployee.
            IDField = .newField
            With IDField
                .Name = "WORKERIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' None of the procedures in this class reads the CUSE and CODES fields; in MakeReport
            ' they fall through both name patterns.
            IDField = .newField
            With IDField
                .Name = "WORKERCUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "WORKERCODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "TAXCUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "TAXCODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "STORECUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "STORECODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "PROJECTCUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "PROJECTCODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' GRTAXIDS, like GRARTICLEIDS, uses the single R.ID<prefix> row column in MakeReport.
            IDField = .newField
            With IDField
                .Name = "GRTAXIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' GRPROJECTIDS, GRDEPARTMENTIDS and GRCOMPANYIDS use the per-side R.IDD_ and R.IDC_
            ' columns.
            IDField = .newField
            With IDField
                .Name = "GRPROJECTIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GRDEPARTMENTIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GRCOMPANYIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GRARTICLEIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' The GBREGISTER ID lists share one row column for both sides, whereas the GAREGISTER
            ' lists below use a column for each side.
            IDField = .newField
            With IDField
                .Name = "GBREGISTER5IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER4IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER3IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER2IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER1IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' The GAREGISTER ID lists take the per-side IDD_/IDC_ path.
            IDField = .newField
            With IDField
                .Name = "GAREGISTER5IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER4IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER3IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER2IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER1IDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' Employee selection, matched on the booking header column B.IDEREMPLOYEE rather than
            ' on the row.
            IDField = .newField
            With IDField
                .Name = "EREMPLOYEEIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' End of the reporting period. IsValid requires a value after 1900, and MakeReport
            ' uses it for the movement filter, the accounting-year lookup and the EndPeriod
            ' parameter.
            IDField = .newField
            With IDField
                .Name = "ENDDATE"
                .FType = SAFDataType.saDTDate
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "EMPLOYEECUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "EMPLOYEECODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' DRSTOREIDS takes the per-side path, using R.IDD_DRSTORE and R.IDC_DRSTORE.
            IDField = .newField
            With IDField
                .Name = "DRSTOREIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' When True, MakeReport excludes closing entries dated after the latest
            ' accounting-year start before EndDate.
            IDField = .newField
            With IDField
                .Name = "DISABLECLOSINGENTRY"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "DEPARTMENTCUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "DEPARTMENTCODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "COMPANYCUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "COMPANYCODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER5CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER5CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER4CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER4CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER3CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER3CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER2CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER2CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER1CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BREGISTER1CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' Account category text of at most 127 characters, matched against
            ' BRAccountCat.Category.
            IDField = .newField
            With IDField
                .Name = "BRACCOUNTCTGR"
                .FType = SAFDataType.saDTText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saFieldFixed) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "ARTICLECUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "ARTICLECODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER5CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER5CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER4CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER4CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER3CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER3CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER2CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER2CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER1CUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "AREGISTER1CODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' Explicit account selection, applied as A.ID IN (...) and excluded from the generic
            ' scan.
            IDField = .newField
            With IDField
                .Name = "ACCOUNTIDS"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "ACCOUNTCUSE"
                .FType = SAFDataType.saDTBoolean
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "ACCOUNTCODES"
                .FType = SAFDataType.saDTDynamicArray
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' Category ID fields. Each has a read-only object link further down whose LinkProperty
            ' value names it, and in MakeReport a value of 0 means no category.
            IDField = .newField
            With IDField
                .Name = "IDEREMPLOYEECAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            ' IDWORKERCAT links to EREMPLOYEECAT through the WORKERCAT field and filters via
            ' EREmployeeCatRel.
            IDField = .newField
            With IDField
                .Name = "IDWORKERCAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGRCOMPANYCAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGRARTICLECAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGRPROJECTCAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGRDEPARTMENTCAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDDRSTORECAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            ' Excluded by name from the generic category branch, because the account category
            ' filter is built before the scan.
            IDField = .newField
            With IDField
                .Name = "IDBRACCOUNTCAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGAREGISTER1CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGAREGISTER2CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGAREGISTER3CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGAREGISTER4CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGAREGISTER5CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGBREGISTER1CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGBREGISTER2CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGBREGISTER3CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGBREGISTER4CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDGBREGISTER5CAT"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            ' A value of 0 selects the untyped inserts; any other value splits accounts into those
            ' related to this type and those that are not.
            IDField = .newField
            With IDField
                .Name = "IDBRACCOUNTTYPE"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            ' Excluded from the scan; the BPBalanceRow rows get the current user's ID instead.
            IDField = .newField
            With IDField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
            End With
            .Add(IDField)

            ' IDSAFShortCut and IDSAFForms carry unique indexes and are excluded from the scan by
            ' name.
            IDField = .newField
            With IDField
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
                .IndexType = IndexTypeEnum.saIndexUnique
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "IDSAFForms"
                .FType = SAFDataType.saDTNumber
                .Attributes(ISAFFieldAttributeEnum.saFieldNotUpdateable) = True
                .Attributes(ISAFFieldAttributeEnum.saFieldReference) = True
                .IndexType = IndexTypeEnum.saIndexUnique
            End With
            .Add(IDField)

            ' Not read by the code in this class.
            IDField = .newField
            With IDField
                .Name = "CurrencyMode"
                .FType = SAFDataType.saDTText
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.saFieldFixedArraySize) = True
            End With
            .Add(IDField)

            ' Child rows written by MakeReport, linked on IDBPBALANCE equal to this ID, ordered by
            ' BRAccount.Code and cascading. The saObjCascade attribute names the same table and
            ' column.
            IDField = .newField
            With IDField
                .Name = "BPBALANCEROW"
                .FType = SAFDataType.saDTObject
                .LinkObject = "BPBALANCEROW"
                .LinkAttributes = LinkAttributeEnum.saLinkNotUpdateableChild Or LinkAttributeEnum.saLinkCascade
                .LinkQuery = "IDBPBALANCE=<?>"
                .LinkOrder = "BRAccount.Code"
                With .LinkProperty
                    .Name = "IDBPBALANCE"
                    .Value = "ID"
                End With
            End With
            .Add(IDField)

            ' Read-only lookup links, one per reference field, each querying the linked table by
            ' ID using the reference field's value.
            IDField = .newField
            With IDField
                .Name = "EREMPLOYEECAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "EREMPLOYEECAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEECAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "WORKERCAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "EREMPLOYEECAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKERCAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GRCOMPANYCAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GRCOMPANYCAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANYCAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GRARTICLECAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GRARTICLECAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLECAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GRPROJECTCAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GRPROJECTCAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECTCAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GRDEPARTMENTCAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GRDEPARTMENTCAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENTCAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "DRSTORECAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "DRSTORECAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORECAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BRACCOUNTCAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "BRACCOUNTCAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNTCAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER1CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GAREGISTER1CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER2CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GAREGISTER2CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER3CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GAREGISTER3CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER4CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GAREGISTER4CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GAREGISTER5CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GAREGISTER5CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER1CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GBREGISTER1CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER2CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GBREGISTER2CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER3CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GBREGISTER3CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER4CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GBREGISTER4CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "GBREGISTER5CAT"
                .FType = SAFDataType.saDTObject
                .LinkObject = "GBREGISTER5CAT"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5CAT"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "BRACCOUNTTYPE"
                .FType = SAFDataType.saDTObject
                .LinkObject = "BRACCOUNTTYPE"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNTTYPE"
                End With
            End With
            .Add(IDField)

            IDField = .newField
            With IDField
                .Name = "SAFUSER"
                .FType = SAFDataType.saDTObject
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.saLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(IDField)

        End With

        ' Base query over the whole BPBALANCE table; callers select records through filters.
        mData.Query = "SELECT * FROM BPBALANCE"

    End Sub

    ''' <summary>
    ''' Type name that AfterUpdate uses to reload the record.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "BPBalance"
        End Get
    End Property

    ''' <summary>
    ''' From here on, the record-set members forward straight to the inner object.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        ' CheckIDFields runs on the inner object before every save.
        CheckIDFields(mData)
        Update = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function

    Private Function Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindDefault) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter, so the dotted-name and object-reference handling applies
    ''' here too.
    ''' </summary>
    Private Sub let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reads are forwarded to the inner object. Writes take one of three paths: non-string object
    ''' references are assigned directly, a dotted name sets a field on a linked child object, and
    ''' plain values go through let_Field.
    ''' </summary>
    Private Property Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get

        Set(value As Object)
            Dim lngPos As Integer

            ' IsReference is also True for strings, so strings are excluded here to keep them on
            ' the let_Field path.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' saStringParser is switched on for the inner object before the child is resolved,
                ' and it is not switched off again.
                mData.let_Attributes(ISAFObjectAttributeEnum.saStringParser, True)
                lngPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The name is split at the first dot only: "BRACCOUNTTYPE.Code" sets Code on the
                ' BRACCOUNTTYPE child, and "A.B.C" passes "B.C" on to child A.
                Dim oChild As ISAFObject = CType(mData.Field(Left(pIndex, lngPos - 1)), ISAFObject)
                oChild.Field(Mid(pIndex, lngPos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If

        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get

        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get

        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get

        Set(value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get

    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get

    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set

    End Property

    Private Sub let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    Private Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Some attributes are answered here instead of by the inner object; every other index
            ' is forwarded.
            Select Case index
                Case ISAFObjectAttributeEnum.saObjDynamicProperties
                    ' A new params collection is built on every read, naming ID as both the
                    ' clustered and the primary key.
                    Dim dynamicProp As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(dynamicProp, "Clustered") = "ID"
                    ParamsValue(dynamicProp, "Primary") = "ID"
                    Return dynamicProp
                Case ISAFObjectAttributeEnum.saObjCascade
                    ' One cascade entry: the table BPBalanceRow, the link column IDBPBALANCE and
                    ' the flag False.
                    Dim tSaves(0 To 0, 0 To 2) As Object
                    tSaves(0, 0) = "BPBalanceRow"
                    tSaves(0, 1) = "IDBPBALANCE"
                    tSaves(0, 2) = False
                    Attributes = tSaves
                Case ISAFObjectAttributeEnum.saObjError : Attributes = mErrorDescription
                ' IsCopy and Modified always read False for this object, whatever the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.saObjIsCopy : Attributes = False
                Case ISAFObjectAttributeEnum.saObjModified : Attributes = False
                ' Fixed value returned for saObjCRC.
                Case ISAFObjectAttributeEnum.saObjCRC : Attributes = 91
                Case Else : Return mData.Attributes(index)
            End Select

        End Get
        Set(value As Object)
            ' Same split as the Field setter: object references are assigned, and everything else
            ' passes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If

        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get

        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get

        Set(value As ISAFConnect)
            ' Every assignment replaces the connection, but the inner object is created and wired
            ' only the first time. It therefore keeps the connection it was given at that point.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object is pointed back at this wrapper before InitFields defines the
                ' fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set

    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get

        Set(Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
