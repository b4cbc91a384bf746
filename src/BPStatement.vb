Option Compare Text
Option Explicit

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports WinWrap.Basic

''' <summary>
''' Regenerates the calculated amount rows of a statement record and names its twelve reporting
''' periods, as a COM-visible business object that wraps an inner ISAFObject (mData) taken from the
''' connection and forwards most interface calls to it. SAFConnect must be assigned first, because
''' its setter creates mData, sets this object as mData's parent and builds the field schema in
''' InitFields, and most other members then dereference mData or mSAFConnect. Execute handles
''' MakeReport and SwitchBaseRefFields itself and passes every other command name to mData. Both of
''' those methods read period names from the linked BQStatement record and turn each one into a
''' small Basic function. They run these in an embedded script engine and write the evaluated text
''' into the statement's AmountName, Amount2Name … Amount12Name columns.
''' </summary>
<ComVisible(True), _
ProgId("BPStatement_NET.BPStatement"), _
ComDefaultInterface(GetType(ISAFObject)), _
ClassInterface(ClassInterfaceType.None)> _
Public Class BPStatement
	Implements ISAFObject

#Region " Declaration "
	''' <summary>
	''' Connection received through the SAFConnect setter; its Parent server object creates objects,
	''' params and translations, and the connection itself runs SQL and reads user options.
	''' </summary>
	Dim mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner generic implementation created once, on the first SAFConnect assignment; it holds the
	''' schema and rows and receives the forwarded interface calls.
	''' </summary>
	Dim mData As ISAFObject
	''' <summary>
	''' Only the Parent property reads and writes this; nothing else in the class uses it.
	''' </summary>
	Dim mParent As ISAFObject
	''' <summary>
	''' Last validation message written by IsValid and returned for the fmarrErrMessage attribute; a
	''' later successful validation does not clear it.
	''' </summary>
	Dim mErrorDescription As String = ""

	''' <summary>
	''' Assigned as the Secret of each script engine instance, before Initialize, in both report
	''' methods.
	''' </summary>
	Friend Const SAXKey As String = "{00000000-0000-0000-0000-000000000000}"
#End Region

