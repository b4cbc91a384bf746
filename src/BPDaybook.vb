Option Compare Text
Option Explicit On
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Exposed to COM under the ProgId BPDaybook_NET.BPDaybook, with ISAFObject as the default
''' interface and no generated class interface, so COM callers reach it only through ISAFObject
''' members. The class wraps an inner ISAFObject held in mData. Record navigation, fields, query,
''' order, filter and most attributes are forwarded to it, while Execute adds the MakeReport,
''' AfterUpdate and SwitchBaseRefFields actions. SAFConnect has to be set before anything else,
''' because that setter creates mData and defines the field layout.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ProgId("BPDaybook_NET.BPDaybook")>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class BPDaybook
	Implements SAFTypeLibNET.ISAFObject
	
	''' <summary>
	''' The connection used for SQL, the current user, user options and creating other objects. It
	''' is set through the SAFConnect property, and every action method dereferences it, so that
	''' setter must have run first.
	''' </summary>
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' The inner object that holds the records. Navigation, field access, query, order, filter, tag
	''' and most attributes are passed on to it. It is created once, in the SAFConnect setter.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Held only for the Parent property. It is a separate object from mData's parent, which the
	''' SAFConnect setter sets to this wrapper.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Read back through Attributes(seALastError). No member of this class changes it after this
	''' initializer.
	''' </summary>
	Private mErrorDescription As String = ""

	
	''' <summary>
	''' This always reports True.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
		Get
			IsValid = True
		End Get
	End Property
	
	
	
	''' <summary>
	''' This builds the daybook rows for pParams "ID". It returns True on success. It returns
	''' Nothing when there is no ID, no such record, an error, a cancel, or a CancelReport from the
	''' unbooked check. On success it also sets ReturnID.
	''' </summary>
	Public Function MakeReport(ByRef pParams As SAFParamsTypeLib.ISAFParams)
		' The rows are built in two SQL passes. First, matching booking rows are copied into
		' BPDaybookRow and marked with SYS_FLAGS -111. Then they are grouped and summed into new
		' rows, as the BPDaybookView settings ask, after which the marked rows are deleted.
		Dim HadError As Boolean
		Dim oBBook As SAFTypeLibNET.ISAFObject
		Dim oField As SAFTypeLibNET.ISAFField
		Dim oFields As SAFTypeLibNET.ISAFFields
		Dim FieldName As String
		Dim FieldName1 As String
		Dim FieldValue As String
		' Inlined into every SQL statement through CStr, so the daybook ID reaches the database as
		' a plain number.
		Dim IDBPDaybook As Integer
		' Reset for each field before GetTableFilter receives it. The filter branches then read it
		' to choose between a strict IN test and one that also lets NULL or uncategorised items
		' through.
		Dim HasCheck As Boolean
		' Holds the DealDate period test that opens the WHERE clause of the first insert.
		Dim SelectSQL As String
		Dim Filter1 As String
		' Filter2 gathers the ID-list conditions and Filter3 the category conditions. Each is
		' built piece by piece in field order during the loop and appended after SelectSQL.
		Dim Filter2 As String
		Dim Filter3 As String
		Dim UserID As Integer
		Dim CallBack As SAFTypeLibNET.ISAFCallback
		' Holds the FROM text. It starts as the booking join, and is later replaced by
		' BPDaybookRow A plus any lookup joins the sorting loop adds.
		Dim FromTableAccount As String
		' Grouping gathers GROUP BY items and Grouping1 gathers ORDER BY items, each stored as ",
		' item" until the leading comma is cut off after the loops.
		Dim Grouping As String
		Dim Grouping1 As String
		' Select1 is the GetTableFilter list for the current field. Select3 and Select2 are the
		' target columns and source expressions of the grouped insert.
		Dim Select1 As String
		Dim Select2 As String
		Dim Select3 As String
		Dim oGDocument As SAFTypeLibNET.ISAFObject
		Dim oSet As SAFTypeLibNET.ISAFObject
		' Numbers the lookup aliases X1, X2 and so on in the sorting loop.
		Dim i As Integer
		
		MakeReport = Nothing
		
		' Without an ID the function returns at once, before any data or callback is touched.
		If SAFServFunctions.ParamsCount(pParams, "ID") < 1 Then
			' Returns Nothing with nothing written and no error raised.
			Exit Function
		Else
			' The first ID value is converted to Integer here, while errors still reach the
			' caller, so a non-numeric ID raises out of MakeReport.
			IDBPDaybook = SAFServFunctions.ParamsValue(pParams, "ID", 1)
		End If
		
		' Errors are not trapped yet, so a failed load reaches the caller. The record's dates and
		' filter fields are read from this object for the rest of the method. It is opened static
		' read-only, so nothing is written back through it.
		oBBook = mSAFConnect.Parent.InitObject("BPDaybook", "", "ID=" & CStr(IDBPDaybook), "", SAFTypeLibNET.SAFRecordSetType.srtStaticReadOnly)
		
		' A missing daybook record ends the run with no progress calls.
		If oBBook.EOF Then
			oBBook = Nothing
			Exit Function
		End If
		
		' Errors before this line go to the caller. From here on they jump to Error1.
		On Error GoTo Error1
		
		' Read once and written into IDSAFUser of every row this run inserts, detail and grouped
		' alike.
		UserID = mSAFConnect.UserID
		
		If pParams.Exists("CallBack") Then
			' The callback is taken only when the key exists. Otherwise CallBack stays Nothing,
			' and every progress, message and unbooked-check step below is skipped.
			CallBack = SAFServFunctions.ParamsValue(pParams, "CallBack")
		End If
		
		
		If Not CallBack Is Nothing Then
			' A refusal here goes to Error1, not to the cancel label. HadError is still False, so
			' the report error message is shown.
			If Not CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressStart, "", 9) Then
				GoTo Error1
			End If
		End If
		
		' And evaluates both sides, so the user option is read even when there is no callback.
		If Not (CallBack Is Nothing) And CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "CheckUnBookedDoc", 0, False)) Then
			' An end date before 1.1.1900 counts as unset and is not passed on as EndPeriod.
			If CDate(oBBook.Field("EndDate")) > #1/1/1900# Then
				SAFServFunctions.ParamsValue(pParams, "EndPeriod") = oBBook.Field("EndDate")
			End If
			
			' The unbooked-document check runs on a new GDocument object. It is made only when a
			' callback exists and the user option is on.
			oGDocument = mSAFConnect.Parent.NewObject("GDocument")
			
			' The check gets this same pParams. That is how EndPeriod reaches it and how
			' CancelReport comes back.
			oGDocument.Execute("CheckUnBookedDoc", pParams, 0) 'OBS Recursion problem
			
			' This exit returns Nothing without setting "Cancelled" and without stopping the
			' progress bar.
			If SAFServFunctions.ParamsValue(pParams, "CancelReport") Then
				oGDocument = Nothing
				Exit Function
			End If
			
			oGDocument = Nothing
			
			' Progress is restarted with 9 steps after the check, then moved once.
			If Not CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressStart, " ", 9) Then
				GoTo Error1
			End If
			
			If Not CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressMove, "", 0) Then
				GoTo Error1
			End If
			
		End If
		
		
		' All earlier rows of this daybook are removed before the rebuild, whatever their user. If
		' the delete fails, the run goes to Error1.
		If Not SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BPDaybookRow WHERE IDBPDaybook=" & CStr(IDBPDaybook), 0) Then
			GoTo Error1
		End If
		
		If Not CallBack Is Nothing Then
			' From here on, cancelling leaves this daybook without rows.
			If Not CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressMove, "", Nothing) Then
				GoTo MakeReportCancel
			End If
		End If
		
		
		Filter1 = ""
		Filter3 = ""
		Filter2 = ""
		
		
		' The loop walks this collection for names and types, but reads each value back through
		' oBBook.Field by the upper-cased name.
		oFields = oBBook.Fields
		
		With oBBook
			' A date before 1.1.1900 counts as unset. With both dates unset the condition becomes
			' "1=1". That keeps a full predicate in front of the filter parts, which all begin
			' with " AND ".
			If CDate(.Field("BeginDate")) < #1/1/1900# And CDate(.Field("EndDate")) < #1/1/1900# Then
				SelectSQL = "1=1"
			ElseIf CDate(.Field("BeginDate")) < #1/1/1900# Then 
				' With only EndDate set, rows dated on or before it are taken. With only BeginDate
				' set (next branch), rows dated on or after it are taken.
				SelectSQL = "B.DealDate <= " & SAFServFunctions.SQLDate(.Field("EndDate"), False, True)
			ElseIf CDate(.Field("EndDate")) < #1/1/1900# Then 
				SelectSQL = "B.DealDate >= " & SAFServFunctions.SQLDate(.Field("BeginDate"), False, True)
			Else
				' BETWEEN includes both ends, so rows dated exactly on BeginDate or on EndDate are
				' both taken.
				SelectSQL = "B.DealDate BETWEEN " & SAFServFunctions.SQLDate(.Field("BeginDate"), False, True) & " AND " & SAFServFunctions.SQLDate(.Field("EndDate"), False, True)
			End If
			
			' Each stored field of the daybook record is checked. A name ending in IDS gives an
			' ID-list filter, and a name of the form ID...CAT gives a category filter. Other
			' fields (dates, CUSE, CODES) match neither branch and add nothing. Under Option
			' Compare Text these name tests ignore case.
			For	Each oField In oFields
				' The upper-cased form is what the SQL text carries, for example B.IDEREMPLOYEE or
				' GRPROJECTCatRel. So generated table and column names are upper case, apart from
				' the fixed parts written in the code.
				FieldName = UCase(oField.Name)
				' Option Compare Text makes these comparisons case-insensitive. So "IDSAFShortCut"
				' and "IDSAFForms" still exclude the upper-cased names.
				If oField.FType <> 1000 And FieldName <> "ID" And FieldName <> "SYS_FLAGS" And FieldName <> "IDSAFUSER" And FieldName <> "IDSAFShortCut" And FieldName <> "IDSAFForms" Then
					' Any value containing characters other than digits, commas, spaces or hyphens
					' becomes "NULL", so "IN (NULL)" matches no rows. For example, "10, 12" stays
					' as it is.
					FieldValue = SafeIDList(Trim(.Field(FieldName)))
					' Reset per field so that a value from an earlier field cannot carry over. The
					' branches below read it only after this field's own GetTableFilter call.
					HasCheck = False
					' This test comes before the category test, so a name ending in IDS is never
					' treated as a category field. For example, GRTAXIDS and GBREGISTER2IDS match
					' here, while WORKERCODES and IDGRPROJECTCAT do not.
					If Right(FieldName, 3) = "IDS" Then
						
						' Dropping the IDS suffix gives the table and column stem. For example,
						' "GRPROJECTIDS" gives "GRPROJECT".
						FieldName1 = Mid(FieldName, 1, Len(FieldName) - 3)
						
						'WORKERIDS haetaan WORKER-tunnusten mukaan
						If FieldName = "WORKERIDS" Then
							' WORKER is not a table, so the allowed list for worker IDs comes from
							' EREmployee. The row column is still built from the stem, as
							' R.IDWORKER.
							Select1 = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "EREmployee", True, "", True, HasCheck))
						ElseIf FieldName = "AccountIDs" Then 
							' Under Option Compare Text this matches ACCOUNTIDS. The stem ACCOUNT
							' is not a table, so the list comes from BRAccount.
							Select1 = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "BRAccount", True, "", True, HasCheck))
						Else
							' The stem is used as the table name, for example GRDEPARTMENT for
							' GRDEPARTMENTIDS. When the returned list is empty, no restriction
							' from it is added below.
							Select1 = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, FieldName1, True, "", True, HasCheck))
						End If
						
						' An account picked by the user matches if it is on either the debit or
						' the credit side. The GetTableFilter list must hold for both sides, and
						' HasCheck is not applied here. For example, "10,12" gives "(R.IDD_Account
						' IN (10,12) OR R.IDC_Account IN (10,12))".
						If FieldName = "ACCOUNTIDS" Then
							If FieldValue <> "" Then
								Filter2 = Filter2 & " AND (R.IDD_Account IN (" & FieldValue & ") OR R.IDC_Account IN (" & FieldValue & "))"
							End If
							If Select1 <> "" Then
								Filter2 = Filter2 & " AND (R.IDD_Account IN (" & Select1 & ") AND R.IDC_Account IN (" & Select1 & "))"
							End If
							
						ElseIf FieldName = "EREMPLOYEEIDS" Then 
							' Employee IDs are matched on the booking header, not on the rows. For
							' example, the value "5,7" adds " AND B.IDEREMPLOYEE IN (5,7)".
							If FieldValue <> "" Then
								Filter2 = Filter2 & " AND B.ID" & FieldName1 & " IN (" & FieldValue & ")"
							End If
							If Select1 <> "" Then
								If HasCheck = False Then
									' Without HasCheck, bookings whose header has no employee fail
									' this IN test, since NULL is in no list.
									Filter2 = Filter2 & " AND B.ID" & FieldName1 & " IN (" & Select1 & ")"
								Else
									' With HasCheck set, rows without an employee also pass.
									Filter2 = Filter2 & " AND (B.ID" & FieldName1 & " IS NULL OR B.ID" & FieldName1 & " IN (" & Select1 & "))"
								End If
							End If
						ElseIf FieldName = "GRARTICLEIDS" Or FieldName = "GRTAXIDS" Or FieldName = "WORKERIDS" Or Left(FieldName, 10) = "GBREGISTER" Then 
							If FieldValue <> "" Then
								' Article, tax, worker and GB register IDs each sit in a single
								' row column. For example, GRTAXIDS "3" adds " AND R.IDGRTAX IN
								' (3)", and GBREGISTER1IDS uses R.IDGBREGISTER1. The Left(...,10)
								' test takes all five GB register fields.
								Filter2 = Filter2 & " AND R.ID" & FieldName1 & " IN (" & FieldValue & ")"
							End If
							If Select1 <> "" Then
								If HasCheck = False Then
									' Strict form: a row whose column is NULL does not pass.
									Filter2 = Filter2 & " AND R.ID" & FieldName1 & " IN (" & Select1 & ")"
								Else
									Filter2 = Filter2 & " AND (R.ID" & FieldName1 & " IS NULL OR R.ID" & FieldName1 & " IN (" & Select1 & "))"
								End If
							End If
						Else
							If FieldValue <> "" Then
								' The remaining ID lists (project, department, company, store and
								' the GA registers) have a debit and a credit column. A picked
								' value matches either side. For example, GRPROJECTIDS "4" adds "
								' AND (R.IDD_GRPROJECT IN (4) OR R.IDC_GRPROJECT IN (4))".
								Filter2 = Filter2 & " AND (R.IDD_" & FieldName1 & " IN (" & FieldValue & ") OR R.IDC_" & FieldName1 & " IN (" & FieldValue & "))"
							End If
							If Select1 <> "" Then
								If HasCheck = False Then
									' Unlike the picked values above, the GetTableFilter list must
									' hold on both the debit and the credit side.
									Filter2 = Filter2 & " AND (R.IDD_" & FieldName1 & " IN (" & Select1 & ") AND R.IDC_" & FieldName1 & " IN (" & Select1 & "))"
								Else
									' With HasCheck, each side passes on its own when it is NULL
									' or in the list. So a row whose debit project is in the list
									' and whose credit project is empty is kept.
									Filter2 = Filter2 & " AND (R.IDD_" & FieldName1 & " IS NULL OR R.IDD_" & FieldName1 & " IN (" & Select1 & ")) AND (R.IDC_" & FieldName1 & " IS NULL OR R.IDC_" & FieldName1 & " IN (" & Select1 & "))"
								End If
							End If
						End If
					ElseIf Left(FieldName, 2) = "ID" And Right(FieldName, 3) = "CAT" Then 
						' The stem is taken from between "ID" and "CAT". For example,
						' "IDGRPROJECTCAT" (14 characters) gives Mid(...,3,9) = "GRPROJECT".
						FieldName1 = Mid(FieldName, 3, Len(FieldName) - 5)
						' WORKER has no category table of its own, so the list comes from
						' EREmployeeCat.
						If FieldName = "IDWORKERCAT" Then
							Select1 = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, "EREmployeeCat", True, "", True, HasCheck))
						Else
							' For example, IDGRPROJECTCAT asks GetTableFilter for GRPROJECTCat.
							Select1 = Trim(SAFServFunctions.GetTableFilter(mSAFConnect, FieldName1 & "Cat", True, "", True, HasCheck))
						End If
						
						If FieldName = "IDWORKERCAT" Then
							' A value of "0" means no category is picked for this field.
							If FieldValue <> "0" Then
								' A worker matches when any of its category links is the picked
								' category. Rows without a worker have no link and drop out.
								Filter3 = Filter3 & " AND EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat=" & FieldValue & ")"
							End If
							If Select1 <> "" Then
								' With HasCheck set, a row also passes when it has no worker or
								' the worker has no category.
								Filter3 = Filter3 & " AND " & If(HasCheck = True, "(R.IDWorker IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Select1 & ")))", "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE R.IDWorker=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Select1 & "))")
							End If
						ElseIf FieldName = "IDBRACCOUNTCAT" Then 
							'sotu
							If FieldValue <> "0" Then
								' An account category matches if either the debit or the credit
								' account has it. The GetTableFilter list must hold for both
								' accounts, and with HasCheck an account without any category
								' passes.
								Filter3 = Filter3 & " AND EXISTS(SELECT * FROM BRAccountCatRel X WHERE (R.IDD_Account=X.IDBRAccount OR R.IDC_Account=X.IDBRAccount) AND X.IDBRAccountCat=" & FieldValue & ")"
							End If
							If Select1 <> "" Then
								Filter3 = Filter3 & " AND (EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDD_Account=X.IDBRAccount AND X.IDBRAccountCat IN(" & Select1 & "))" & If(HasCheck = True, " OR NOT EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDD_Account=X.IDBRAccount)", "") & ") AND (EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDC_Account=X.IDBRAccount AND X.IDBRAccountCat IN(" & Select1 & "))" & If(HasCheck = True, " OR NOT EXISTS(SELECT * FROM BRAccountCatRel X WHERE R.IDC_Account=X.IDBRAccount)", "") & ")"
							End If
						ElseIf FieldName = "IDGRARTICLECAT" Or Left(FieldName, 12) = "IDGBREGISTER" Then 
							' IDGRARTICLECAT and IDGBREGISTER1CAT to IDGBREGISTER5CAT take this
							' branch, because each has one row column.
							If FieldValue <> "0" Then
								' For example, IDGRARTICLECAT 7 adds " AND EXISTS(SELECT * FROM
								' GRARTICLECatRel X WHERE R.IDGRARTICLE=X.IDGRARTICLE AND
								' X.IDGRARTICLECAT=7)".
								Filter3 = Filter3 & " AND EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.ID" & FieldName1 & "=X.ID" & FieldName1 & " AND X." & FieldName & "=" & FieldValue & ")"
							End If
							If Select1 <> "" Then
								' With HasCheck set, a row passes when it has no item, when its
								' item has no category link, or when it has a link in the list.
								' Without HasCheck, only the last of these passes.
								Filter3 = Filter3 & " AND " & If(HasCheck = False, "EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.ID" & FieldName1 & "=X.ID" & FieldName1 & " AND X.ID" & FieldName1 & "Cat IN(" & Select1 & "))", "(R.ID" & FieldName1 & " IS NULL OR NOT EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.ID" & FieldName1 & "=X.ID" & FieldName1 & ") OR EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.ID" & FieldName1 & "=X.ID" & FieldName1 & " AND X.ID" & FieldName1 & "Cat IN(" & Select1 & ")))")
							End If
						ElseIf FieldName = "IDEREMPLOYEECAT" Then 
							If FieldValue <> "0" Then
								' The employee category is checked on the booking header's
								' employee. For example, IDEREMPLOYEECAT 2 adds " AND
								' EXISTS(SELECT * FROM EREMPLOYEECatRel X WHERE
								' B.IDEREMPLOYEE=X.IDEREMPLOYEE AND X.IDEREMPLOYEECAT=2)".
								Filter3 = Filter3 & " AND EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE B.ID" & FieldName1 & "=X.ID" & FieldName1 & " AND X." & FieldName & "=" & FieldValue & ")"
							End If
							If Select1 <> "" Then
								' The list form names EREmployeeCatRel and its columns directly,
								' but tests the same header column, B.IDEREMPLOYEE.
								Filter3 = Filter3 & " AND " & If(HasCheck = False, "EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & FieldName1 & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Select1 & "))", "(B.ID" & FieldName1 & " IS NULL OR NOT EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & FieldName1 & "=X.IDEREmployee) OR EXISTS(SELECT * FROM EREmployeeCatRel X WHERE B.ID" & FieldName1 & "=X.IDEREmployee AND X.IDEREmployeeCat IN(" & Select1 & ")))")
							End If
						Else
							If FieldValue <> "0" Then
								' Company, store, project, department and GA register categories
								' match when either the debit or the credit item carries the
								' picked category. The link column is the field name itself, for
								' example X.IDGRCOMPANYCAT.
								Filter3 = Filter3 & " AND EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE (R.IDD_" & FieldName1 & "=X.ID" & FieldName1 & " OR R.IDC_" & FieldName1 & "=X.ID" & FieldName1 & ") AND X." & FieldName & "=" & FieldValue & ")"
							End If
							If Select1 <> "" Then
								' The list form needs a linked category in the list on both sides.
								' With HasCheck, each side may instead be NULL or have no link at
								' all.
								Filter3 = Filter3 & " AND " & If(HasCheck = False, "EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.IDD_" & FieldName1 & "=X.ID" & FieldName1 & " AND X." & FieldName & " IN(" & Select1 & ")) AND EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.IDC_" & FieldName1 & "=X.ID" & FieldName1 & " AND X." & FieldName & " IN(" & Select1 & "))", "(R.IDD_" & FieldName1 & " IS NULL OR NOT EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.IDD_" & FieldName1 & "=X.ID" & FieldName1 & ") OR EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.IDD_" & FieldName1 & "=X.ID" & FieldName1 & " AND X." & FieldName & " IN(" & Select1 & "))) AND (R.IDC_" & FieldName1 & " IS NULL OR NOT EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.IDC_" & FieldName1 & "=X.ID" & FieldName1 & ") OR EXISTS(SELECT * FROM " & FieldName1 & "CatRel X WHERE R.IDC_" & FieldName1 & "=X.ID" & FieldName1 & " AND X." & FieldName & " IN(" & Select1 & ")))")
							End If
						End If
					End If
				End If
			Next 
		End With
		
		FromTableAccount = ""
		Grouping = ""
		Grouping1 = ""
		Select2 = ""
		Select3 = ""
		
		' Each booking row is paired with its header, so B gives header columns such as DealDate
		' and the employee, and R gives the row amounts and dimensions.
		FromTableAccount = "BBooking B INNER JOIN BBookingRow R ON B.ID=R.IDBBooking"
		
		
		
		' First pass: every matching booking row is copied as a detail row of this daybook, marked
		' with SYS_FLAGS -111 and the current user. The column list and the SELECT list pair up by
		' position, so a column added to one needs its source at the same place in the other. The
		' header's IDDoc goes into IDGDocument, which the Description sort joins on later.
		mSAFConnect.ExecuteSQL("INSERT INTO BPDaybookRow (SYS_FLAGS, IDBPDaybook, IDSAFUser, IDGRCurrency, IDEREmployee, IDWorker, IDGRArticle, IDGRTax, DealDate, IDGDocument, DocNo, SourceDocNo, Amount, AmountBase, AmountRef, Quantity, " & "IDD_Account, IDC_Account, IDD_GRDepartment, IDC_GRDepartment, IDD_GRProject, " & "IDC_GRProject, IDD_GRCompany, IDC_GRCompany, IDD_DRStore, IDC_DRStore, " & "IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5, " & "IDD_GARegister1, IDC_GARegister1, IDD_GARegister2, IDC_GARegister2, IDD_GARegister3, IDC_GARegister3, " & "IDD_GARegister4, IDC_GARegister4, IDD_GARegister5, IDC_GARegister5) " & "SELECT " & "-111, " & CStr(IDBPDaybook) & ", " & CStr(UserID) & ", " & "B.IDGRCurrency, B.IDEREmployee, R.IDWorker, R.IDGRArticle, R.IDGRTax, " & "B.DealDate, B.IDDoc, B.DocNo, B.SourceDocNo, R.Amount, R.AmountBase, R.AmountRef, R.Quantity, " & "R.IDD_Account, R.IDC_Account, R.IDD_GRDepartment, R.IDC_GRDepartment, R.IDD_GRProject, " & "R.IDC_GRProject, R.IDD_GRCompany, R.IDC_GRCompany, R.IDD_DRStore, R.IDC_DRStore, " & "R.IDGBRegister1, R.IDGBRegister2, R.IDGBRegister3, R.IDGBRegister4, R.IDGBRegister5, " & "R.IDD_GARegister1, R.IDC_GARegister1, R.IDD_GARegister2, R.IDC_GARegister2, R.IDD_GARegister3, R.IDC_GARegister3, " & "R.IDD_GARegister4, R.IDC_GARegister4, R.IDD_GARegister5, R.IDC_GARegister5 " & "FROM " & FromTableAccount & " WHERE " & SelectSQL & Filter1 & Filter2 & Filter3, SAFTypeLibNET.SQLExecuteEnum.seUpdate)
		
		If Not CallBack Is Nothing Then
			' A refusal here leaves the -111 detail rows in place, because the delete that removes
			' them comes later.
			If Not CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressMove, "", Nothing) Then
				GoTo MakeReportCancel
			End If
			If Not CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressMove, "", Nothing) Then
				GoTo MakeReportCancel
			End If
		End If
		
		Grouping = ""
		Select2 = ""
		Select3 = ""
		
		' The second pass reads this daybook's rows through alias A. The sorting loop appends
		' lookup tables to this text as LEFT JOINs.
		FromTableAccount = "BPDaybookRow A"
		
		i = 0
		' The BPDaybookView rows of this daybook drive both passes. The first pass builds GROUP BY
		' from rows with IsGrouping set. The second builds ORDER BY and lookup joins from rows
		' with a nonzero SortNo.
		oSet = mSAFConnect.Parent.InitObject("SELECT Field as FieldName, IsGrouping, SortNo FROM BPDaybookView " & "WHERE IDBPDaybook=" & CStr(IDBPDaybook) & " ORDER BY SortNo", "", "", "", SAFTypeLibNET.SAFLanguageEnum.seLanguage1)
		' Both loops read the view rows in SortNo order, so GROUP BY columns, X aliases and ORDER
		' BY keys all follow it.
		With oSet
			Do While Not .EOF
				' View names look like "D_GRProject.Code", "Worker.SurName", "DocNo" or a plain
				' column such as "DealDate".
				FieldName = .Field("FieldName")
				' Only names made of letters, digits, "_" and "." reach the SQL text. Any other
				' view row is skipped in both loops.
				If IsFieldName(FieldName) AndAlso .Field("IsGrouping") Then
					If FieldName = "Worker.SurName" Or FieldName = "EREmployee.SurName" Then
						' Select3 holds target columns and Select2 holds source expressions, and
						' the two must stay in the same order. The InStr test stops the same ID
						' column from being added twice, for example when both Code and Name of
						' one table are chosen.
						If InStr(1, Select2, ", A.ID" & Left(FieldName, Len(FieldName) - 8), 1) = 0 Then
							' "Worker.SurName" loses ".SurName" (8 characters), giving A.IDWorker.
							Grouping = Grouping & ", A.ID" & Left(FieldName, Len(FieldName) - 8)
							Select2 = Select2 & ", A.ID" & Left(FieldName, Len(FieldName) - 8)
							Select3 = Select3 & ", ID" & Left(FieldName, Len(FieldName) - 8)
						End If
					ElseIf FieldName = "GRArticle.Code" Or FieldName = "GRArticle.Name" Or FieldName = "GRTax.Code" Or FieldName = "GRTax.Name" Then 
						' Article and tax have no D_ or C_ prefix, so "GRArticle.Code" gives
						' A.IDGRArticle.
						If InStr(1, Select2, ", A.ID" & Left(FieldName, Len(FieldName) - 5), 1) = 0 Then
							' "GRTax.Name" gives A.IDGRTax.
							Grouping = Grouping & ", A.ID" & Left(FieldName, Len(FieldName) - 5)
							Select2 = Select2 & ", A.ID" & Left(FieldName, Len(FieldName) - 5)
							Select3 = Select3 & ", ID" & Left(FieldName, Len(FieldName) - 5)
						End If
					ElseIf Right(FieldName, 5) = ".Code" Or Right(FieldName, 5) = ".Name" Then 
						' "GRCurrency.Code" also lands here and gives A.IDGRCurrency.
						If InStr(1, Select2, ", A.ID" & Left(FieldName, Len(FieldName) - 5), 1) = 0 Then
							' A debit or credit name keeps its prefix. For example,
							' "D_GRProject.Code" gives A.IDD_GRProject.
							Grouping = Grouping & ", A.ID" & Left(FieldName, Len(FieldName) - 5)
							Select2 = Select2 & ", A.ID" & Left(FieldName, Len(FieldName) - 5)
							Select3 = Select3 & ", ID" & Left(FieldName, Len(FieldName) - 5)
						End If
					ElseIf FieldName = "DocNo" Then 
						' Because the test looks for ", A.DocNo", DocNo and its document ID are
						' added once, even if the view lists DocNo twice.
						If InStr(1, Select2, ", A." & FieldName, 1) = 0 Then
							' DocNo is grouped together with its document ID, so each group keeps
							' one document.
							Grouping = Grouping & ", A.IDGDocument, A.DocNo"
							Select2 = Select2 & ", A.IDGDocument, A.DocNo"
							Select3 = Select3 & ", IDGDocument, DocNo"
						End If
					ElseIf FieldName = "Description" Then 
					Else
						' Description is kept out of this pass by its empty branch above and is
						' handled only in the sorting loop. Any other valid name is taken as a
						' column of BPDaybookRow.
						If InStr(1, Select2, ", A." & FieldName, 1) = 0 Then
							' A plain column name is grouped as it is, for example A.DealDate.
							Grouping = Grouping & ", A." & FieldName
							Select2 = Select2 & ", A." & FieldName
							Select3 = Select3 & ", " & FieldName
						End If
					End If
				End If
				
				.NextRec()
			Loop 
			' The record set is rewound for the sorting pass.
			.FirstRec()
			' Sorting pass: only rows with a nonzero SortNo add to ORDER BY, and, except for
			' Description, only for items the first pass grouped.
			Do While Not .EOF
				FieldName = .Field("FieldName")
				' CInt on a non-numeric SortNo raises, and that error goes to Error1.
				If IsFieldName(FieldName) AndAlso CInt(.Field("SortNo")) <> 0 Then
					' i counts the sorted fields, so each join gets its own alias X1, X2 and so
					' on.
					i = i + 1
					' This branch also takes GRCurrency.Code and any name containing GBRegister.
					' The table to join is the name without its 5-character suffix, for example
					' GBRegister2 from "GBRegister2.Code".
					If FieldName = "GRArticle.Code" Or FieldName = "GRArticle.Name" Or FieldName = "GRTax.Code" Or FieldName = "GRTax.Name" Or FieldName = "GRCurrency.Code" Or InStr(1, FieldName, "GBRegister") <> 0 Then
						' A lookup is joined only when its ID column is already grouped. The
						' joined column is then added to GROUP BY as well. For example,
						' "GRTax.Name" gives "LEFT JOIN GRTax X3 ON X3.ID=A.IDGRTax" and orders by
						' X3.Name.
						If InStr(1, Grouping, Left(FieldName, Len(FieldName) - 5), 1) <> 0 Then
							' Right(...,5) keeps ".Code" or ".Name", so the sort key reads like
							' X3.Code.
							Grouping1 = Grouping1 & ", X" & i & Right(FieldName, 5)
							FromTableAccount = FromTableAccount & " LEFT JOIN " & Left(FieldName, Len(FieldName) - 5) & " X" & i & " ON X" & i & ".ID=A.ID" & Left(FieldName, Len(FieldName) - 5)
							Grouping = Grouping & ", X" & i & Right(FieldName, 5)
						End If
					ElseIf FieldName = "Worker.SurName" Or FieldName = "EREmployee.SurName" Then 
						' The test is a substring search of Grouping. "Worker" is found inside
						' A.IDWorker only if the first pass grouped it.
						If InStr(1, Grouping, Left(FieldName, Len(FieldName) - 8), 1) <> 0 Then
							Grouping1 = Grouping1 & ", X" & i & ".SurName"
							Grouping = Grouping & ", X" & i & ".SurName"
							' Both Worker and EREmployee surnames come from the EREmployee table.
							FromTableAccount = FromTableAccount & " LEFT JOIN EREmployee X" & i & " ON X" & i & ".ID=A.ID" & Left(FieldName, Len(FieldName) - 8)
						End If
					ElseIf Right(FieldName, 5) = ".Code" Or Right(FieldName, 5) = ".Name" Then 
						' For example, "D_GRProject" is found inside A.IDD_GRProject when the
						' first pass grouped that column.
						If InStr(1, Grouping, Left(FieldName, Len(FieldName) - 5), 1) <> 0 Then
							Grouping = Grouping & ", X" & i & Right(FieldName, 5)
							Grouping1 = Grouping1 & ", X" & i & Right(FieldName, 5)
							
							' For example, "C_Account.Name" joins BRAccount on A.IDC_Account and
							' orders by that alias's Name.
							If FieldName = "D_Account.Code" Or FieldName = "C_Account.Code" Or FieldName = "D_Account.Name" Or FieldName = "C_Account.Name" Then
								FromTableAccount = FromTableAccount & " LEFT JOIN BRAccount X" & i & " ON X" & i & ".ID=A.ID" & Left(FieldName, Len(FieldName) - 5)
							Else
								' Mid(...,3,Len-7) strips "D_" or "C_" and ".Code"/".Name". For
								' example, "D_GRProject.Code" (16 characters) gives table
								' GRProject, joined on A.IDD_GRProject. Accounts use BRAccount
								' instead.
								FromTableAccount = FromTableAccount & " LEFT JOIN " & Mid(FieldName, 3, Len(FieldName) - 7) & " X" & i & " ON X" & i & ".ID=A.ID" & Left(FieldName, Len(FieldName) - 5)
							End If
							
						End If
					ElseIf FieldName = "DocNo" Then 
						' DocNo is sorted only when it is grouped. It orders by number, then by
						' document ID, and both are already in GROUP BY.
						If InStr(1, Grouping, "A.DocNo", 1) <> 0 Then
							Grouping1 = Grouping1 & ", A.DocNo, A.IDGDocument"
						End If
					ElseIf FieldName = "Description" Then 
						' Description is always joined, then grouped and ordered as nvarchar(4000)
						' text, even when nothing else is grouped.
						FromTableAccount = FromTableAccount & " LEFT JOIN GDocument X" & i & " ON X" & i & ".ID=A.IDGDocument"
						Grouping = Grouping & ", cast(X" & i & ".Description as nvarchar(4000))"
						Grouping1 = Grouping1 & ", cast(X" & i & ".Description as nvarchar(4000))"
						' When the document ID is not grouped, MAX keeps one document ID per
						' group, so Select2 and Select3 stay paired.
						If InStr(1, Grouping, "IDGDocument", 1) = 0 Then
							Select3 = Select3 & ", IDGDocument"
							Select2 = Select2 & ", MAX(A.IDGDocument)"
						End If
					Else
						If InStr(1, Grouping, "A." & FieldName, 1) <> 0 Then
							' For example, a grouped and sorted "DealDate" adds A.DealDate to
							' ORDER BY.
							Grouping1 = Grouping1 & ", A." & FieldName
						End If
					End If
				End If
				.NextRec()
			Loop 
		End With
		oSet = Nothing
		
		' Mid(...,3) drops the leading ", ". For example, ", A.IDWorker, X1.SurName" becomes "
		' GROUP BY A.IDWorker, X1.SurName".
		If Grouping <> "" Then Grouping = " GROUP BY " & Mid(Grouping, 3)
		' The ORDER BY keys come in SortNo order, because the loop read the view rows in that
		' order.
		If Grouping1 <> "" Then Grouping1 = " ORDER BY " & Mid(Grouping1, 3)
		
		' Second pass: the detail rows are grouped and their amounts and quantity summed into new
		' rows of the same daybook. For example, two detail rows of worker 9 with amounts 100 and
		' 50 become one row with IDWorker 9 and Amount 150. SYS_FLAGS is not in this column list,
		' so these rows do not get the -111 mark. With Grouping empty, the aggregate gives one
		' total row, even when no detail rows matched.
		mSAFConnect.ExecuteSQL("INSERT INTO BPDaybookRow (IDBPDaybook, IDSAFUser" & Select3 & ", Amount, AmountBase, AmountRef, Quantity) SELECT " & CStr(IDBPDaybook) & ", " & CStr(UserID) & Select2 & ", SUM(Amount), SUM(AmountBase), SUM(AmountRef), SUM(Quantity) FROM " & FromTableAccount & " WHERE IDBPDaybook=" & CStr(IDBPDaybook) & Grouping & Grouping1, SAFTypeLibNET.SQLExecuteEnum.seUpdate)
		
		' Only the flagged detail rows are deleted; the grouped rows stay. The result of this call
		' is not checked.
		SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BPDaybookRow WHERE IDBPDaybook=" & CStr(IDBPDaybook) & " AND SYS_FLAGS=-111", 0)
		
		If Not CallBack Is Nothing Then
			' A refusal from here on leaves the grouped rows in place, but skips the currency
			' switch and ReturnID.
			If Not CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressMove, "", Nothing) Then
				GoTo MakeReportCancel
			End If
			If Not CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressMove, "", Nothing) Then
				GoTo MakeReportCancel
			End If
		End If
		
		' Currency fields are switched only for this daybook's rows. If that fails, the run goes
		' to Error1.
		If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "BPDaybookRow", pParams, "IDBPDayBook=" & CStr(IDBPDaybook)) Then
			GoTo Error1
		End If
		
		' ReturnID is written only on this path, after the currency switch has succeeded.
		SAFServFunctions.ParamsValue(pParams, "ReturnID") = IDBPDaybook
		
		mSAFConnect.Attributes(SAFTypeLibNET.ISAFConnectAttributeEnum.seLastIDType) = "BPDaybookRow"
		
		MakeReport = True
		
		' HadError is set to True only on this success path. The block below then skips the error
		' message but still moves and stops the progress bar.
		HadError = True
		
' Reached three ways: by falling through on success, by GoTo Error1, and by any runtime error
' after On Error GoTo Error1.
Error1: 
		' The cleanup notifications run with errors ignored, so a failing callback cannot raise
		' from here.
		On Error Resume Next
		If Not (CallBack Is Nothing) Then
			' One last progress move is sent on both success and error.
			CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressMove, "", Nothing)
			
			If HadError = False Then
				' The message text is looked up by the key Mes_ReportError through Translate.
				CallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFTypeLibNET.SAFLanguageEnum.seLanguage2, SAFTypeLibNET.SAFLanguageEnum.seLanguage1), 48, "", "", 0)
			End If
			
			CallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.ProgressStop, "", Nothing)
		End If
		
		Exit Function
' The cancel path comes after Exit Function, so the Error1 block with its ProgressStop never runs
' on cancel. MakeReport stays Nothing.
MakeReportCancel: 
		
		' What remains depends on where the cancel came. After the first delete, the daybook has
		' no rows. After the first insert, the -111 detail rows remain. After the grouped insert,
		' the grouped rows exist without the currency switch, and ReturnID is not set.
		SAFServFunctions.ParamsValue(pParams, "Cancelled") = True
	End Function
	
	
	''' <summary>
	''' False for an empty name and for any name with a character outside letters, digits, "_" and
	''' ".". For example, "A.DocNo;" fails.
	''' </summary>
	Private Function IsFieldName(ByVal pValue As String) As Boolean
		' The empty check is needed because "*[!...]*" can match only a string with at least one
		' character, so "" would otherwise pass. For example, "D_GRProject.Code" passes and
		' "A.DocNo,X" fails on the comma.
		IsFieldName = pValue <> "" AndAlso Not (pValue Like "*[!A-Za-z0-9_.]*")
	End Function
	
	
	''' <summary>
	''' Returns the value unchanged when it holds only digits, commas, spaces and hyphens, and
	''' "NULL" otherwise. An empty string has no other characters and stays empty.
	''' </summary>
	Private Function SafeIDList(ByVal pValue As String) As String
		' For example, "1;2" becomes "NULL". In a category test this gives "=NULL", which no row
		' satisfies under standard SQL null rules.
		If pValue Like "*[!0-9, -]*" Then
			SafeIDList = "NULL"
		Else
			SafeIDList = pValue
		End If
	End Function
	
	
	''' <summary>
	''' Reloads the record by "ID" and sets ReturnID only when FillCodes succeeds. It always returns
	''' Nothing.
	''' </summary>
	Public Function AfterUpdate(ByRef pParams As SAFParamsTypeLib.ISAFParams)
		Dim oBPDayBook As SAFTypeLibNET.ISAFObject
		AfterUpdate = Nothing
		' The record is loaded by this class's own type name through SAFType, read-only, with the
		' first value of ID.
		oBPDayBook = mSAFConnect.Parent.InitObject(SAFType, "", "ID=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", 1)), "", SAFTypeLibNET.SAFRecordSetType.srtStaticReadOnly)
		' ReturnID is taken from the loaded record, not from pParams, so it stays unset when
		' FillCodes reports failure.
		If SAFServFunctions.FillCodes(oBPDayBook) Then
			SAFServFunctions.ParamsValue(pParams, "ReturnID") = oBPDayBook.Field("ID")
		End If
		oBPDayBook = Nothing
	End Function
	
	
	''' <summary>
	''' Errors are ignored here, so a failed switch is not reported. It always returns Nothing.
	''' </summary>
	Public Function SwitchBaseRefFields(ByRef pParams As SAFParamsTypeLib.ISAFParams)
		Dim IDBPDaybook As Integer
		
		'kikka
		On Error Resume Next
		
		' With a non-numeric ID the Integer assignment fails, and On Error Resume Next carries on
		' with IDBPDaybook at 0.
		IDBPDaybook = SAFServFunctions.ParamsValue(pParams, "ID", 1)
		' Uses the same table and row filter as the switch at the end of MakeReport, so it acts on
		' the rows of one daybook.
		SAFServFunctions.SwitchCurFields(mSAFConnect, "BPDaybookRow", pParams, "IDBPDayBook=" & CStr(IDBPDaybook))
		
	End Function
	
	
	
	''' <summary>
	''' Without params, new ones are made and "ID" is set only for a nonzero pID, so ID 0 is never
	''' stored. Unknown names go to mData with pID 0.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements SAFTypeLibNET.ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID <> Nothing Then SAFServFunctions.ParamsValue(params, "ID", 1) = pID
		End If
		' Option Compare Text makes these Case labels match regardless of case, so "makereport"
		' also runs MakeReport.
		Select Case name
			Case "AfterUpdate"
				' The local actions get the params object by reference, possibly the new one.
				' MakeReport writes ReturnID or Cancelled into it.
				Execute = AfterUpdate(params)
			Case "MakeReport"
				Execute = MakeReport(params)
			Case "SwitchBaseRefFields"
				Execute = SwitchBaseRefFields(params)
			Case Else
				Execute = mData.Execute(name, params, 0)
		End Select
	End Function
	
	
	
	''' <summary>
	''' Any field added here whose name ends in IDS, or has the form ID...CAT, gets a filter in
	''' MakeReport automatically. The table and column names are derived from the field name.
	''' </summary>
	Private Sub InitFields()
		Dim oFields As SAFTypeLibNET.ISAFFields
		Dim oField As SAFTypeLibNET.ISAFField
		
		' Clear comes first, so a repeated call rebuilds the same list.
		oFields = mData.Fields
		oFields.Clear()
		
		' ID is the only field here marked initial and given a unique index. Attributes also names
		' it as the clustered and primary key.
		oField = oFields.newField
		With oField
			.Name = "ID"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFInitial) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.IndexType = SAFTypeLibNET.IndexTypeEnum.seIndexTypeUnique
		End With
		oFields.Add(oField)
		
		oField = oFields.newField
		With oField
			.Name = "SYS_FLAGS"
			.FType = SAFTypeLibNET.SAFDataType.seShort
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' WORKERIDS ends in IDS, so MakeReport turns its value into a filter on R.IDWORKER,
			' with the allowed list taken from EREmployee.
			.Name = "WORKERIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "WORKERCUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "WORKERCODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "TAXCUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "TAXCODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "STORECUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "STORECODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "PROJECTCUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "PROJECTCODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' GRTAXIDS filters the single row column R.IDGRTAX.
			.Name = "GRTAXIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' The project, department, company and store ID lists filter a debit and credit pair,
			' for example R.IDD_GRPROJECT and R.IDC_GRPROJECT.
			.Name = "GRPROJECTIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GRDEPARTMENTIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GRCOMPANYIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GRARTICLEIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' The five GB register lists each filter one row column, such as R.IDGBREGISTER5.
			.Name = "GBREGISTER5IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER4IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER3IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER2IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER1IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' The five GA register lists each filter a debit and credit pair, such as
			' R.IDD_GAREGISTER5 and R.IDC_GAREGISTER5.
			.Name = "GAREGISTER5IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER4IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER3IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER2IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER1IDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' EREMPLOYEEIDS filters the booking header column B.IDEREMPLOYEE rather than a row
			' column.
			.Name = "EREMPLOYEEIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' ENDDATE bounds DealDate from above in MakeReport, and it is the value passed on as
			' EndPeriod.
			.Name = "ENDDATE"
			.FType = SAFTypeLibNET.SAFDataType.seDate
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "EMPLOYEECUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "EMPLOYEECODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "DRSTOREIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "DESCRIPTIONCUSE"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "DESCRIPTION"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "DEPARTMENTCUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "DEPARTMENTCODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "COMPANYCUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "COMPANYCODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER5CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER5CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER4CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER4CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER3CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER3CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER2CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER2CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER1CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BREGISTER1CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' BEGINDATE bounds DealDate from below in MakeReport.
			.Name = "BEGINDATE"
			.FType = SAFTypeLibNET.SAFDataType.seDate
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "ARTICLECUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "ARTICLECODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER5CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER5CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER4CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER4CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER3CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER3CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER2CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER2CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER1CUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "AREGISTER1CODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' ACCOUNTIDS matches an account on either the debit or the credit side of a row.
			.Name = "ACCOUNTIDS"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "ACCOUNTCUSE"
			.FType = SAFTypeLibNET.SAFDataType.seBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "ACCOUNTCODES"
			.FType = SAFTypeLibNET.SAFDataType.seString
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' The category fields are integers where "0" means that none is picked. MakeReport
			' strips ID and CAT to get the stem, here EREMPLOYEE, which is checked on the booking
			' header.
			.Name = "IDEREMPLOYEECAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' IDWORKERCAT is checked through EREmployeeCatRel on the row's worker.
			.Name = "IDWORKERCAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' Company, store, project, department and GA register categories take MakeReport's
			' debit-or-credit branch.
			.Name = "IDGRCOMPANYCAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDDRSTORECAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' IDGRARTICLECAT and the GB register categories join their link table on a single row
			' column.
			.Name = "IDGRARTICLECAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGRPROJECTCAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGRDEPARTMENTCAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' IDBRACCOUNTCAT has its own branch, joining BRAccountCatRel on both account columns.
			.Name = "IDBRACCOUNTCAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGAREGISTER1CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGAREGISTER2CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGAREGISTER3CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGAREGISTER4CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGAREGISTER5CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGBREGISTER1CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGBREGISTER2CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGBREGISTER3CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGBREGISTER4CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDGBREGISTER5CAT"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' IDSAFUSER, IDSAFShortCut and IDSAFForms are stored integers that MakeReport's loop
			' skips by name.
			.Name = "IDSAFUSER"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' The shortcut and form links carry a foreign index type, and the user link does not.
			.Name = "IDSAFShortCut"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
			.IndexType = SAFTypeLibNET.IndexTypeEnum.seIndexTypeForeign
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "IDSAFForms"
			.FType = SAFTypeLibNET.SAFDataType.seInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFStored) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLogged) = True
			.IndexType = SAFTypeLibNET.IndexTypeEnum.seIndexTypeForeign
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' A local fixed-length string of size 10. Its name matches no filter pattern in
			' MakeReport.
			.Name = "CurrencyMode"
			.FType = SAFTypeLibNET.SAFDataType.seFixString
			.Size = 10
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.seFLocal) = True
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' The rows are owned members linked by IDBPDAYBOOK = ID.
			.Name = "BPDAYBOOKROW"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "BPDAYBOOKROW"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaMember Or SAFTypeLibNET.LinkAttributeEnum.seLaOwned
			.LinkQuery = "IDBPDAYBOOK=<?>"
			With .LinkProperty
				.Name = "IDBPDAYBOOK"
				.Value = "ID"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' The view rows are owned members linked the same way as the daybook rows. MakeReport
			' reads their Field, IsGrouping and SortNo columns.
			.Name = "BPDAYBOOKVIEW"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "BPDAYBOOKVIEW"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaMember Or SAFTypeLibNET.LinkAttributeEnum.seLaOwned
			.LinkQuery = "IDBPDAYBOOK=<?>"
			With .LinkProperty
				.Name = "IDBPDAYBOOK"
				.Value = "ID"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' Each category link below is local and looks up the category record whose ID equals
			' the matching ID...CAT field.
			.Name = "EREMPLOYEECAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "EREMPLOYEECAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEREMPLOYEECAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' The worker category uses the EREMPLOYEECAT table, matching IDWORKERCAT in
			' MakeReport.
			.Name = "WORKERCAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "EREMPLOYEECAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWORKERCAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GRCOMPANYCAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GRCOMPANYCAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANYCAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "DRSTORECAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "DRSTORECAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDDRSTORECAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GRARTICLECAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GRARTICLECAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRARTICLECAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GRPROJECTCAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GRPROJECTCAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRPROJECTCAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GRDEPARTMENTCAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GRDEPARTMENTCAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRDEPARTMENTCAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "BRACCOUNTCAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "BRACCOUNTCAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDBRACCOUNTCAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER1CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GAREGISTER1CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER1CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER2CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GAREGISTER2CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER2CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER3CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GAREGISTER3CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER3CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER4CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GAREGISTER4CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER4CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GAREGISTER5CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GAREGISTER5CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER5CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER1CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GBREGISTER1CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER1CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER2CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GBREGISTER2CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER2CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER3CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GBREGISTER3CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER3CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER4CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GBREGISTER4CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER4CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			.Name = "GBREGISTER5CAT"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "GBREGISTER5CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER5CAT"
			End With
		End With
		oFields.Add(oField)
		oField = oFields.newField
		With oField
			' This link resolves IDSAFUSER. A dotted set such as "SAFUSER.Name" through Field goes
			' through it.
			.Name = "SAFUSER"
			.FType = SAFTypeLibNET.SAFDataType.seClass
			.LinkObject = "SAFUSER"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.seLaLocal
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFUSER"
			End With
		End With
		oFields.Add(oField)
		' The inner object loads all columns of BPDAYBOOK.
		mData.Query = "SELECT * FROM BPDAYBOOK"
		
	End Sub
	
	''' <summary>
	''' AfterUpdate uses this name to reload the record.
	''' </summary>
	Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
		Get
			SAFType = "BPDaybook"
		End Get
	End Property
	
	
	''' <summary>
	''' Bound to ISAFObject.Init through its Implements clause. The result is mData's.
	''' </summary>
	Private Function Initt() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
		Initt = mData.Init()
	End Function
	
	
	''' <summary>
	''' This member and the navigation members below only forward to mData, so they need SAFConnect
	''' to have been set first.
	''' </summary>
	Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
		AddNew = mData.AddNew()
	End Function
	
	
	Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		' ID fields are checked before every update.
		SAFServFunctions.CheckIDFields(mData)
		' If CheckIDFields raises, mData.Update is not reached.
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
	
	
	''' <summary>
	''' All three options pass through unchanged. By default member queries run and the requery is
	''' not deep.
	''' </summary>
	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	
	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.seFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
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
	
	
	
	''' <summary>
	''' Returns mData's collection, the one InitFields filled.
	''' </summary>
	Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Routes through the Field setter, so let_Field and Field assignment share the dotted-name
	''' handling.
	''' </summary>
	Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
		Field(pIndex) = pValue
	End Sub
	
	
	Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
		Get
			' A read passes the name unchanged, dotted or not, to mData.
			Field = mData.Field(pIndex)
		End Get
		
		
		Set(ByVal Value As Object)
			' Objects other than strings are assigned by reference. A dotted name such as
			' "SAFUSER.Name" sets that field on the linked object.
			If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
				mData.Field(pIndex) = Value
			Else
				If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
					mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.seAExecuteParams, True)
					Dim i As Integer
					' For "SAFUSER.Name" the dot is at position 8, so the link field is
					' Left(...,7) = "SAFUSER" and the inner name is Mid(...,9) = "Name". Only the
					' first dot splits. The rest goes to the linked object as it is.
					i = InStr(1, pIndex, ".", CompareMethod.Binary)
					With CType(mData.Field(Left(pIndex, i - 1)), SAFTypeLibNET.ISAFObject)
						.Field(Mid(pIndex, i + 1)) = Value
					End With
				Else
					' A plain name is set by value through let_Field.
					mData.let_Field(pIndex, Value)
				End If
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
	
	''' <summary>
	''' Routes through the Attributes setter, so both ways of setting choose reference or value in
	''' the same way.
	''' </summary>
	Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
		Attributes(pIndex) = pValue
	End Sub
	
	
	Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
		Get
			Dim oParams As SAFParamsTypeLib.ISAFParams
			Dim aMembers(,) As Object
			Select Case index
				' ID is named as both the clustered and the primary key, in a new params object on
				' each read.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.seAUseClusteredIndex
					oParams = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(oParams, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(oParams, "Primary") = "ID"
					Attributes = oParams
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.seAExistsMembers
					' This makes a 2 x 3 array: member table, link column and False for each of
					' the two members.
					ReDim aMembers(1, 2)
					aMembers(0, 0) = "BPDaybookRow"
					aMembers(0, 1) = "IDBPDAYBOOK"
					aMembers(0, 2) = False
					aMembers(1, 0) = "BPDaybookView"
					aMembers(1, 1) = "IDBPDAYBOOK"
					aMembers(1, 2) = False
					Attributes = aMembers
				' Answered from this class, not from mData.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.seALastError
					Attributes = mErrorDescription
				' Auto search and EK support are reported as off without asking mData.
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.seaIsAutoSearch
					Attributes = False
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.seaIsEKSupport
					Attributes = False
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.seASearchObject
					Attributes = 3052
				Case Else
					' Any other attribute is answered by mData.
					Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			' Objects other than strings are assigned by reference, and other values by value.
			If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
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
			SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
			' mData is created and its fields defined only on the first set. A later set replaces
			' mSAFConnect, but mData keeps the connection it was given first. Members that use
			' mData need this setter to have run.
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				' mData's parent is this wrapper, while this class's own Parent property holds a
				' separate object in mParent.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				' InitFields runs last, because it reads mData.Fields and needs mData in place.
				InitFields()
			End If
		End Set
	End Property
	
	
	
	Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			Parent = mParent
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			mParent = Value
		End Set
	End Property
	
End Class
