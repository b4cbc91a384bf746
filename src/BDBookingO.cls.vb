' Defines a COM-visible business object for one booking document type, built as a thin wrapper
' around an inner generic ISAFObject (mData) that the connection supplies. Setting SAFConnect
' first creates that inner object and gives it its field schema, links and queries through
' InitFields, so it must be set before any other member is used. Most ISAFObject members only
' forward to mData. Update, Delete, AddNew, IsValid and Attributes add document-specific steps: a
' GDocument validation call, a generated DocGUID, a block on deleting certified records, REFTYPE
' stamping, the captured last error and fixed attribute answers. Execute sends three command names
' to methods here and every other name to mData; CreateReceiptD builds a receipt document from
' this record's rows and tracks the link in GDocRel rows keyed by a random session number.
Option Compare Text
Option Explicit On

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
''' <summary>
''' These COM attributes expose the class under its ProgId with ISAFObject as the default interface
''' and no generated class interface. COM clients therefore reach only the ISAFObject members, which
''' are all declared Private here and can be called only through that interface. The Public command
''' methods are not on a COM class interface; callers reach them through Execute by name.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("BDBookingO_NET.BDBookingO")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class BDBookingO
    Implements ISAFObject


    ''' <summary>
    ''' Connection object assigned through the SAFConnect property. Almost every method goes through
    ''' it to reach the server (Parent), run SQL, take locks, read options and write logs, so it
    ''' must be set before any other call.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect

    'Fields & Properties
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned only by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the inner object's last error text, copied by IsValid when validation fails.
    ''' Attributes(safObjLastError) returns it. It starts empty and is only overwritten, never
    ''' reset.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs before the inner delete (see Delete). Raising here aborts Delete before mData.Delete
    ''' runs, so a certified record is never removed through this object. The raised error reaches
    ''' the caller of Delete.
    ''' </summary>
    Private Sub OnDelete()
        With Me
            ' A truthy ISCertified value on the current record blocks the delete. Any other value
            ' lets Delete continue to mData.Delete.
            If mData("ISCertified") Then
                ' Clearing first ensures that the Source and Description set below are the only
                ' error details carried by the Raise.
                Err.Clear()
                Err.Source = "SAFServer"
                Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault)
                ' Raise is given only a number, so it uses the Source and Description already set
                ' on the Err object. The message is the server's translation of
                ' Err_DeleteCertifiedDoc in the system language.
                Err.Raise(-2147220892)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Called by AddNew after mData.AddNew, so the value lands on the newly added record. The
    ''' string matches what SAFType returns for this class.
    ''' </summary>
    Private Sub OnAddNew()
        mData("REFTYPE") = "BDBookingO"
    End Sub

    'Data
    Private Function Update() As Boolean Implements ISAFObject.Update
        ' Before saving, an empty Description2 on a modified record is replaced with a single
        ' space. An unmodified record is left untouched.
        With mData
            If .Attributes(ISAFObjectAttributeEnum.safObjIsModified) Then
                If CStr(.Field("Description2")) = "" Then .let_Field("Description2", " ")
            End If
        End With
        ' A GDocument object runs the shared document-level "DocUpdate" check. It receives the
        ' inner data object (mData, not Me) under the "DocObj" key of a fresh params set.
        Dim oDoc As ISAFObject
        oDoc = mSAFConnect.Parent.NewObject("GDocument")
        Dim Params As ISAFParams
        Params = mSAFConnect.Parent.newISAFParams
        ParamsValue(Params, "DocObj") = mData
        ' A False result from DocUpdate rejects the save. Pending edits are discarded, the inner
        ' object is marked invalid and the method returns False. The DocGUID assignment and the
        ' real mData.Update below are both skipped, so a rejected record never gets a GUID.
        If Not CBool(oDoc.Execute("DocUpdate", Params, 0)) Then
            Call CancelUpdate()
            ' After this flag is set, IsValid on this object reads False and copies the inner last
            ' error into mErrorDescription.
            mData.let_Attributes(ISAFObjectAttributeEnum.safObjIsValid, False)
            Update = False
            Exit Function
        End If
        ' A GUID is assigned only while the field is empty, so an existing record keeps its GUID
        ' on every later save. Guid.ToString() uses the default 36-character hyphenated form.
        If CStr(mData("DocGUID")) = "" Then
            mData.let_Field("DocGUID", System.Guid.NewGuid().ToString())
        End If
        ' The method's final result is whatever the inner object's save returns.
        Update = mData.Update
    End Function

    '---------------------------------------------------------------------------------
    'AfterUpdate
    '---------------------------------------------------------------------------------

    Public Function AfterUpdate(ByRef params As ISAFParams)
        ' Used first for the "DocObj" value taken from params, then for the GDocument object that
        ' performs the after-update work.
        Dim doc As ISAFObject
        ' Any error raised while reading "DocObj" is ignored, so a missing or unusable entry just
        ' leaves doc as Nothing.
        On Error Resume Next
        doc = ParamsValue(params, "DocObj")
        On Error GoTo 0
        ' With no DocObj supplied, one is built for GDocument. It is a new add-mode object of this
        ' type, initialised with the filter "ID=" plus the numeric value of params ID "1". Val
        ' reads a leading number, so "42" gives "ID=42" and non-numeric text gives "ID=0".
        If doc Is Nothing Then
            ParamsValue(params, "DocObj") = _
            mSAFConnect.Parent.InitObject(Me.SAFType, "", "ID=" & CStr(Val(ParamsValue(params, "ID", "1"))), "", SAFRecordSetType.safAddNew)
        End If

        ' The GDocument's own AfterUpdate receives the same params, now holding DocObj, and its
        ' result is the value returned here. With no declared return type, the function returns
        ' Object.
        doc = mSAFConnect.Parent.NewObject("GDocument")
        AfterUpdate = doc.Execute("AfterUpdate", params, 0)
    End Function


    '---------------------------------------------------------------------------------
    'CreateBQClosingRelation
    '---------------------------------------------------------------------------------

    Public Function CreateBQClosingRelation(ByRef pParams As ISAFParams)
        ' Creates closing-relation rows for the booking whose ID is in params ID "1", then reruns
        ' the after-update cost step. The params object is shared and changed along the way, so
        ' the caller sees the added entries.
        Dim doc As ISAFObject
        Dim docExist As ISAFObject

        'Init UI StringManager
        UIStrings.gSAFLanguage = mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.safSrvSysLanguage)
        ' Strings are loaded only after the language is set from the server's system language, so
        ' the question shown below appears in that language. Reversing these two lines would load
        ' the previous language.
        Call UIStrings.LoadSAFStrings()

        'Control if CallBack
        If pParams.Exists("CallBack") Then
            ' The existing-rows question is asked only when a callback is supplied. Without one,
            ' the check is skipped and creation always goes ahead.
            Dim cb As ISAFCallback
            cb = ParamsValue(pParams, "CallBack")

            'Check if rows exist already
            docExist = mSAFConnect.Parent.InitObject("SELECT TOP 1 ID FROM BDBookingORow WHERE IDBDBookingO = " & CStr(Val(ParamsValue(pParams, "ID", "1"))), "", "", "", SAFRecordSetType.safReadOnly)
            ' The query returns at most one BDBookingORow row, so EOF is False whenever rows
            ' already exist for this ID. The user is then asked whether to go on; the default
            ' button is the second one, No.
            If Not docExist.EOF Then
                If cb.MsgBox(1001, UIStrings.SStr(UIStrings.safStrings.str_QRowsExist), SAFMsgBoxStyle.safMsgYesNo + SAFMsgBoxStyle.safMsgQuestion + SAFMsgBoxStyle.safMsgDefaultButton2, "", "", 0) = SAFMsgBoxResult.safMsgResultNo Then
                    ' Answering No leaves without creating anything. The function then returns
                    ' Nothing, not True. Any other answer falls through to creation.
                    Exit Function
                End If
            End If
        End If

        'Create BQClosingRelation
        doc = mSAFConnect.Parent.NewObject("BQClosingRelation")
        ' BQClosingRelation's "MakeQuery" gets the same params, including the ID and any callback.
        ' Its return value is not checked.
        doc.Execute("MakeQuery", pParams, 0)

        'Update Costs
        doc = mSAFConnect.Parent.NewObject("BDBookingO")
        ' NoCostUpdate is added to the shared params before a fresh BDBookingO runs "AfterUpdate".
        ' That call goes through this class's Execute and AfterUpdate into GDocument. If params
        ' carries no DocObj, AfterUpdate builds one from the ID.
        ParamsValue(pParams, "NoCostUpdate") = True
        doc.Execute("AfterUpdate", pParams, 0)
        ' ReturnID echoes the source ID back to the caller through params.
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")

        ' True is returned whenever creation ran, whatever MakeQuery or AfterUpdate reported.
        Return True
    End Function


    '---------------------------------------------------------------------------------
    'CreateReceiptD
    '---------------------------------------------------------------------------------

    Public Function CreateReceiptD(ByRef pParams As ISAFParams)
        ' Shortcut to the connection's server. Declared Nothing, it is set right after error
        ' handling is armed.
        Dim server As ISAFServer = Nothing
        Dim Description As String = ""
        Dim cb As ISAFCallback = Nothing
        Dim rs As ISAFObject
        Dim rsDoc As ISAFObject
        Dim rsChk As ISAFObject
        Dim GRDocType As Integer
        Dim GRDocSeries As Integer
        ' Holds the source booking ID read from params ID "1". Despite the name it is an ID, not
        ' an object, and every query wraps it in CStr(Val(...)).
        Dim BDBookingO As Object
        Dim dUser As Integer
        Dim idPartner As Integer
        Dim idDRStore As Integer
        ' Set only when the lock request fails. The cleanup block then appends the "document
        ' locked" message.
        Dim bLock As Boolean
        Dim parLock As ISAFParams
        ' Random number that tags this run's GDocRel rows so the cleanup statements touch only
        ' this run's rows.
        Dim SessionID As Integer
        Dim idGDoc As Integer
        ' Set True only after every step has run to the end. At lEnd, False with no message yet
        ' yields the generic Err_CreateDoc text.
        Dim lDocError As Boolean

        'Init return value
        CreateReceiptD = Nothing
        ' From here on, any runtime error jumps to lEnd. That block unlocks, shows any message and
        ' still returns True.
        On Error GoTo lEnd
        server = mSAFConnect.Parent
        'Init CallBack
        If pParams.Exists("CallBack") Then
            ' An optional callback drives progress notifications and message boxes; when it is
            ' absent, the run stays silent.
            cb = ParamsValue(pParams, "CallBack")
        End If
        'Notify Open
        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyOpen, "", 8)
        End If

        'Retrieve Doctype for CreateReceiptD
        rs = server.InitObject("SELECT ID FROM GRDocType WHERE SAFIndex=N'SAFLSMK'", "", "", "", SAFRecordSetType.safReadOnly)
        ' GRDocType stays 0 when no document type has that SAFIndex. The check below turns that 0
        ' into an error.
        If Not rs.EOF Then
            GRDocType = rs("ID")
        End If
        ' The document series is looked up the same way and is also left at 0 when missing.
        rs = server.InitObject("SELECT ID FROM GRDocSeries WHERE SAFIndex=N'SAFLSMK'", "", "", "", SAFRecordSetType.safReadOnly)
        If Not rs.EOF Then
            GRDocSeries = rs("ID")
        End If
        ' Document type is tested before series, so at most one of the two "missing" messages is
        ' built. Each is prefixed with the translated "PDReceiptD" label. Both paths jump to lEnd
        ' before anything is locked or written.
        If (GRDocType = 0) Then
            Description = server.Translate("PDReceiptD", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault) & " - " & _
            server.Translate("Err_DocTypeMissing", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault)
            GoTo lEnd
        ElseIf (GRDocSeries = 0) Then
            Description = server.Translate("PDReceiptD", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault) & " - " & _
            server.Translate("Err_DocSeriesMissing", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault)
            GoTo lEnd
        End If

        'get the index of the record to create and init the record set to the record
        If ParamsCount(pParams, "ID") = 1 Then
            ' Exactly one ID entry is required. Zero or several IDs skip the rest.
            BDBookingO = ParamsValue(pParams, "ID", "1")
        Else
            ' On the rejected-ID path the progress window is closed and the function exits without
            ' passing through lEnd. No message is shown, nothing is unlocked, and the return value
            ' stays Nothing.
            If Not cb Is Nothing Then cb.Notify(1001, enuSAFNotifies.safNotifyClose, "", Nothing)
            Exit Function
        End If

        'Get current User
        dUser = mSAFConnect.UserID
        'Get DRStore for current user
        idDRStore = mSAFConnect.GetUserOption(dUser, "PDReceiptD", "DRStore", 0, False)
        'Get Owner GRCompany for current database by calling function GetOption
        idPartner = mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)

        'Check Attribut for enabled
        If Not CBool(server.Attributes(37)) And Not CBool(server.Attributes(SAFServerAttributeEnum.safSrvTradeAgency)) Then
            ' This message is used when neither server attribute 37 nor safSrvTradeAgency is set.
            ' If either is set, the run continues.
            Description = mSAFConnect.Parent.Translate("Mes_NotEnabled", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault)
            GoTo lEnd
        End If

        ' Counts GDocRel rows that name this booking as the previous document. A successful run
        ' keeps its own row, so a second conversion of the same booking stops here with
        ' Err_ExistsLinkedDoc.
        rs = server.InitObject("SELECT COUNT(*) AS C FROM GDocRel WHERE IDPrevDoc=" & CStr(Val(BDBookingO)), "", "", "", SAFRecordSetType.safReadOnly)
        'Control if exsists already linked document
        If CInt(rs("c")) <> 0 Then
            Description = mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault)
            GoTo lEnd
        End If

        'Generate random SessionID starting with 9
        Randomize()
        ' Rnd returns a value in [0,1), so Int(99999*Rnd()+1) lies between 1 and 99999. Format
        ' pads it to five digits behind a leading "9". For example Rnd 0.00004 gives
        ' Int(4.99996)=4, then "900004", stored as 900004, so every session number falls between
        ' 900001 and 999999.
        SessionID = "9" & Format(Int(99999 * Rnd() + 1), "00000")
        ' The lock request names this booking's ID under SAFType "GDocument".
        parLock = server.newISAFParams()
        ParamsValue(parLock, "ID", "1") = BDBookingO
        ParamsValue(parLock, "SAFType") = "GDocument"
        ' A failed lock sets bLock and jumps to cleanup without writing anything. On success, a
        ' GDocRel row is inserted with this session, the source ID and both document names. Its
        ' IDNextDoc stays empty until the receipt exists.
        If Not CBool(mSAFConnect.Execute("Lock", parLock)) Then
            bLock = True
            GoTo lEnd
        Else
            mSAFConnect.ExecuteSQL("INSERT INTO GDocRel (SessionID, IDPrevDoc, PrevDocName, NextDocName) VALUES (" &
                                    SessionID & ", " & CStr(Val(BDBookingO)) & ", 'BDBookingO', 'PDReceiptD')", SQLExecuteEnum.safSQLExecNoLog)
        End If

        If Not cb Is Nothing Then
            ' Progress ticks are sent only when a callback exists. The same guard precedes every
            ' Notify call below.
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
        End If


        'Create Document
        'Retrieve Source Document Information
        rs = server.InitObject("SELECT SourceDocNo, IDWorker, DocDate, (SELECT IDEREmployee FROM SAFUser WHERE ID=" & dUser & ") AS IDEREmployee FROM BDBookingO WHERE ID=" & CStr(Val(BDBookingO)), "", "", "", SAFRecordSetType.safReadOnly)

        ' The source query reads SourceDocNo, IDWorker and DocDate from BDBookingO, plus the
        ' current user's IDEREmployee through a subquery on SAFUser.
        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
        End If
        ' If the booking row is not found, the run goes to lEnd with no message and lDocError
        ' False, so the user sees the generic Err_CreateDoc text.
        If rs.EOF Then
            GoTo lEnd
        Else
            ' The filter "0=1" matches no rows, giving an empty PDReceiptD set that is ready for
            ' the single AddNew that follows.
            rsDoc = server.InitObject("PDReceiptD", "", "0=1", "", SAFRecordSetType.safAddNew)
            rsDoc.AddNew()
            With rsDoc
                ' Logging is switched off while the header is built and switched back on both on
                ' the validation-failure path and on the normal path below.
                .Execute("DisableLogging", Nothing, 0)
                .Field("DocDate") = rs("DocDate")
                ' The deal date is copied from the same source DocDate as the document date.
                .Field("DealDate") = rs("DocDate")
                ' The owner company from the "Owner"/"GRCompany" option fills both the partner and
                ' the company field.
                .Field("IDPartner") = idPartner
                .Field("IDGRCompany") = idPartner
                .Field("IDGRDocType") = GRDocType
                .Field("IDGRDocSeries") = GRDocSeries
                ' The store comes from the user's "PDReceiptD"/"DRStore" option, read with a
                ' default of 0.
                .Field("IDDRStore") = idDRStore
                .Field("IDWorker") = rs("IDWorker")
                .Field("IDEREmployee") = rs("IDEREmployee")
                .Field("SourceDocNo") = rs("SourceDocNo")
                ' Saving assigns the new document's ID, which is read below once validity is
                ' confirmed.
                .Update()

                ' On an invalid save, the message joins Err_CreateDoc and the object's last error
                ' on a new line. The delete then removes this session's GDocRel rows with an empty
                ' end. At this point that is the row inserted at lock time, because its IDNextDoc
                ' was never filled.
                If Not .IsValid Then
                    Description = server.Translate("Err_CreateDoc", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault) & vbNewLine & CStr(.Attributes(ISAFObjectAttributeEnum.safObjLastError))
                    mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE (IDPrevDoc IS NULL OR IDNextDoc IS NULL) AND SessionID=" & SessionID, SQLExecuteEnum.safSQLExecNormal)
                    .Execute("EnableLogging", Nothing, 0)
                    GoTo lEnd
                End If
                ' This ID is the link target for GDocRel and the parent of the rows copied next.
                idGDoc = .Field("ID")
                .Execute("EnableLogging", Nothing, 0)
            End With
        End If

        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
        End If

        ' Fills IDNextDoc on this session's relation row for this booking, which completes the
        ' previous-to-next link.
        mSAFConnect.ExecuteSQL("UPDATE REL SET IDNextDoc=" & idGDoc & " FROM GDocRel REL WHERE REL.IDPrevDoc=" & CStr(Val(BDBookingO)) & " AND REL.SessionID=" & SessionID, SQLExecuteEnum.safSQLExecNoLog)


        ' After this tick, one INSERT...SELECT copies every BDBookingORow of the booking into
        ' DDStoreDRow. IDGDocument and IDDoc both get the new document ID, the receiver store
        ' comes from the row's IDD_DRStore, and ArticleType and Name come from GRArticle. The
        ' inner join drops any row whose article is not found.
        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
        End If

        'Create DDStoreDRow
        mSAFConnect.ExecuteSQL("INSERT INTO DDStoreDRow (IDGDocument, IDDoc, IDReceiverStore, IDGRArticle, Amount, ArticleType, Name) " &
                "SELECT " & idGDoc & ", " & idGDoc & ", " &
                "R.IDD_DRStore, " &
                "R.IDGRArticle, R.Amount, A.ArticleType, A.Name " &
                "FROM BDBookingORow R " &
                "INNER JOIN GRArticle A ON A.ID=R.IDGRArticle WHERE R.IDBDBookingO=" & CStr(Val(BDBookingO)), SQLExecuteEnum.safSQLExecNoLog
        )
        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
        End If

        'If REceiverStore is not set by the user
        rsChk = server.InitObject("SELECT TOP 1 A.ID FROM DDStoreDRow A WHERE A.IDDoc=" & idGDoc & " AND A.IDReceiverStore IS NULL AND A.CompletionType=N'' AND A.ArticleType<>N'S'", "", "", "", SAFRecordSetType.safReadOnly)
        ' Any copied row without a receiver store, with empty CompletionType and with ArticleType
        ' other than 'S', makes the run delete the new GDocument and set the store-missing
        ' message. The run then carries on, so that message is shown at the end. The next
        ' statement also deletes the document when no DDStoreDRow row points to it, for example
        ' when the booking had no rows.
        If Not rsChk.EOF Then
            mSAFConnect.ExecuteSQL("DELETE A FROM GDocument A WHERE A.ID=" & idGDoc, SQLExecuteEnum.safSQLExecNormal)
            Description = server.Translate("Mes_ShipmentError", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault) & " - " & _
            server.Translate("Err_StoreIDMissing", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault)
        End If
        'delete created document without rows
        mSAFConnect.ExecuteSQL("DELETE A FROM GDocument A WHERE A.ID=" & idGDoc & " AND NOT EXISTS (SELECT * FROM DDStoreDRow R WHERE A.ID=R.IDDoc)", SQLExecuteEnum.safSQLExecNoLog)
        ' Two progress ticks follow each other here with no step in between.
        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
        End If

        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
        End If
        'create ID for Reloading the created document
        With rsDoc
            ' rsDoc still holds the record added above, so this block runs on every path that
            ' reaches it.
            If Not .EOF Then
                ' parLock is reused as a fresh params set that carries the new document's ID and
                ' the IsCreated flag to the receipt's own AfterUpdate.
                parLock = server.newISAFParams
                ParamsValue(parLock, "ID", "1") = idGDoc
                ParamsValue(parLock, "IsCreated") = True
                .Execute("AfterUpdate", parLock, 0)
                ' A transfer log entry is written only when GetAudit returns 8, the same value
                ' passed as its last argument.
                If mSAFConnect.GetAudit(0, "Document", "PDReceiptD", 0, 8) = 8 Then
                    ' The last argument is the document date as an OLE Automation day number
                    ' passed through CInt, which rounds. A midnight date gives a whole number and
                    ' keeps its day; a time after noon rounds up to the next day's number.
                    mSAFConnect.WriteLog(LogActionEnum.safLogActTransfer, "PDReceiptD", rsDoc("ID"), "PDReceiptD Created/Updated (from: BDBookingO)", rsDoc("SourceDocNo"), CInt(CDate(rsDoc("DocDate")).ToOADate()))
                End If
                ' TargetID returns the new receipt's ID to the caller through the shared params.
                ParamsValue(pParams, "TargetID", "1") = .Field("ID")
            End If
        End With
        'Notify Finish
        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
        End If

        ' ReturnID echoes the source ID, as CreateBQClosingRelation does.
        ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")
        ' Removes any half-filled relation rows from this session. The update then sets the
        ' session tag on the remaining rows to 0, so later runs find them only through IDPrevDoc
        ' and IDNextDoc.
        mSAFConnect.ExecuteSQL("DELETE FROM GDocRel WHERE (IDPrevDoc IS NULL OR IDNextDoc IS NULL) AND SessionID=" & SessionID, SQLExecuteEnum.safSQLExecNormal)
        mSAFConnect.ExecuteSQL("UPDATE GDocRel SET SessionID=0 WHERE SessionID=" & SessionID, SQLExecuteEnum.safSQLExecNoLog)
        ' Reached only after every step above, so the cleanup block does not add the generic error
        ' text.
        lDocError = True