#Region " Public & Friend "
    ''' <summary>
    ''' Rebuilds the amounts of the statement whose ID is the first value of the "ID" param, then
    ''' names the periods. params is changed in place: EndPeriod may be added, the unbooked-document
    ''' check may set CancelReport, and ReturnID is set on success. Returns the value of
    ''' BQStatement.MakeQuery, or Nothing when the run stops before that call.
    ''' </summary>
    Public Function MakeReport(ByRef params As ISAFParams) As Object
        Dim i As Short
        Dim k As Short
        MakeReport = Nothing
        Dim ListDef() As String
        Dim strError As String
		Dim strFunctions, strCode, strValue As String
        Dim rst As ISAFObject
		Dim rstLang As ISAFObject
		Dim rstUpd As ISAFObject
		Dim rstpUpdateAmount As ISAFParams
		Dim rstp As ISAFParams
		Dim strPeriodName As String
		Dim rstBQList As ISAFObject
		Dim rstData As ISAFObject
		Dim BasicObj As BasicNoUIObj
        BasicObj = Nothing
        ' Any runtime error jumps to cleanup and keeps the current return value, which is Nothing
        ' unless the amount calculation has already run.
        On Error GoTo EndFunction

		' First used to run the amount calculation; replaced later by a static BQStatement record
		' that supplies the period names.
		rstLang = mSAFConnect.Parent.NewObject("BQStatement")
		rstUpd = mSAFConnect.Parent.NewObject("ISAFObject")
		' Loads this statement's own record, the source of every date, language and link value
		' copied below.
		rstUpd.Query = "SELECT * FROM BPStatement WHERE ID = " & CStr(ParamsValue(params, "ID", 1))
		rstUpd.Init()
        		
		'Before calc bases, must be confirm all amounts
		rstpUpdateAmount = mSAFConnect.Parent.newISAFParams()
		' The calculation is keyed by the linked BQStatement ID, not by this statement's ID; the
		' step after the calculation attaches the new rows to this statement.
		ParamsValue(rstpUpdateAmount, "ID", 1) = rstUpd.Field("IDBQStatement")
		' The callback is copied only when the caller supplies one; the message boxes below read
		' it from this params set, not from the caller's.
		If params.Exists("CallBack") Then ParamsValue(rstpUpdateAmount, "CallBack") = CType(ParamsValue(params, "CallBack"), ISAFCallback)
		
		ParamsValue(rstpUpdateAmount, "BeginDate") = rstUpd.Field("BeginDate")
		ParamsValue(rstpUpdateAmount, "EndDate") = rstUpd.Field("EndDate")
        ' Copies the twelve per-period ranges, e.g. k = 3 copies BeginDate3 and EndDate3,
        ' alongside the overall BeginDate/EndDate copied above.
        For k = 1 To 12
            ParamsValue(rstpUpdateAmount, "BeginDate" & k) = rstUpd.Field("BeginDate" & k)
            ParamsValue(rstpUpdateAmount, "EndDate" & k) = rstUpd.Field("EndDate" & k)
        Next

		' FirstPeriodOnly and RptCurMode come from the caller; CountPeriodBegin and ReportLanguage
		' come from the stored statement.
		ParamsValue(rstpUpdateAmount, "FirstPeriodOnly") = ParamsValue(params, "FirstPeriodOnly")
		ParamsValue(rstpUpdateAmount, "CountPeriodBegin") = rstUpd.Field("CountPeriodBegin")

		ParamsValue(rstpUpdateAmount, "ReportLanguage") = rstUpd.Field("ReportLanguage")
		ParamsValue(rstpUpdateAmount, "RptCurMode") = ParamsValue(params, "RptCurMode")
        'Confirm some amount into end date
		'ENDDATE
		If CDate(rstUpd.Field("EndDate")) < #1/1/1900# Then
			' An EndDate before 1900 counts as unset. The message joins two translated texts, and
			' the report stops before any rows are deleted.
			strError = mSAFConnect.Parent.Translate("EndDate", SAFLanguageEnum.fmendefault, SAFLanguageEnum.fmenresults) + mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.fmendefault, SAFLanguageEnum.fmenresults)
			' Shown through the callback with message id 1001 and an exclamation style; the jump
			' that follows returns Nothing.
			CType(ParamsValue(rstpUpdateAmount, "CallBack"), ISAFCallback).MsgBox(1001, strError, SAFMsgBoxStyle.mbExclamation, "", "", 0)
			GoTo EndFunction
		End If

        ' Runs only when the user's GDocument option CheckUnBookedDoc is on (default False).
        ' GDocument receives the caller's own params, and a CancelReport it sets ends the report
        ' at once, returning Nothing with no rows deleted.
        If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "CheckUnBookedDoc", 0, False)) Then
            ' EndPeriod is passed only when EndDate is a real date.
            If CDate(rstUpd.Field("EndDate")) > #1/1/1900# Then ParamsValue(params, "EndPeriod") = rstUpd.Field("EndDate")
            rst = mSAFConnect.Parent.NewObject("GDocument")
            rst.Execute("CheckUnBookedDoc", params, 0)
            If CBool(ParamsValue(params, "CancelReport")) Then Exit Function
        End If

		' A nonzero IDBQList limits the calculation to that list's IDs. BQList.MakeQuery runs
		' twice in SQL-only mode, the second time with SwitchDB_CR, and each IDListSQLGeneric
		' result becomes the Filter and CRFilter respectively.
		If CInt(rstUpd.Field("IDBQList")) <> 0 Then
			rstBQList = mSAFConnect.Parent.NewObject("BQList")
			
			rstp = mSAFConnect.Parent.newISAFParams()
			ParamsValue(rstp, "ID", 1) = rstUpd.Field("IDBQList")
			' A span of 30 years either side of the current time keeps the date range from
			' narrowing the list query; the "Type" sub-keys mark both values as dates.
			ParamsValue(rstp, "BeginDate") = Now.AddYears(-30)
			ParamsValue(rstp, "BeginDate", "Type") = SAFDataType.fmftdate
			ParamsValue(rstp, "EndDate") = Now.AddYears(30)
			ParamsValue(rstp, "EndDate", "Type") = SAFDataType.fmftdate
			ParamsValue(rstp, "SQLOnly") = True
			rstBQList.Execute("MakeQuery", rstp, 0)
			ParamsValue(rstpUpdateAmount, "Filter") = Trim(ParamsValue(rstp, "IDListSQLGeneric"))
			' Wraps the list SQL as a subquery, e.g. "SELECT ID FROM X" becomes "<ROW_ALIAS>.ID IN
			' (SELECT ID FROM (SELECT ID FROM X) FQ2)"; the <ROW_ALIAS> token is passed on
			' unchanged.
			ParamsValue(rstpUpdateAmount, "Filter") = "<ROW_ALIAS>.ID IN (SELECT ID FROM (" & CStr(ParamsValue(rstpUpdateAmount, "Filter")) & ") FQ2)"

			' The same params set is reused, so ID, dates and SQLOnly carry over and only
			' SwitchDB_CR is added for the second query.
			ParamsValue(rstp, "SwitchDB_CR") = True
			rstBQList.Execute("MakeQuery", rstp, 0)
			ParamsValue(rstpUpdateAmount, "CRFilter") = Trim(ParamsValue(rstp, "IDListSQLGeneric"))
			ParamsValue(rstpUpdateAmount, "CRFilter") = "<ROW_ALIAS>.ID IN (SELECT ID FROM (" & CStr(ParamsValue(rstpUpdateAmount, "CRFilter")) & ") FQ2)"
		End If

		' Rows already attached to this statement are removed before recalculation; if SQLDelete
		' reports failure, nothing is calculated and Nothing is returned.
		If Not SQLDelete(mSAFConnect, "DELETE FROM BPStatmAmount WHERE IDBPStatement = " & CStr(ParamsValue(params, "ID", 1)), SQLExecuteEnum.sqlexdefault) Then
			GoTo EndFunction
		End If
		' A result that converts to True lets naming proceed; any other result ends the method
		' with that value and no names written.
		MakeReport = rstLang.Execute("MakeQuery", rstpUpdateAmount, 0)
		If CBool(MakeReport) Then
            ' New rows are found by BQStatement ID plus current user and stamped with this
            ' statement's ID, which is what the BPSTATMAMOUNT master-member field links on.
            mSAFConnect.ExecuteSQL("UPDATE BPStatmAmount SET IDBPStatement = " & CStr(rstUpd.Field("ID")) & " WHERE IDBQStatement = " & CStr(rstUpd.Field("IDBQStatement")) & " AND IDSAFUser = " & mSAFConnect.UserID, SQLExecuteEnum.sqlexdefault)
			' Reports the statement ID back through the ByRef params.
			ParamsValue(params, "ReturnID") = ParamsValue(params, "ID", 1)
            ' Static read of the BQStatement record, used only for its PeriodName columns.
            rstLang = mSAFConnect.Parent.InitObject("SELECT * FROM BQStatement WHERE ID = " & CStr(rstUpd.Field("IDBQStatement")), "", "", "", SAFRecordSetType.fmrstStatic)

			' Secret must be set before Initialize. The statement record is exposed to scripts
			' through the "-DocData." extension, wrapped in a helper object whose data attribute
			' is rstUpd, so a period name can be an expression over the statement's fields.
			BasicObj = New WinWrap.Basic.BasicNoUIObj
			BasicObj.Secret = New Guid(SAXKey)
			BasicObj.Initialize()
			BasicObj.EventMode = True
			rstData = mSAFConnect.Parent.NewObject("ISAFObject")
            rstData.Attributes(ISAFObjectAttributeEnum.fmarrData) = rstUpd
			BasicObj.AddExtension("-DocData.", rstData)
			BasicObj.AddExtension("$Feature IgnoreOnErrorIntoWithError On", Nothing)
			'create function for nicely names of period's name
			strFunctions = "Option Explicit" & vbNewLine
			With rstLang
			' Pass 0 builds and checks a PeriodK function for every named period and then starts
			' the script; pass 1 evaluates those functions and writes AmountKName. Both passes
			' pick names the same way, so they agree on which periods have functions.
			For i = 0 To 1
                For k = 1 To 12
                    ' Period 1 uses the column without a number (PeriodName), the others
                    ' PeriodName2 … PeriodName12. With a ReportLanguage set, the _ENG column is
                    ' read first and the plain one is used when it is blank.
                    If Trim(rstUpd.Field("ReportLanguage")) = "" Then
                        strPeriodName = Trim(.Field("PeriodName" & If(k = 1, "", CStr(k))))
                    Else
                        strPeriodName = Trim(.Field("PeriodName" & If(k = 1, "", CStr(k)) & "_ENG"))
                        If strPeriodName = "" Then strPeriodName = Trim(.Field("PeriodName" & If(k = 1, "", CStr(k))))
                    End If
                    If strPeriodName <> "" Then
                        If i = 0 Then
                            ' First tries the name as code, e.g. PeriodName3 "Year(Date)" gives
                            ' Period3 = CStr(Year(Date)), checked with the functions accepted so
                            ' far plus an empty Sub Main.
                            strCode = vbNewLine & "Public Function Period" & k & vbNewLine & vbTab & "Period" & k & " = CStr(" & strPeriodName & ")" & vbNewLine & "End Function"
                            BasicObj.Code = strFunctions & strCode & vbNewLine & "Sub Main" & vbNewLine & "End Sub" & vbNewLine
                            If Not BasicObj.SyntaxCheck Then
                                ' Invalid code is used as a quoted literal instead, e.g. "Q1 plan"
                                ' gives Period1 = "Q1 plan".
                                strCode = vbNewLine & "Public Function Period" & k & vbNewLine & vbTab & "Period" & k & " = " & Chr(34) & strPeriodName & Chr(34) & vbNewLine & "End Function"
                            End If
                            strFunctions = strFunctions & strCode
                        Else
                            ' Calls PeriodK inside the script started at the end of pass 0.
                            strValue = BasicObj.Evaluate("Period" & k)
                            ' An empty result or the text "Empty" is stored as a blank name.
                            If Len(strValue) = 0 Or strValue = "Empty" Then strValue = ""
                            ' Double quotes are removed and single quotes doubled so the text fits
                            ' in the SQL string literal, e.g. it's becomes 'it''s'.
                            strValue = Replace(strValue, Chr(34), "")
                            ' Column name from k: AmountName for period 1, Amount2Name …
                            ' Amount12Name for the rest.
                            mSAFConnect.ExecuteSQL("UPDATE BPStatement SET Amount" & If(k = 1, "", CStr(k)) & "Name = '" & Replace(strValue, "'", "''") & "' WHERE ID = " & CStr(rstUpd.Field("ID")), SQLExecuteEnum.sqlexdefault)
                        End If
                    Else
                        ' A period without a name has its column cleared in pass 1, so a name from
                        ' an earlier run does not remain.
                        If i = 1 Then
                            mSAFConnect.ExecuteSQL("UPDATE BPStatement SET Amount" & If(k = 1, "", CStr(k)) & "Name = '' WHERE ID = " & CStr(rstUpd.Field("ID")), SQLExecuteEnum.sqlexdefault)
                        End If
                    End If
                Next
                If i = 0 Then
                    ' Checks the whole module once more before running it; when it fails, the
                    ' error line reported by the engine is used to show the offending generated
                    ' line.
                    BasicObj.Code = strFunctions & vbNewLine & "Sub Main" & vbNewLine & "End Sub" & vbNewLine
                    If Not BasicObj.SyntaxCheck Then
                        If Not ParamsValue(rstpUpdateAmount, "CallBack") Is Nothing Then
                            strError = UIStrings.SStr(UIStrings.safStrings.str_ErrFormulaError)
                            If BasicObj.Error.Line > 0 Then
                                ListDef = Split(strFunctions, vbNewLine)
                                strError = strError & ": " & Replace(ListDef(BasicObj.Error.Line - 1), vbTab, "")
                            End If
                            CType(ParamsValue(rstpUpdateAmount, "CallBack"), ISAFCallback).MsgBox(1001, strError, SAFMsgBoxStyle.mbExclamation, "", "", 0)
                        End If
                        ' Pass 1 is skipped, so no names are written, but the rows stay attached
                        ' and the MakeQuery result is still returned.
                        GoTo EndFunction
                    End If
                    ' The script must be running for the Evaluate calls in pass 1; it is stopped
                    ' again after both passes.
                    BasicObj.Run = True
                End If
            Next
			End With
			BasicObj.Run = False

		End If


	EndFunction:
        ' Cleanup ignores errors and releases the engine only when it was created.
        On Error Resume Next
        If Not BasicObj Is Nothing Then
            BasicObj.Shutdown()
            BasicObj.Disconnect()
		End If
	End Function

    ''' <summary>
    ''' Converts this statement's amount rows to base currency, then regenerates the period names in
    ''' the same way as MakeReport. Always returns Nothing; its only effects are database updates.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams) As Object
        Dim i As Short
        Dim k As Short
        SwitchBaseRefFields = Nothing
		Dim strFunctions, strCode, strValue As String
        Dim p As Integer
		Dim rstUpd As ISAFObject
		Dim rstLang As ISAFObject
		Dim strSql As String
		Dim strPeriod As String
        Dim BasicObj As BasicNoUIObj
        Dim sDeclare As String = ""
        BasicObj = Nothing
        ' Errors in the currency switch are ignored, so the naming part below still runs even when
        ' the switch fails.
        On Error Resume Next

        ' p first holds this statement's ID, which is kept in pSaveID, and is then reused for the
        ' linked BQStatement ID.
        p = ParamsValue(pParams, "ID", 1)
        Dim pSaveID As Int32 = p
        rstUpd = mSAFConnect.Parent.NewObject("ISAFObject")
        rstUpd.Query = "SELECT * FROM BPStatement WHERE ID = " & p
        rstUpd.Init()
        p = rstUpd.Field("IDBQStatement")

        'Switch amounts with base currencuy in BPStatement
        SwitchCurFields(mSAFConnect, "BPStatmAmount", pParams, "IDSAFUser = " & mSAFConnect.UserID & " AND IDBQStatement = " & p & " AND IDBPStatement = " & pSaveID)
        ' After SwitchCurFields handles the rows of this user, BQStatement and statement, this SQL
        ' copies the base columns into the amount columns. sDeclare collects, e.g. for k = 2, ",
        ' amount2=a.amount2base", giving SET amount=a.amountbase, amount2=a.amount2base …
        ' amount12=a.amount12base.
        For k = 2 To 12
            sDeclare = sDeclare & ", amount" & k & "=a.amount" & k & "base"
        Next
        ' Only rows whose BQStatementRow quantity field is neither 'amount' nor empty are copied.
        strSql = "update a set amount=a.amountbase" & sDeclare & " from bpstatmamount a inner join bqstatementrow q on q.id=a.idbqstatementrow where a.idbqstatement=" & p _
        & " and a.idbpstatement=" & pSaveID _
        & " and a.idsafuser=" & mSAFConnect.UserID _
        & " and q.quantfield<>'amount' and q.quantfield<>''"
        ' Executed in the sqlexswitchcr mode rather than the default one.
        mSAFConnect.ExecuteSQL(strSql, SQLExecuteEnum.sqlexswitchcr)
        'Switch done in statement amounts
        On Error GoTo EndFunction

        ' From here errors jump to cleanup instead of being ignored.
        rstLang = mSAFConnect.Parent.InitObject("SELECT * FROM BQStatement WHERE ID = " & CStr(rstUpd.Field("IDBQStatement")), "", "", "", SAFRecordSetType.fmrstStatic)
        BasicObj = New WinWrap.Basic.BasicNoUIObj
        BasicObj.Secret = New Guid(SAXKey)
        BasicObj.Initialize()
        BasicObj.EventMode = True
        Dim rstp As ISAFObject = mSAFConnect.Parent.NewObject("ISAFObject")
        rstp.Attributes(ISAFObjectAttributeEnum.fmarrData) = rstUpd
        BasicObj.AddExtension("-DocData.", rstp)
        BasicObj.AddExtension("$Feature IgnoreOnErrorIntoWithError On", Nothing)
        'create function for nicely names of period's name
        strFunctions = "Option Explicit" & vbNewLine
        With rstLang
        ' Same two passes as MakeReport: pass 0 builds and checks PeriodK functions, pass 1
        ' evaluates them into AmountKName.
        For i = 0 To 1
            For k = 1 To 12
                If Trim(rstUpd.Field("ReportLanguage")) = "" Then
                    strPeriod = Trim(.Field("PeriodName" & If(k = 1, "", CStr(k))))
                Else
                    strPeriod = Trim(.Field("PeriodName" & If(k = 1, "", CStr(k)) & "_ENG"))
                    If strPeriod = "" Then strPeriod = Trim(.Field("PeriodName" & If(k = 1, "", CStr(k))))
                End If
                If strPeriod <> "" Then
                    If i = 0 Then
                        strCode = vbNewLine & "Public Function Period" & k & vbNewLine & vbTab & "Period" & k & " = CStr(" & strPeriod & ")" & vbNewLine & "End Function"
                        BasicObj.Code = strFunctions & strCode & vbNewLine & "Sub Main" & vbNewLine & "End Sub" & vbNewLine
                        If Not BasicObj.SyntaxCheck Then
                            strCode = vbNewLine & "Public Function Period" & k & vbNewLine & vbTab & "Period" & k & " = " & Chr(34) & strPeriod & Chr(34) & vbNewLine & "End Function"
                        End If
                        strFunctions = strFunctions & strCode
                    Else
                        strValue = BasicObj.Evaluate("Period" & k)
                        If Len(strValue) = 0 Or strValue = "Empty" Then strValue = ""
                        strValue = Replace(strValue, Chr(34), "")
                        mSAFConnect.ExecuteSQL("UPDATE BPStatement SET Amount" & If(k = 1, "", CStr(k)) & "Name = '" & Replace(strValue, "'", "''") & "' WHERE ID = " & CStr(rstUpd.Field("ID")), SQLExecuteEnum.sqlexdefault)
                    End If
                Else
                    If i = 1 Then
                        mSAFConnect.ExecuteSQL("UPDATE BPStatement SET Amount" & If(k = 1, "", CStr(k)) & "Name = '' WHERE ID = " & CStr(rstUpd.Field("ID")), SQLExecuteEnum.sqlexdefault)
                    End If
                End If
            Next
            If i = 0 Then
                BasicObj.Code = strFunctions & vbNewLine & "Sub Main" & vbNewLine & "End Sub" & vbNewLine
                ' Unlike MakeReport, a failed module check ends without any message and without
                ' writing names.
                If Not BasicObj.SyntaxCheck Then GoTo EndFunction
                BasicObj.Run = True
            End If
        Next
        End With
        BasicObj.Run = False

EndFunction:
        ' Cleanup ignores errors and releases the engine only when it was created.
        On Error Resume Next
        If Not BasicObj Is Nothing Then
            BasicObj.Shutdown()
            BasicObj.Disconnect()
        End If
    End Function

#End Region

#Region "ISAFObject "
	''' <summary>
	''' Without params, a new set is created and a nonzero pID is stored as the first ID value. With
	''' Option Compare Text, command names match regardless of case, and any name not handled here
	''' goes to mData with the params as given.
	''' </summary>
	Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			If pID Then
				ParamsValue(params, "ID", 1) = pID
			End If
		End If

        Select Case name
            Case "MakeReport"
                Return MakeReport(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
        End Select
		Execute = mData.Execute(name, params, 0)


	End Function

	''' <summary>
	''' Clears mData's fields and defines the schema: key and flags, the overall and twelve
	''' per-period begin/end dates, twelve name strings, foreign IDs, CurrencyMode, four reference
	''' fields, and finally the base query. It runs from the SAFConnect setter only when mData is
	''' first created.
	''' </summary>
	Private Sub InitFields()
		Dim f As ISAFFields
		Dim ff As ISAFField

		f = mData.Fields
		f.Clear()

		ff = f.newField
		With ff
			' ID is the key and cannot be null.
			.Name = "ID"
			.FType = SAFDataType.fmftinteger
			.Attributes(ISAFFieldAttributeEnum.fmattrKey) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrNotNull) = True
			.IndexType = IndexTypeEnum.indtypeForeing
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "SYS_FLAGS"
			.FType = SAFDataType.fmftshort
			.Attributes(ISAFFieldAttributeEnum.fmattrNotNull) = True
		End With
		f.Add(ff)
		'TF_Data_Field_Start_REPORTLANGUAGE
		ff = f.newField
		With ff
			.Name = "REPORTLANGUAGE"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_REPORTLANGUAGE
		ff = f.newField
		With ff
			.Name = "ENDDATE9"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE8"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE7"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE6"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE5"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE4"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE3"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE2"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE12"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE11"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
        f.Add(ff)
        ff = f.newField
        With ff
            .Name = "ENDDATE10"
            .FType = SAFDataType.fmftdate
            .Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
        End With
        f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE1"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "ENDDATE"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_Start_COUNTPERIODBEGIN
		ff = f.newField
		With ff
			.Name = "COUNTPERIODBEGIN"
			.FType = SAFDataType.fmftbit
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_COUNTPERIODBEGIN
		ff = f.newField
		With ff
			.Name = "BEGINDATE9"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE8"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE7"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE6"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE5"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE4"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE3"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE2"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE12"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE11"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE10"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE1"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BEGINDATE"
			.FType = SAFDataType.fmftdate
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_Start_AMOUNTNAME
		ff = f.newField
		With ff
			.Name = "AMOUNTNAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNTNAME
		'TF_Data_Field_Start_AMOUNT9NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT9NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT9NAME
		'TF_Data_Field_Start_AMOUNT8NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT8NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT8NAME
		'TF_Data_Field_Start_AMOUNT7NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT7NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT7NAME
		'TF_Data_Field_Start_AMOUNT6NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT6NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT6NAME
		'TF_Data_Field_Start_AMOUNT5NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT5NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT5NAME
		'TF_Data_Field_Start_AMOUNT4NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT4NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT4NAME
		'TF_Data_Field_Start_AMOUNT3NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT3NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT3NAME
		'TF_Data_Field_Start_AMOUNT2NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT2NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT2NAME
		'TF_Data_Field_Start_AMOUNT12NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT12NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT12NAME
		'TF_Data_Field_Start_AMOUNT11NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT11NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT11NAME
		'TF_Data_Field_Start_AMOUNT10NAME
		ff = f.newField
		With ff
			.Name = "AMOUNT10NAME"
			.FType = SAFDataType.fmftstring
			.Size = 127
			.Attributes(ISAFFieldAttributeEnum.fmattrCalc) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		'TF_Data_Field_End_AMOUNT10NAME
		ff = f.newField
		With ff
			' The foreign IDs to BQStatement, user, BQList, shortcut and form are all not-null and
			' mandatory; all but IDSAFUSER are indexed.
			.Name = "IDBQSTATEMENT"
			.FType = SAFDataType.fmftinteger
			.Attributes(ISAFFieldAttributeEnum.fmattrNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrMandatory) = True
			.IndexType = IndexTypeEnum.indtypeIndexed
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "IDSAFUSER"
			.FType = SAFDataType.fmftinteger
			.Attributes(ISAFFieldAttributeEnum.fmattrNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrMandatory) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "IDBQLIST"
			.FType = SAFDataType.fmftinteger
			.Attributes(ISAFFieldAttributeEnum.fmattrNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrMandatory) = True
			.IndexType = IndexTypeEnum.indtypeIndexed
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "IDSAFShortCut"
			.FType = SAFDataType.fmftinteger
			.Attributes(ISAFFieldAttributeEnum.fmattrNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrMandatory) = True
			.IndexType = IndexTypeEnum.indtypeIndexed
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "IDSAFForms"
			.FType = SAFDataType.fmftinteger
			.Attributes(ISAFFieldAttributeEnum.fmattrNotNull) = True
			.Attributes(ISAFFieldAttributeEnum.fmattrMandatory) = True
			.IndexType = IndexTypeEnum.indtypeIndexed
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "CurrencyMode"
			.FType = SAFDataType.fmftstring
			.Size = 10
			.Attributes(ISAFFieldAttributeEnum.fmattrCopyReset) = True
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			' Double-linked reference resolved with ID=<?>, where the link property maps the
			' target's ID to this record's IDBQSTATEMENT; SAFUSER and BQLIST follow the same
			' pattern.
			.Name = "BQSTATEMENT"
			.FType = SAFDataType.fmftreference
			.LinkObject = "BQSTATEMENT"
			.LinkAttributes = LinkAttributeEnum.linkDoubleLinked
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDBQSTATEMENT"
			End With
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "SAFUSER"
			.FType = SAFDataType.fmftreference
			.LinkObject = "SAFUSER"
			.LinkAttributes = LinkAttributeEnum.linkDoubleLinked
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFUSER"
			End With
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			' Master-member link to the amount rows whose IDBPSTATEMENT equals this record's ID,
			' ordered by SortNo; these are the rows MakeReport stamps with the statement ID.
			.Name = "BPSTATMAMOUNT"
			.FType = SAFDataType.fmftreference
			.LinkObject = "BPSTATMAMOUNT"
			.LinkAttributes = LinkAttributeEnum.linkMasterMember
			.LinkQuery = "IDBPSTATEMENT=<?>"
			.LinkOrder = "SortNo"
			With .LinkProperty
				.Name = "IDBPSTATEMENT"
				.Value = "ID"
			End With
		End With
		f.Add(ff)
		ff = f.newField
		With ff
			.Name = "BQLIST"
			.FType = SAFDataType.fmftreference
			.LinkObject = "BQLIST"
			.LinkAttributes = LinkAttributeEnum.linkDoubleLinked
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDBQLIST"
			End With
		End With
		f.Add(ff)

		' Base query over the whole table; callers narrow it through Query or Filter.
		mData.Query = "SELECT * FROM BPSTATEMENT"

	End Sub

