Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports WinWrap.Basic
Imports Mellaria.SAF.SAFAccount.UIStrings
Imports Mellaria.SAF.SAFAccount.UIStrings.SAFStrings
Imports System.Runtime.InteropServices


''' <summary>
''' COM-visible business object for the BQStatement type. It implements ISAFObject by wrapping an
''' inner ISAFObject, mData, that it gets from the connection. Most interface members pass straight
''' through to mData. Update, Delete, IsValid, Execute, Field and Attributes add statement-specific
''' behaviour. The public methods MakeQuery and AfterUpdate build WinWrap Basic scripts from row
''' formulas, evaluate them, and write the results into BPStatmAmount and BQBudgetRow.
''' </summary>
<ProgId("BQStatement_NET.BQStatement"), ComVisible(True), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> Public Class BQStatement
	Implements ISAFObject
	
	''' <summary>
	''' Set through the SAFConnect property. That setter also creates mData on the first assignment,
	''' so SAFConnect must be assigned before any other member that touches mData or the connection.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner generic object that holds the record set, the field definitions and the real
	''' persistence. It is created once in the SAFConnect setter and configured by InitFields;
	''' nearly every interface member reads it.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Only stored and returned by the Parent property; no other code in this class reads it.
	''' </summary>
	Private mParent As ISAFObject
	
	''' <summary>
	''' Last error text produced by IsValid or by a rejected Update. It is reported back through
	''' Attributes(saErrorDescription).
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' Script engine used only inside MakeQuery. It is created there when formulas exist, handed to
	''' ComputeScripts and ComputePeriodScripts as a parameter, and shut down and set to Nothing at
	''' MakeQuery's exit label. WithEvents lets tScript_DoEvents attach to it.
	''' </summary>
	Private WithEvents mScript As BasicNoUIObj
	''' <summary>
	''' Dictionary that the generated ComputeAll script fills through SV.Add, one entry per computed
	''' formula name. ComputeScripts and ComputePeriodScripts clear it at their start and read it
	''' back afterwards. MakeQuery creates it together with mScript and releases it on exit.
	''' </summary>
	Private mScriptValues As Scripting.Dictionary
	Friend Const SAXKey As String = "{00000000-0000-0000-0000-000000000000}"
	
	
	''' <summary>
	''' Returns True when the trimmed text can serve as a script identifier. The first character
	''' must be an ASCII letter, underscore, period or one of the extra listed character codes;
	''' every later character may also be a digit. Because s is ByRef it is trimmed in place,
	''' although callers here pass expressions, so their fields stay unchanged. Examples:
	''' "Net.Sales" gives True, "1Total" gives False because of the leading digit, and "Gross
	''' Profit" gives False because the space is not in the accepted set.
	''' </summary>
	Private Function IsKeyword(ByRef s As String) As Boolean
		
		Dim i As Integer
		
		Dim iresp As Boolean
		
		s = Trim(s)
		
		' Empty or all-blank text leaves iresp at its default False.
		If Len(s) = 0 Then GoTo AssignAndExit
		
		Select Case AscW(Left(s, 1))
            ' Same character set as the inner loop except digits, so a name may contain digits but
            ' never start with one.
            Case 97 To 122, 65 To 90, 95, 46, 228, 196, 245, 213, 246, 214, 252, 220
				For i = 1 To Len(s)
					Select Case AscW(Mid(s, i, 1))
                        ' Any character outside the listed ranges jumps out with iresp still
                        ' False.
                        Case 48 To 57, 97 To 122, 65 To 90, 95, 46, 228, 196, 245, 213, 246, 214, 252, 220
						Case Else : GoTo AssignAndExit
					End Select
				Next i
				' Reached only when every character passed the inner check.
				iresp = True
			Case Else : GoTo AssignAndExit
		End Select
		
AssignAndExit: 
		IsKeyword = iresp
		
	End Function

    ''' <summary>
    ''' Copies the inner object's error text into mErrorDescription when mData is invalid, so
    ''' Attributes(saErrorDescription) reports it. In every other case, positioned at EOF or not,
    ''' the result is True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            ISAFObject_IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' When the current user has a nonzero FRCompanyType option under FRDescription, FRDescription
    ''' rows that no longer fit are first detached from this statement; then the record is deleted
    ''' through mData. When the option is 0, only the plain delete runs.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete

        ' deleting is not possible if document is used in a registered form
        With mSAFConnect
            If CInt(.GetUserOption((.UserID), "FRDescription", "FRCompanyType")) <> 0 Then
                Dim RYear As Integer
                ' RYear becomes the latest end year found in FRTaxonomyPeriod. IsNull(...,0)
                ' yields 0 on an empty table, and RYear also stays 0 if no row comes back.
                With .Parent.InitObject("SELECT IsNull(Max(Year(EndDate)), 0) AS EYear FROM FRTaxonomyPeriod", "", "", "", SAFRecordSetType.saRSSimple)
                    If Not .EOF Then
                        RYear = .Field("EYear")
                    End If
                End With
                ' A link is kept only when the row's role maps to the user's company type and the
                ' row's validity covers RYear: ValidFrom <= RYear and (ValidTo = 0 or ValidTo >=
                ' RYear). With RYear = Y, a row with ValidFrom = Y-2 and ValidTo = 0 keeps its
                ' link, while ValidTo = Y-1 clears it. Rows with no role relation count as type 0
                ' through IsNull, and the option is nonzero here, so those rows are always
                ' detached.
                .ExecuteSQL(
                    "UPDATE F SET IDBQStatement = NULL FROM FRDescription F LEFT JOIN FRCompanyTypeRel R ON F.IDFRRole = R.IDFRRole WHERE F.IDBQStatement = " &
                                       CStr(mData.Field("ID")) & " AND (IsNull(R.IDFRCompanyType, 0) <> " & CInt(.GetUserOption((.UserID), "FRDescription", "FRCompanyType")) &
                                       " OR NOT ((ValidTo = 0 OR ValidTo >= " & RYear & ") AND ValidFrom <= " & RYear & "))")
            End If
        End With

        ' The unlink above uses mData.Field("ID") of the current record, so it must run before
        ' this delete moves or clears that record.
        ISAFObject_Delete = mData.Delete
	End Function
	
	''' <summary>
	''' Fills DXCode, stamps TS and clears one flag bit, then checks unique fields. If the check
	''' fails, the edit is cancelled and the function returns its default False with the message
	''' stored. Otherwise mData.Update decides the result.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		' Message returned by CheckUniqueFields; an empty string means no conflict.
		Dim iResult As String

        ' assign DXCode, this should prevent duplicate keys between statements if code is escaped
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML")) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        ' TS gets the local time on every update attempt, including attempts that are later
        ' rejected and cancelled.
        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 whether or not it was set. For SYS_FLAGS 300: 300 Xor
        ' 256 = 44 and 300 And 44 = 44. For 44: 44 Xor 256 = 300 and 44 And 300 = 44. All other
        ' bits keep their value.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)) ' Executed
        iResult = CheckUniqueFields(mData)
        ' On a conflict the pending edit is discarded, the dirty flag is cleared, and the message
        ' is put both into mData's attribute and into mErrorDescription, so either source reports
        ' it.
        If iResult <> "" Then
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saNativeDirtyFlag) = False
            mData.Attributes(ISAFObjectAttributeEnum.saErrorDescription) = iResult
            mErrorDescription = iResult
            Exit Function
        End If

        ' Reached only when the unique check found nothing.
        ISAFObject_Update = mData.Update
    End Function
	
	''' <summary>
	''' Validates the statement's row formulas and then refreshes every budget linked to the
	''' statement; the statement ID comes from params ID/1. The first pass builds one stub function
	''' returning 1 for each valid ReportVar. The second pass evaluates each non-empty Formula
	''' against those stubs. An invalid name or a failed evaluation shows a callback message and
	''' leaves before any budget work. Errors jump to the exit label, which shuts the engine down.
	''' The return value is Nothing on every path.
	''' </summary>
	Public Function AfterUpdate(ByRef params As ISAFParams) As Object
		
		Dim aScript As BasicNoUIObj = Nothing
		
		Dim s As String = ""
		
		Dim iAmount As String
		Dim iLines() As String
		
		Dim iStatmRow As ISAFObject
		Dim iBudget As ISAFObject
		
		Dim iCallBack As ISAFCallback
		Dim iParams As ISAFParams
		
		AfterUpdate = Nothing
		
		On Error GoTo AssignAndExit
		
		' Copies the server's language into the shared global before any message text is built
		' with SStr.
		gSAFLanguage = mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.saSAFLanguage)
		
		' A local engine, separate from mScript, so AfterUpdate does not disturb MakeQuery's
		' engine state. Setup runs Secret, Initialize, EventMode and then the feature extension,
		' all before any Code is assigned.
		aScript = New BasicNoUIObj
		aScript.Secret = New Guid(SAXKey)
		aScript.Initialize()
		aScript.EventMode = True
		
		aScript.AddExtension("$Feature IgnoreOnErrorIntoWithError On")
		
		' Reads ReportVar and Formula of every row of this statement. The same record set is
		' walked twice; FirstRec at the second loop rewinds it.
		iStatmRow = mSAFConnect.Parent.InitObject("SELECT ReportVar, Formula FROM BQStatementRow WHERE IDBQStatement = " & CInt(ParamsValue(params, "ID", "1")), "", "", "", SAFRecordSetType.saRSForwardOnly)
		With iStatmRow
			Do While Not .EOF
				' Dots are replaced by underscores because the name becomes a function name. For
				' example, "Net.Sales" yields "Public Function Net_Sales" with body Net_Sales=1.
				' Names that fail IsKeyword get no stub.
				If IsKeyword(Replace(.Field("ReportVar"), ".", "_", , , vbTextCompare)) Then
					' Each stub returns 1, so any formula that references other report variables
					' evaluates to a number. For example, "Net_Sales + Costs" evaluates to 2. Only
					' the syntax and the names are tested, not the real amounts.
					s = s & vbCrLf & "Public Function " & Trim(Replace(.Field("ReportVar"), ".", "_", , , vbTextCompare)) & vbCrLf & vbTab & Trim(Replace(.Field("ReportVar"), ".", "_", , , vbTextCompare)) & "=1" & vbCrLf & "End Function"
				End If
				.NextRec()
			Loop 
			
			' Second pass: every row with a formula must itself have a valid name and must
			' evaluate to a non-blank result.
			.FirstRec()
			Do While Not .EOF
				If CStr(.Field("Formula")) <> "" Then
                    ' A formula row whose ReportVar is not a valid identifier stops the whole
                    ' method, and no budgets are recalculated.
                    If Not IsKeyword(Replace(.Field("ReportVar"), ".", "_", , , vbTextCompare)) Then
                        If params.Exists("CallBack") Then
                            iCallBack = CType(ParamsValue(params, "CallBack"), ISAFCallback)
                            iCallBack.MsgBox(1001, SStr(str_ErrIncorrectFormulaName, .Field("ReportVar")))
                        End If
                        Exit Function
                    End If
                    ' The same stub code is assigned again for each row. Run is switched on only
                    ' around Evaluate.
                    aScript.Code = s
                    aScript.Run = True
                    iAmount = aScript.Evaluate(Trim(.Field("Formula")))
                    aScript.Run = False

                    ' Fails when the syntax check fails or the evaluation returned blank. The
                    ' message is the formula-error text plus location details: the stub line text
                    ' from the error offset, or the ReportVar, or, when ReportVar is empty, the
                    ' first 20 characters of the formula followed by "...". The engine's error
                    ' text is appended with " - " when it has any.
                    If Not aScript.SyntaxCheck() OrElse Trim(iAmount) = "" Then
                        iAmount = SStr(str_ErrFormulaError)
                        If aScript.Error IsNot Nothing AndAlso aScript.Error.Line > 0 Then
                            iLines = Split(s, vbCrLf)
                            ' Error.Line is 1-based while iLines is 0-based, hence the -1. Because
                            ' s begins with vbCrLf, iLines(0) is empty and the generated lines
                            ' follow it.
                            If Left(iLines(aScript.Error.Line - 1), 16) = "Public Function " Then
                                iAmount = iAmount & Mid(iLines(aScript.Error.Line - 1), aScript.Error.Offset)
                            Else
                                iAmount = iAmount & If(CStr(.Field("ReportVar")) = "", Left(.Field("Formula"), 20) & "...", CStr(.Field("ReportVar")))
                            End If
                        Else
                            iAmount = iAmount & If(CStr(.Field("ReportVar")) = "", Left(.Field("Formula"), 20) & "...", CStr(.Field("ReportVar")))
                        End If
                        If aScript.Error IsNot Nothing Then
                            iAmount = iAmount & If(Trim(aScript.Error.Text) = "", "", " - " & aScript.Error.Text)
                        End If
                        If params.Exists("CallBack") Then
                            iCallBack = CType(ParamsValue(params, "CallBack"), ISAFCallback)
                            iCallBack.MsgBox(1001, iAmount)
                        End If
                        Exit Function
                    End If

				End If
				.NextRec()
			Loop 
		End With
		
		' Budget phase. For each BQBudget of this statement, missing BQBudgetRow rows are inserted
		' for every statement row; NOT EXISTS keeps a rerun from creating duplicates. Then
		' CalculateFormula runs on a single BQBudget object, with params carrying that budget's
		' ID.
		iBudget = mSAFConnect.Parent.NewObject("BQBudget")
		' iStatmRow is reused here for the budget list; the row record set above is no longer
		' needed.
		iStatmRow = mSAFConnect.Parent.InitObject("SELECT ID FROM BQBudget WHERE IDBQStatement = " & CInt(ParamsValue(params, "ID", "1")), "", "", "", SAFRecordSetType.saRSSimple)
		Do While Not iStatmRow.EOF
			mSAFConnect.ExecuteSQL("INSERT INTO BQBudgetRow (IDBQBudget, IDBQStatementRow) SELECT " & CStr(iStatmRow.Field("ID")) & ", A.ID FROM BQStatementRow A WHERE A.IDBQStatement = " & CInt(ParamsValue(params, "ID", "1")) & " AND Not Exists (SELECT * FROM BQBudgetRow X WHERE X.IDBQBudget = " & CStr(iStatmRow.Field("ID")) & " AND A.ID = X.IDBQStatementRow)")
			
			iParams = mSAFConnect.Parent.newISAFParams()
			ParamsValue(iParams, "ID", "1") = iStatmRow.Field("ID")
			iBudget.Execute("CalculateFormula", iParams)
			
			iStatmRow.NextRec()
		Loop 
		' The join uses IDBQStatementRow only, so SortNo is copied onto every budget row in the
		' table, not only this statement's. It runs with saSQLNoTransaction.
		mSAFConnect.ExecuteSQL("UPDATE A SET SortNo = B.SortNo FROM BQBudgetRow A, BQStatementRow B WHERE A.IDBQStatementRow = B.ID", SQLExecuteEnum.saSQLNoTransaction)
		
