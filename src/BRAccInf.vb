Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' BRAccInf class
''' </summary>
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgIdAttribute("BRAccInf_NET.BRAccInf")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
Public Class BRAccInf : Implements ISAFObject

    ''' <summary>
    ''' Connection set through the SAFConnect property. Every Translate, InitObject, NewObject,
    ''' GetOption and ExecuteSQL call in this class goes through it or its Parent, so none of the
    ''' logic below can run before that property has been assigned.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records, the field list and the query. Almost every ISAFObject
    ''' member forwards to it. It is created only in the SAFConnect setter, so any member used
    ''' before a connection is set hits a null reference.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject

    ''' <summary>
    ''' Message returned by Attributes(SAFAttributeErrorDescription). Only IsValid writes it, and
    ''' only when it returns False. A later passing check does not reset it, so the previous failure
    ''' text is still reported.
    ''' </summary>
    Private mErrorDescription As String = ""
   
    ''' <summary>
    ''' Hook that Update runs before the inner object saves. Its body is empty, so Update behaves
    ''' exactly like the inner Update.
    ''' </summary>
    Private Sub OnUpdate()
    End Sub
    ''' <summary>
    ''' Guards deletion of records whose SAFIndex begins with SAF. Delete calls this before the
    ''' inner Delete, so the raised error stops the delete. On a server that reports the SAFSystem
    ''' attribute, the check is skipped and the record can be deleted.
    ''' </summary>
    Private Sub OnDelete()
        ' Trim removes surrounding blanks before the first three characters are taken. Option
        ' Compare Text makes the comparison ignore case, so an index of "  saf01" also counts as a
        ' system record.
        If Left(Trim(mData.Field("SAFIndex")), 3) = "SAF" Then
            If Not mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFAttributeSAFSystem) Then
                ' Err is reset so that the raised error carries exactly the Source and Description
                ' set here. The description is translated, with the country language and English
                ' passed to Translate.
                Err.Clear()
                Err.Source = "SAFServer"
                Err.Description = mSAFConnect.Parent.Translate("Err_SysRecordDelete", SAFLanguageEnum.SAFCountryLanguage, SAFLanguageEnum.SAFEnglish)
                Err.Raise(-2147220892)
            End If
        End If
    End Sub
#Region "ISAFObject Implementation"

    ''' <summary>
    ''' Validation result exposed through ISAFObject. It runs two checks in order and stops at the
    ''' first failure, storing that failure's message in mErrorDescription for Attributes to return.
    ''' The extra-condition check runs first, so when both checks would fail the caller sees the
    ''' extra-condition message.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            ' The condition is tested only when ExtraCondition holds non-blank text.
            ' CheckExtraCondition returns an empty string on success and a translated message
            ' otherwise, and any non-empty result fails validation.
            If Trim(mData.Field("ExtraCondition")) <> "" Then
                Dim vStr As String
                ' Passing Nothing works because CheckExtraCondition does not read its parameter.
                vStr = Me.CheckExtraCondition(Nothing)
                If vStr <> "" Then
                    mErrorDescription = vStr
                    Return False
                End If
            End If
            ' Same system-record test as OnDelete, but here a change is refused by returning False
            ' with a message instead of raising. It is reached only when the extra-condition check
            ' passed or was skipped.
            If Left(Trim(mData.Field("SAFIndex")), 3) = "SAF" Then
                If Not mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFAttributeSAFSystem) Then
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_SysRecordChange", SAFLanguageEnum.SAFCountryLanguage, SAFLanguageEnum.SAFEnglish)
                    Return False
                End If
            End If
            ' just to return true
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Checks that the record's ExtraCondition can be applied as a filter to the object it books
    ''' from, and that the record is not a protected system record. Returns an empty string when all
    ''' checks pass, otherwise a translated message. The result has no declared type, so it is an
    ''' Object holding a String.
    ''' </summary>
    Function CheckExtraCondition(ByRef Params As ISAFParams)
        ' Any runtime error in the lookups below jumps to the exit label. The function then
        ' returns whichever message was last assigned, which before the final checks is
        ' Err_AccInf.
        On Error GoTo Exit_CheckExtraCondition
        ' The generic failure message is assigned first, so every early exit returns a non-empty
        ' result, whether by EOF, by error or by GoTo. Only the assignment just before the label
        ' clears it.
        CheckExtraCondition = mSAFConnect.Parent.Translate("Err_AccInf", SAFLanguageEnum.SAFCountryLanguage, SAFLanguageEnum.SAFEnglish)
        Dim VObjectName As ISAFObject
        Dim VObject As ISAFObject
        With mData
            ' Looks up the SAFType of the record's document type. IDGRDocType is concatenated into
            ' the SQL text as it is.
            VObjectName = mSAFConnect.Parent.InitObject("SELECT T.SAFType AS RefType FROM GRDocType T WHERE T.ID=" & .Field("IDGRDocType"), "", "", "", SAFRecordSetType.SAFForward)
            ' An unknown document type leaves the Err_AccInf message as the result.
            If VObjectName.EOF Then GoTo Exit_CheckExtraCondition
            ' When BookingObject equals the document type's own SAFType, the condition is applied
            ' to that object directly. Otherwise BookingObject is taken as the name of a field of
            ' the document object, and that field's LinkObject is the object filtered.
            If CStr(VObjectName.Field("RefType")) = CStr(.Field("BookingObject")) Then
                ' The filter begins with 1=0, which matches no row, so the condition is handed to
                ' InitObject without any data being selected. The parentheses keep an OR inside
                ' the condition under the guard: "X=1 OR Y=2" becomes "1=0 AND (X=1 OR Y=2)".
                VObject = mSAFConnect.Parent.InitObject(.Field("BookingObject"), "", "1=0 AND (" & .field("ExtraCondition") & ")", "", SAFRecordSetType.SAFForward)
            Else
                ' VObjectName is reused for a fresh instance of the document-type object. Its
                ' field list is searched for the field named by BookingObject, and the same lookup
                ' appears in ParseBookingQueries for non-body sources.
                VObjectName = mSAFConnect.Parent.NewObject(CStr(VObjectName.Field("RefType")))
                VObject = mSAFConnect.Parent.InitObject(VObjectName.Fields.Item(.Field("BookingObject")).LinkObject, "", "1=0 AND (" & .Field("ExtraCondition") & ")", "", SAFRecordSetType.SAFForward)
            End If
            ' A Nothing result from InitObject is reported with the more specific
            ' Err_ExtraCondition message rather than the generic one.
            If VObject Is Nothing Then
                CheckExtraCondition = mSAFConnect.Parent.Translate("Err_ExtraCondition", SAFLanguageEnum.SAFCountryLanguage, SAFLanguageEnum.SAFEnglish)
                GoTo Exit_CheckExtraCondition
            End If
        End With
        ' Repeats the system-record rule, so callers that use Execute("CheckExtraCondition") also
        ' get the refusal. Inside IsValid, this returns Err_SysRecordChange before IsValid's own
        ' copy of the test is reached.
        If Left(Trim(mData.Field("SAFIndex")), 3) = "SAF" Then
            If Not mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAFAttributeSAFSystem) Then
                CheckExtraCondition = mSAFConnect.Parent.Translate("Err_SysRecordChange", SAFLanguageEnum.SAFCountryLanguage, SAFLanguageEnum.SAFEnglish)
                GoTo Exit_CheckExtraCondition
            End If
        End If
        ' Reached only when the document type was found, the filter object was created and the
        ' record is not a protected system record.
        CheckExtraCondition = ""
