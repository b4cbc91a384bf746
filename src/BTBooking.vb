' Wraps a generic data object as the COM-visible BTBooking type, a staging table of booking
' headers whose rows live in BTBookingRow, and adds two SQL-driven operations reached through
' Execute. The connection must be assigned first: that setter creates the inner object mData,
' points its Parent back here, and defines the field list and base query. After that, almost every
' interface member simply forwards to mData. CheckBTBooking marks each header of one session as OK
' or writes error text onto its rows, and SaveRecords then posts the OK headers of that session
' into BBooking and BBookingRow, so the check has to run before the save for a session. Option
' Compare Text makes the string comparisons on field names below case-insensitive.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
<ProgId("BTBooking_NET.BTBooking")>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Public Class BTBooking
	Implements ISAFObject
	''' <summary>
	''' Connection used for SQL, options, translations and transactions; it is set through the
	''' SAFConnect property, which must run before any other member is used.
	''' </summary>
	Dim mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that does the real storage and navigation; it is created once, on the first
	''' SAFConnect assignment.
	''' </summary>
	Dim mData As ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property; nothing here reads it.
	''' </summary>
	Dim mParent As ISAFObject
	''' <summary>
	''' Last validation error, filled by IsValid and returned by
	''' Attributes(isqlErrorDescriptionString).
	''' </summary>
	Dim mErrorDescription As String = ""

 ''' <summary>
 ''' Posts this session's OK staging headers and their summed rows into BBooking and BBookingRow,
 ''' then clears the staging data, marks the documents as booked and releases the new entries from
 ''' the session. Returns True once the commit has happened; any error before that rolls back and
 ''' returns False.
 ''' </summary>
 Public Function SaveRecords(ByRef Params As ISAFParams)
   Dim UserID As Integer
   Dim pSessionID As Integer
   Dim cb As ISAFCallback
   Dim FieldName As String
   Dim FieldType As SAFDataType
   Dim strSelect As String = ""
   Dim strInsFields As String = ""
   Dim afld As ISAFField
   Dim flds As ISAFFields
   Dim obj As ISAFObject
   Dim strWhere As String
   Dim strRow As String = ""
   Dim strXRow As String = ""
   On Error GoTo e_Err
   ' Every statement below is limited to this SessionID, so one call only touches the headers of
   ' its own session.
   pSessionID = ParamsValue(Params, "SessionID")
   If Params.Exists("CallBack") Then cb = ParamsValue(Params, "CallBack")
   ' The column list for the row insert comes from the fields of a BBookingRow object, so the SQL
   ' follows whatever fields that object defines rather than a fixed list.
   obj = mSAFConnect.Parent.NewObject("BBookingRow")
   flds = obj.Fields
   For Each afld In flds
     FieldName = UCase(afld.Name)
     FieldType = afld.FType
     ' Key, flag, session and U_ fields are left out, so only real data columns are copied;
     ' IDBBOOKING is filled separately from the new header's ID.
     If FieldType <> 1000 And FieldName <> "IDBBOOKING" And FieldName <> "ID" And FieldName <> "SYS_FLAGS" And FieldName <> "SESSIONID" And Left(FieldName, 2) <> "U_" Then
       ' ID columns become grouping keys and the other columns are summed. For example, fields
       ' IDD_ACCOUNT and AMOUNT give strSelect ", R.IDD_ACCOUNT, round(SUM(R.AMOUNT),2)", strXRow
       ' ", R.IDD_ACCOUNT" and strInsFields ", IDD_ACCOUNT, AMOUNT", so staging rows with the same
       ' accounts merge into one posted row.
       If Left(FieldName, 2) = "ID" Then
         strSelect = strSelect & ", R." & FieldName
         strRow = strRow & " AND (R." & FieldName & " IS NULL OR R." & FieldName & "=0)"
         strXRow = strXRow & ", R." & FieldName
       Else
         ' FieldName is upper case, but Option Compare Text makes this match "AMOUNT"; amount sums
         ' are rounded to two decimals, while other sums are not.
         If Left(FieldName, 6) = "Amount" Then
           strSelect = strSelect & ", round(SUM(R." & FieldName & "),2)"
         Else
           strSelect = strSelect & ", SUM(R." & FieldName & ")"
         End If
       End If
       ' Each part starts with ", ", which fits after the fixed first column IDBBooking and A.ID
       ' in the insert below.
       strInsFields = strInsFields & ", " & FieldName
     End If
   Next
   strRow = " AND NOT (" & Mid(strRow, 6) & ")"
   ' Only rows with at least one non-zero value are summed; because the test is on R, a header
   ' with no such row gets no BBookingRow at all.
   strWhere = "(R.Amount <> 0 OR R.AmountBase <> 0 OR R.AmountRef <> 0 OR R.Quantity <> 0)"
   UserID = mSAFConnect.UserID

   ' This runs after BeginTrans, so it is part of the transaction below. Entries with
   ' IsCertified other than 0 are kept.
   mSAFConnect.BeginTrans(SAFTransactionType.satNoLogSave)
   ' Uncertified entries that were posted earlier for any document in this session are removed, so
   ' posting a document again replaces its entries instead of doubling them.
   If Not SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BBooking WHERE BBooking.IsCertified=0 AND EXISTS(SELECT * FROM BTBooking X WHERE BBooking.IDDoc=X.IDDoc AND X.SessionID=" & pSessionID & ")") Then GoTo e_Err

   ' Only headers that CheckBTBooking marked OK are posted. BTBookingID keeps the staging ID so
   ' the row insert can join back to it, and SessionID tags the new headers so the later steps can
   ' find them.
   mSAFConnect.ExecuteSQL("INSERT INTO BBooking (DealDate, DocDate, Description, DocNo, SourceDocNo, IDGRDocType, IDDoc, IDGRCurrency, IDEREmployee, ClosingEntry, BTBookingID, SessionID) " & _
                           "SELECT A.DealDate, A.DocDate, A.Description, A.DocNo, A.SourceDocNo, A.IDGRDocType, A.IDDoc, A.IDGRCurrency, A.IDEREmployee, A.ClosingEntry, A.ID, " & pSessionID & _
                           " FROM BTBooking A " & _
                           " WHERE A.SessionID=" & pSessionID & " AND A.IsOK=1")

   ' Joins each new header back to its staging header through BTBookingID and groups that header's
   ' rows by A.ID plus the ID columns collected above.
   mSAFConnect.ExecuteSQL("INSERT INTO BBookingRow (IDBBooking" & strInsFields & ") " & _
                          "SELECT A.ID" & strSelect & " " & _
                          "FROM (BBooking A INNER JOIN BTBooking B ON B.ID=A.BTBookingID) LEFT JOIN BTBookingRow R ON B.ID=R.IDBTBooking " & _
                          "WHERE A.SessionID=" & pSessionID & " AND B.SessionID=" & pSessionID & " AND " & strWhere & " GROUP BY A.ID" & strXRow, SQLExecuteEnum.sxeNoRecordCount)
   mSAFConnect.CommitTrans(False)
   ' The cleanup below runs after the commit; if one of its SQLDelete calls fails, control jumps
   ' to e_Err, which sets the result back to False.
   SaveRecords = True

   ' AND binds tighter than OR, so this removes this session's OK headers and also the headers of
   ' other sessions that stage a document present in this session; this session's headers that are
   ' not OK remain for correction.
   If Not SAFServFunctions.SQLDelete(mSAFConnect, "DELETE A FROM BTBooking A WHERE A.SessionID=" & pSessionID & " AND A.IsOK=1 OR (A.SessionID<>" & pSessionID & " AND EXISTS (SELECT * FROM BTBooking X WHERE X.IDDoc=A.IDDoc AND X.SessionID = " & pSessionID & "))") Then GoTo e_Err
   ' Removes rows whose header no longer exists, which covers the rows of every header deleted
   ' just above.
   If Not SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BTBookingRow WHERE Not Exists (SELECT * FROM BTBooking X WHERE X.ID=BTBookingRow.IDBTBooking)") Then GoTo e_Err
   ' Matches documents through BBooking.SessionID, which still equals pSessionID here; it must run
   ' before the reset at the end.
   mSAFConnect.ExecuteSQL("UPDATE D SET IsChanged=False, BookState=N'OK' FROM GDocument D, BBooking B WHERE D.ID=B.IDDoc AND B.SessionID=" & pSessionID)
   ' The log entry is written only when the EnterDocLog option is on, and it also selects the new
   ' entries by their session tag.
   If mSAFConnect.GetOption(0, "General", "EnterDocLog", 0, False) Then mSAFConnect.ExecuteSQL("insert into SAFLog (TS,Action, Description, SAFType, RecID, Name, DocDate, IDSAFUser)" & vbCrLf & _
                   "select " & SQLDate(Now, True, True) & ", 2, N'Account entry', D.RefType, D.ID, D.SourceDocNo, D.DealDate, " & mSAFConnect.UserID & vbCrLf & _
                   "from BBooking B with (nolock) inner join GDocument D with (nolock) on D.ID=B.IDDoc" & vbCrLf & _
                   "where B.SessionID=" & pSessionID, SQLExecuteEnum.sxeNotLogSave Or SQLExecuteEnum.sxeNoRecordCount)

   ' Releases the posted entries from the session so later runs with the same SessionID do not
   ' treat them as new; it has to run after every step that selects by SessionID.
   mSAFConnect.ExecuteSQL("UPDATE BBooking SET SessionID=0 WHERE SessionID=" & pSessionID)

   Exit Function

e_Err:
   ' Resume Next keeps a failing rollback from raising a second error, so the function still
   ' returns False.
   On Error Resume Next
   mSAFConnect.Rollback()
   SaveRecords = False
 End Function

 ''' <summary>
 ''' Validates this session's staging data: it removes all-zero rows, sets IsOK on each header and,
 ''' for headers that fail, writes the reasons into BookingError on their non-zero rows. Codes
 ''' required by the debit or credit account are collected from BRAccount's REQ fields whose option
 ''' is switched on.
 ''' </summary>
 Public Function CheckBTBooking(ByRef Params As ISAFParams)
   Dim FieldName As String
   Dim strWhere As String = ""
   Dim afld As ISAFField
   Dim flds As ISAFFields
   Dim obj As ISAFObject
   Dim strResult As String = ""
   Dim strRes As String = ""
   Dim strUpd As String = ""
   Dim strXRes As String = ""
   Dim userID As Integer
   Dim pSessionID As Integer
   On Error GoTo EndCheck
   userID = mSAFConnect.UserID
   pSessionID = ParamsValue(Params, "SessionID")

   ' All-zero rows are dropped first, so they can neither block a header nor receive an error
   ' text.
   mSAFConnect.ExecuteSQL("DELETE FROM BTBookingRow WHERE EXISTS(SELECT * FROM BTBooking B WHERE B.ID=BTBookingRow.IDBTBooking AND B.SessionID=" & pSessionID & ") AND Amount=0 AND AmountBase=0 AND AmountRef=0 AND Quantity=0")

   ' Each REQ field of BRAccount is a Y/N flag saying that an account requires a code; the code
   ' name is the field name without "REQ".
   obj = mSAFConnect.Parent.NewObject("BRAccount")
   flds = obj.Fields
   For Each afld In flds
     FieldName = UCase(afld.Name)
     If afld.FType <> 1000 And Left(FieldName, 3) = "REQ" Then
       ' The option key is the name without "REQ"; when that option is off, the requirement is
       ' ignored and nothing is added for this field.
       If Not mSAFConnect.GetOption(userID, "AccRegister", Mid(FieldName, 4), 0, False) Then
       ElseIf FieldName = "REQGRARTICLE" Or FieldName = "REQGRTAX" Or FieldName = "REQWORKER" Or Left(FieldName, 13) = "REQGBREGISTER" Then
         ' These codes are stored in a single column per row, so the code is required when either
         ' account needs it. For REQWORKER this adds " OR ((DA.REQWORKER=N'Y' OR
         ' CA.REQWORKER=N'Y') AND R.IDWORKER IS NULL)".
         strWhere = strWhere & " OR ((DA." & FieldName & "=N'Y' OR CA." & FieldName & "=N'Y') AND R.ID" & Mid(FieldName, 4) & " IS NULL)"
         strResult = strResult & "(case when ((DA." & FieldName & "=N'Y' OR CA." & FieldName & "=N'Y') AND R.ID" & _
                     Mid(FieldName, 4) & " IS NULL) then '" & SQLText(mSAFConnect.Parent.Translate(Mid(FieldName, 4)) & _
                     mSAFConnect.Parent.Translate("Err_MustBeAssign")) & "   ' else '' end)+"
         ' Each CASE gives the translated code name and message followed by three spaces, or an
         ' empty string; the terms are joined with + so BookingError lists every missing item of a
         ' row in one text.
         strXRes = strXRes & "CASE WHEN ((DA." & FieldName & "=N'Y' OR CA." & FieldName & "=N'Y') AND R.ID" & _
                     Mid(FieldName, 4) & " IS NULL) THEN '" & SQLText(mSAFConnect.Parent.Translate(Mid(FieldName, 4)) & _
                     mSAFConnect.Parent.Translate("Err_MustBeAssign")) & "   ' ELSE '' END + "
         strUpd = strUpd & "," & Mid(FieldName, 4)
         strRes = strRes & "," & FieldName
       Else
         ' Other codes have separate debit and credit columns, each checked against its own
         ' account: for a field REQXYZ, DA.REQXYZ is checked against R.IDD_XYZ and CA.REQXYZ
         ' against R.IDC_XYZ.
         strWhere = strWhere & " OR ((DA." & FieldName & "=N'Y' AND R.IDD_" & Mid(FieldName, 4) & " IS NULL) OR (CA." & FieldName & "=N'Y' AND R.IDC_" & Mid(FieldName, 4) & " IS NULL))"
         strUpd = strUpd & "," & Mid(FieldName, 4)
         strRes = strRes & "," & FieldName
         strResult = strResult & "(case when (DA." & FieldName & "=N'Y' AND R.IDD_" & Mid(FieldName, 4) & " IS NULL) then '" & SQLText(mSAFConnect.Parent.Translate("D_" & Mid(FieldName, 4)) & mSAFConnect.Parent.Translate("Err_MustBeAssign")) & "   ' else '' end)+"
         strResult = strResult & "(case when (CA." & FieldName & "=N'Y' AND R.IDC_" & Mid(FieldName, 4) & " IS NULL) then '" & SQLText(mSAFConnect.Parent.Translate("C_" & Mid(FieldName, 4)) & mSAFConnect.Parent.Translate("Err_MustBeAssign")) & "   ' else '' end)+"

         strXRes = strXRes & "CASE WHEN (DA." & FieldName & "=N'Y' AND R.IDD_" & Mid(FieldName, 4) & " IS NULL) THEN '" & SQLText(mSAFConnect.Parent.Translate("D_" & Mid(FieldName, 4)) & mSAFConnect.Parent.Translate("Err_MustBeAssign")) & "   ' ELSE '' END + "
         strXRes = strXRes & "CASE WHEN (CA." & FieldName & "=N'Y' AND R.IDC_" & Mid(FieldName, 4) & " IS NULL) THEN '" & SQLText(mSAFConnect.Parent.Translate("C_" & Mid(FieldName, 4)) & mSAFConnect.Parent.Translate("Err_MustBeAssign")) & "   ' ELSE '' END + "
       End If
     End If
   Next
   strResult = strResult & "(case when (R.IDD_Account IS NULL OR R.IDC_Account IS NULL) then '" & SQLText(mSAFConnect.Parent.Translate("Err_DebitCreditMissing")) & "   ' else '' end)"
   ' This last term has no trailing +, so it closes the expression built by the loop; with no
   ' enabled requirement, it is the whole expression.
   strXRes = strXRes & "CASE WHEN (R.IDD_Account IS NULL OR R.IDC_Account IS NULL) THEN '" & SQLText(mSAFConnect.Parent.Translate("Err_DebitCreditMissing")) & "   ' ELSE '' END"
   Dim strWh As String = "(R.Amount <> 0 OR R.AmountBase <> 0 OR R.AmountRef <> 0 OR R.Quantity <> 0)"

   ' A header is OK only if it has at least one row, no non-zero row lacks a debit or credit
   ' account, and no non-zero row misses a code that its accounts require. Mid(..., 5) strips the
   ' leading " OR ". With no enabled requirement, the last test is left out. IsOK is cleared
   ' first, so a header that passed an earlier check is checked again.
   mSAFConnect.ExecuteSQL("UPDATE BTBooking SET IsOK = 0 WHERE SessionID=" & pSessionID)
   mSAFConnect.ExecuteSQL("UPDATE B SET IsOK = 1 FROM BTBooking B WHERE B.SessionID=" & pSessionID & " AND EXISTS (SELECT * FROM BTBookingRow R WHERE B.ID=R.IDBTBooking) AND NOT EXISTS (SELECT * FROM BTBookingRow R WHERE B.ID=R.IDBTBooking AND " & strWh & " AND (R.IDD_Account IS NULL OR R.IDC_Account IS NULL))" & If(Trim(strWhere) <> "", " AND NOT EXISTS (SELECT R.ID FROM BTBookingRow R, BRAccount DA, BRAccount CA WHERE B.ID=R.IDBTBooking AND " & strWh & " AND DA.ID=R.IDD_Account AND CA.ID=R.IDC_Account AND (" & Mid(strWhere, 5) & "))", ""))

   ' The LEFT JOINs keep rows that lack one or both accounts, so they still get the debit/credit
   ' message. Only rows of headers that failed are written.
   mSAFConnect.ExecuteSQL("UPDATE R SET R.BookingError=" & strXRes & _
                             " FROM ((BTBookingRow R INNER JOIN BTBooking B ON B.ID=R.IDBTBooking) LEFT JOIN BRAccount DA ON  R.IDD_Account=DA.ID) LEFT JOIN BRAccount CA ON R.IDC_Account=CA.ID" & _
                             " WHERE " & strWh & " AND B.IsOK=0 AND B.SessionID=" & pSessionID, SQLExecuteEnum.sxeNotLogSave)
   ' On any error, control jumps to EndCheck and this line is skipped, so the return value stays
   ' unset.
   CheckBTBooking = True
EndCheck:
   ' Runs on both the success path and the error path.
   mSAFConnect.Attributes(ISAFConnectAttributeEnum.isqlCurrentObject) = "BTBooking"
 End Function

 ''' <summary>
 ''' Doubles single quotes so a translated text can be placed inside a quoted SQL literal, e.g. it's
 ''' becomes it''s.
 ''' </summary>
 Private Function SQLText(ByVal value As String) As String
   Return Replace(value, "'", "''")
 End Function

 ''' <summary>
 ''' Dispatches the two custom operations by name and hands every other name to mData. When no
 ''' params are given, a new set is created and a non-zero pID is stored under ID.
 ''' </summary>
 Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
   If params Is Nothing Then
     params = mSAFConnect.Parent.newISAFParams
     If pID <> 0 Then ParamsValue(params, {"ID", "1"}) = pID
   End If
   Select Case name
     Case "CheckBTBooking"
       ISAFObject_Execute = CheckBTBooking(params)
     Case "SaveRecords"
       ISAFObject_Execute = SaveRecords(params)
     Case Else
       ISAFObject_Execute = mData.Execute(name, params)
   End Select
 End Function
 ''' <summary>
 ''' Defines the field list once, from the SAFConnect setter. The plain fields map to BTBOOKING
 ''' columns, and the sadMember fields link to other objects through the named property of this
 ''' record.
 ''' </summary>
 Private Sub InitFields()
   Dim FieldsList As ISAFFields, af As ISAFField
   FieldsList = mData.Fields
   FieldsList.Clear()

   af = FieldsList.newField
   With af
     .Name = "ID"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdRequired) = True
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
     .IndexType = IndexTypeEnum.idxPrimary
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "SYS_FLAGS"
     .FType = SAFDataType.sadBinary
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "SOURCEDOCNO"
     .FType = SAFDataType.sadBigString
     .Size = 127
     .Attributes(ISAFFieldAttributeEnum.isafdSearchable) = True
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "SESSIONID"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
     .IndexType = IndexTypeEnum.idxSecond
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "ISOK"
     .FType = SAFDataType.sadBoolean
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "ISCERTIFIED"
     .FType = SAFDataType.sadBoolean
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "DOCNO"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "DOCDATE"
     .FType = SAFDataType.sadDate
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "DESCRIPTION"
     .FType = SAFDataType.sadString
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "DEALDATE"
     .FType = SAFDataType.sadDate
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "CLOSINGENTRY"
     .FType = SAFDataType.sadBoolean
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "BOOKNO"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdRenewable) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "IDDOC"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
     .Attributes(ISAFFieldAttributeEnum.isafdInitial) = True
     .IndexType = IndexTypeEnum.idxSecond
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "IDGRDOCTYPE"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
     .Attributes(ISAFFieldAttributeEnum.isafdInitial) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "IDGRCURRENCY"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
     .Attributes(ISAFFieldAttributeEnum.isafdInitial) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "IDEREMPLOYEE"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
     .Attributes(ISAFFieldAttributeEnum.isafdInitial) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "IDSAFUSER"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
     .Attributes(ISAFFieldAttributeEnum.isafdInitial) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "IDBBOOKING"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
     .Attributes(ISAFFieldAttributeEnum.isafdInitial) = True
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "IDBQLIST"
     .FType = SAFDataType.sadInteger
     .Attributes(ISAFFieldAttributeEnum.isafdReadOnly) = True
     .Attributes(ISAFFieldAttributeEnum.isafdInitial) = True
   End With
   FieldsList.Add(af)

   ' Member collection of this header's rows; LinkProperty fills each row's IDBTBOOKING from this
   ' record's ID, which matches the LinkQuery IDBTBOOKING=<?>.
   af = FieldsList.newField
   With af
     .Name = "BTBOOKINGROW"
     .FType = SAFDataType.sadMember
     .LinkObject = "BTBOOKINGROW"
     .LinkAttributes = LinkAttributeEnum.islCompareQuery
     .LinkQuery = "IDBTBOOKING=<?>"
     With .LinkProperty
       .Name = "IDBTBOOKING"
       .Value = "ID"
     End With
   End With
   FieldsList.Add(af)

   ' Lazy link to the source document through IDDOC; the links that follow use the same pattern
   ' for the other ID fields.
   af = FieldsList.newField
   With af
     .Name = "DOC"
     .FType = SAFDataType.sadMember
     .LinkObject = "GDOCUMENT"
     .LinkAttributes = LinkAttributeEnum.islLazyLinkField
     .LinkQuery = "ID=<?>"
     With .LinkProperty
       .Name = "ID"
       .Value = "IDDOC"
     End With
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "GRDOCTYPE"
     .FType = SAFDataType.sadMember
     .LinkObject = "GRDOCTYPE"
     .LinkAttributes = LinkAttributeEnum.islLazyLinkField
     .LinkQuery = "ID=<?>"
     With .LinkProperty
       .Name = "ID"
       .Value = "IDGRDOCTYPE"
     End With
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "GRCURRENCY"
     .FType = SAFDataType.sadMember
     .LinkObject = "GRCURRENCY"
     .LinkAttributes = LinkAttributeEnum.islLazyLinkField
     .LinkQuery = "ID=<?>"
     With .LinkProperty
       .Name = "ID"
       .Value = "IDGRCURRENCY"
     End With
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "EREMPLOYEE"
     .FType = SAFDataType.sadMember
     .LinkObject = "EREMPLOYEE"
     .LinkAttributes = LinkAttributeEnum.islLazyLinkField
     .LinkQuery = "ID=<?>"
     With .LinkProperty
       .Name = "ID"
       .Value = "IDEREMPLOYEE"
     End With
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "SAFUSER"
     .FType = SAFDataType.sadMember
     .LinkObject = "SAFUSER"
     .LinkAttributes = LinkAttributeEnum.islLazyLinkField
     .LinkQuery = "ID=<?>"
     With .LinkProperty
       .Name = "ID"
       .Value = "IDSAFUSER"
     End With
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "BBOOKING"
     .FType = SAFDataType.sadMember
     .LinkObject = "BBOOKING"
     .LinkAttributes = LinkAttributeEnum.islLazyLinkField
     .LinkQuery = "ID=<?>"
     With .LinkProperty
       .Name = "ID"
       .Value = "IDBBOOKING"
     End With
   End With
   FieldsList.Add(af)

   af = FieldsList.newField
   With af
     .Name = "BQLIST"
     .FType = SAFDataType.sadMember
     .LinkObject = "BQLIST"
     .LinkAttributes = LinkAttributeEnum.islLazyLinkField
     .LinkQuery = "ID=<?>"
     With .LinkProperty
       .Name = "ID"
       .Value = "IDBQLIST"
     End With
   End With
   FieldsList.Add(af)

   ' Base query for loading records; Filter and Order are kept separately by mData.
   mData.Query = "SELECT * FROM BTBOOKING"
 End Sub

 Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
   Get
     SAFType = "BTBooking"
   End Get
 End Property
 ''' <summary>
 ''' The members from here on forward to mData without change, except Field, IsValid, Attributes and
 ''' the SAFConnect and Parent properties.
 ''' </summary>
 Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
   ISAFObject_Init = mData.Init
 End Function
 Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
   ISAFObject_AddNew = mData.AddNew
 End Function
 Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
   ISAFObject_Update = mData.Update
 End Function
 Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
   ISAFObject_CancelUpdate = mData.CancelUpdate
 End Function
 Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
   ISAFObject_Delete = mData.Delete
 End Function
 Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
   ISAFObject_Move = mData.Move(off, start)
 End Function
 Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
   ISAFObject_FirstRec = mData.FirstRec()
 End Function
 Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
   ISAFObject_LastRec = mData.LastRec()
 End Function
 Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
   ISAFObject_PrevRec = mData.PrevRec()
 End Function
 Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
   ISAFObject_NextRec = mData.NextRec()
 End Function
 Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
   Get
     ISAFObject_Count = mData.Count
   End Get
 End Property
 Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
   ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
 End Function
 Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sfNext) As Boolean Implements ISAFObject.Find
   ISAFObject_Find = mData.Find(vFind, direction)
 End Function
 Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
   ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
 End Function
 Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
   Get
     ISAFObject_LinkProperty = mData.LinkProperty
   End Get
 End Property
 Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
   ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
 End Function
 Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
   Get
     ISAFObject_Fields = mData.Fields
   End Get
 End Property
 ''' <summary>
 ''' Goes through the Field setter so that both ways of assigning share the same dispatch.
 ''' </summary>
 Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
   ISAFObject_Field(pIndex) = pValue
 End Sub
 Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
   Get
     ISAFObject_Field = mData.Field(pIndex)
   End Get
   Set(ByVal value As Object)
     ' Object references other than strings are assigned to the property as objects; plain values
     ' go through let_Field or the dotted path below.
     If IsReference(value) AndAlso Not TypeOf value Is String Then
       mData.Field(pIndex) = value
     Else
       ' A dotted name writes into a linked object: for "DOC.DESCRIPTION", Pos is 4, so "DOC"
       ' picks the member field and "DESCRIPTION" is set on that object. The ObjectExchange
       ' attribute is switched on before that write.
       If InStr(1, pIndex, ".") > 0 Then
         mData.let_Attributes(ISAFObjectAttributeEnum.isqlObjectExchange, True)
         Dim Pos As Integer = InStr(1, pIndex, ".")
         Dim tmp As ISAFObject = mData.Field(Left(pIndex, Pos - 1))
         tmp.Field(Mid(pIndex, Pos + 1)) = value
       Else
         mData.let_Field(pIndex, value)
       End If
     End If
   End Set
 End Property
 Private Property ISAFObject_Order() As String Implements ISAFObject.Order
   Get
     ISAFObject_Order = mData.Order
   End Get
   Set(ByVal Value As String)
     mData.Order = Value
   End Set
 End Property
 Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
   Get
     ISAFObject_Filter = mData.Filter
   End Get
   Set(ByVal Value As String)
     mData.Filter = Value
   End Set
 End Property
 Private Property ISAFObject_Query() As String Implements ISAFObject.Query
   Get
     ISAFObject_Query = mData.Query
   End Get
   Set(ByVal Value As String)
     mData.Query = Value
   End Set
 End Property
 Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
   Get
     ISAFObject_BOF = mData.BOF
   End Get
 End Property
 Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
   Get
     ISAFObject_EOF = mData.EOF
   End Get
 End Property
 ''' <summary>
 ''' On failure, the inner error text is copied into mErrorDescription so Attributes can return it
 ''' later.
 ''' </summary>
 Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
   Get
     Dim Valid As Boolean = mData.IsValid
     If Not Valid Then
       mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.isqlErrorDescriptionString)
       Return False
     End If
     If mData.EOF Then
       Return True
     End If
     ISAFObject_IsValid = Valid
   End Get
 End Property
 Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
   Get
     ISAFObject_Bookmark = mData.Bookmark
   End Get
   Set(ByVal Value As Object)
     mData.Bookmark = Value
   End Set
 End Property
 Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
   ISAFObject_Attributes(pIndex) = pValue
 End Sub
 ''' <summary>
 ''' Answers schema and state queries itself and passes every other attribute to mData.
 ''' </summary>
 Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
   Get
     Select Case index
       ' The index description matches InitFields: ID is primary and clustered, and SESSIONID and
       ' IDDOC get secondary indexes, which are the columns the SQL above filters by.
       Case ISAFObjectAttributeEnum.isqlMembers
         Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
         ParamsValue(params, "Clustered") = "ID"
         ParamsValue(params, "Primary") = "ID"
         ParamsValue(params, "I_BTBooking_SESSIONID", "Field_1") = "SESSIONID"
         ParamsValue(params, "I_BTBooking_IDDOC", "Field_1") = "IDDOC"
         ISAFObject_Attributes = params
       Case ISAFObjectAttributeEnum.isqlInvertedMembers
         ' A one-row, three-column table saying that BTBookingRow points back to this object
         ' through IDBTBOOKING.
         Dim invMembers(,) As Object
         ReDim invMembers(0, 2)
         invMembers(0, 0) = "BTBookingRow"
         invMembers(0, 1) = "IDBTBOOKING"
         invMembers(0, 2) = True
         ISAFObject_Attributes = invMembers
       Case ISAFObjectAttributeEnum.isqlErrorDescriptionString
         ISAFObject_Attributes = mErrorDescription
       ' The answers for this case and the next two are fixed here instead of coming from mData.
       Case ISAFObjectAttributeEnum.isqlProcessedByOtherUser
         ISAFObject_Attributes = False
       Case ISAFObjectAttributeEnum.isqlOutOfSync
         ISAFObject_Attributes = False
       Case ISAFObjectAttributeEnum.isqlPerformance
         ISAFObject_Attributes = 99
       Case Else
         ISAFObject_Attributes = mData.Attributes(index)
     End Select
   End Get
   Set(ByVal value As Object)
     ' Object references other than strings use property assignment; other values use
     ' let_Attributes, the same split as in the Field setter.
     If IsReference(value) AndAlso Not TypeOf value Is String Then
       mData.Attributes(index) = value
     Else
       mData.let_Attributes(index, value)
     End If
   End Set
 End Property
 Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
   Get
     ISAFObject_Tag = mData.Tag
   End Get
   Set(ByVal Value As Object)
     mData.Tag = Value
   End Set
 End Property
 ''' <summary>
 ''' The first assignment creates mData, sets its Parent to this wrapper and builds the fields.
 ''' Later assignments only replace mSAFConnect, while mData keeps the connection it was given
 ''' first.
 ''' </summary>
 Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
   Set(ByVal Value As ISAFConnect)
     mSAFConnect = Value
     If mData Is Nothing Then
       mData = mSAFConnect.GetISAFObjectImpl
       mData.Parent = Me
       mData.SAFConnect = mSAFConnect
       InitFields()
     End If
   End Set
   Get
     ISAFObject_SAFConnect = mSAFConnect
   End Get
 End Property
 ''' <summary>
 ''' Stored and returned only; mData's Parent is always this wrapper, not this value.
 ''' </summary>
 Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
   Get
     ISAFObject_Parent = mParent
   End Get
   Set(ByVal Value As ISAFObject)
     mParent = Value
   End Set
 End Property
End Class