' Shared exit for success, validation stops and runtime errors.
lEnd:
        ' Errors during cleanup are ignored, so unlocking and reporting always run to the end.
        On Error Resume Next
        ' The unlock request names only the user ID (IDSAFUser), not the booking ID. It runs on
        ' every path through this label, including paths that stopped before any lock was taken.
        parLock = server.newISAFParams
        ParamsValue(parLock, "IDSAFUser") = dUser
        mSAFConnect.Execute("UnLock", parLock)
        ' The locked message is appended to any text already built.
        If bLock Then Description = Description & server.Translate("Err_DocumentLocked", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault)
        ' A run that did not finish and built no message of its own still shows a generic creation
        ' error.
        If Not lDocError And Description = "" Then
            Description = server.Translate("Err_CreateDoc", SAFLanguageEnum.safSysLanguage, SAFLanguageEnum.safLanguageDefault)
        End If
        ' With a callback, a final tick is sent, any message is shown with an OK button, and the
        ' progress window is closed.
        If Not cb Is Nothing Then
            cb.Notify(1001, enuSAFNotifies.safNotifyIncrementOperation, "", Nothing)
            If Description <> "" Then
                cb.MsgBox(1001, Description, SAFMsgBoxStyle.safMsgOKOnly, "", "", 0)
            End If
            cb.Notify(1001, enuSAFNotifies.safNotifyClose, "", Nothing)
        End If
        ' True is returned on every path that reaches lEnd, success or not. The outcome shows only
        ' in the message and in the TargetID entry.
        CreateReceiptD = True
    End Function

    '---------------------------------------------------------------------------------
    'ISAFObject Interface *** Delegation ***                                         *
    '---------------------------------------------------------------------------------