' Shared exit for success, early exits and runtime errors. Further errors are ignored while the
' two object references are released.
Exit_CheckExtraCondition:
        On Error Resume Next

        VObject = Nothing
        VObjectName = Nothing
        Exit Function
    End Function

    Function ParseBookingQueries(ByRef pParams As ISAFParams)
        ' The finished INSERT and UPDATE texts. Both stay empty when the method leaves early, and
        ' then nothing is written.
        Dim vStartSes As String = ""
        Dim vSesCondition As String = ""
        ' From here on, any error jumps to the exit, for example a failed ParseFields call or Left
        ' given a negative length. The SQL columns are therefore written only when the whole build
        ' succeeds, and the caller sees no exception.
        On Error GoTo Exit_ParseBookingQueries
        Dim vRecID As Integer
        ' Exactly one ID entry is required. None or several make the method return without reading
        ' or writing anything.
        If ParamsCount(pParams, "ID") <> 1 Then
            Exit Function
        Else
            vRecID = ParamsValue(pParams, "ID", 1)
        End If
        Dim vBRAccInf As ISAFObject
        ' Loads the BRAccInf row together with the SAFType of its document type. Because of the
        ' inner join, a record whose IDGRDocType has no GRDocType row is treated like a missing
        ' record. vRecID is an Integer, so its text in the SQL is always a number.
        vBRAccInf = mSAFConnect.Parent.InitObject( _
                    "select A.*, T.SAFType" & vbCrLf & _
                    "from BRAccInf A with (nolock) inner join GRDocType T with (nolock) on T.ID=A.IDGRDocType" & vbCrLf & _
                    "where A.ID=" & vRecID, "", "", "", SAFRecordSetType.SAFDirect)
        Dim vDocType As Integer
        Dim vBodyObject As String
        With vBRAccInf
            If .EOF Then
                GoTo Exit_ParseBookingQueries
            Else
                ' vDocType later restricts the BTBooking rows read, and vBodyObject names the
                ' document table used in every join built below.
                vDocType = .Field("IDGRDocType")
                vBodyObject = .Field("SAFType")
            End If
        End With
        Dim VObject As ISAFObject
        ' The object is created from the SAFType before the rename below. ParseFields and the
        ' LinkObject lookup therefore still use BDBookingRep, while the table names built later
        ' use BDBookingO.
        VObject = mSAFConnect.Parent.NewObject(vBodyObject)
        If vBodyObject = "BDBookingRep" Then
            vBodyObject = "BDBookingO"
        End If
        ' Maps a register name to whether the current user has it switched on. R_D_ fields give
        ' keys without their four-character prefix, so R_D_GRPROJECT gives GRPROJECT.
        ' R_GBREGISTERn, R_GRARTICLE, R_GRTAX and R_WORKER give keys without R_, so R_GRTAX gives
        ' GRTAX. R_C_ fields add no key; the next loop reads R_C_GRPROJECT through the GRPROJECT
        ' key, so one option governs both sides.
        Dim vFDReg As New Dictionary(Of String, Boolean)
        Dim vfld As ISAFField
        Dim vfl As ISAFFields
        vfl = vBRAccInf.Fields
        For Each vfld In vfl
            Dim vName As String = UCase(vfld.Name)
            ' R_D_ACCOUNT gets no key. The next loop skips the register check for every name
            ' containing ACCOUNT, so account expressions are never switched off by a user option.
            If vfld.FType <> SAFDataType.SAFLink And vName <> "R_D_ACCOUNT" Then
                If Left(vName, 4) = "R_D_" Then
                    ' The option is read for the current user under AccRegister, with 0 passed as
                    ' the default. A stored value of 0 converts to False, and that register's
                    ' expressions are then dropped. Keys are added whether or not the field has a
                    ' value.
                    vFDReg.Add(Mid(vName, 5), CBool(mSAFConnect.GetOption(mSAFConnect.UserID, "AccRegister", Mid(vName, 5), 0, False)))
                ElseIf Left(vName, 12) = "R_GBREGISTER" Or vName = "R_GRARTICLE" Or vName = "R_GRTAX" Or vName = "R_WORKER" Then
                    vFDReg.Add(Mid(vName, 3), CBool(mSAFConnect.GetOption(mSAFConnect.UserID, "AccRegister", Mid(vName, 3), 0, False)))
                End If
            End If
        Next
        ' vFild collects the R_ expressions joined by AND, vSel the matching insert columns and
        ' vField the UPDATE's SET assignments. vSesFrom and vSesWhere collect the UPDATE's extra
        ' tables and join conditions. vSource is the BookingObject name that decides which tables
        ' are joined.
        Dim vRef As String = ""
        Dim vSource As String = vBRAccInf.Field("BookingObject")
        Dim vFild As String = ""
        Dim vSesFrom As String = ""
        Dim vField As String = ""
        Dim vSel As String = ""
        Dim vSelect As String = ""
        Dim vFrom As String = ""
        Dim vWhere As String = ""
        Dim vSesWhere As String = ""
        Dim vExtraCondition As String = ""
        Dim vPos As Integer
        Dim j As Integer
        Dim i As Integer
        Dim vF As Integer
        Dim VObjectName As ISAFObject
        ' A second pass over the same fields builds the query pieces. vFild and vSel are appended
        ' in the same iteration, so the k-th expression and the k-th insert column always come
        ' from the same R_ field. This keeps the INSERT column list aligned with its SELECT list.
        For Each vfld In vfl
            Dim vName As String = UCase(vfld.Name)
            Dim vValue As String = Trim(vBRAccInf.Field(vName))
            ' Link fields, the key, the document type, SYS_FLAGS and blank values take no part. A
            ' register field the user switched off jumps to Next_Field before any branch below
            ' sees it.
            If vfld.FType <> SAFDataType.SAFLink And vName <> "ID" And vName <> "IDGRDOCTYPE" And vName <> "SYS_FLAGS" And vValue <> "" Then
                If Left(vName, 12) = "R_GBREGISTER" Or vName = "R_GRARTICLE" Or vName = "R_GRTAX" Or vName = "R_WORKER" Then
                    ' The key always exists here, because the first loop added it for these same
                    ' names regardless of value.
                    If Not vFDReg.Item(Mid(vName, 3)) Then GoTo Next_Field
                ElseIf (Left(vName, 4) = "R_D_" Or Left(vName, 4) = "R_C_") And InStr(1, vName, "ACCOUNT", CompareMethod.Text) = 0 Then
                    ' For R_D_ names the key always exists. For R_C_ names it exists when the
                    ' matching R_D_ field is present, as it is for every pair defined in
                    ' InitFields.
                    If Not vFDReg.Item(Mid(vName, 5)) Then GoTo Next_Field
                End If
                ' The condition is kept aside and later appended behind a marker. This lets it
                ' pass through ParseFields together with the expressions and then be cut back out.
                If vName = "EXTRACONDITION" Then
                    vExtraCondition = vValue
                ElseIf Left(vName, 2) = "R_" Then
                    ' Option Compare Text lets these mixed-case literals match the upper-case
                    ' vName. With ReverseAmounts set, an amount expression is prefixed with a
                    ' minus, so "Price*Qty" is appended as " AND -Price*Qty".
                    If CBool(vBRAccInf.Field("ReverseAmounts")) And (vName = "R_Amount" Or vName = "R_AmountBase" Or vName = "R_AmountRef") Then
                        vFild = vFild & " AND -" & vValue
                    Else
                        vFild = vFild & " AND " & vValue
                    End If
                    ' Register, article, tax, worker and account expressions fill ID columns:
                    ' R_D_GRPROJECT maps to IDD_GRPROJECT, R_GBREGISTER1 to IDGBREGISTER1 and
                    ' R_GRTAX to IDGRTAX. Other R_ fields drop only the R_, so R_AMOUNT maps to
                    ' AMOUNT and R_QUANTITY to QUANTITY.
                    If Left(vName, 4) = "R_D_" Or Left(vName, 4) = "R_C_" Or Left(vName, 12) = "R_GBREGISTER" Or vName = "R_GRArticle" Or vName = "R_GRTax" Or vName = "R_Worker" Then
                        vSel = vSel & ", ID" & Mid(vName, 3)
                    Else
                        vSel = vSel & ", " & Mid(vName, 3)
                    End If
                ElseIf vName = "A_D_ACCOUNT" Or vName = "A_C_ACCOUNT" Then
                    ' The dot is searched for only before the last three characters, so a dot
                    ' among them is ignored. A value shorter than three characters makes Left
                    ' raise, which ends the method through the error handler.
                    vF = InStr(1, Left(vValue, Len(vValue) - 3), ".", CompareMethod.Text)
                    If vF = 0 Then
                        ' Without a dot, the field is read from D, the body-document alias, when
                        ' the source is the body object. Otherwise it is read from R, the
                        ' source-row alias.
                        If vSource = UCase(vBodyObject) Then
                            ' A Link_I value also loses its first five characters. For
                            ' "Link_IDAccountABC" (17 characters), Mid(…, 6, 9) gives "IDAccount",
                            ' producing IDD_ACCOUNT=ISNULL(D.IDAccount,BTBR.IDD_ACCOUNT). The
                            ' existing row value is kept wherever the document column is null.
                            If Left(vValue, 6) = "Link_I" Then
                                vField = vField & ", ID" & Mid(vName, 3) & "=ISNULL(D." & Mid(vValue, 6, Len(vValue) - 8) & ",BTBR.ID" & Mid(vName, 3) & ")"
                            Else
                                ' Other values have "ID" put in front once the last three
                                ' characters are removed, so "AccountABC" reads D.IDAccount.
                                vField = vField & ", ID" & Mid(vName, 3) & "=ISNULL(D.ID" & Left(vValue, Len(vValue) - 3) & ",BTBR.ID" & Mid(vName, 3) & ")"
                            End If
                        Else
                            If Left(vValue, 6) = "Link_I" Then
                                vField = vField & ", ID" & Mid(vName, 3) & "=ISNULL(R." & Mid(vValue, 6, Len(vValue) - 8) & ",BTBR.ID" & Mid(vName, 3) & ")"
                            Else
                                vField = vField & ", ID" & Mid(vName, 3) & "=ISNULL(R.ID" & Left(vValue, Len(vValue) - 3) & ",BTBR.ID" & Mid(vName, 3) & ")"
                            End If
                        End If
                    Else
                        ' With a dot, only the text after it is used, and it is normally read from
                        ' D. The exception is a VDVOUCHERROW source whose value mentions
                        ' SOURCEDOC: the first such account adds GDocument SD, joined through
                        ' R.IDSourceDoc, and reads from SD. Once vSesWhere is set, a second such
                        ' account falls to the D branch.
                        If vSesWhere = "" And vSesFrom = "" And vSource = "VDVOUCHERROW" And InStr(1, UCase(vValue), "SOURCEDOC", CompareMethod.Text) > 0 Then
                            vSesFrom = ", GDocument SD"
                            vSesWhere = " AND SD.ID=R.IDSourceDoc"
                            ' Example: "Doc.AccountABC" has its dot at position 4, so Mid(v, 5,
                            ' 14-3-4) gives "Account". The column read is SD.IDAccount here, or
                            ' D.IDAccount in the other branch.
                            vField = vField & ", ID" & Mid(vName, 3) & "=ISNULL(SD.ID" & Mid(vValue, vF + 1, Len(vValue) - 3 - vF) & ",BTBR.ID" & Mid(vName, 3) & ")"
                        Else
                            vField = vField & ", ID" & Mid(vName, 3) & "=ISNULL(D.ID" & Mid(vValue, vF + 1, Len(vValue) - 3 - vF) & ",BTBR.ID" & Mid(vName, 3) & ")"
                        End If
                    End If
                ElseIf Left(vName, 2) = "ID" And vValue <> "0" Then
                    VObjectName = mSAFConnect.Parent.InitObject("SELECT Category, Name FROM SAFOptionList WHERE ID=" & vValue, "", "", "", SAFRecordSetType.SAFForward)
                    If Not VObjectName.EOF Then
                        If vValue <> "0" Then
                            ' When an A_ assignment for the same column was built earlier, its
                            ' fallback is widened instead of adding a second assignment. With
                            ' IDD_ACCOUNT and value 7, vF points at the comma of
                            ' ",BTBR.IDD_ACCOUNT", which is 17 characters long. Left keeps text up
                            ' to that comma, and Mid from vF+17 resumes at the closing
                            ' parenthesis, giving
                            ' ISNULL(D.IDAccount,ISNULL(BTBR.IDD_ACCOUNT,TDA.OL7)).
                            vF = InStr(1, vField, ",BTBR." & vName, CompareMethod.Text)
                            If vF > 0 Then
                                ' The 17 matches the 11-character names IDD_ACCOUNT and
                                ' IDC_ACCOUNT, which are the only columns the A_ branch produces.
                                vField = Left(vField, vF) & "ISNULL(BTBR." & vName & ",TDA.OL" & vValue & ")" & Mid(vField, vF + 17)
                            Else
                                ' Without an earlier A_ assignment, either because no A_ field
                                ' exists or because it comes later in field order, the column gets
                                ' its own assignment. It keeps the existing value, otherwise
                                ' taking the OL<id> column of @tmpDefaultAccounts. IDGRTAX with
                                ' value 12 gives IDGRTAX=ISNULL(BTBR.IDGRTAX,TDA.OL12).
                                vField = vField & ", " & vName & "=ISNULL(BTBR." & vName & ",TDA.OL" & vValue & ")"
                            End If
                        End If
                    End If
                    VObjectName = Nothing
                End If
            End If