#Region "ISAFObject Execute Declarations"
	''' <summary>
	''' Checks run in order and the first matching branch wins: the inner object's validity (its
	''' message is copied), the accounting module attributes, a missing EndDate before 1900, then
	''' BeginDate later than EndDate. Equal begin and end dates pass.
	''' </summary>
	Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			If Not mData.IsValid Then
				mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.fmarrErrMessage)
				IsValid = False
			ElseIf Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.fmsrvAccModule)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.fmsrvAccModuleLite)) Then
				mErrorDescription = mSAFConnect.Parent.Translate("Mes_AccModuleDisabled", SAFLanguageEnum.fmendefault, SAFLanguageEnum.fmenresults)
			ElseIf CDate(mData.Field("EndDate")) < #1/1/1900# Then
				mErrorDescription = mSAFConnect.Parent.Translate("EndDate", SAFLanguageEnum.fmendefault, SAFLanguageEnum.fmenresults) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.fmendefault, SAFLanguageEnum.fmenresults)
				IsValid = False
			ElseIf CDate(mData.Field("BeginDate")) > CDate(mData.Field("EndDate")) Then
				mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.fmendefault, SAFLanguageEnum.fmenresults)
				IsValid = False
			Else
				IsValid = True
			End If
		End Get
	End Property

	Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			SAFType = "BPStatement"
		End Get
	End Property

	Private Function Init() As Boolean Implements ISAFObject.Init
		Init = mData.Init()
	End Function

	Private Function AddNew() As Boolean Implements ISAFObject.AddNew

		AddNew = mData.AddNew()

	End Function

	''' <summary>
	''' CheckIDFields runs on mData before every save.
	''' </summary>
	Private Function Update() As Boolean Implements ISAFObject.Update
		CheckIDFields(mData)
		Return mData.Update()
	End Function

	Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate()
	End Function

	Private Function Delete() As Boolean Implements ISAFObject.Delete
		Return mData.Delete()
	End Function

	Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Return mData.Move(off, start)
	End Function

	Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		Return mData.FirstRec()
	End Function

	Private Function LastRec() As Boolean Implements ISAFObject.LastRec
		Return mData.LastRec()
	End Function

	Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
		Return mData.PrevRec()
	End Function

	Private Function NextRec() As Boolean Implements ISAFObject.NextRec
		Return mData.NextRec()
	End Function

	Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Count = mData.Count
		End Get
	End Property

	Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Return mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.fmfinddefault) As Boolean Implements ISAFObject.Find
		Return mData.Find(vFind, direction)
	End Function

	Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
		Return mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			LinkProperty = mData.LinkProperty
		End Get
	End Property

	Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
		Return mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property

	''' <summary>
	''' Routed through the Field setter so dotted names and object values get the same handling.
	''' </summary>
	Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		Field(pIndex) = pValue
	End Sub


	''' <summary>
	''' Reads come straight from mData. Writes pass non-string objects by reference. A dotted name
	''' is split at its first dot, e.g. "BQSTATEMENT.Name" sets Name on the object held in the
	''' BQSTATEMENT field, after mData's fmarrForceFieldReset attribute is set. Anything else goes
	''' to let_Field.
	''' </summary>
	Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.fmarrForceFieldReset, True)
				Dim pos = InStr(1, pIndex, ".", CompareMethod.Binary)
				Dim o As ISAFObject = mData.Field(Left(pIndex, pos - 1))
				o.Field(Mid(pIndex, pos + 1)) = Value
			Else
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property

	Private Property Order() As String Implements ISAFObject.Order
		Get
			Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property Filter() As String Implements ISAFObject.Filter
		Get
			Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property Query() As String Implements ISAFObject.Query
		Get
			Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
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
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

	Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
		Attributes(pIndex) = pValue
	End Sub

    ''' <summary>
    ''' Answers six attributes itself and forwards every other read to mData. DefaultParams
    ''' describes the indexes: clustered and primary on ID, plus one index each on IDBQSTATEMENT and
    ''' IDBQLIST. ClassID is the fixed number 81. Writes always go to mData, with non-string objects
    ''' passed by reference.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
			Select Case index
				Case ISAFObjectAttributeEnum.fmarrDefaultParams
					Dim p As ISAFParams = mSAFConnect.Parent.newISAFParams()
					ParamsValue(p, "Clustered") = "ID"
					ParamsValue(p, "Primary") = "ID"
					ParamsValue(p, "I_BPStatement_IDBQSTATEMENT", "Field_1") = "IDBQSTATEMENT"
					ParamsValue(p, "I_BPStatement_IDBQLIST", "Field_1") = "IDBQLIST"

					Attributes = p

				Case ISAFObjectAttributeEnum.fmarrRelations
					' One relation row with three columns: related table, linking column, and a
					' False flag.
					Dim r(0 To 0, 0 To 2) As Object

					r(0, 0) = "BPStatmAmount"
					r(0, 1) = "IDBPSTATEMENT"
					r(0, 2) = False

					Attributes = r

				Case ISAFObjectAttributeEnum.fmarrErrMessage
					Attributes = mErrorDescription

				Case ISAFObjectAttributeEnum.fmarrERStored
					Attributes = False

				Case ISAFObjectAttributeEnum.fmarrBeforeCreateQuery
					Attributes = False

				Case ISAFObjectAttributeEnum.fmarrClassID
					Attributes = 81
				Case Else
					Attributes = mData.Attributes(index)
			End Select


		End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

	''' <summary>
	''' The setter builds mData only on the first assignment; a later assignment replaces
	''' mSAFConnect here, but mData keeps the connection it was given at creation.
	''' </summary>
	Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl()
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				Call InitFields()
			End If
		End Set
	End Property

	''' <summary>
	''' Stored and returned only; setting it does not change mData's parent, which stays this
	''' object.
	''' </summary>
	Private Property Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			Parent = mParent
		End Get
		Set(ByVal Value As ISAFObject)
			mParent = Value
		End Set
	End Property



#End Region

#End Region

End Class