#Region "ISAFObject Implementation"

    ''' <summary>
    ''' When no params are passed, a fresh set is created and pID, if non-zero, becomes ID "1". When
    ''' params are passed, pID is ignored.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Under Option Compare Text, the name match ignores case, so "createreceiptd" also reaches
        ' CreateReceiptD.
        Select Case name
            Case "AfterUpdate"
                Execute = AfterUpdate(params)
            Case "CreateBQClosingRelation"
                Execute = CreateBQClosingRelation(params)

            Case "CreateReceiptD"
                Execute = CreateReceiptD(params)

            Case Else
                ' Any other command goes to the inner object with pID 0, because an ID has already
                ' been placed in params when needed.
                Execute = mData.Execute(name, params, 0)

        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's whole schema. It is called once from the SAFConnect setter right
    ''' after mData is created. Each field is made with newField, configured inside a With block and
    ''' added; the order of the Add calls is the field order.
    ''' </summary>
    Private Sub InitFields()
        Dim field As ISAFField
        With mData.Fields
            ' Clearing first discards any fields the inner object had, so only the definitions
            ' below remain.
            .Clear()
            field = .newField
            With field
                ' Integer record key, marked read-only.
                .Name = "ID"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' String field of up to 512 characters.
                .Name = "FILESOURCE"
                .FType = SAFDataType.safString
                .Size = 512
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' Update fills this field with a single space when it is empty on a modified
                ' record.
                .Name = "DESCRIPTION2"
                .FType = SAFDataType.safText
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' Boolean field with no further attributes besides the length flag.
                .Name = "CLOSINGENTRY"
                .FType = SAFDataType.safBoolean
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' SYS_FLAGS and TS are both marked primary-key and read-only.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.safInteger
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "TS"
                .FType = SAFDataType.safDateTime
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' TOTALAMOUNT, TAXAMOUNT and APPROXDIFFERENCE each come in three money variants
                ' (plain, BASE, REF), all read-only.
                .Name = "TOTALAMOUNT"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "TOTALAMOUNTBASE"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "TOTALAMOUNTREF"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "TAXAMOUNT"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "TAXAMOUNTBASE"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "TAXAMOUNTREF"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' Not nullable, up to 127 characters, and part of the primary index.
                ' CreateReceiptD copies this value into the receipt.
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.safString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFldNotNullable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                ' REXCHANGERATEREF and REXCHANGERATE are float fields flagged primary-key and
                ' read-only, unlike EXCHANGERATEREF and EXCHANGERATE further down, which carry
                ' only the length and read-only flags.
                .Name = "REXCHANGERATEREF"
                .FType = SAFDataType.safFloat
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "REXCHANGERATE"
                .FType = SAFDataType.safFloat
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "REFERENCENO"
                .FType = SAFDataType.safString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "PROMPTDATE"
                .FType = SAFDataType.safDateTime
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "PENALTYPERCENT"
                .FType = SAFDataType.safCurrency
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "ISCHANGED"
                .FType = SAFDataType.safBoolean
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' Marked required. OnDelete reads this flag to refuse deleting a certified record.
                .Name = "ISCERTIFIED"
                .Attributes(ISAFFieldAttributeEnum.safFldRequired) = True
                .FType = SAFDataType.safBoolean
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "ISAPPROXIMATED"
                .FType = SAFDataType.safBoolean
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GROSS_NET"
                .FType = SAFDataType.safBoolean
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "EXTERNALID"
                .FType = SAFDataType.safString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safFldNotNullable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "EXPLANATION"
                .FType = SAFDataType.safText
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "EXCHANGERATEREF"
                .FType = SAFDataType.safFloat
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "EXCHANGERATE"
                .FType = SAFDataType.safFloat
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' DOCSTATE and DEALSTATE hold one character; BOOKSTATE below holds two.
                .Name = "DOCSTATE"
                .FType = SAFDataType.safString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DOCNO"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DOCNAME"
                .FType = SAFDataType.safString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                ' GUID field that Update fills once, when it is empty.
                .Name = "DOCGUID"
                .FType = SAFTypeLibNET.SAFDataType.safGUID
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                ' DOCDATE and DEALDATE are both in the primary index. CreateReceiptD sets both
                ' receipt dates from this DOCDATE.
                .Name = "DOCDATE"
                .FType = SAFDataType.safDateTime
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DESCRIPTION"
                .FType = SAFDataType.safText
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DEALSTATE"
                .FType = SAFDataType.safString
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DEALDATE"
                .FType = SAFDataType.safDateTime
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                ' The only field here with a default value, "N".
                .Name = "BOOKSTATE"
                .FType = SAFDataType.safString
                .Size = 2
                .DefaultValue = "N"
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "APPROXDIFFERENCE"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "APPROXDIFFERENCEBASE"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "APPROXDIFFERENCEREF"
                .FType = SAFDataType.safMoney
                .Attributes(ISAFFieldAttributeEnum.safFldLength) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' Link key to a source GDocument, used by SOURCEDOC below and targeted by the
                ' BDBOOKINGORDER link of other bookings.
                .Name = "IDSOURCEDOC"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .IndexType = IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                ' Key of the GDocument row behind this record, with the clustered index. The
                ' safObjMembers attribute names IDREF as both the clustered and the primary
                ' member, and the refresh query joins on it.
                .Name = "IDREF"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .IndexType = IndexTypeEnum.safClusteredIndex
            End With
            .Add(field)
            field = .newField
            With field
                ' Eager collection link to GDOCUMENT. The query placeholder and LinkProperty pair
                ' the GDOCUMENT ID with this record's IDREF.
                .Name = "GDOCUMENT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldLink) = True
                .LinkAttributes = LinkAttributeEnum.safLnkCollection + LinkAttributeEnum.safLnkFetchStandard + LinkAttributeEnum.safLnkFetchEager
                .LinkQuery = "ID=<?>"
                .LinkObject = "GDOCUMENT"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDREF"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' Eager one-to-many collection of booking rows matched by IDBDBOOKINGO against
                ' IDREF. These are the rows that CreateBQClosingRelation checks for and that
                ' CreateReceiptD copies.
                .Name = "BDBOOKINGOROW"
                .FType = SAFDataType.safObject
                .LinkObject = "BDBOOKINGOROW"
                .LinkAttributes = LinkAttributeEnum.safLnkCollection + LinkAttributeEnum.safLnk1Many + LinkAttributeEnum.safLnkFetchEager
                .LinkQuery = "IDBDBOOKINGO=<?>"
                With .LinkProperty
                    .Name = "IDBDBOOKINGO"
                    .Value = "IDREF"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' Single linked GDOCUMENT fetched as a sub-object through IDSOURCEDOC.
                .Name = "SOURCEDOC"
                .FType = SAFDataType.safObject
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSOURCEDOC"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' From here to IDBRACCOUNT, the ID columns are longs flagged primary-key,
                ' searchable and read-only. Each is paired with an object field further down that
                ' fetches the referenced record.
                .Name = "IDPARTNERBACC"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDOWNERBACC"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGRDOCSERIES"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGRDOCTYPE"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' Five GA and five GB register keys, each matched by a GAREGISTERn or GBREGISTERn
                ' sub-object link below.
                .Name = "IDGAREGISTER1"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGAREGISTER2"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGAREGISTER3"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGAREGISTER4"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGAREGISTER5"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' IDDRSTORE has its own store link, DRSTORE. The receipt's store comes from a user
                ' option instead.
                .Name = "IDDRSTORE"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGRDEPARTMENT"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGRPROJECT"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGRTAX"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDSAFUSER"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDOWNER"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDPARTNER"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGRCOMPANY"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDWORKER"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDGDCONTRACT"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDSAFFILE"
                .FType = SAFTypeLibNET.SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.safLong
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .IndexType = IndexTypeEnum.safPrimaryIndex
            End With
            .Add(field)
            field = .newField
            With field
                ' Holds the type name stamped by OnAddNew, so 30 characters covers "BDBookingO".
                .Name = "REFTYPE"
                .FType = SAFDataType.safString
                .Size = 30
                .Attributes(ISAFFieldAttributeEnum.safFldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.safFldSearchable) = True
                .IndexType = IndexTypeEnum.safPrimaryIndex
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
            End With
            .Add(field)
            field = .newField
            With field
                ' One-to-many link to voucher rows whose IDSOURCEDOC equals this record's ID; it
                ' uses ID, not IDREF, as the key.
                .Name = "SOURCEDOCVDVROW"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "VDVOUCHERROW"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' PARTNERBACC and OWNERBACC both load GRBANKACCOUNT records, one through each
                ' bank-account key.
                .Name = "PARTNERBACC"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPARTNERBACC"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "OWNERBACC"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRBANKACCOUNT"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDOWNERBACC"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GRDOCSERIES"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCSERIES"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GRDOCTYPE"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRDOCTYPE"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCTYPE"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' Comments linked by IDGDOCUMENT to this record's ID.
                .Name = "GRCOMMENT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRCOMMENT"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many + LinkAttributeEnum.safLnkCollection
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' GDocRel rows where this record is the previous document. These are the same rows
                ' CreateReceiptD counts before creating a receipt.
                .Name = "PREVDOCREL"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many + LinkAttributeEnum.safLnkCollection
                .LinkQuery = "IDPREVDOC=<?>"
                With .LinkProperty
                    .Name = "IDPREVDOC"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' GDocRel rows where this record is the next document.
                .Name = "NEXTDOCREL"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GDOCREL"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many + LinkAttributeEnum.safLnkCollection
                .LinkQuery = "IDNEXTDOC=<?>"
                With .LinkProperty
                    .Name = "IDNEXTDOC"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GDTAX"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GDTAX"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many + LinkAttributeEnum.safLnkCollection
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' Journal entries from BBOOKING, matched by IDDOC.
                .Name = "JOURNALENTRY"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "BBOOKING"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchStandard + LinkAttributeEnum.safLnkCollection
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GAREGISTER1"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER1"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GAREGISTER2"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER2"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GAREGISTER3"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER3"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GAREGISTER4"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER4"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GAREGISTER5"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGAREGISTER5"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GBREGISTER1"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GBREGISTER2"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GBREGISTER3"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GBREGISTER4"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GBREGISTER5"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DRSTORE"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDRSTORE"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GRDEPARTMENT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDEPARTMENT"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GRPROJECT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPROJECT"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GRTAX"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GRCURRENCY"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "SAFUSER"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "SAFUSER"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' OWNER, PARTNER and GRCOMPANY all load GRCOMPANY records, each through its own
                ' key field.
                .Name = "OWNER"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDOWNER"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "PARTNER"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPARTNER"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GRCOMPANY"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCOMPANY"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' WORKER and EREMPLOYEE both load EREMPLOYEE records, through IDWORKER and
                ' IDEREMPLOYEE respectively.
                .Name = "WORKER"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' Other BDBOOKINGO records whose IDSOURCEDOC is this record's ID. This matches row
                ' 7 of the descendant links, the one flagged as a child.
                .Name = "BDBOOKINGORDER"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "BDBOOKINGO"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' Bookings from BTBOOKING linked by IDDOC.
                .Name = "TJOURNALENTRY"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "BTBOOKING"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many + LinkAttributeEnum.safLnkCollection
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' SAFBTRANSACTION rows are reachable two ways, through IDSOURCEDOC here and
                ' through IDGDOCUMENT in the next field.
                .Name = "SOURCEDOCSAFBT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many
                .LinkQuery = "IDSOURCEDOC=<?>"
                With .LinkProperty
                    .Name = "IDSOURCEDOC"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "SAFBTRANSACTION"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "SAFBTRANSACTION"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "GDCONTRACT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GDCONTRACT"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGDCONTRACT"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' DDSTOREDROW is linked twice: eagerly through IDGDOCUMENT here and through IDDOC
                ' in DOCDDSDROW.
                .Name = "DDSTOREDROW"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many + LinkAttributeEnum.safLnkCollection + LinkAttributeEnum.safLnkFetchEager
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DOCDDSDROW"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "DDSTOREDROW"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many
                .LinkQuery = "IDDOC=<?>"
                With .LinkProperty
                    .Name = "IDDOC"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "SAFFILE"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "SAFFILE"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFFILE"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "SAFNOTEROW"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "SAFNOTEROW"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many
                .LinkQuery = "IDGDOCUMENT=<?>"
                With .LinkProperty
                    .Name = "IDGDOCUMENT"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' DOC1DRAFT and DOC2DRAFT find GDDRAFT rows through IDCREATEDDOC1 and
                ' IDCREATEDDOC2 respectively.
                .Name = "DOC1DRAFT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many
                .LinkQuery = "IDCREATEDDOC1=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC1"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                .Name = "DOC2DRAFT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "GDDRAFT"
                .LinkAttributes = LinkAttributeEnum.safLnk1Many
                .LinkQuery = "IDCREATEDDOC2=<?>"
                With .LinkProperty
                    .Name = "IDCREATEDDOC2"
                    .Value = "ID"
                End With
            End With
            .Add(field)
            field = .newField
            With field
                ' Last field definition; the three query settings below follow the schema.
                .Name = "BRACCOUNT"
                .FType = SAFDataType.safObject
                .Attributes(ISAFFieldAttributeEnum.safFldReadOnly) = True
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.safLnkFetchSubObject
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(field)
        End With
        ' The initial select names L_BDBOOKINGO. The refresh select joins it to GDOCUMENT on
        ' IDREF, and the general query reads the BDBOOKINGO table.
        mData.Attributes(ISAFObjectAttributeEnum.safObjInitialSelect) = "L_BDBOOKINGO"
        mData.Attributes(ISAFObjectAttributeEnum.safObjRefreshSelect) = "SELECT * FROM L_BDBOOKINGO INNER JOIN GDOCUMENT ON L_BDBOOKINGO.IDREF = GDOCUMENT.ID"
        mData.Query = "SELECT * FROM BDBOOKINGO"

    End Sub


    ''' <summary>
    ''' The same constant is used by AfterUpdate to build a DocObj and by OnAddNew for REFTYPE.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "BDBookingO"
        End Get
    End Property
    ''' <summary>
    ''' Initialisation is fully handled by the inner object.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    ''' <summary>
    ''' The inner AddNew runs first so that OnAddNew writes REFTYPE onto the new record. The result
    ''' is the inner call's result, set before OnAddNew runs.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
        OnAddNew()
    End Function
    ''' <summary>
    ''' Also used by Update to discard edits after a failed DocUpdate check.
    ''' </summary>
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function
    ''' <summary>
    ''' If OnDelete raises for a certified record, mData.Delete never runs and the error goes to the
    ''' caller.
    ''' </summary>
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        OnDelete()
        Delete = mData.Delete
    End Function
    ''' <summary>
    ''' Move and the record navigation members below forward their arguments unchanged and return
    ''' the inner result.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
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
    ''' <summary>
    ''' Row count comes straight from the inner object.
    ''' </summary>
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags pass through with their defaults: memberQuery True, deep and localQuery
    ''' False.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    ''' <summary>
    ''' An omitted direction arrives as Nothing, which becomes the enum's zero value.
    ''' </summary>
    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function
    ''' <summary>
    ''' A structure change goes to the inner object and bypasses InitFields.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property
    ''' <summary>
    ''' The default rows value of -1 is passed on unchanged.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