Next_Field:
        Next
        ' Without any R_ expression there is nothing to insert. The method returns, and the stored
        ' SQL columns keep their earlier contents.
        If vFild = "" Then GoTo Exit_ParseBookingQueries
        If vExtraCondition <> "" Then
            ' " AND 1 AND " marks where the expressions end, so the condition can be split off
            ' again after ParseFields has rewritten the whole text.
            vFild = vFild & " AND 1 AND (" & vExtraCondition & ")"
        End If
        Dim pAccParams As ISAFParams
        ' ParseFields receives the text as SelectQuery. Afterwards this method uses its returned
        ' text and the From and Where entries it leaves in the same params object.
        pAccParams = mSAFConnect.Parent.newISAFParams
        ParamsValue(pAccParams, "SelectQuery") = vFild
        ' When the booking source is the body object, that object parses the text. Otherwise the
        ' object named by the LinkObject of the body field called vSource does. Option Compare
        ' Text makes this comparison ignore case.
        If vSource = UCase(vBodyObject) Then
            vFild = VObject.Execute("ParseFields", pAccParams, 0)
        Else
            Dim VSAFObject As ISAFObject
            VSAFObject = mSAFConnect.Parent.NewObject((VObject.Fields.Item(vSource).LinkObject))
            vFild = VSAFObject.Execute("ParseFields", pAccParams, 0)
            VSAFObject = Nothing
        End If
        vFrom = ParamsValue(pAccParams, "From")
        vWhere = ParamsValue(pAccParams, "Where")
        pAccParams = Nothing
        ' Cuts the marker back out. For " AND a AND 1 AND (c)", InStr finds "AND 1 AND" at 8. Mid
        ' from 13 gives " AND (c)", ready to append to the WHERE clause, and the first 6
        ' characters, " AND a", remain as the expressions.
        If vExtraCondition <> "" Then
            vF = InStr(vFild, "AND 1 AND", CompareMethod.Text)
            vExtraCondition = Mid(vFild, vF + 5)
            vFild = Mid(vFild, 1, vF - 2)
        End If
        ' Splitting on "AND " (ignoring case) leaves element 0 as the text before the first AND,
        ' normally a blank, which is why the select loop starts at 1. The Where text splits into
        ' join conditions and the From text into "table alias" items.
        Dim vArrFilds() As String = Split(vFild, "AND ", , CompareMethod.Text)
        Dim vArrFroms() As String = Split(vWhere, "AND ", , CompareMethod.Text)
        Dim vArrFrom() As String = Split(vFrom, ",", , CompareMethod.Text)

        ' The INSERT reads rows A of the booking source joined to BTBooking by document ID. The
        ' UPDATE names D for the body document and, for other sources, R for the source row
        ' matched to BTBR.DocRowID.
        If vSource = UCase(vBodyObject) Then
            vFrom = "BTBooking BTB INNER JOIN " & vBodyObject & " A ON A.ID=BTB.IDDoc"
            ' vSesFrom may already hold ", GDocument SD" from the voucher case, and these tables
            ' are appended after it. Both pieces begin with a separator, so they continue the
            ' UPDATE's FROM list and WHERE clause directly.
            vSesFrom = vSesFrom & ", " & vBodyObject & " D"
            vSesWhere = vSesWhere & " AND D.ID=BTBR.DocRowID"
        Else
            If vSource = "GDTAX" Then
                vFrom = "BTBooking BTB INNER JOIN GDTax A ON A.IDGDocument=BTB.IDDoc"
                vSesFrom = vSesFrom & ", " & vBodyObject & " D, GDTax R"
                vSesWhere = vSesWhere & " AND D.ID=R.IDGDocument AND R.ID=BTBR.DocRowID"
            ElseIf vSource = "DDSTOREDROW" Then
                vFrom = "BTBooking BTB INNER JOIN DDStoreDRow A ON A.IDGDocument=BTB.IDDoc"
                vSesFrom = vSesFrom & ", " & vBodyObject & " D, DDStoreDRow R"
                vSesWhere = vSesWhere & " AND D.ID=R.IDGDocument AND R.ID=BTBR.DocRowID"
            ElseIf vSource = "DOCDDSDROW" Then
                vFrom = "BTBooking BTB INNER JOIN DDStoreDRow A ON A.IDDoc=BTB.IDDoc"
                vSesFrom = vSesFrom & ", " & vBodyObject & " D, DDStoreDRow R"
                vSesWhere = vSesWhere & " AND D.ID=R.IDDoc AND R.ID=BTBR.DocRowID"
            ElseIf Left(vSource, 3) = "DOC" Then
                vFrom = "BTBooking BTB INNER JOIN " & vBodyObject & "Row A ON A.IDDoc=BTB.IDDoc"
                vSesFrom = vSesFrom & ", " & vBodyObject & " D, " & vBodyObject & "Row R"
                vSesWhere = vSesWhere & " AND D.ID=R.IDDoc AND R.ID=BTBR.DocRowID"
            ElseIf vSource = "CADOCROW" Then
                vFrom = "BTBooking BTB INNER JOIN CADocRow A ON A.IDCADocument=BTB.IDDoc"
                vSesFrom = vSesFrom & ", " & vBodyObject & " D, CADocRow R"
                vSesWhere = vSesWhere & " AND D.ID=R.IDCADocument AND R.ID=BTBR.DocRowID"
            ElseIf vSource = "VDVoucherAddEntry" Then
                vFrom = "BTBooking BTB INNER JOIN VDVoucherAddEntry A ON A.ID" & vBodyObject & "=BTB.IDDoc"
                vSesFrom = vSesFrom & ", " & vBodyObject & " D, VDVoucherAddEntry R"
                vSesWhere = vSesWhere & " AND D.ID=R.ID" & vBodyObject & " AND R.ID=BTBR.DocRowID"
            ElseIf vSource = "WDocumentRow" Then
                vFrom = "BTBooking BTB INNER JOIN " & vSource & " A ON A.IDWDocument=BTB.IDDoc"
                vSesFrom = vSesFrom & ", " & vBodyObject & " D, " & vSource & " R"
                vSesWhere = vSesWhere & " AND D.ID=R.IDWDocument AND R.ID=BTBR.DocRowID"
            Else
                vFrom = "BTBooking BTB INNER JOIN " & vBodyObject & "Row A ON A.ID" & vBodyObject & "=BTB.IDDoc"
                vSesFrom = vSesFrom & ", " & vBodyObject & " D, " & vBodyObject & "Row R"
                vSesWhere = vSesWhere & " AND R.ID=BTBR.DocRowID AND D.ID=R.ID" & vBodyObject
            End If
        End If
        ' Builds the SELECT list in the same order as vSel. Items containing FORMAT( have their
        ' single quotes turned into double-quote characters; other items keep theirs. All
        ' remaining single quotes are doubled when the statement is stored.
        For j = 1 To UBound(vArrFilds)
            If InStr(1, vArrFilds(j), "FORMAT(", CompareMethod.Text) > 0 Then
                vArrFilds(j) = Replace(vArrFilds(j), "'", """", , , CompareMethod.Text)
            End If
            vSelect = vSelect & ", " & vArrFilds(j)
        Next j
        ' Adds a LEFT JOIN for each table that ParseFields reported. The alias is the single
        ' character before the first dot of a condition, and the matching From item is the first
        ' one containing a blank followed by that character. Condition "G.ID=A.IDG" with From "Tbl
        ' G, Oth H" gives vRef " G", found at position 4 of "Tbl G", so " LEFT JOIN Tbl G ON
        ' G.ID=A.IDG" is appended.
        For j = 0 To UBound(vArrFroms)
            Dim vJoined As Boolean = False
            vF = InStr(1, vArrFroms(j), ".", CompareMethod.Text)
            ' A condition without a dot keeps vRef from the previous condition.
            If vF > 0 Then
                vRef = " " & Mid(vArrFroms(j), vF - 1, 1)
            End If
            For i = 0 To UBound(vArrFrom)
                vPos = InStr(1, vArrFrom(i), vRef, CompareMethod.Text)
                If vPos > 0 Then
                    ' A From item already present anywhere in vFrom is not joined again, so each
                    ' table is joined once, on the first condition that names it.
                    If InStr(1, vFrom, vArrFrom(i), CompareMethod.Text) = 0 Then
                        vFrom = vFrom & vbCrLf & " LEFT JOIN " & Left(vArrFrom(i), vPos - 1) & vRef & " ON " & Trim(vArrFroms(j))
                        vJoined = True
                    End If
                    Exit For
                End If
            Next i
            ' When the first alias gave no new join, for instance because its table is already in
            ' vFrom, the alias before the condition's second dot is tried the same way.
            If Not vJoined Then
                If vF > 0 Then
                    vRef = " " & Mid(vArrFroms(j), InStr(vF + 1, vArrFroms(j), ".", CompareMethod.Text) - 1, 1)
                End If
                For i = 0 To UBound(vArrFrom)
                    vPos = InStr(1, vArrFrom(i), vRef, CompareMethod.Text)
                    If vPos > 0 Then
                        If InStr(1, vFrom, vArrFrom(i), CompareMethod.Text) = 0 Then
                            vFrom = vFrom & vbCrLf & " LEFT JOIN " & Left(vArrFrom(i), vPos - 1) & vRef & " ON " & Trim(vArrFroms(j))
                        End If
                        Exit For
                    End If
                Next i
            End If
        Next j
        ' "FALSE " becomes "0 " in both the select list and the condition, ignoring case.
        vSelect = Replace(vSelect, "FALSE ", "0 ", , , CompareMethod.Text)
        vExtraCondition = Replace(vExtraCondition, "FALSE ", "0 ", , , CompareMethod.Text)
        ' The INSERT starts with four fixed columns: booking ID, this record's ID, its Name as a
        ' Unicode literal with quotes doubled, and the source row ID. vSel and vSelect both begin
        ' with ", ", so they continue those lists, and vExtraCondition begins with " AND ". Only
        ' bookings with SessionID 0 and this record's document type are read.
        vStartSes = "INSERT INTO BTBookingRow (IDBTBooking, IDBRAccInf, BookType, DocRowID" & vbCrLf & vSel & _
            ")" & vbCrLf & "SELECT BTB.ID, " & vBRAccInf.Field("ID") & ", N'" & Replace(vBRAccInf.Field("Name"), "'", "''") & "', A.ID" & vbCrLf & vSelect & vbCrLf & "FROM " & _
            vFrom & vbCrLf & "WHERE BTB.SessionID=0 AND BTB.IDGRDocType=" & vDocType & vbCrLf & vExtraCondition
        ' The UPDATE is built only when some A_ or ID field produced an assignment; otherwise
        ' SQL_update is stored as an empty string. Mid(vField, 3) drops the leading ", ". The
        ' statement refers to the table variable @tmpDefaultAccounts, so it can only run in a
        ' batch that declares it with the OL columns used.
        If Len(vField) > 0 Then
            vSesCondition = "UPDATE BTBR" & vbCrLf & "SET " & Trim(Mid(vField, 3)) & vbCrLf & "FROM BTBookingRow BTBR, BTBooking BTB" & vSesFrom & ", @tmpDefaultAccounts TDA" & vbCrLf & _
            "WHERE D.ID=BTB.IDDoc AND BTB.ID=BTBR.IDBTBooking AND BTB.SessionID=0 AND BTBR.IDBRAccInf=" & vBRAccInf.Field("ID") & " AND BTB.IDGRDocType=" & vDocType & vbCrLf & vSesWhere
        End If
        ' Both texts are stored in a single statement as Unicode literals with every single quote
        ' doubled, so the two columns are always written together.
        mSAFConnect.ExecuteSQL("update BRAccInf" & vbCrLf & "set SQL_insert=N'" & Replace(vStartSes, "'", "''") & "'" & vbCrLf & _
                               vbTab & ", SQL_update=N'" & Replace(vSesCondition, "'", "''") & "'" & vbCrLf & "where ID=" & vRecID, SQLExecuteEnum.SQLExecuteNoRecords)
        vBRAccInf = Nothing
' The normal end and the error landing both continue to the cleanup, which ignores further errors
' while it releases the objects.
Exit_ParseBookingQueries:
        GoTo Clean_ParseBookingQueries
        Resume
Clean_ParseBookingQueries:
        On Error Resume Next
        VObject = Nothing
        vBRAccInf = Nothing
        VObjectName = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Regenerates the stored SQL after a save. It passes only the ID on to ParseBookingQueries, in
    ''' a new params object, so the caller's params object is not handed on. The result is Nothing.
    ''' </summary>
    Function AfterUpdate(ByRef pParams As ISAFParams)
        ' set parameters
        Dim vPars As ISAFParams
        vPars = mSAFConnect.Parent.newISAFParams
        ParamsValue(vPars, "ID", 1) = ParamsValue(pParams, "ID", 1)
        ParseBookingQueries(vPars)
        vPars = Nothing
    End Function

    ''' <summary>
    ''' Entry point for named commands. When no params are passed, a new set is made and a non-zero
    ''' pID is stored as its single ID, which satisfies ParseBookingQueries' one-ID rule. Select
    ''' Case follows Option Compare Text, so names match regardless of case. Unlisted names go to
    ''' the inner object with those params and a pID of 0.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", 1) = pID
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "CheckExtraCondition"
                Return CheckExtraCondition(params)
            Case "ParseBookingQueries"
                Return ParseBookingQueries(params)
        End Select
        Return mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Defines the inner object's field list and base query. It is called only when the inner
    ''' object is created in the SAFConnect setter. Clear runs first, so the list holds exactly the
    ''' definitions below.
    ''' </summary>
    Private Sub InitFields()
        Dim vfl As ISAFFields
        vfl = mData.Fields
        With vfl
            .Clear()
            Dim vfld As ISAFField
            ' Primary key, required, with an ascending index. It matches the Clustered and Primary
            ' entries returned by Attributes(SAFAttributeCreateParams).
            vfld = vfl.NewField
            With vfld
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributePrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .IndexType = IndexTypeEnum.SAFIndexAscending
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' SQL_UPDATE and SQL_INSERT receive the statements written by ParseBookingQueries.
                .Name = "SQL_UPDATE"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "SQL_INSERT"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' The text that OnDelete, IsValid and CheckExtraCondition test for a leading SAF.
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' The S_ memo fields match none of the name patterns ParseBookingQueries acts on
                ' (R_, A_, ID and EXTRACONDITION), so they take no part in the generated SQL.
                .Name = "S_QUANTITY"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "S_D_ACCOUNT"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "S_C_ACCOUNT"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "S_AMOUNTREF"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "S_AMOUNTBASE"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "S_AMOUNT"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' When true, ParseBookingQueries negates the R_AMOUNT, R_AMOUNTBASE and
                ' R_AMOUNTREF expressions.
                .Name = "REVERSEAMOUNTS"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' The R_ fields hold expressions of up to 127 characters. Each fills the
                ' BTBookingRow column of the same name, with ID in front for register, article,
                ' tax, worker and account fields. All except the account pair can be switched off
                ' per user through AccRegister options.
                .Name = "R_WORKER"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_QUANTITY"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_GRTAX"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_GRARTICLE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_GBREGISTER5"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_GBREGISTER4"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_GBREGISTER3"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_GBREGISTER2"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_GBREGISTER1"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_GRPROJECT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_GRDEPARTMENT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_GRCOMPANY"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_GAREGISTER5"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_GAREGISTER4"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_GAREGISTER3"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_GAREGISTER2"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_GAREGISTER1"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_D_DRSTORE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' R_D_ACCOUNT and R_C_ACCOUNT are never filtered by the AccRegister options.
                .Name = "R_D_ACCOUNT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_GRPROJECT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_GRDEPARTMENT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_GRCOMPANY"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_GAREGISTER5"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_GAREGISTER4"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_GAREGISTER3"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_GAREGISTER2"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_GAREGISTER1"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_DRSTORE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_C_ACCOUNT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_AMOUNTREF"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_AMOUNTBASE"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "R_AMOUNT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "NAME_ENG"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "NAME"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' Up to 255 characters of filter. ParseBookingQueries appends it to the INSERT's
                ' WHERE clause, and CheckExtraCondition tests it before changes.
                .Name = "EXTRACONDITION"
                .FType = SAFDataType.SAFChar
                .Size = 255
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' Either the document type's own SAFType, or the name of one of its fields whose
                ' LinkObject is the object booked from.
                .Name = "BOOKINGOBJECT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' A_D_ACCOUNT and A_C_ACCOUNT are document field references from which the UPDATE
                ' fills IDD_ACCOUNT and IDC_ACCOUNT.
                .Name = "A_D_ACCOUNT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "A_C_ACCOUNT"
                .FType = SAFDataType.SAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserModified) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeComputed) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' Required, indexed descending here and named in the I_BRAccInf_IDGRDOCTYPE index
                ' of the create parameters.
                .Name = "IDGRDOCTYPE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
                .IndexType = IndexTypeEnum.SAFIndexDescending
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' The IDD_, IDC_, IDGB and similar long fields hold SAFOptionList IDs. A non-zero
                ' value becomes an @tmpDefaultAccounts fallback in the UPDATE through its OL<id>
                ' column.
                .Name = "IDD_GAREGISTER1"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_GAREGISTER1"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_GAREGISTER2"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_GAREGISTER2"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_GAREGISTER3"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_GAREGISTER3"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_GAREGISTER4"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_GAREGISTER4"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_GAREGISTER5"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_GAREGISTER5"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_DRSTORE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_DRSTORE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_GRDEPARTMENT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_GRDEPARTMENT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_GRPROJECT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_GRPROJECT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_GRCOMPANY"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_GRCOMPANY"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDC_ACCOUNT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDD_ACCOUNT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDWORKER"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDGRTAX"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFAttributeUserCanAdd) = True
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                ' Link fields are skipped by both loops in ParseBookingQueries. This one uses the
                ' query "ID=<?>", and its link property pairs the target's ID with this record's
                ' IDGRDOCTYPE.
                .Name = "GRDOCTYPE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "GRDOCTYPE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCTYPE"
                End With
            End With
            vfl.Add(vfld)

            vfld = vfl.NewField
            With vfld
                ' Each register, store, department, project, company and account link points at
                ' SAFOPTIONLIST in the same way, through the ID field of the same name.
                .Name = "D_GAREGISTER1"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER1"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_GAREGISTER1"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER1"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_GAREGISTER2"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER2"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_GAREGISTER2"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER2"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_GAREGISTER3"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER3"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_GAREGISTER3"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER3"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_GAREGISTER4"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER4"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_GAREGISTER4"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER4"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_GAREGISTER5"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER5"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_GAREGISTER5"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER5"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "GBREGISTER1"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "GBREGISTER2"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "GBREGISTER3"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "GBREGISTER4"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "GBREGISTER5"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_DRSTORE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_DRSTORE"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_DRSTORE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_DRSTORE"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_GRDEPARTMENT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GRDEPARTMENT"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_GRDEPARTMENT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GRDEPARTMENT"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_GRPROJECT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GRPROJECT"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_GRPROJECT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GRPROJECT"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_GRCOMPANY"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GRCOMPANY"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_GRCOMPANY"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GRCOMPANY"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "C_ACCOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_ACCOUNT"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "D_ACCOUNT"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_ACCOUNT"
                End With
            End With
            vfl.Add(vfld)

            vfld = vfl.NewField
            With vfld
                .Name = "WORKER"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "GRTAX"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            vfl.Add(vfld)
            vfld = vfl.NewField
            With vfld
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFOPTIONLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkAttributeValidate
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            vfl.Add(vfld)
        End With
        mData.Query = "SELECT * FROM BRACCINF"
    End Sub

    ''' <summary>
    ''' Fixed type name reported for this object, independent of the inner object.
    ''' </summary>
    Private ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Get
            Return "BRAccInf"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew

    End Function
    ''' <summary>
    ''' OnUpdate runs before the inner save.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        OnUpdate()
        Return mData.Update
    End Function
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function
    ''' <summary>
    ''' OnDelete may raise before the inner Delete runs, in which case nothing is deleted.
    ''' </summary>
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        OnDelete()
        Return mData.Delete
    End Function
    ''' <summary>
    ''' This and the navigation, count, requery, find and structure members below forward unchanged
    ''' to the inner object.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDown) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Routes through Field, so both assignment forms share the dotted-name handling.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Strings are reference types, so IsReference alone would send them down the object
            ' branch. The TypeOf test keeps strings with plain values.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name such as "X.Y" sets field Y of the object held in field X: ix is
                ' the dot position, Left gives X and Mid gives Y. The inner object's bookmarks
                ' attribute is switched on first. Only the first dot splits the name, so "X.Y.Z"
                ' passes "Y.Z" on to the sub-object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFAttributeBookmarks, True)
                    Dim ix As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim sFields As ISAFObject
                    sFields = mData.Field(Left(pIndex, ix - 1))
                    sFields.Field(Mid(pIndex, ix + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    ''' <summary>
    ''' Routes through Attributes, so both assignment forms use the same reference test.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Six attributes are answered here; every other index is read from the inner object.
            Select Case index
                ' Index definitions used when the table is created: clustered primary key on ID
                ' and a secondary index on IDGRDOCTYPE.
                Case ISAFObjectAttributeEnum.SAFAttributeCreateParams
                    Dim Params As ISAFParams
                    Params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(Params, "Clustered") = "ID"
                    ParamsValue(Params, "Primary") = "ID"
                    ParamsValue(Params, "I_BRAccInf_IDGRDOCTYPE", "Field_1") = "IDGRDOCTYPE"
                    Return Params
                Case ISAFObjectAttributeEnum.SAFAttributeDetailSAFTypes
                    ' vDetail(0, 2) is one row of three values: the detail type BTBookingRow, its
                    ' column IDBRACCINF that refers to this record, and False.
                    Dim vDetail(0, 2) As Object
                    vDetail(0, 0) = "BTBookingRow"
                    vDetail(0, 1) = "IDBRACCINF"
                    vDetail(0, 2) = False
                    Return vDetail
                Case ISAFObjectAttributeEnum.SAFAttributeErrorDescription
                    Return mErrorDescription
                ' CanChange and CanDelete are reported False for every record, independent of the
                ' SAF-index checks.
                Case ISAFObjectAttributeEnum.SAFAttributeCanChange
                    Return False
                Case ISAFObjectAttributeEnum.SAFAttributeCanDelete
                    Return False
                Case ISAFObjectAttributeEnum.SAFAttributeAdditionalCommands
                    Return 62
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' The same IsReference rule as the Field setter decides between object and value
            ' assignment.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The connection is stored on every set, but the inner object is created only on the
            ' first. It is obtained from the connection, given this wrapper as Parent and the same
            ' connection, and then InitFields defines its fields. A later set replaces only
            ' mSAFConnect, and the inner object keeps the connection it was given first.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property
#End Region
End Class