' Reached on success, on every early error through On Error and in no other way. Each path that
' created the engine shuts it down and disconnects it here, apart from the Exit Function branches
' taken after a callback message.
AssignAndExit: 
		
		If Not aScript Is Nothing Then
			aScript.Shutdown()
			aScript.Disconnect()
		End If
		
	End Function
	
	''' <summary>
	''' Empty handler for the engine's DoEvents event raised by mScript.
	''' </summary>
	Private Sub tScript_DoEvents() Handles mScript.DoEvents
	End Sub
	
	''' <summary>
	''' Fills BPStatmAmount for the current user and one statement (ID/1), with up to twelve date
	''' columns of amounts, base amounts and reference amounts per row. It clears old results,
	''' builds list filters, queries each row's column 1 and columns 2 to 12 through ComputeQuery,
	''' then evaluates row formulas (ComputeScripts) and period formulas (ComputePeriodScripts) in
	''' script code. The callback, when given, receives progress notes; a Notify returning False
	''' cancels the run. The result is True only when every step completes, otherwise Nothing.
	''' </summary>
	Public Function MakeQuery(ByRef pParams As ISAFParams) As Object
		
		Dim k As Integer
		
		Dim iIDBQStatement As Integer
		Dim iIDBRPeriod As Integer
		
		Dim rCallback As ISAFCallback = Nothing
		Dim rStatement, rStatmRow As ISAFObject
		Dim rScript As ISAFObject = Nothing
		Dim iBQList, iBRPeriod As ISAFObject
		Dim iParams As ISAFParams
		
		Dim iBQList_SQL_1 As String = ""
		Dim iBQList_SQL_2 As String = ""
		Dim iBQList_SQL_Amount As String = ""
		
		Dim iBookingType As String
		Dim iPeriod As Object
		
		Dim iSum1 As Double
		Dim iSum2 As Double
		Dim iSum3 As Double
		
		Dim iCalcAmounts As Boolean
		Dim iCalcPFormulas As Boolean
		Dim iColumnDates As Boolean
		Dim iSaveSQLQuery As Boolean
		
		Dim iPeriodLevel(5) As Integer
		
		Dim iBeginDate0(12) As Date
		Dim iEndDate0(12) As Date
		Dim iBeginDate As Date
		Dim iEndDate As Date
		
		MakeQuery = Nothing
		
		' general language
		gSAFLanguage = mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.saSAFLanguage)
		
		' Read before On Error is installed, so an unconvertible ID raises to the caller instead
		' of jumping to the exit label.
		iIDBQStatement = CInt(ParamsValue(pParams, "ID", "1"))
		
        On Error GoTo AssignAndExit

        ' The callback is optional, and every use of it below is guarded by a Nothing check.
        If pParams.Exists("CallBack") Then
            rCallback = CType(ParamsValue(pParams, "CallBack"), ISAFCallback)
        End If
        If Not rCallback Is Nothing Then
            If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingQuery)) Then
                GoTo AssignAndExit
            End If
        End If

        ' Removes this user's previous results for this statement. When the helper reports
        ' failure, the query stops with Nothing.
        If Not SQLDelete(mSAFConnect, "DELETE FROM BPStatmAmount WHERE IDSAFUser = " & mSAFConnect.UserID & " AND IDBQStatement = " & iIDBQStatement) Then
            GoTo AssignAndExit
        End If
        ' refreshing cache will make sure that the changes done just before start are visible
        mSAFConnect.Execute("RefreshCache")

        ' Always True here, so SQL text is stored whenever ComputeQuery returns any.
        iSaveSQLQuery = True

        rStatement = mSAFConnect.Parent.InitObject("SELECT * FROM BQStatement WHERE ID = " & iIDBQStatement, "", "", "", SAFRecordSetType.saRSSimple)
        ' Rows are read in SortNo order. The Level counters below depend on that order, and later
        ' phases rewind and reuse this record set.
        rStatmRow = mSAFConnect.Parent.InitObject("BQStatementRow", "SortNo", "IDBQStatement = " & iIDBQStatement, "", SAFRecordSetType.saRSForwardOnly)
        iBRPeriod = mSAFConnect.Parent.InitObject("BRPeriod", "", "", "", SAFRecordSetType.saRSForwardOnly)
        iBQList = mSAFConnect.Parent.NewObject("BQList")

        ' When the statement has a list, BQList.MakeQuery runs twice in SQLOnly mode over a window
        ' of 30 years either side of today to get its generic ID-list SQL. The first run uses
        ' SwitchDB_CR False and the second True. Each result is wrapped as "<ROW_ALIAS>.ID IN
        ' (SELECT ID FROM (...) FQ)", with the placeholder kept as literal text.
        If CInt(rStatement.Field("IDBQList")) <> 0 Then
            iParams = mSAFConnect.Parent.newISAFParams()
            ParamsValue(iParams, "ID", "1") = rStatement.Field("IDBQList")
            ParamsValue(iParams, "BeginDate") = Today.AddYears(-30)
            ParamsValue(iParams, "BeginDate", "Type") = SAFDataType.saDate
            ParamsValue(iParams, "EndDate") = Today.AddYears(30)
            ParamsValue(iParams, "EndDate", "Type") = SAFDataType.saDate
            ParamsValue(iParams, "SQLOnly") = True
            ParamsValue(iParams, "SwitchDB_CR") = False
            iBQList.Execute("MakeQuery", iParams)
            iBQList_SQL_1 = Trim(CStr(ParamsValue(iParams, "IDListSQLGeneric")))
            iBQList_SQL_1 = "<ROW_ALIAS>.ID IN (SELECT ID FROM (" & iBQList_SQL_1 & ") FQ)"

            ParamsValue(iParams, "SwitchDB_CR") = True
            iBQList.Execute("MakeQuery", iParams)
            iBQList_SQL_2 = Trim(CStr(ParamsValue(iParams, "IDListSQLGeneric")))
            iBQList_SQL_2 = "<ROW_ALIAS>.ID IN (SELECT ID FROM (" & iBQList_SQL_2 & ") FQ)"
        End If
        ' Caller filters are ANDed in parentheses. A list filter X plus Filter Y gives "X AND
        ' (Y)". With no list, Filter Y alone gives "(Y)". CRFilter is added the same way to the
        ' second filter.
        If Trim(CStr(ParamsValue(pParams, "Filter"))) <> "" Then
            iBQList_SQL_1 = iBQList_SQL_1 & If(Len(iBQList_SQL_1) = 0, "", " AND ") & "(" & Trim(CStr(ParamsValue(pParams, "Filter"))) & ")"
        End If
        If Trim(CStr(ParamsValue(pParams, "CRFilter"))) <> "" Then
            iBQList_SQL_2 = iBQList_SQL_2 & If(Len(iBQList_SQL_2) = 0, "", " AND ") & "(" & Trim(CStr(ParamsValue(pParams, "CRFilter"))) & ")"
        End If

        ' Reads the per-column dates BeginDate1..12 and EndDate1..12. iColumnDates is set when any
        ' column from 2 onward has a begin date after the 1900 threshold; that later prevents the
        ' shortcut that skips columns 2 to 12.
        For k = 1 To 12
            iBeginDate0(k) = CDate(ParamsValue(pParams, "BeginDate" & k))
            iEndDate0(k) = CDate(ParamsValue(pParams, "EndDate" & k))

            If k > 1 AndAlso iBeginDate0(k) > #1/1/1900# Then
                iColumnDates = True
            End If
        Next k
        With rStatement
            ' A statement-level pFormula or PFormula2..12 alone is enough to request the
            ' period-formula phase.
            If Len(Trim(.Field("pFormula"))) > 0 Then
                iCalcPFormulas = True
            Else
                For k = 2 To 12
                    If Len(Trim(.Field("PFormula" & k))) > 0 Then
                        iCalcPFormulas = True
                        Exit For
                    End If
                Next k
            End If
        End With

        With rStatmRow
            If Not rCallback Is Nothing Then
                If Not .EOF Then
                    ' The progress range is the row count plus one.
                    If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyRange, SStr(str_BQS_ComputingQuery), .Count + 1) Then
                        Exit Function
                    End If
                End If
            End If
            Do While Not .EOF
                ' iPeriodLevel keeps outline counters for six levels. A row with Level L from 1 to
                ' 6 increments counter L-1; lower counters that are still 0 become 1, and counters
                ' from index L upward reset to 0. Levels 1,2,2,1 give (1,0..), (1,1,0..),
                ' (1,2,0..), (2,0..). Level 0 zeroes every counter. Level 7 or more increments
                ' nothing and only turns zeros into 1.
                If CInt(.Field("Level")) >= 1 AndAlso CInt(.Field("Level")) <= 6 Then
                    iPeriodLevel(CInt(.Field("Level")) - 1) = iPeriodLevel(CInt(.Field("Level")) - 1) + 1
                End If
                For k = 0 To 5
                    If k < CInt(.Field("Level")) AndAlso iPeriodLevel(k) = 0 Then
                        iPeriodLevel(k) = 1
                    ElseIf k >= CInt(.Field("Level")) Then
                        iPeriodLevel(k) = 0
                    End If
                Next k
                ' A row with ReportData is inserted as text only, with name, description, data and
                ' levels but no amounts or dates, and it gets no query or formula. Quotes are
                ' doubled for the SQL literal. Description_Eng is used when ReportLanguage is
                ' non-empty and the English text exists; otherwise Description is used.
                If Len(Trim(.Field("ReportData"))) > 0 Then
                    mSAFConnect.ExecuteSQL("INSERT INTO BPStatmAmount (Name, Description, ReportData, SortNo, IDBQStatement, IDBQStatementRow, IDSAFUser, Level1, Level2, Level3, Level4, Level5, Level6, AmountMultiplier) VALUES ('" & Replace(Trim(.Field("ReportVar")), "'", "''", , , CompareMethod.Binary) & "', '" & Replace(If(CStr(ParamsValue(pParams, "ReportLanguage")) = "" OrElse Trim(.Field("Description_Eng")) = "", Trim(.Field("Description")), Trim(.Field("Description_Eng"))), "'", "''", , , vbTextCompare) & "', '" & Replace(Trim(.Field("ReportData")), "'", "''", , , CompareMethod.Binary) & "', " & CStr(.Field("SortNo")) & ", " & iIDBQStatement & ", " & CStr(.Field("ID")) & ", " & mSAFConnect.UserID & ", " & iPeriodLevel(0) & ", " & iPeriodLevel(1) & ", " & iPeriodLevel(2) & ", " & iPeriodLevel(3) & ", " & iPeriodLevel(4) & ", " & iPeriodLevel(5) & ", " & SQLDouble(CDec(.Field("AmountMultiplier"))) & ")")
                    If Not rCallback Is Nothing Then
                        If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingQuery)) Then
                            GoTo AssignAndExit
                        End If
                    End If
                Else
                    ' Any row formula turns on the amount-script phase, and any row PFormula turns
                    ' on the period-script phase.
                    If Len(Trim(.Field("Formula"))) > 0 Then
                        iCalcAmounts = True
                    End If
                    If Len(Trim(.Field("pFormula"))) > 0 Then
                        iCalcPFormulas = True
                    Else
                        For k = 2 To 12
                            If Len(Trim(.Field("PFormula" & k))) > 0 Then
                                iCalcPFormulas = True
                                Exit For
                            End If
                        Next k
                    End If
                    ' A blank BookingType defaults to "F". Only "B" makes ComputeQuery subtract
                    ' the CR-side query.
                    If CStr(.Field("BookingType")) = "" Then
                        iBookingType = "F"
                    Else
                        iBookingType = .Field("BookingType")
                    End If
                    ' Column 1 dates follow this precedence when the CountPeriodBegin parameter is
                    ' 0: explicit BeginDate/EndDate when BeginDate is at or after the 1900
                    ' threshold, else BeginDate1/EndDate1. In all other cases the row's period, or
                    ' the statement's period, is computed.
                    If CDate(ParamsValue(pParams, "BeginDate")) >= #1/1/1900# AndAlso CInt(ParamsValue(pParams, "CountPeriodBegin")) = 0 Then
                        ' begin and end date are given
                        iBeginDate = CDate(ParamsValue(pParams, "BeginDate"))
                        iEndDate = CDate(ParamsValue(pParams, "EndDate"))
                    ElseIf iBeginDate0(1) >= #1/1/1900# AndAlso CInt(ParamsValue(pParams, "CountPeriodBegin")) = 0 Then
                        iBeginDate = iBeginDate0(1)
                        iEndDate = iEndDate0(1)
                    Else
                        iIDBRPeriod = CInt(.Field("IDBRPeriod"))
                        If iIDBRPeriod = 0 Then
                            iIDBRPeriod = CInt(rStatement.Field("IDBRPeriod"))
                        End If
                        ' With no period on the row or the statement, the column starts at the OLE
                        ' automation zero date and ends at a reference date. That is BeginDate
                        ' when both the row's and the parameter's CountPeriodBegin are nonzero,
                        ' otherwise EndDate.
                        If iIDBRPeriod = 0 Then
                            iBeginDate = Date.FromOADate(0)
                            If CInt(.Field("CountPeriodBegin")) <> 0 AndAlso CInt(ParamsValue(pParams, "CountPeriodBegin")) <> 0 Then
                                iEndDate = CDate(ParamsValue(pParams, "BeginDate"))
                            Else
                                iEndDate = CDate(ParamsValue(pParams, "EndDate"))
                            End If
                        Else
                            ' The same CountPeriodBegin rule chooses the reference date passed to
                            ' CalcPeriod. The result is expected to be a two-element array (begin,
                            ' end). Anything else produces a message naming the row's period code
                            ' and ends the whole query with Nothing.
                            iParams = mSAFConnect.Parent.newISAFParams()
                            ParamsValue(iParams, "ID", "1") = iIDBRPeriod
                            If CInt(.Field("CountPeriodBegin")) <> 0 AndAlso CInt(ParamsValue(pParams, "CountPeriodBegin")) <> 0 Then
                                ParamsValue(iParams, "RefDate") = ParamsValue(pParams, "BeginDate")
                            Else
                                ParamsValue(iParams, "RefDate") = ParamsValue(pParams, "EndDate")
                            End If
                            iPeriod = ComputePeriod(iBRPeriod, iParams)
                            If Not IsArray(iPeriod) Then
                                If Not rCallback Is Nothing Then
                                    rCallback.MsgBox(1001, SStr(str_ErrIncorrectPeriod, .Field("BRPeriod.Code")))
                                End If
                                GoTo AssignAndExit
                            Else
                                iBeginDate = CDate(CType(iPeriod, Object())(0))
                                iEndDate = CDate(CType(iPeriod, Object())(1))
                            End If
                        End If
                    End If
                    If Not rCallback Is Nothing Then
                        If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingQuery)) Then
                            GoTo AssignAndExit
                        End If
                    End If
                    ' Returns three sums and the SQL used. RptCurMode "REF" passes pSwitchRef
                    ' True, which swaps which of base and reference amount becomes the main sum.
                    ComputeQuery(iBQList, CInt(.Field("ID")), CInt(.Field("IDBQList")), iBookingType, iBeginDate, iEndDate, .Field("QuantField"), CStr(ParamsValue(pParams, "RptCurMode")) = "REF", iBQList_SQL_1, iBQList_SQL_2, iSum1, iSum2, iSum3, iBQList_SQL_Amount)
                    ' Creates the row's record with column 1 values. ReportData is set to
                    ' "Formula" or "Query", the marker that ComputeScripts later reads to choose
                    ' between a plain function and an orig__ function for the row.
                    mSAFConnect.ExecuteSQL("INSERT INTO BPStatmAmount (Name, Amount, AmountBase, AmountRef, Description, ReportData, SortNo, IDBQStatement, IDBQStatementRow, IDSAFUser, Level1, Level2, Level3, Level4, Level5, Level6, AmountMultiplier, BeginDate1, EndDate1) VALUES ('" & Replace(Trim(.Field("ReportVar")), "'", "''", , , CompareMethod.Binary) & "', " & SQLDouble(iSum1) & ", " & SQLDouble(iSum2) & ", " & SQLDouble(iSum3) & ", '" & Replace(If(CStr(ParamsValue(pParams, "ReportLanguage")) = "" OrElse Trim(.Field("Description_Eng")) = "", Trim(.Field("Description")), Trim(.Field("Description_Eng"))), "'", "''", , , vbTextCompare) & "', '" & If(Len(Trim(.Field("Formula"))) > 0, "Formula", "Query") & "', " & CStr(.Field("SortNo")) & ", " & iIDBQStatement & ", " & CStr(.Field("ID")) & ", " & mSAFConnect.UserID & ", " & iPeriodLevel(0) & ", " & iPeriodLevel(1) & ", " & iPeriodLevel(2) & ", " & iPeriodLevel(3) & ", " & iPeriodLevel(4) & ", " & iPeriodLevel(5) & ", " & SQLDouble(CDec(.Field("AmountMultiplier"))) & ", " & SQLDate(iBeginDate) & ", " & SQLDate(iEndDate) & ")")
                    ' The query SQL for column 1 goes into SQLQuery, matched by row ID and user.
                    If iSaveSQLQuery AndAlso Trim(iBQList_SQL_Amount) <> "" Then
                        'set BQList_SQL to the first Column
                        mSAFConnect.ExecuteSQL("UPDATE BPStatmAmount SET SQLQuery = '" & Replace(iBQList_SQL_Amount, "'", "''", , , CompareMethod.Binary) & "' WHERE IDBQStatementRow = " & CStr(.Field("ID")) & " AND IDSAFUser = " & mSAFConnect.UserID)
                    End If

                    ' When an explicit date range is given without CountPeriodBegin,
                    ' AllPeriodsIncluded or per-column dates, only column 1 is computed and
                    ' columns 2 to 12 stay empty.
                    If CDate(ParamsValue(pParams, "BeginDate")) >= #1/1/1900# AndAlso CInt(ParamsValue(pParams, "CountPeriodBegin")) = 0 AndAlso CInt(ParamsValue(pParams, "AllPeriodsIncluded")) = 0 AndAlso Not iColumnDates Then
                        GoTo FinishedWithRow
                    End If
                    ' For each further column, its own BeginDate k/EndDate k parameters win when
                    ' set. Otherwise the row's IDPeriod k, or failing that the statement's, is
                    ' computed. A column with no period at all is skipped unless
                    ' AllPeriodsIncluded is set.
                    For k = 2 To 12
                        ' following columns
                        If iBeginDate0(k) > #1/1/1900# Then
                            iBeginDate = iBeginDate0(k)
                            iEndDate = iEndDate0(k)
                        Else
                            iIDBRPeriod = CInt(.Field("IDPeriod" & k))
                            If iIDBRPeriod = 0 Then
                                iIDBRPeriod = CInt(rStatement.Field("IDPeriod" & k))
                                If iIDBRPeriod = 0 AndAlso CInt(ParamsValue(pParams, "AllPeriodsIncluded")) = 0 Then
                                    Continue For
                                End If
                            End If
                            ' In AllPeriodsIncluded mode the underscored parameters
                            ' BeginDate_k/EndDate_k apply, a separate family from BeginDate k. A
                            ' column whose EndDate_k is before the threshold is skipped. With
                            ' BeginDate_k set, both dates are used directly; otherwise EndDate_k
                            ' becomes the period reference date.
                            If CDate(ParamsValue(pParams, "EndDate_" & k)) < #1/1/1900# AndAlso CInt(ParamsValue(pParams, "AllPeriodsIncluded")) <> 0 Then
                                Continue For
                            End If
                            iParams = mSAFConnect.Parent.newISAFParams()
                            ParamsValue(iParams, "ID", "1") = iIDBRPeriod
                            If CInt(ParamsValue(pParams, "AllPeriodsIncluded")) <> 0 Then
                                If CDate(ParamsValue(pParams, "BeginDate_" & k)) < #1/1/1900# Then
                                    ParamsValue(iParams, "RefDate") = ParamsValue(pParams, "EndDate_" & k)
                                Else
                                    iBeginDate = CDate(ParamsValue(pParams, "BeginDate_" & k))
                                    iEndDate = CDate(ParamsValue(pParams, "EndDate_" & k))
                                    GoTo BeginAndEndDateComputed
                                End If
                            Else
                                ' Outside AllPeriodsIncluded, the reference date follows the same
                                ' CountPeriodBegin rule as column 1.
                                If CInt(.Field("CountPeriodBegin")) <> 0 AndAlso CInt(ParamsValue(pParams, "CountPeriodBegin")) <> 0 Then
                                    ParamsValue(iParams, "RefDate") = ParamsValue(pParams, "BeginDate")
                                Else
                                    ParamsValue(iParams, "RefDate") = ParamsValue(pParams, "EndDate")
                                End If
                            End If

                            ' A failed period computation shows the column's period code. In
                            ' AllPeriodsIncluded mode only that column is skipped; otherwise the
                            ' whole query ends with Nothing.
                            iPeriod = ComputePeriod(iBRPeriod, iParams)
                            If Not IsArray(iPeriod) Then
                                If Not rCallback Is Nothing Then
                                    rCallback.MsgBox(1001, SStr(str_ErrIncorrectPeriod, .Field("Period" & k & ".Code")))
                                End If
                                If CInt(ParamsValue(pParams, "AllPeriodsIncluded")) <> 0 Then
                                    Continue For
                                Else
                                    GoTo AssignAndExit
                                End If
                            Else
                                iBeginDate = CDate(CType(iPeriod, Object())(0))
                                iEndDate = CDate(CType(iPeriod, Object())(1))
                            End If
                        End If
' Jump target for the AllPeriodsIncluded branch that already has explicit dates.
BeginAndEndDateComputed:
                        ComputeQuery(iBQList, CInt(.Field("ID")), CInt(.Field("IDBQList")), iBookingType, iBeginDate, iEndDate, .Field("QuantField"), CStr(ParamsValue(pParams, "RptCurMode")) = "REF", iBQList_SQL_1, iBQList_SQL_2, iSum1, iSum2, iSum3, iBQList_SQL_Amount)
                        ' Column fields are addressed by number. For k = 3 this sets Amount3,
                        ' Amount3Base, Amount3Ref, BeginDate3 and EndDate3 on the row inserted
                        ' above.
                        mSAFConnect.ExecuteSQL("UPDATE BPStatmAmount SET Amount" & k & " = " & SQLDouble(iSum1) & ", Amount" & k & "Base = " & SQLDouble(iSum2) & ", Amount" & k & "Ref = " & SQLDouble(iSum3) & ", BeginDate" & k & " = " & SQLDate(iBeginDate) & ", EndDate" & k & " = " & SQLDate(iEndDate) & " WHERE IDBQStatementRow = " & CStr(.Field("ID")) & " AND IDSAFUser = " & mSAFConnect.UserID)
                        If iSaveSQLQuery AndAlso Trim(iBQList_SQL_Amount) <> "" Then
                            ' The SQL for column k goes into SQLQuery k, next to SQLQuery for
                            ' column 1.
                            mSAFConnect.ExecuteSQL("UPDATE BPStatmAmount SET SQLQuery" & k & " = '" & Replace(iBQList_SQL_Amount, "'", "''", , , CompareMethod.Binary) & "' WHERE IDBQStatementRow = " & CStr(.Field("ID")) & " AND IDSAFUser = " & mSAFConnect.UserID)
                        End If
                    Next k
                End If
' Rows with a ReportData text and rows that take the column shortcut both continue here.
FinishedWithRow: 
                .NextRec()
            Loop 
        End With

        ' The engine is built only when some formula exists. rScript is loaded after all inserts,
        ' so it sees every amount just written for this user and statement. The generated
        ' ComputeAll calls SV.Add, which is served by the dictionary registered as the extension.
        If iCalcAmounts OrElse iCalcPFormulas Then
            rScript = mSAFConnect.Parent.InitObject("SELECT * FROM BPStatmAmount WHERE IDSAFUser = " & mSAFConnect.UserID & " AND IDBQStatement = " & iIDBQStatement, "", "", "", SAFRecordSetType.saRSSimple)

            mScript = New BasicNoUIObj
            mScript.Secret = New Guid(SAXKey)
            mScript.Initialize()
            mScript.EventMode = True
            mScript.AddExtension("$Feature IgnoreOnErrorIntoWithError On")
            mScriptValues = New Scripting.Dictionary
            mScript.AddExtension("-SV.", mScriptValues)
        End If

        ' Amount formulas are evaluated separately for each of 36 fields: Amount, AmountBase and
        ' AmountRef, then Amount k, Amount k Base and Amount k Ref for k = 2 to 12. Each call
        ' rebuilds the whole script from the stored values of that one field.
        If iCalcAmounts Then
            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyRange, SStr(str_BQS_ComputingFormulas), 15) Then
                    GoTo AssignAndExit
                End If
            End If

            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingFormulas), 0) Then
                    GoTo AssignAndExit
                End If
            End If

            ' A False result, from a syntax error or a runtime error inside the helper, ends the
            ' query with Nothing.
            If Not ComputeScripts(rCallback, mScript, rScript, rStatmRow, "Amount") Then
                GoTo AssignAndExit
            End If

            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingFormulas)) Then
                    GoTo AssignAndExit
                End If
            End If

            If Not ComputeScripts(rCallback, mScript, rScript, rStatmRow, "AmountBase") Then
                GoTo AssignAndExit
            End If

            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingFormulas)) Then
                    GoTo AssignAndExit
                End If
            End If

            If Not ComputeScripts(rCallback, mScript, rScript, rStatmRow, "AmountRef") Then
                GoTo AssignAndExit
            End If

            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingFormulas)) Then
                    GoTo AssignAndExit
                End If
            End If

            For k = 2 To 12
                If Not ComputeScripts(rCallback, mScript, rScript, rStatmRow, "Amount" & k) Then
                    GoTo AssignAndExit
                End If
                If Not ComputeScripts(rCallback, mScript, rScript, rStatmRow, "Amount" & k & "Base") Then
                    GoTo AssignAndExit
                End If
                If Not ComputeScripts(rCallback, mScript, rScript, rStatmRow, "Amount" & k & "Ref") Then
                    GoTo AssignAndExit
                End If
                If Not rCallback Is Nothing Then
                    If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingFormulas)) Then
                        GoTo AssignAndExit
                    End If
                End If
            Next k
        End If

        ' The period-formula phase runs after the amount formulas, so it reads amounts that those
        ' formulas may already have rewritten.
        If iCalcPFormulas Then
            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyRange, SStr(str_BQS_ComputingPFormulas), 3) Then
                    GoTo AssignAndExit
                End If
            End If

            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingPFormulas), 0) Then
                    GoTo AssignAndExit
                End If
            End If
            ' Reloads the amounts with L, L2..L12, which give for each column the larger of the
            ' row's and the statement's PFormula length. ComputePeriodScripts treats 0 as "no
            ' period formula for this column" and emits a plain value function, otherwise an
            ' orig__ function.
            rScript = mSAFConnect.Parent.InitObject("SELECT A.*, (case when Len(cast(B.PFormula as nvarchar)) > Len(cast(C.PFormula as nvarchar)) then Len(cast(B.PFormula as nvarchar)) else Len(cast(C.PFormula as nvarchar)) end) AS L, (case when Len(cast(B.PFormula2 as nvarchar)) > Len(cast(C.PFormula2 as nvarchar)) then Len(cast(B.PFormula2 as nvarchar)) else Len(cast(C.PFormula2 as nvarchar)) end) AS L2, (case when Len(cast(B.PFormula3 as nvarchar)) > Len(cast(C.PFormula3 as nvarchar)) then Len(cast(B.PFormula3 as nvarchar)) else Len(cast(C.PFormula3 as nvarchar)) end) AS L3, (case when Len(cast(B.PFormula4 as nvarchar)) > Len(cast(C.PFormula4 as nvarchar)) then Len(cast(B.PFormula4 as nvarchar)) else Len(cast(C.PFormula4 as nvarchar)) end) AS L4, (case when Len(cast(B.PFormula5 as nvarchar)) > Len(cast(C.PFormula5 as nvarchar)) then Len(cast(B.PFormula5 as nvarchar)) else Len(cast(C.PFormula5 as nvarchar)) end) AS L5, (case when Len(cast(B.PFormula6 as nvarchar)) > Len(cast(C.PFormula6 as nvarchar)) then Len(cast(B.PFormula6 as nvarchar)) else Len(cast(C.PFormula6 as nvarchar)) end) AS L6, (case when Len(cast(B.PFormula7 as nvarchar)) > Len(cast(C.PFormula7 as nvarchar)) then Len(cast(B.PFormula7 as nvarchar)) else Len(cast(C.PFormula7 as nvarchar)) end) AS L7, (case when Len(cast(B.PFormula8 as nvarchar)) > Len(cast(C.PFormula8 as nvarchar)) then Len(cast(B.PFormula8 as nvarchar)) else Len(cast(C.PFormula8 as nvarchar)) end) AS L8, (case when Len(cast(B.PFormula9 as nvarchar)) > Len(cast(C.PFormula9 as nvarchar)) then Len(cast(B.PFormula9 as nvarchar)) else Len(cast(C.PFormula9 as nvarchar)) end) AS L9, (case when Len(cast(B.PFormula10 as nvarchar)) > Len(cast(C.PFormula10 as nvarchar)) then Len(cast(B.PFormula10 as nvarchar)) else Len(cast(C.PFormula10 as nvarchar)) end) AS L10, (case when Len(cast(B.PFormula11 as nvarchar)) > Len(cast(C.PFormula11 as nvarchar)) then Len(cast(B.PFormula11 as nvarchar)) else Len(cast(C.PFormula11 as nvarchar)) end) AS L11, (case when Len(cast(B.PFormula12 as nvarchar)) > Len(cast(C.PFormula12 as nvarchar)) then Len(cast(B.PFormula12 as nvarchar)) else Len(cast(C.PFormula12 as nvarchar)) end) AS L12 FROM (BPStatmAmount A LEFT JOIN BQStatementRow B ON A.IDBQStatementRow = B.ID) LEFT JOIN BQStatement C ON A.IDBQStatement = C.ID WHERE A.IDSAFUser = " & mSAFConnect.UserID & " AND A.IDBQStatement = " & iIDBQStatement, "", "", "", SAFRecordSetType.saRSSimple)

            ' Three passes, for the "", "Base" and "Ref" field families, in that order.
            If Not ComputePeriodScripts(rCallback, mScript, rScript, rStatmRow, "") Then
                GoTo AssignAndExit
            End If

            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingPFormulas)) Then
                    GoTo AssignAndExit
                End If
            End If
            If Not ComputePeriodScripts(rCallback, mScript, rScript, rStatmRow, "Base") Then
                GoTo AssignAndExit
            End If

            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingPFormulas)) Then
                    GoTo AssignAndExit
                End If
            End If
            If Not ComputePeriodScripts(rCallback, mScript, rScript, rStatmRow, "Ref") Then
                GoTo AssignAndExit
            End If

            If Not rCallback Is Nothing Then
                If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, SStr(str_BQS_ComputingPFormulas)) Then
                    GoTo AssignAndExit
                End If
            End If
        End If

        ' Runs the currency switch over this user's rows for this statement after all amounts are
        ' final. A failure returns Nothing.
        If Not SwitchCurFields(mSAFConnect, "BPStatmAmount", pParams, "IDSAFUser = " & mSAFConnect.UserID & " AND IDBQStatement = " & iIDBQStatement) Then
            GoTo AssignAndExit
        End If

        If Not rCallback Is Nothing Then
            If Not rCallback.Notify(1001, enuSAFNotifies.saNotifyStart, "") Then
                GoTo AssignAndExit
            End If
        End If

        ' Only this path returns True; every jump to the exit label leaves Nothing.
        MakeQuery = True 'assign True, because everything went well

' Runs on success, on error and on cancellation. The dictionary is emptied and released, and the
' engine is shut down, disconnected and cleared, so the next MakeQuery call starts from a new
' engine.
AssignAndExit:
        If Not mScript Is Nothing Then
            If Not mScriptValues Is Nothing Then
                mScriptValues.RemoveAll()
                mScriptValues = Nothing
            End If
            mScript.Shutdown()
            mScript.Disconnect()
            mScript = Nothing
        End If

    End Function


    ''' <summary>
    ''' Caches CalcPeriod results per object instance under the key "ID#RefDate". A Static local in
    ''' an instance method lives as long as the instance, so results are reused across MakeQuery
    ''' calls, and that includes non-array failure results. pPeriod is only used on a cache miss.
    ''' </summary>
    Private Function ComputePeriod(ByRef pPeriod As ISAFObject, ByRef pParams As ISAFParams) As Object

        Static oldPeriods As Collections.Generic.Dictionary(Of String, Object)

        If oldPeriods Is Nothing Then
            oldPeriods = New Collections.Generic.Dictionary(Of String, Object)
        End If
        With pParams
            ' The key uses CStr of the date, so it follows the current culture's format. For
            ' period 12 it is "12#" followed by that text.
            Dim iIDp As String = CStr(ParamsValue(pParams, "ID", "1")) & "#" & CStr(CDate(ParamsValue(pParams, "RefDate")))

            If oldPeriods.ContainsKey(iIDp) Then

                ComputePeriod = oldPeriods(CStr(iIDp))

            Else
                ComputePeriod = pPeriod.Execute("CalcPeriod", pParams)
                oldPeriods.Add(CStr(iIDp), ComputePeriod)
            End If


        End With

    End Function
	
	' compute qty. If BeginDate = #12:00:00 AM# then period BeginDate - EndDate is computed
	Private Function ComputeQuery(ByRef pBQList As ISAFObject, ByVal pID As Integer, ByVal pIDBQList As Integer, ByVal pBookingType As String, ByVal pRowBDate As Date, ByVal pRowEDate As Date, ByVal pQuantField As String, ByVal pSwitchRef As Boolean, ByVal pFilter As String, ByVal pCRFilter As String, ByRef pSum1 As Double, ByRef pSum2 As Double, ByRef pSum3 As Double, ByRef pIDListSQL As String) As Boolean
		
		' Runs one BQList query for a statement row and date range and returns three sums through
		' pSum1..3, plus the SQL used through pIDListSQL. For booking type "B" rows that have
		' conditions, a second CR-side query is subtracted and its SQL is merged by UNION ALL. The
		' result is always True; any failure raises to the caller's handler.
		Dim s As String
		Dim iParams As ISAFParams = mSAFConnect.Parent.newISAFParams
		' The list ID, row ID, dates and filter are passed on to BQList.MakeQuery; the first run
		' is the non-CR one.
		ParamsValue(iParams, "ID", "1") = pIDBQList
		ParamsValue(iParams, "IDBQStatementRow") = pID
		ParamsValue(iParams, "BeginDate") = pRowBDate
		ParamsValue(iParams, "BeginDate", "Type") = SAFDataType.saDate
		ParamsValue(iParams, "EndDate") = pRowEDate
		ParamsValue(iParams, "EndDate", "Type") = SAFDataType.saDate
		ParamsValue(iParams, "AdditionalFilter") = pFilter
		ParamsValue(iParams, "SwitchDB_CR") = False
		
		Dim iCondition As ISAFObject

        ' Chooses which list fields fill the three sums. Default/Amount gives Amount, AmountBase,
        ' AmountRef. AmountBase gives AmountBase, AmountBase, AmountRef, or AmountRef, AmountBase,
        ' AmountRef when switched. AmountRef gives AmountRef, AmountRef, AmountBase, or
        ' AmountBase, AmountRef, AmountBase when switched. Any other name requests that single
        ' field.
        Select Case pQuantField

            Case "", "Amount"
                ParamsValue(iParams, "SumFields", "1", "Name") = "Amount"
                ParamsValue(iParams, "SumFields", "2", "Name") = "AmountBase"
                ParamsValue(iParams, "SumFields", "3", "Name") = "AmountRef"
            Case "AmountBase"
                If pSwitchRef Then
                    ParamsValue(iParams, "SumFields", "1", "Name") = "AmountRef"
                    ParamsValue(iParams, "SumFields", "2", "Name") = "AmountBase"
                    ParamsValue(iParams, "SumFields", "3", "Name") = "AmountRef"
                Else
                    ParamsValue(iParams, "SumFields", "1", "Name") = "AmountBase"
                    ParamsValue(iParams, "SumFields", "2", "Name") = "AmountBase"
                    ParamsValue(iParams, "SumFields", "3", "Name") = "AmountRef"
                End If
            Case "AmountRef"
                If pSwitchRef Then
                    ParamsValue(iParams, "SumFields", "1", "Name") = "AmountBase"
                    ParamsValue(iParams, "SumFields", "2", "Name") = "AmountRef"
                    ParamsValue(iParams, "SumFields", "3", "Name") = "AmountBase"
                Else
                    ParamsValue(iParams, "SumFields", "1", "Name") = "AmountRef"
                    ParamsValue(iParams, "SumFields", "2", "Name") = "AmountRef"
                    ParamsValue(iParams, "SumFields", "3", "Name") = "AmountBase"
                End If
            Case Else
                ParamsValue(iParams, "SumFields", "1", "Name") = pQuantField
        End Select
        pBQList.Execute("MakeQuery", iParams)
        pIDListSQL = Trim(CStr(ParamsValue(iParams, "IDListSQL")))
        ' More than one SumFields entry means the three-field form. A single custom field is
        ' copied into all three sums.
        If ParamsCount(iParams, "SumFields") > 1 Then
            pSum1 = ParamsValue(iParams, "SumFields", "1", "Value")
            pSum2 = ParamsValue(iParams, "SumFields", "2", "Value")
            pSum3 = ParamsValue(iParams, "SumFields", "3", "Value")
            ' The values are reset to 0 before the same params object is reused for the CR query,
            ' so the subtraction below reads only what that second run writes.
            ParamsValue(iParams, "SumFields", "1", "Value") = 0
            ParamsValue(iParams, "SumFields", "2", "Value") = 0
            ParamsValue(iParams, "SumFields", "3", "Value") = 0
        Else
            pSum1 = ParamsValue(iParams, "SumFields", "1", "Value")
            pSum2 = pSum1
            pSum3 = pSum1
            ParamsValue(iParams, "SumFields", "1", "Value") = 0
        End If
        ' Only "B" rows with at least one BQStatmCondition get the CR query with pCRFilter, and
        ' its sums are subtracted. For example, a first query of 500 and a CR query of 120 leave
        ' 380.
        If pBookingType = "B" Then
            iCondition = mSAFConnect.Parent.InitObject("SELECT ID FROM BQStatmCondition WHERE IDBQStatementRow = " & pID, "", "", "", SAFRecordSetType.saRSSimple)
            If Not iCondition.EOF Then
                ParamsValue(iParams, "SwitchDB_CR") = True
                ParamsValue(iParams, "AdditionalFilter") = pCRFilter
                pBQList.Execute("MakeQuery", iParams)
                ' To merge the SQL, each side's BAmount columns are renamed to CAmount inside and
                ' exposed again as BAmount, with the CR side negated. The two sides are joined by
                ' UNION ALL and wrapped as UT. When the first SQL is empty, only the negated CR
                ' part remains.
                If Trim(CStr(ParamsValue(iParams, "IDListSQL"))) <> "" Then
                    If Len(pIDListSQL) > 0 Then
                        pIDListSQL = Replace(pIDListSQL, " AS BAmount", " AS CAmount")
                        pIDListSQL = "SELECT UX.*, UX.CAmount AS BAmount, UX.CAmountBase AS BAmountBase, UX.CAmountRef AS BAmountRef FROM (" & pIDListSQL & ") UX"
                        pIDListSQL = pIDListSQL & " UNION ALL "
                    End If
                    s = Trim(CStr(ParamsValue(iParams, "IDListSQL")))
                    s = Replace(s, " AS BAmount", " AS CAmount")
                    s = "SELECT UX.*, -UX.CAmount AS BAmount, -UX.CAmountBase AS BAmountBase, -UX.CAmountRef AS BAmountRef FROM (" & s & ") UX"
                    pIDListSQL = "SELECT UT.* FROM (" & pIDListSQL & s & ") UT"
                End If
                If ParamsCount(iParams, "SumFields") > 1 Then
                    pSum1 = pSum1 - CDbl(ParamsValue(iParams, "SumFields", "1", "Value"))
                    pSum2 = pSum2 - CDbl(ParamsValue(iParams, "SumFields", "2", "Value"))
                    pSum3 = pSum3 - CDbl(ParamsValue(iParams, "SumFields", "3", "Value"))
                Else
                    pSum1 = pSum1 - CDbl(ParamsValue(iParams, "SumFields", "1", "Value"))
                    pSum2 = pSum1
                    pSum3 = pSum1
                End If
            End If
        End If
        ComputeQuery = True
    End Function

    ''' <summary>
    ''' Turns a report variable into a script identifier: dots become underscores and the result is
    ''' trimmed. "Net.Sales " gives "Net_Sales".
    ''' </summary>
    Private Function TrimName(ByVal pName As String) As String

        TrimName = Trim(Replace(pName, ".", "_", , , vbTextCompare))

    End Function

    ''' <summary>
    ''' Builds and runs the script for one amount field. Query rows become functions that return
    ''' their stored value; Formula rows become orig__ functions holding their queried value. Pass 0
    ''' adds one function per row formula plus a ComputeAll line, compiles the script, and runs
    ''' ComputeAll to fill mScriptValues. Pass 1 writes those results back. The result is True only
    ''' when both passes finish; a syntax error or runtime error gives False.
    ''' </summary>
    Private Function ComputeScripts(ByVal pCallBack As ISAFCallback, ByVal pScript As BasicNoUIObj, ByVal pStatAmount As ISAFObject, ByVal pStatRow As ISAFObject, ByVal pAmountField As String) As Boolean

        ' define variables
        Dim i As Short

        Dim iVarName As String

        Dim s As String
        Dim iMessage As String
        Dim r() As String

        Dim iAmount As String
        Dim iFormula As String

        On Error GoTo AssignAndExit

        ' Option Explicit makes a reference to an undefined name a syntax error, caught by
        ' SyntaxCheck.
        Dim iScript As String = "Option Explicit" & vbCrLf
        ' On Error Resume Next lets one failing formula skip its SV.Add without stopping the
        ' others.
        Dim iComputeAll As String = "Public Function ComputeAll" & vbCrLf & vbTab & "On Error Resume Next" & vbCrLf

        ' Cleared so that SV.Add does not meet keys left over from the previous field's run.
        mScriptValues.RemoveAll()

        ' ============================ put all functions into script need to be done before iBQCond is opened
        With pStatAmount
            ' The amounts record set is shared across all 36 calls, so it is rewound each time.
            .FirstRec()
            Do While Not .EOF
                ' Rows whose name is not a valid identifier get no function, so formulas cannot
                ' refer to them.
                If IsKeyword(CStr(.Field("Name"))) Then
                    ' put simple amounts into functions
                    iAmount = FixAmount(.Field(pAmountField))
                    ' The ReportData marker set by MakeQuery decides the form. A Formula row gets
                    ' orig__Name, which keeps its queried value available while Name itself is
                    ' redefined by the formula below.
                    If Trim(.Field("ReportData")) = "Query" Then
                        iScript = iScript & vbCrLf & "Public Function " & TrimName((.Field("Name"))) & vbCrLf & vbTab & TrimName((.Field("Name"))) & "=" & iAmount & vbCrLf & "End Function"
                    ElseIf Trim(.Field("ReportData")) = "Formula" Then
                        iScript = iScript & vbCrLf & "Public Function orig__" & TrimName((.Field("Name"))) & vbCrLf & vbTab & "orig__" & TrimName((.Field("Name"))) & "=" & iAmount & vbCrLf & "End Function"
                    End If
                End If
                .NextRec()
            Loop
        End With

        With pStatRow
            For i = 0 To 1
                .FirstRec()
                Do While Not .EOF
                    If CStr(.Field("Formula")) <> "" Then
                        If i = 0 Then
                            ' add query and script and do syntax check
                            iFormula = .Field("Formula")
                            iVarName = TrimName((.Field("ReportVar")))
                            ' Whole-word self-references are renamed to orig__ so that the
                            ' function does not call itself. For ReportVar "Sales" with Formula
                            ' "Sales * 2", the function becomes Sales = Round(orig__Sales * 2, 2),
                            ' where orig__Sales returns the stored query amount.
                            MatchVariable(iFormula, iVarName, "orig__")
                            iScript = iScript & vbCrLf & "Public Function " & iVarName & vbCrLf & vbTab & iVarName & " = Round(" & iFormula & ", 2)" & vbCrLf & "End Function"
                            ' Produces a line such as SV.Add "Sales", Sales(). When that formula
                            ' fails, the key is missing, and pass 1 then leaves the row's stored
                            ' amount unchanged.
                            iComputeAll = iComputeAll & vbTab & "SV.Add """ & iVarName & """, " & iVarName & "()" & vbCrLf
                        ElseIf mScriptValues.Exists(TrimName((.Field("ReportVar")))) Then
                            ' The value is normalised: empty text or "Empty" becomes "0", one
                            ' trailing non-digit character is dropped, and a string emptied by
                            ' that becomes "0". For example, "123.4x" becomes "123.4".
                            s = mScriptValues.Item(TrimName((.Field("ReportVar"))))
                            If Len(s) = 0 OrElse s = "Empty" Then
                                s = "0"
                            End If
                            If Not IsNumeric(Right(s, 1)) Then
                                s = Left(s, Len(s) - 1)
                            End If
                            If Len(s) = 0 Then
                                s = "0"
                            End If
                            ' For the main Amount fields, the text "ReportVar = Formula" is also
                            ' stored in the matching SQLQuery column. Mid(pAmountField, 7) gives
                            ' "" for Amount and "3" for Amount3, which selects SQLQuery and
                            ' SQLQuery3. The Base and Ref fields update the amount only.
                            If Not (pAmountField Like "*Base" Or pAmountField Like "*Ref") Then
                                mSAFConnect.ExecuteSQL("UPDATE BPStatmAmount SET " & pAmountField & " = " & SQLDouble(s) & ", SQLQuery" & Mid(pAmountField, 7) & " = '" & Replace(.Field("ReportVar"), "'", "''") & " = " & Replace(.Field("Formula"), "'", "''") & "'  WHERE IDBQStatementRow = " & CStr(.Field("ID")) & " AND IDSAFUser = " & mSAFConnect.UserID)
                            Else
                                mSAFConnect.ExecuteSQL("UPDATE BPStatmAmount SET " & pAmountField & " = " & SQLDouble(s) & " WHERE IDBQStatementRow = " & CStr(.Field("ID")) & " AND IDSAFUser = " & mSAFConnect.UserID)
                            End If
                        End If
                    End If
                    .NextRec()
                Loop
                If i = 0 Then
                    ' ComputeAll returns "OK", and an empty Sub Main completes the module.
                    iComputeAll = iComputeAll & vbCrLf & "ComputeAll = ""OK""" & vbCrLf & "End Function" & vbCrLf
                    pScript.Code = iScript & vbCrLf & iComputeAll & "Sub Main" & vbCrLf & "End Sub" & vbCrLf
                    If Not pScript.SyntaxCheck() Then
                        If Not pCallBack Is Nothing Then
                            iMessage = SStr(str_ErrFormulaError)
                            ' The failing line is looked up in iScript with the 1-based error
                            ' line, and its tabs are removed before it is added to the message.
                            If pScript.Error.Line > 0 Then
                                r = Split(iScript, vbCrLf)
                                iMessage = iMessage & Replace(r(pScript.Error.Line - 1), vbTab, "")
                            End If
                            pCallBack.MsgBox(1001, iMessage, MsgBoxStyle.Exclamation)
                        End If
                        Exit Function
                    Else
                        ' Running ComputeAll evaluates every formula function and fills
                        ' mScriptValues for pass 1.
                        pScript.Run = True
                        s = pScript.Evaluate("ComputeAll")
                    End If
                End If
            Next
        End With

        ' Run is switched off only on the success path.
        pScript.Run = False
        ComputeScripts = True

        Exit Function

AssignAndExit:

    End Function

    ''' <summary>
    ''' Like ComputeScripts, but for the period formulas of one field family ("", Base or Ref)
    ''' across 13 script columns. Index 0 is the root name and index 1 is "_col_1"; both map to the
    ''' column 1 field, and index i from 2 maps to Amount i. A row's name is its identifier or
    ''' "row_&lt;ID&gt;_". Pass 0 builds and runs the script; pass 1 writes the results back.
    ''' </summary>
    Private Function ComputePeriodScripts(ByVal pCallBack As ISAFCallback, ByVal pScript As BasicNoUIObj, ByVal pStatAmount As ISAFObject, ByVal pStatRow As ISAFObject, ByVal pSuffix As String) As Boolean

        ' define variables
        Dim i As Integer
        Dim k As Integer

        Dim iColSuffix As String
        Dim iColNo As String
        Dim iRowSuffix As String

        On Error GoTo AssignAndExit

        Dim s As String
        Dim r() As String

        Dim iFormula As String
        Dim iAmount As String
        Dim iScript As String = "Option Explicit" & vbCrLf
        Dim iComputeAll As String = "Public Function ComputeAll" & vbCrLf & vbTab & "On Error Resume Next" & vbCrLf

        ' Cleared so that this pass's SV.Add calls start from an empty dictionary.
        mScriptValues.RemoveAll()

        ' ============================ put all functions into script need to be done before iBQCond is opened
        With pStatAmount
            .FirstRec()
            Do While Not .EOF
                ' Rows without a valid identifier still get functions under "row_<ID>_" names, so
                ' period formulas can reach every row.
                If IsKeyword(CStr(.Field("Name"))) Then
                    iRowSuffix = TrimName((.Field("Name")))
                Else
                    iRowSuffix = "row_" & CStr(.Field("IDBQStatementRow")) & "_"
                End If
                ' For i = 0 the column suffix is "" and the field number is "". For i = 1 they are
                ' "_col_1" and "". For i = 5 they are "_col_5" and "5". So Sales, Sales_col_1 and
                ' Sales_col_5 read Amount, Amount and Amount5 with pSuffix appended.
                For i = 0 To 12
                    iColSuffix = If(i < 1, "", "_col_" & i)
                    iColNo = If(i < 2, "", CStr(i))
                    ' A column length of 0 means no period formula exists for it, so the stored
                    ' value becomes the function itself. Otherwise the value is kept as orig__ and
                    ' the formula defines the name.
                    If CInt(.Field("L" & iColNo)) = 0 Then
                        ' put simple amounts into functions
                        iScript = iScript & vbCrLf & "Public Function " & iRowSuffix & iColSuffix & vbCrLf & vbTab & iRowSuffix & iColSuffix & "=" & FixAmount(.Field("Amount" & iColNo & pSuffix)) & vbCrLf & "End Function"
                    Else
                        iScript = iScript & vbCrLf & "Public Function orig__" & iRowSuffix & iColSuffix & vbCrLf & vbTab & "orig__" & iRowSuffix & iColSuffix & "=" & FixAmount(.Field("Amount" & iColNo & pSuffix)) & vbCrLf & "End Function"
                    End If
                Next i
                .NextRec()
            Loop
        End With

        With pStatRow
            For k = 0 To 1
                .FirstRec()
                Do While Not .EOF
                    If IsKeyword(CStr(.Field("ReportVar"))) Then
                        iRowSuffix = TrimName((.Field("ReportVar")))
                    Else
                        iRowSuffix = "row_" & CStr(.Field("ID")) & "_"
                    End If
                    For i = 0 To 12
                        iColSuffix = If(i < 1, "", "_col_" & i)
                        iColNo = If(i < 2, "", CStr(i))
                        ' The row's own PFormula wins over the statement-level formula reached
                        ' through BQStatement.
                        If CStr(.Field("PFormula" & iColNo)) <> "" Then
                            iFormula = .Field("PFormula" & iColNo)
                        ElseIf CStr(.Field("BQStatement.PFormula" & iColNo)) <> "" Then
                            iFormula = .Field("BQStatement.PFormula" & iColNo)
                        Else
                            iFormula = ""
                        End If
                        If Len(iFormula) > 0 Then
                            'root variable
                            If Left(iFormula, 1) = "@" Then
                                iFormula = iRowSuffix & iFormula
                            End If
                            'recursive variables
                            iFormula = Replace(iFormula, " @", " " & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, vbTab & "@", vbTab & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, "+@", "+" & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, "-@", "-" & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, "*@", "*" & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, "/@", "/" & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, "\@", "\" & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, "%@", "%" & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, "(@", "(" & iRowSuffix & "@", , , CompareMethod.Text)
                            iFormula = Replace(iFormula, "@", "_col_", , , vbTextCompare)
                            If k = 0 Then
                                ' Self-references become orig__ references. For i = 0 the column 1
                                ' name is renamed too, and for i = 1 the root name, because both
                                ' stand for the same column 1 value. Whole-word matching leaves
                                ' "Sales_col_1" unchanged when "Sales" is renamed.
                                MatchVariable(iFormula, iRowSuffix & iColSuffix, "orig__")
                                If i = 0 Then
                                    MatchVariable(iFormula, iRowSuffix & "_col_1", "orig__")
                                ElseIf i = 1 Then
                                    MatchVariable(iFormula, iRowSuffix, "orig__")
                                End If
                                iScript = iScript & vbCrLf & "Public Function " & iRowSuffix & iColSuffix & vbCrLf & vbTab & iRowSuffix & iColSuffix & " = Round(" & iFormula & ", 2)" & vbCrLf & "End Function"
                                iComputeAll = iComputeAll & vbTab & "SV.Add """ & iRowSuffix & iColSuffix & """, " & iRowSuffix & iColSuffix & "()" & vbCrLf
                            ElseIf i <> 1 Then
                                ' Reading a missing key from a Scripting.Dictionary returns Empty
                                ' and adds the key. A failed formula therefore writes 0 here,
                                ' whereas ComputeScripts leaves the stored value unchanged.
                                iAmount = mScriptValues.Item(iRowSuffix & iColSuffix)
                                If Len(iAmount) = 0 OrElse iAmount = "Empty" Then
                                    iAmount = "0"
                                End If
                                If Not IsNumeric(Right(iAmount, 1)) Then
                                    iAmount = Left(iAmount, Len(iAmount) - 1)
                                End If
                                If Len(iAmount) = 0 Then
                                    iAmount = "0"
                                End If
                                ' For i = 3 and pSuffix "Base", this updates Amount3Base on the
                                ' row.
                                mSAFConnect.ExecuteSQL("UPDATE BPStatmAmount SET Amount" & iColNo & pSuffix & " = " & SQLDouble(iAmount) & " WHERE IDBQStatementRow = " & CStr(.Field("ID")) & " AND IDSAFUser = " & mSAFConnect.UserID)
                            End If
                        End If
                    Next i
                    .NextRec()
                Loop
                If k = 0 Then
                    iComputeAll = iComputeAll & vbCrLf & "ComputeAll = ""OK""" & vbCrLf & "End Function" & vbCrLf
                    pScript.Code = iScript & vbCrLf & iComputeAll & "Sub Main" & vbCrLf & "End Sub" & vbCrLf
                    ' The error handling mirrors ComputeScripts: a message is shown with the
                    ' failing generated line and the function returns False.
                    If Not pScript.SyntaxCheck() Then
                        If Not pCallBack Is Nothing Then
                            s = SStr(str_ErrFormulaError)
                            If pScript.Error.Line > 0 Then
                                r = Split(iScript, vbCrLf)
                                s = s & Replace(r(pScript.Error.Line - 1), vbTab, "")
                            End If
                            pCallBack.MsgBox(1001, s, MsgBoxStyle.Exclamation)
                        End If
                        Exit Function
                    Else
                        pScript.Run = True
                        iAmount = pScript.Evaluate("ComputeAll")
                    End If
                End If
            Next
        End With

        pScript.Run = False
        ComputePeriodScripts = True

        Exit Function

AssignAndExit:

    End Function

    ''' <summary>
    ''' Prefixes each whole-word, case-insensitive occurrence of pName with pPrefix; letters, digits
    ''' and underscore count as word characters. pFormula is changed in place only when at least one
    ''' match was found, and only then is the result True. With "A+AB+A", name "A" and prefix "p_",
    ''' the result is "p_A+AB+p_A", because "AB" is followed by a letter.
    ''' </summary>
    Private Function MatchVariable(ByRef pFormula As String, ByVal pName As String, ByVal pPrefix As String) As Boolean
        Dim iPos As Integer
        Dim iBegin As String
        Dim iEnd As String
        Dim iOK As Boolean
        Dim iBefore As Boolean

        iBegin = ""
        iEnd = ""
        iOK = False
        ' The search is case-insensitive, and the matched text keeps its original casing because
        ' it is copied with Mid.
        iPos = InStr(pFormula, pName, CompareMethod.Text)
        If iPos > 0 Then
            Do
                If iPos = 1 Then
                    iBefore = True
                ElseIf Not Char.IsLetterOrDigit(GetChar(pFormula, iPos - 1)) AndAlso GetChar(pFormula, iPos - 1) <> "_" Then
                    iBefore = True
                Else
                    iBefore = False
                End If
                If iBefore Then
                    If iPos + Len(pName) > Len(pFormula) Then
                        iBefore = True
                    ElseIf Not Char.IsLetterOrDigit(GetChar(pFormula, iPos + Len(pName))) AndAlso GetChar(pFormula, iPos + Len(pName)) <> "_" Then
                        iBefore = True
                    Else
                        iBefore = False
                    End If
                    If iBefore Then
                        If iPos > 1 Then
                            If Len(iEnd) = 0 Then
                                iBegin = Left(pFormula, iPos - 1)
                            Else
                                ' After an earlier match, iEnd still holds the tail that follows
                                ' it. Its start in pFormula is Len(pFormula) - Len(iEnd) + 1, so
                                ' this copies the gap between the previous match and this one.
                                iBegin = iBegin & Mid(pFormula, Len(pFormula) - Len(iEnd) + 1, iPos - (Len(pFormula) - Len(iEnd) + 1))
                            End If
                        End If

                        iBegin = iBegin & pPrefix & Mid(pFormula, iPos, Len(pName))
                        iEnd = Mid(pFormula, iPos + Len(pName))
                    End If
                End If
                ' The search continues one character after the current position, so overlapping
                ' occurrences are also tested.
                iPos = InStr(iPos + 1, pFormula, pName, CompareMethod.Text)

            Loop While iPos > 0
        End If
        If Len(iBegin) > 0 Then
            pFormula = iBegin & iEnd
            iOK = True
        End If

        MatchVariable = iOK
	End Function
	
	''' <summary>
	''' Makes a stored amount usable as a script literal: the first comma, unless it is the first
	''' character, becomes a period, and empty text becomes "0". "1234,56" gives "1234.56", while
	''' ",5" stays unchanged.
	''' </summary>
	Private Function FixAmount(ByVal pAmount As String) As String
		Dim iPos As Integer
		
		iPos = InStr(1, pAmount, ",", CompareMethod.Binary)
		If iPos > 1 Then
			pAmount = Left(pAmount, iPos - 1) & "." & Mid(pAmount, iPos + 1)
		End If
		If Len(pAmount) = 0 Then
			pAmount = "0"
		End If
		
		FixAmount = pAmount
	End Function
	
	''' <summary>
	''' For the "Update_Table" action, when the stored LastStrucChange option is positive and below
	''' the threshold, the condition and booking-type data are rewritten in place. mData's own
	''' UpdateTableStruc then runs in every case and supplies the result.
	''' </summary>
	Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
		
		Dim iLastStrucChange As Integer
		
		If CStr(ParamsValue(pParams, "Action")) = "Update_Table" Then
			iLastStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0)
			If iLastStrucChange < 37354 AndAlso iLastStrucChange > 0 Then
				' change all strucs to be according to new requirements
				With mSAFConnect
					.ExecuteSQL("UPDATE BQStatmCondition SET Field=substring(Field,3) WHERE Left(Field,10)=N'BRAccount.'")
					' Prefixes the listed condition fields with "D_" when the row's booking type
					' is empty or starts with D, and with "C_" otherwise.
					.ExecuteSQL("UPDATE A SET Field=(case when B.BookingType=N'' OR Left(B.BookingType,1)=N'D' then N'D_' else N'C_' end) + RTrim(A.Field) FROM BQStatmCondition A, BQStatementRow B WHERE A.IDBQStatementRow=B.ID AND Left(A.Field,6) In ('Accoun','GRComp','GRProj','GRDepa','DRStor','GARegi')")
					.ExecuteSQL("UPDATE BQStatmCondition SET Field=N'BBOOKING.' + Field WHERE Left(Field,5) In ('GRDoc','DocNo','Sourc','GRCur','EREmp')")
					' Normalises BookingType to "F" when it is empty or ends in F, and to "B"
					' otherwise. These are the two values that MakeQuery and ComputeQuery
					' distinguish.
					.ExecuteSQL("UPDATE BQStatementRow SET BookingType=(case when BookingType=N'' OR Right(BookingType,1)=N'F' then N'F' else N'B' end)")
				End With
			End If
		End If
		
		UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams)
		
	End Function
	
    ''' <summary>
    ''' A params object is created when none is given, holding pID as ID/1 when pID is nonzero.
    ''' AfterUpdate, MakeQuery and UpdateTableStruc run locally, and every other name goes to mData.
    ''' Option Compare Text makes the name matching case-insensitive.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)
            Case "MakeQuery"
                Return MakeQuery(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
        End Select
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears mData's field list and declares this type's columns, indexes and links in order. The
    ''' linked fields describe the owned row, statement, amount and report children keyed by
    ''' IDBQSTATEMENT, and the lookups to list, default report and the twelve period slots. It ends
    ''' by setting the base query.
    ''' </summary>
    Private Sub InitFields()
        Dim iField As ISAFField
        With mData.Fields
            .Clear()

            ' ID is the unique key that is concatenated into every child filter used in this
            ' class.
            iField = .newField
            With iField
                .Name = "ID"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saNative) = True
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .IndexType = IndexTypeEnum.saIndex_Unique
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.saFlag
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "TS"
                .FType = SAFDataType.saDate
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
            End With
            .Add(iField)

            iField = .newField '  7.0.007
            With iField
                .Name = "SAFINDEX"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True

            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA9"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA8"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA7"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA6"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA5"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA4"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA3"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA2"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA12"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA11"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA10"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField ' 10.2.000
            With iField
                .Name = "PFORMULA"
                .FType = SAFDataType.saMemo
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "PERIODNAME9_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME9"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME8_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME8"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME7_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME7"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME6_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME6"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME5_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME5"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME4_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME4"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME3_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME3"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME2_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME2"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME12_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME12"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME11_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME11"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME10_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME10"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIODNAME"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "NAME_ENG"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True


            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "NAME"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True

            End With


            .Add(iField)
            iField = .newField
            With iField
                .Name = "LAYOUT"
                .FType = SAFDataType.saShort
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
            End With
            .Add(iField)
            
            ' DXCODE and CODE carry unique indexes that match the U_BQStatement_DXCODE and
            ' U_BQStatement_CODE entries returned for saStruct. Update fills DXCODE before it
            ' checks unique fields.
            iField = .newField
            With iField
                .Name = "DXCODE"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
                .IndexType = IndexTypeEnum.saIndex_Unique_Nonunique_Primary
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "CODE"
                .FType = SAFDataType.saString127
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.saSystem) = True
                .Attributes(ISAFFieldAttributeEnum.saSearch) = True
                .IndexType = IndexTypeEnum.saIndex_Unique_Nonunique_Primary
            End With
            .Add(iField)
            
            iField = .newField
            With iField
                .Name = "IDBQLIST"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
                .IndexType = IndexTypeEnum.saIndex_Nonunique

            End With
            .Add(iField)
            ' 3.0.207
            iField = .newField
            With iField
                .Name = "IDDEFAULTREPORT"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
                .IndexType = IndexTypeEnum.saIndex_Nonunique

            End With
            .Add(iField)

            ' IDBRPERIOD and IDPERIOD2..12 hold the period slots that MakeQuery falls back to when
            ' a row has no period of its own.
            iField = .newField
            With iField
                .Name = "IDBRPERIOD"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD2"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD3"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD4"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD5"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD6"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD7"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD8"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD9"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD10"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD11"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "IDPERIOD12"
                .FType = SAFDataType.saInteger
                .Attributes(ISAFFieldAttributeEnum.saPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.saMandatory) = True
            End With
            .Add(iField)

            ' Each child link maps the child's IDBQSTATEMENT to this object's ID through
            ' LinkProperty, and the LinkQuery filters by that value.
            iField = .newField
            With iField
                .Name = "BQSTATEMENTROW"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BQSTATEMENTROW"
                .LinkAttributes = LinkAttributeEnum.saCascade + LinkAttributeEnum.saOwnerLink + LinkAttributeEnum.saTied
                .LinkQuery = "IDBQSTATEMENT=<?>"
                With .LinkProperty
                    .Name = "IDBQSTATEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(iField)

            iField = .newField
            With iField
                .Name = "BPSTATEMENT"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BPSTATEMENT"
                .LinkAttributes = LinkAttributeEnum.saCascade + LinkAttributeEnum.saOwnerLink
                .LinkQuery = "IDBQSTATEMENT=<?>"
                With .LinkProperty
                    .Name = "IDBQSTATEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(iField)


            iField = .newField
            With iField
                .Name = "BPSTATMAMOUNT"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BPSTATMAMOUNT"
                .LinkAttributes = LinkAttributeEnum.saCascade
                .LinkQuery = "IDBQSTATEMENT=<?>"
                With .LinkProperty
                    .Name = "IDBQSTATEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(iField)
            ' The lookup links map the other type's ID to a local foreign-key field, here
            ' IDBQLIST.
            iField = .newField
            With iField
                .Name = "BQLIST"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BQLIST"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBQLIST"
                End With
            End With
            .Add(iField)

            ' 3.0.207
            iField = .newField
            With iField
                .Name = "GRREPORT"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "GRREPORT"
                .LinkAttributes = LinkAttributeEnum.saCascade
                .LinkQuery = "IDBQSTATEMENT=<?>"
                With .LinkProperty
                    .Name = "IDBQSTATEMENT"
                    .Value = "ID"
                End With
            End With
            .Add(iField)
            ' 3.0.207
            iField = .newField
            With iField
                .Name = "DEFAULTREPORT"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "GRREPORT"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDEFAULTREPORT"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "BRPERIOD"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRPERIOD"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD2"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD2"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD3"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD3"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD4"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD4"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD5"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD5"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD6"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD6"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD7"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD7"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD8"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD8"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD9"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD9"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD10"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD10"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD11"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD11"
                End With
            End With
            .Add(iField)
            iField = .newField
            With iField
                .Name = "PERIOD12"
                .FType = SAFDataType.saLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.saLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDPERIOD12"
                End With
            End With
            .Add(iField)
        End With

        mData.Query = "SELECT * FROM BQSTATEMENT"
    End Sub
	
	''' <summary>
	''' Fixed type name reported for every instance.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
            ISAFObject_SAFType = "BQStatement"
		End Get
	End Property
	
	''' <summary>
	''' Init, AddNew, CancelUpdate and the navigation members below pass straight to mData with
	''' unchanged arguments.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
		ISAFObject_Init = mData.Init
	End Function
	
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew
	End Function

    ''' <summary>
    ''' Also called by Update to throw away an edit rejected by the unique check.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function
	
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
	End Function
	
	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec
	End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count()
		End Get
	End Property
	
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saFindDirectionNext) As Boolean Implements ISAFObject.Find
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
	
	Private Function ISAFObject_GetRows(Optional ByVal Rows As Integer = - 1, Optional ByVal Start As Object = Nothing, Optional ByVal Fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(Rows, Start, Fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			ISAFObject_Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Routes the let form through the Field setter, so both forms share the same dispatch.
	''' </summary>
	Private Sub let_ISAFObject_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		ISAFObject_Field(pIndex) = pValue
	End Sub
	
	''' <summary>
	''' The getter reads mData directly. The setter assigns object values other than strings by
	''' reference. Otherwise, a dotted name such as "BQList.Name" marks mData as having a tied
	''' object and writes Name into the object returned by mData.Field("BQList"), splitting only at
	''' the first dot. All other values go through let_Field.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal value As Object)
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.saTiedObject, True)
                Dim iPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim iObject As ISAFObject = CType(mData.Field(Left(pIndex, iPos - 1)), ISAFObject)
                iObject.Field(Mid(pIndex, iPos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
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
	
	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	Private Sub let_ISAFObject_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		ISAFObject_Attributes(pIndex) = pValue
	End Sub
	
	''' <summary>
	''' saStruct returns the index definitions, saMembers the dependent types, and
	''' saErrorDescription this wrapper's last error. Visible and Hidden are both reported False and
	''' NetworkAccess is 3. Every other attribute comes from mData.
	''' </summary>
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				Case ISAFObjectAttributeEnum.saStruct
					' Clustered and primary key on ID, unique indexes on DXCODE and CODE, and
					' plain indexes on IDBQLIST and IDDEFAULTREPORT.
					Dim iParams As ISAFParams = mSAFConnect.Parent.newISAFParams
					ParamsValue(iParams, "Clustered") = "ID"
					ParamsValue(iParams, "Primary") = "ID"
					ParamsValue(iParams, "U_BQStatement_DXCODE", "Unique") = True
					ParamsValue(iParams, "U_BQStatement_DXCODE", "Field_1") = "DXCODE"
					ParamsValue(iParams, "U_BQStatement_CODE", "Unique") = True
					ParamsValue(iParams, "U_BQStatement_CODE", "Field_1") = "CODE"
					ParamsValue(iParams, "I_BQStatement_IDBQLIST", "Field_1") = "IDBQLIST"
					ParamsValue(iParams, "I_BQStatement_IDDEFAULTREPORT", "Field_1") = "IDDEFAULTREPORT"
					ISAFObject_Attributes = iParams
				Case ISAFObjectAttributeEnum.saMembers
                    ' Bounds (6, 2) give 7 rows of 3 columns: type name, foreign-key column in
                    ' that type, and a Boolean flag. BQBudget, GRReport, FRDescription and
                    ' SAFShortcut have the flag set True.
                    Dim iMembers(6, 2) As Object
                    iMembers(0, 0) = "BQStatementRow"
                    iMembers(0, 1) = "IDBQSTATEMENT"
                    iMembers(0, 2) = False
                    iMembers(1, 0) = "BQBudget"
                    iMembers(1, 1) = "IDBQSTATEMENT"
                    iMembers(1, 2) = True
                    iMembers(2, 0) = "BPStatement"
                    iMembers(2, 1) = "IDBQSTATEMENT"
                    iMembers(2, 2) = False
                    iMembers(3, 0) = "BPStatmAmount"
                    iMembers(3, 1) = "IDBQSTATEMENT"
                    iMembers(3, 2) = False
                    iMembers(4, 0) = "GRReport"
                    iMembers(4, 1) = "IDBQSTATEMENT"
                    iMembers(4, 2) = True
                    iMembers(5, 0) = "FRDescription"
                    iMembers(5, 1) = "IDBQSTATEMENT"
                    iMembers(5, 2) = True
                    iMembers(6, 0) = "SAFShortcut"
                    iMembers(6, 1) = "IDBQSTATEMENT"
                    iMembers(6, 2) = True
                    Return iMembers
				Case ISAFObjectAttributeEnum.saErrorDescription
					ISAFObject_Attributes = mErrorDescription
					
				Case ISAFObjectAttributeEnum.saVisible
					ISAFObject_Attributes = False
					
				Case ISAFObjectAttributeEnum.saHidden
					ISAFObject_Attributes = False
					
				Case ISAFObjectAttributeEnum.saNetworkAccess
					ISAFObject_Attributes = 3
					
				Case Else
					ISAFObject_Attributes = mData.Attributes(index)
					
			End Select
		End Get
		Set(ByVal value As Object)
            ' The same split as the Field setter: object values other than strings are assigned by
            ' reference, and all other values go through let_Attributes.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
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
	''' The first assignment creates mData from the connection, makes this wrapper its parent and
	''' connection holder, and builds the fields. Later assignments replace only mSAFConnect, while
	''' mData keeps the connection it received first.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	
	''' <summary>
	''' Stored for callers only; no other code in this class reads mParent.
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