#End Region

    ''' <summary>
    ''' Returns the inner collection that InitFields filled.
    ''' </summary>
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so that dotted names and object values get the same
    ''' handling.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter passes the name through unchanged; only the setter splits dotted names.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            'Call Object Get Property
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned through the property setter.
            ' Strings and other plain values go through let_Field or the sub-object path.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                'Process default property
                mData.Field(pIndex) = value
            Else
                ' A dotted name sets a field on a linked sub-object. It is split at the first dot:
                ' for "PARTNER.NAME", p=8, Left gives "PARTNER" and Mid gives "NAME". Any later
                ' dots stay in the inner name.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    'Set SubObject Property
                    mData.let_Attributes(ISAFObjectAttributeEnum.safObjAutoFetch, True)
                    Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim Obj As ISAFObject = mData.Field(Left(pIndex, p - 1))
                    Obj.Field(Mid(pIndex, p + 1)) = value
                Else
                    ' Names without a dot are set directly on the inner object.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query all read and write the inner object's values.
    ''' </summary>
    Private Property Order() As String Implements ISAFObject.Order
        Set(ByVal vOrder As String)
            mData.Order = vOrder
        End Set
        Get
            Return mData.Order
        End Get
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Set(ByVal vFilter As String)
            mData.Filter = vFilter
        End Set
        Get
            Return mData.Filter
        End Get
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Set(ByVal vQuery As String)
            mData.Query() = vQuery
        End Set
        Get
            Return mData.Query
        End Get
    End Property

    ''' <summary>
    ''' BOF and EOF report the inner object's position.
    ''' </summary>
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            'Call Object Get Property
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            'Call Object Get Property
            EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' When the inner object is invalid, its last error is copied into mErrorDescription and Exit
    ''' Property returns the False already assigned. Both later returns give True, so the result
    ''' always matches the inner validity.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            'Call Object Get Property
            IsValid = mData.IsValid
            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.safObjLastError)
                Exit Property
            End If
            If mData.EOF Then Return True
            Return IsValid
        End Get
    End Property

    ''' <summary>
    ''' Bookmark reads and writes pass straight to the inner object.
    ''' </summary>
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            'Call Object Get Property
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            'Call Object Set Property
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes setter so that object and plain values are told apart the same
    ''' way.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers six attribute indexes itself (members, descendant links, last error,
    ''' read-only, complete TS search, transaction type). All others are read from the inner object.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            'Call Object Get Property 
            Select Case index


                ' A fresh params set is built on each read. It names an index on IDSOURCEDOC and
                ' names IDREF as both clustered and primary, matching the IndexType settings in
                ' InitFields.
                Case ISAFObjectAttributeEnum.safObjMembers
                    Dim paramsMembers As ISAFParams
                    paramsMembers = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(paramsMembers, "I_BDBookingO_IDSOURCEDOC", "Field_1") = "IDSOURCEDOC"
                    ParamsValue(paramsMembers, "Clustered") = "IDREF"
                    ParamsValue(paramsMembers, "Primary") = "IDREF"
                    Return paramsMembers


                ' A 36-by-3 table (upper bounds 35 and 2). Each row gives a related type, the link
                ' field in it that points here, and an IsChild flag. Only rows 1, 7 and 27 are
                ' True. Some types appear more than once with different link fields, for example
                ' GDocRel through IDPREVDOC and IDNEXTDOC. A new entry needs the first bound
                ' raised.
                Case ISAFObjectAttributeEnum.safObjDescendantLinks
                    Dim down(,) As Object
                    down = New Object(35, 2) {}
                    down(0, 0) = "BDBookingORow"
                    down(0, 1) = "IDBDBOOKINGO"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(0, 2) = False
                    down(1, 0) = "VDVoucherRow"
                    down(1, 1) = "IDSOURCEDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(1, 2) = True
                    down(2, 0) = "GRComment"
                    down(2, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(2, 2) = False
                    down(3, 0) = "GDocRel"
                    down(3, 1) = "IDPREVDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(3, 2) = False
                    down(4, 0) = "GDocRel"
                    down(4, 1) = "IDNEXTDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(4, 2) = False
                    down(5, 0) = "GDTax"
                    down(5, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(5, 2) = False
                    down(6, 0) = "BBooking"
                    down(6, 1) = "IDDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(6, 2) = False
                    down(7, 0) = "BDBookingO"
                    down(7, 1) = "IDSOURCEDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(7, 2) = True
                    down(8, 0) = "BTBooking"
                    down(8, 1) = "IDDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(8, 2) = False
                    down(9, 0) = "BPBookingRow"
                    down(9, 1) = "IDDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(9, 2) = False
                    down(10, 0) = "BPDaybookRow"
                    down(10, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(10, 2) = False
                    down(11, 0) = "VPBalanceVoucher"
                    down(11, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(11, 2) = False
                    down(12, 0) = "VPBalanceDoc"
                    down(12, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(12, 2) = False
                    down(13, 0) = "VPIBalanceRow"
                    down(13, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(13, 2) = False
                    down(14, 0) = "VPIBalanceDoc"
                    down(14, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(14, 2) = False
                    down(15, 0) = "VPIBalanceDoc"
                    down(15, 1) = "IDSOURCEDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(15, 2) = False
                    down(16, 0) = "VPIBalanceDoc"
                    down(16, 1) = "IDSDINVOICE"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(16, 2) = False
                    down(17, 0) = "VPIMadeOutVoucher"
                    down(17, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(17, 2) = False
                    down(18, 0) = "VPIMadeOutDoc"
                    down(18, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(18, 2) = False
                    down(19, 0) = "VPIMadeOutPenalty"
                    down(19, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(19, 2) = False
                    down(20, 0) = "VPFlowRow"
                    down(20, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(20, 2) = False
                    down(21, 0) = "VPFlowDoc"
                    down(21, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(21, 2) = False
                    down(22, 0) = "VPSettlVoucher"
                    down(22, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(22, 2) = False
                    down(23, 0) = "VPSettlDoc"
                    down(23, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(23, 2) = False
                    down(24, 0) = "SAFBTransaction"
                    down(24, 1) = "IDSOURCEDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(24, 2) = False
                    down(25, 0) = "SAFBTransaction"
                    down(25, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(25, 2) = False
                    down(26, 0) = "VPTelebankRow"
                    down(26, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(26, 2) = False
                    down(27, 0) = "DOPosition"
                    down(27, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(27, 2) = True
                    down(28, 0) = "DDStoreDRow"
                    down(28, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(28, 2) = False
                    down(29, 0) = "DDStoreDRow"
                    down(29, 1) = "IDDOC"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(29, 2) = False
                    down(30, 0) = "SAFNoteRow"
                    down(30, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(30, 2) = False
                    down(31, 0) = "SAFNote"
                    down(31, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(31, 2) = False
                    down(32, 0) = "GDDraft"
                    down(32, 1) = "IDCREATEDDOC1"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(32, 2) = False
                    down(33, 0) = "GDDraft"
                    down(33, 1) = "IDCREATEDDOC2"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(33, 2) = False
                    down(34, 0) = "BPGLedgerRow"
                    down(34, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(34, 2) = False
                    down(35, 0) = "VPIKMDInf"
                    down(35, 1) = "IDGDOCUMENT"  '0-Name of child subobject, 1-Link field Name, 2-IsChild
                    down(35, 2) = False
                    Return down

                ' Returns the text captured by IsValid, not the inner object's own attribute.
                Case ISAFObjectAttributeEnum.safObjLastError
                    Return mErrorDescription

                ' The read-only flag is always reported as False, whatever the inner object holds.
                Case ISAFObjectAttributeEnum.safObjIsReadOnly
                    'Call Object Get Property
                    Return False

                Case ISAFObjectAttributeEnum.safObjCompleteTSSearch
                    Return False

                ' A fixed value of 94 is returned for the transaction type.
                Case ISAFObjectAttributeEnum.safObjTransactionType
                    Return 94

                ' Every other attribute is read from the inner object.
                Case Else
                    Return mData.Attributes(index)

            End Select
        End Get
        Set(ByVal value As Object)
            ' Every index is forwarded on write. Object references other than strings are assigned
            ' through the property setter, and all other values go through let_Attributes.
            Select Case index
                Case Else
                    If IsReference(value) AndAlso Not TypeOf value Is String Then
                        'Process default property
                        mData.Attributes(index) = value
                    Else
                        mData.let_Attributes(index, value)
                    End If
            End Select
        End Set

    End Property

    ''' <summary>
    ''' The tag is stored on the inner object.
    ''' </summary>
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            'Call Object Get Property
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            'Call Object Set Property
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates the inner object. It is taken from the connection, given
    ''' this object as its Parent and the connection, and then receives its schema through
    ''' InitFields. Later assignments replace only mSAFConnect; the existing inner object and its
    ''' fields stay as they are.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
        Get
            Return mSAFConnect
        End Get
    End Property

    ''' <summary>
    ''' Holds whatever parent the caller assigns. Unlike mData.Parent, which is set to Me, this
    ''' value is not used elsewhere in the class.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
        Get
            Return mParent
        End Get
    End Property

End Class
