Option Compare Text

Imports System.Runtime.InteropServices
Imports WinWrap.Basic
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM-visible server object for budget templates. Each ISAFObject member either forwards to the
''' inner object held in mData or adds budget logic on top of it. Execute also routes three named
''' operations, AfterUpdate, CalculateFormula and MakeQuery, to the public methods of this class.
''' The SAFConnect property must be set first, because that setter creates mData and every other
''' member dereferences it.
''' </summary>
<ClassInterface(ClassInterfaceType.None), _
 ComDefaultInterface(GetType(ISAFObject)), _
 ComVisible(True), _
 ProgId("BQBudget_NET.BQBudget")> Public Class BQBudget
    Implements ISAFObject

    'local data object
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object created by the SAFConnect setter. It holds the field list, the records,
    ''' navigation and persistence that most interface members forward to.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only so the Parent property can return it. No logic in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Returned as the SAFObjAttributeLastError attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Turned into a Guid and given as the Secret of the script engine in CalculateFormula before
    ''' Initialize is called.
    ''' </summary>
    Friend Const SAXKey As String = "{00000000-0000-0000-0000-000000000000}"

    ''' <summary>
    ''' Builds the current user's working rows for one BPBudget from the template rows of one
    ''' BQBudget. It clears old rows, copies the template rows, numbers their outline levels, then
    ''' asks the linked statement object for period amounts and copies them into the F columns. The
    ''' result is True only when every step completes. A cancel from the callback, a failed delete
    ''' or switch, or a runtime error leaves the result as Nothing.
    ''' </summary>
    Public Function MakeQuery(ByRef pParams As ISAFParams)

        Dim i As Integer, r As ISAFObject, s As ISAFObject, t As ISAFObject, u As ISAFObject
        Dim cb As ISAFCallback = Nothing, mf As String = "", iBQBudget As Integer, iBPBudget As Integer
        ' Outline counters for nesting levels 1 to 6, indexed 0 to 5, carried from row to row
        ' while the rows are walked in SortNo order.
        Dim Memb(0 To 5) As Integer
        Dim pParams2 As ISAFParams

        ' The template id is the first ID value in the params. This read comes before the error
        ' handler is installed.
        iBQBudget = SAFServFunctions.ParamsValue(pParams, "ID", 1)
        ' From here on, any runtime error jumps to SortirError, which only releases t, so the
        ' function returns without a result.
        On Error GoTo SortirError
        iBPBudget = CInt(SAFServFunctions.ParamsValue(pParams, "IDBPBudget"))

        ' The callback is optional. Every progress call below is guarded by a Nothing check.
        If pParams.Exists("CallBack") Then cb = SAFServFunctions.ParamsValue(pParams, "CallBack")
        If cb IsNot Nothing Then
            ' A False reply to a Range notification is treated as a cancel and ends the method
            ' with no result.
            If Not cb.Notify(1001, enuSAFNotifies.SAFPercentNotifyRange, "", Nothing) Then GoTo SortirError
            ' Starts the progress bar with a total of 14. Later Range calls advance it: one after
            ' the template header loads and one for each of the 12 periods.
            cb.Notify(1001, enuSAFNotifies.SAFPercentNotifyStart, "", 14)
        End If

        ' Loads UI strings in the server language so the message below appears in the user's
        ' language.
        UIStrings.gSAFLanguage = CInt(CType(mSAFConnect.Parent, ISAFServer).Attributes(SAFServerAttributeEnum.SAFServerAttributeLanguage))
        UIStrings.LoadSAFStrings()
        ' The operation requires the server to have either the budget or the statement attribute
        ' enabled. If neither is set, a message is shown and the method exits without a result.
        If Not CBool(CType(mSAFConnect.Parent, ISAFServer).Attributes(SAFServerAttributeEnum.SAFServerAttributeBudget)) AndAlso _
            Not CBool(CType(mSAFConnect.Parent, ISAFServer).Attributes(SAFServerAttributeEnum.SAFServerAttributeStatm)) Then
            cb.MsgBox(1000, UIStrings.SStr(UIStrings.safStrings.str_ErrBudgetNotEnabled), SAFTypeLibNET.SAFMsgBoxStyle.SAFExclamation, "", "", 0)
            Exit Function
        End If

        ' Removes this user's earlier rows for the target BPBudget so the copy below does not add
        ' duplicates. If the delete fails, the method stops here.
        If Not SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BPBudgetRow WHERE IDSAFUser=" & mSAFConnect.UserID & _
            " AND IDBPBudget=" & iBPBudget, SQLExecuteEnum.SAFExecute) Then Exit Function

        ' Statement object whose MakeQuery later computes the per-period amounts that are copied
        ' into the F columns.
        r = mSAFConnect.Parent.NewObject("BQStatement")
        ' Header record of the template. It supplies IDBQList, IDBQStatement and the twelve
        ' B<n>Begin/B<n>End dates.
        t = mSAFConnect.Parent.InitObject("SELECT * FROM BQBudget WHERE ID=" & iBQBudget, "", "", "", SAFRecordSetType.SAFDynaRS)

        If cb IsNot Nothing Then
            If Not cb.Notify(1001, enuSAFNotifies.SAFPercentNotifyRange, "", Nothing) Then GoTo SortirError
        End If

        ' List object, used only to obtain the SQL text of the list that is linked to the
        ' template.
        s = mSAFConnect.Parent.NewObject("BQList")

        ' When a list is linked, its MakeQuery runs in SQL-only mode with a window of 30 years
        ' before and after today. The returned IDListSQLGeneric text becomes a row filter.
        If CInt(t.Field("IDBQList")) <> 0 Then
            pParams2 = mSAFConnect.Parent.newISAFParams
            SAFServFunctions.ParamsValue(pParams2, "ID", 1) = t.Field("IDBQList")
            SAFServFunctions.ParamsValue(pParams2, "BeginDate") = DateAdd(DateInterval.Year, -30, Today)
            SAFServFunctions.ParamsValue(pParams2, "BeginDate", "Type") = SAFDataType.SAFDateTime
            SAFServFunctions.ParamsValue(pParams2, "EndDate") = DateAdd(DateInterval.Year, 30, Today)
            SAFServFunctions.ParamsValue(pParams2, "EndDate", "Type") = SAFDataType.SAFDateTime
            SAFServFunctions.ParamsValue(pParams2, "SQLOnly") = True
            s.Execute("MakeQuery", pParams2)
            mf = Trim(SAFServFunctions.ParamsValue(pParams2, "IDListSQLGeneric"))
            ' For list SQL "SELECT ID FROM X", mf becomes "<ROW_ALIAS>.ID IN (SELECT ID FROM
            ' (SELECT ID FROM X) FQ)". The ROW_ALIAS placeholder is left for the statement query
            ' to resolve.
            mf = "<ROW_ALIAS>.ID IN (SELECT ID FROM (" & mf & ") FQ)"
            pParams2 = Nothing
        End If

        ' The caller's Filter is ANDed in parentheses. With no list, Filter "A=1" gives "(A=1)".
        ' With a list, it gives "<list filter> AND (A=1)".
        If Trim(SAFServFunctions.ParamsValue(pParams, "Filter")) <> "" Then
            mf = mf & If(Len(mf) = 0, "", " AND ") & "(" & Trim(SAFServFunctions.ParamsValue(pParams, "Filter")) & ")"
        End If

        'Indent Level
        mSAFConnect.ExecuteSQL("INSERT INTO BPBudgetRow (IDBPBudget, IDSAFUser, IDBQBudgetRow, " & _
            "IDBQStatementRow, SortNo, B1Amount, B2Amount, B3Amount, B4Amount, B5Amount, B6Amount, B7Amount, " & _
            "B8Amount, B9Amount, B10Amount, B11Amount, B12Amount, B1AmountRef, B2AmountRef, B3AmountRef, " & _
            "B4AmountRef, B5AmountRef, B6AmountRef, B7AmountRef, B8AmountRef, B9AmountRef, B10AmountRef, " & _
            "B11AmountRef, B12AmountRef) SELECT " & iBPBudget & _
            "," & mSAFConnect.UserID & ", ID, IDBQStatementRow, SortNo, B1Amount, B2Amount, B3Amount, B4Amount, " & _
            "B5Amount, B6Amount, B7Amount, B8Amount, B9Amount, B10Amount, B11Amount, B12Amount, B1AmountRef, " & _
            "B2AmountRef, B3AmountRef, B4AmountRef, B5AmountRef, B6AmountRef, B7AmountRef, B8AmountRef, " & _
            "B9AmountRef, B10AmountRef, B11AmountRef, B12AmountRef FROM BQBudgetRow WHERE IDBQBudget = " & iBQBudget, SQLExecuteEnum.SAFExecute)

        ' Reads back the rows just copied from BQBudgetRow, joined to their statement rows to get
        ' Level. Ordering by SortNo is required because the level numbering depends on row order.
        u = mSAFConnect.Parent.InitObject("SELECT A.ID, B.Level, B.SortNo FROM BPBudgetRow A INNER JOIN " & _
            "BQStatementRow B ON A.IDBQStatementRow = B.ID WHERE A.IDBPBudget = " & iBPBudget & " AND A.IDSAFUser = " & _
            mSAFConnect.UserID & " ORDER BY B.SortNo", "", "", "", SAFRecordSetType.SAFDynaRS)

        ' Walks the rows and gives each one an outline position. Example with levels 1, 2, 2, 1:
        ' the counters become [1,0..], then [1,1,0..], then [1,2,0..], then [2,0..]. These read
        ' like 1, 1.1, 1.2 and 2.
        With u
            Do While Not .EOF
                ' Only levels 1 to 6 increment a counter. A level-0 row increments nothing, and
                ' the loop below resets every counter to 0.
                If (CInt(.Field("Level")) >= 1 And CInt(.Field("Level")) <= 6) Then Memb(CInt(.Field("Level")) - 1) = Memb(CInt(.Field("Level")) - 1) + 1

                ' Counters above the current level are reset so the next child starts again at 1.
                ' A shallower counter still at 0 is raised to 1 so a deep row never has an empty
                ' parent position.
                For i = 0 To 5
                    If i < CInt(.Field("Level")) And Memb(i) = 0 Then
                        Memb(i) = 1
                    ElseIf i >= CInt(.Field("Level")) Then
                        Memb(i) = 0
                    End If
                Next

                ' Only the first five counters are written, as Level1 to Level5. The sixth is kept
                ' only for the numbering.
                mSAFConnect.ExecuteSQL("UPDATE BPBudgetRow SET Level1 = " & _
                    Memb(0) & ", Level2 = " & Memb(1) & ", Level3 = " & Memb(2) & ", " & _
                    "Level4 = " & Memb(3) & ", Level5 = " & Memb(4) & " WHERE ID = " & CStr(.Field("ID")), SQLExecuteEnum.SAFExecute)

                .NextRec()
            Loop

        End With

        ' Releases the level recordset before the period amounts are computed.
        u = Nothing

        ' Campos collects the SET list that copies amounts from the statement results. Fld
        ' collects the SET list that zeroes the same columns.
        Dim Fld As String = "", Campos As String = ""

        ' Params for the statement query: the template's statement id, the combined row filter,
        ' and FirstPeriodOnly set to 1.
        pParams2 = mSAFConnect.Parent.newISAFParams
        SAFServFunctions.ParamsValue(pParams2, "ID", 1) = t.Field("IDBQStatement")
        SAFServFunctions.ParamsValue(pParams2, "Filter") = mf
        SAFServFunctions.ParamsValue(pParams2, "FirstPeriodOnly") = 1

        ' Fills in a BeginDate_n/EndDate_n pair for each of the 12 periods from the template's
        ' B<n>Begin/B<n>End dates. Any date before 1900 counts as unset.
        For i = 1 To 12
            If cb IsNot Nothing Then
                If Not cb.Notify(1001, enuSAFNotifies.SAFPercentNotifyRange, "", Nothing) Then GoTo SortirError
            End If

            ' When both dates of a period are unset, the period covers the OLE zero date up to the
            ' caller's EndDate. If the caller's EndDate is also unset, the period is left out.
            If CDate(t.Field("B" & i & "Begin")) < #1/1/1900# And CDate(t.Field("B" & i & "End")) < #1/1/1900# Then
                If CDate(SAFServFunctions.ParamsValue(pParams, "EndDate")) > #1/1/1900# Then
                    SAFServFunctions.ParamsValue(pParams2, "BeginDate_" & i) = #12/30/1899#
                    SAFServFunctions.ParamsValue(pParams2, "EndDate_" & i) = SAFServFunctions.ParamsValue(pParams, "EndDate")
                    SAFServFunctions.ParamsValue(pParams2, "BeginDate_" & i, "Type") = SAFDataType.SAFDateTime
                    SAFServFunctions.ParamsValue(pParams2, "EndDate_" & i, "Type") = SAFDataType.SAFDateTime
                End If
            Else
                ' When only one bound is set, a missing begin becomes the OLE zero date and a
                ' missing end becomes today plus ten years. The set bound is copied as it is.
                If CDate(t.Field("B" & i & "Begin")) < #1/1/1900# Then
                    SAFServFunctions.ParamsValue(pParams2, "BeginDate_" & i) = #12/30/1899#
                Else
                    SAFServFunctions.ParamsValue(pParams2, "BeginDate_" & i) = t.Field("B" & i & "Begin")
                End If

                If CDate(t.Field("B" & i & "End")) < #1/1/1900# Then
                    SAFServFunctions.ParamsValue(pParams2, "EndDate_" & i) = DateAdd(DateInterval.Year, 10, Today)
                Else
                    SAFServFunctions.ParamsValue(pParams2, "EndDate_" & i) = t.Field("B" & i & "End")
                End If

                SAFServFunctions.ParamsValue(pParams2, "BeginDate_" & i, "Type") = SAFDataType.SAFDateTime
                SAFServFunctions.ParamsValue(pParams2, "EndDate_" & i, "Type") = SAFDataType.SAFDateTime
            End If

            ' For period 1 this adds "B1FAmount = B.AmountBase, B1FAmountRef = B.AmountRef,". For
            ' period 2 it adds "B2FAmount = B.Amount2Base, B2FAmountRef = B.Amount2Ref,". Period
            ' 1's source columns have no number.
            Campos &= "B" & i & "FAmount = B.Amount" & If(i > 1, CStr(i), "") & "Base, " & "B" & i & "FAmountRef = B.Amount" & If(i > 1, CStr(i), "") & "Ref,"
            ' Zeroing list for period n, for example "B1FAmount = 0, B1FAmountRef = 0,".
            Fld &= "B" & i & "FAmount = 0, B" & i & "FAmountRef = 0,"
        Next

        ' The overall BeginDate/EndDate follow period 1. If period 1's end is unset, they run from
        ' the OLE zero date to the caller's EndDate.
        If CDate(SAFServFunctions.ParamsValue(pParams2, "EndDate_1")) < #1/1/1900# Then
            SAFServFunctions.ParamsValue(pParams2, "BeginDate") = #12/30/1899#
            SAFServFunctions.ParamsValue(pParams2, "EndDate") = SAFServFunctions.ParamsValue(pParams, "EndDate")
        Else
            SAFServFunctions.ParamsValue(pParams2, "BeginDate") = SAFServFunctions.ParamsValue(pParams2, "BeginDate_1")
            SAFServFunctions.ParamsValue(pParams2, "EndDate") = SAFServFunctions.ParamsValue(pParams2, "EndDate_1")
        End If

        SAFServFunctions.ParamsValue(pParams2, "BeginDate", "Type") = SAFDataType.SAFDateTime
        SAFServFunctions.ParamsValue(pParams2, "EndDate", "Type") = SAFDataType.SAFDateTime
        ' AllPeriodsIncluded tells the statement query that the numbered period params are filled
        ' in.
        SAFServFunctions.ParamsValue(pParams2, "AllPeriodsIncluded") = 1

        ' Drops the trailing comma. Both lists are never empty because the loop always runs 12
        ' times.
        Campos = Left(Campos, Len(Campos) - 1)
        Fld = Left(Fld, Len(Fld) - 1)

        ' On success, the statement query's results in BPStatmAmount for this user and statement
        ' are matched by statement row and copied into the F columns. On failure, every F column
        ' of this BPBudget's rows is set to 0 instead.
        If r.Execute("MakeQuery", pParams2) Then
            mSAFConnect.ExecuteSQL("" & "UPDATE A SET " & Campos & " FROM BPBudgetRow A, BPStatmAmount B  WHERE" & _
                " A.IDBQStatementRow = B.IDBQStatementRow AND A.IDBPBudget = " & iBPBudget & " AND B.IDSAFUser = " & mSAFConnect.UserID & _
                " AND B.IDBQStatement = " & CStr(t.Field("IDBQStatement")), SQLExecuteEnum.SAFExecuteNoRecords)

        Else
            mSAFConnect.ExecuteSQL("" & "UPDATE A SET " & Fld & " FROM BPBudgetRow A  WHERE" & _
                " A.IDBPBudget = " & iBPBudget, SQLExecuteEnum.SAFExecuteNoRecords)
        End If

        pParams2 = Nothing

        ' Final step through the shared helper for the BPBudgetRow rows of this BPBudget, using
        ' the caller's params. If it returns False, the method exits without a result.
        If Not SAFServFunctions.SwitchCurFields(mSAFConnect, "BPBudgetRow", pParams, "IDBPBudget=" & _
            CStr(iBPBudget)) Then Exit Function

        ' The only place the result is set. Every early exit leaves it as Nothing.
        MakeQuery = True
' Reached both by falling through and by the error handler or a cancel. It only releases the
' template record.
SortirError:
        t = Nothing
    End Function

    ''' <summary>
    ''' Copies the first ID into ReturnID for the caller. It then recalculates the reference fields
    ''' of every BQBudgetRow that belongs to that budget. No return value is assigned.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        'Actualizar Importes en linea de presupuesto
        SAFServFunctions.ParamsValue(pParams, "ReturnID") = SAFServFunctions.ParamsValue(pParams, "ID", 1)
        ' The recalculation needs at least one ID value. Without one, only ReturnID is written.
        If SAFServFunctions.ParamsCount(pParams, "ID") >= 1 Then
            SAFServFunctions.CalculateRefFields(mSAFConnect, "BQBudgetRow", "IDBQBudget=" & CStr(SAFServFunctions.ParamsValue(pParams, "ID", 1)))
        End If
    End Function

    ''' <summary>
    ''' Evaluates the statement-row formulas of a budget with the WinWrap Basic engine, separately
    ''' for each amount column and period. Plain-value rows become script functions that return
    ''' their amount. Formula rows become functions that return their expression, so formulas can
    ''' refer to each other by name. The result is True only when every script passes its syntax
    ''' check; a parse error or runtime error leaves it unset.
    ''' </summary>
    Public Function CalculateFormula(ByRef pParams As ISAFParams)
        Dim s As String
        Dim p As Integer, campo As Integer, indx As Integer
        Dim f As String, fString As String = "", rVar As String, fValue As String
        Dim res As String, iBQBudget As Integer, fRows As ISAFObject
        Dim oBasic As BasicNoUIObj
        Dim isBPBudgetInstance As Boolean, cb As ISAFCallback = Nothing

        ' Any runtime error skips to the cleanup that shuts the engine down. The result then stays
        ' unset.
        On Error GoTo SortirError

        iBQBudget = SAFServFunctions.ParamsValue(pParams, "ID", 1)
        If pParams.Exists("CallBack") Then cb = SAFServFunctions.ParamsValue(pParams, "CallBack")

        ' Engine setup must follow this order: the Secret is set before Initialize, and the
        ' feature extension is added after it.
        oBasic = New BasicNoUIObj
        oBasic.Secret = New Guid(SAXKey)
        oBasic.Initialize()
        oBasic.EventMode = True
        oBasic.AddExtension("$Feature IgnoreOnErrorIntoWithError On", Nothing)

        ' Rows come from the RowOB param, an object already in memory, if one is given. Otherwise
        ' they are queried from the database. The two sources differ in field names and in how
        ' results are written back.
        If pParams.Exists("RowOB") Then
            fRows = SAFServFunctions.ParamsValue(pParams, "RowOB")
        Else
            ' Set only on the database path. It chooses the joined column names and the SQL
            ' write-back below.
            isBPBudgetInstance = True
            fRows = mSAFConnect.Parent.InitObject("SELECT A.*, B.ReportVar, B.Formula FROM BQBudgetRow A INNER " & _
                 "JOIN BQStatementRow B ON A.IDBQStatementRow = B.ID WHERE A.IDBQBudget = " & iBQBudget, "", "", "", SAFRecordSetType.SAFDynaRS)
        End If

        'Actualizar Formulas de Cabeceras
        For campo = 1 To 3
            ' campo 1 uses the plain B<n>Amount columns and campo 2 uses the B<n>AmountRef
            ' columns, through the suffix held in fString.
            Select Case campo
                Case 1
                    fString = ""
                Case 2
                    fString = "Ref"
            End Select

            For indx = 1 To 12
                ' The engine is stopped before each new script is built, because Code is replaced
                ' once per column and period.
                oBasic.Run = False
                ' With Option Explicit, a formula that names an unknown row variable fails the
                ' syntax check instead of silently reading an empty value.
                s = "Option Explicit" & vbCrLf
                With fRows
                    'Si se produce un error en alguna formula, se aborta insertar la frase
                    .FirstRec()
                    Do While Not .EOF
                        If isBPBudgetInstance Then
                            f = Trim(.Field("ReportVar"))
                            rVar = Trim(.Field("Formula"))
                        Else
                            f = Trim(.Field("BQStatementRow.ReportVar"))
                            rVar = Trim(.Field("BQStatementRow.Formula"))
                        End If

                        ' A row gives a constant function only if its ReportVar is a valid
                        ' identifier and it has no formula of its own. IsKeyword also trims f in
                        ' place.
                        If IsKeyword(f) And rVar = "" Then
                            fValue = .Field("B" & indx & "Amount" & fString)
                            ' Converts a decimal comma to a dot, so "1234,56" becomes "1234.56".
                            ' Only the first comma is changed, and a comma in the first position
                            ' is left alone.
                            p = InStr(1, fValue, ",", CompareMethod.Binary)

                            If p > 1 Then fValue = Left(fValue, p - 1) & "." & Mid(fValue, p + 1)
                            If Len(fValue) = 0 Then fValue = "0"

                            ' For ReportVar Sales with value 100, this adds a function named Sales
                            ' whose body assigns 100 to Sales.
                            s = s & vbCrLf & "Public Function " & f & vbCrLf & vbTab & f & "=" & fValue & vbCrLf & "End Function"
                        End If

                        .NextRec()
                    Loop
                End With

                'Segunda pasada para sustituir formulas internas
                With fRows
                    ' Two passes over the rows. Pass 0 appends a function for each formula row and
                    ' then compiles the script. Pass 1 evaluates each formula row and stores its
                    ' result. Evaluation must wait until every function is in the script.
                    For p = 0 To 1
                        .FirstRec()
                        Do While Not .EOF
                            If isBPBudgetInstance Then
                                f = Trim(.Field("ReportVar"))
                                rVar = Trim(.Field("Formula"))
                            Else
                                f = Trim(.Field("BQStatementRow.ReportVar"))
                                rVar = Trim(.Field("BQStatementRow.Formula"))
                            End If

                            If rVar <> "" Then
                                If p = 0 Then
                                    ' For example, Margin with formula "Sales-Cost" becomes a
                                    ' function returning Sales-Cost. The Sales and Cost functions
                                    ' come either from the constant pass or from other formula
                                    ' rows.
                                    s = s & vbCrLf & "Public Function " & f & vbCrLf & vbTab & f & "=" & rVar & vbCrLf & "End Function"
                                Else
                                    ' Evaluating the name calls the generated function, so any
                                    ' chain of formulas is resolved by the engine.
                                    res = oBasic.Evaluate(f)

                                    ' If the result text ends in a non-digit character, that one
                                    ' character is removed before the value is put into SQL or a
                                    ' field.
                                    If Len(res) > 0 AndAlso Not IsNumeric(Right(res, 1)) Then
                                        res = Left(res, Len(res) - 1)
                                    End If

                                    ' An empty result is stored as 0.
                                    If Len(res) = 0 Then res = "0"

                                    ' On the database path, formula rows are always overwritten.
                                    ' On the RowOB path, a value is set only where the current
                                    ' amount is 0, so existing in-memory values are kept.
                                    If isBPBudgetInstance Then
                                        mSAFConnect.ExecuteSQL("UPDATE BQBudgetRow SET B" & indx & "Amount" & fString & " = " & res & " WHERE ID = " & CStr(.Field("ID")), SQLExecuteEnum.SAFExecute)
                                    ElseIf CDbl(.Field("B" & indx & "Amount" & fString)) = 0 Then
                                        .let_Field("B" & indx & "Amount" & fString, res)
                                    End If
                                End If
                            End If

                            .NextRec()
                        Loop

                        ' After pass 0, the script gets an empty Sub Main and is syntax-checked. A
                        ' failure shows the parse-error message, if a callback exists, and aborts
                        ' the whole method.
                        If p = 0 Then
                            oBasic.Code = s & vbCrLf & "Sub Main" & vbCrLf & "End Sub" & vbCrLf
                            If Not oBasic.SyntaxCheck() Then
                                If cb IsNot Nothing Then
                                    UIStrings.gSAFLanguage = CInt(CType(mSAFConnect.Parent, ISAFServer).Attributes(SAFServerAttributeEnum.SAFServerAttributeLanguage))
                                    UIStrings.LoadSAFStrings()
                                    cb.MsgBox(1001, UIStrings.SStr(UIStrings.safStrings.str_ErrParseError), SAFTypeLibNET.SAFMsgBoxStyle.SAFExclamation, "", "", 0)
                                End If
                                GoTo SortirError
                            End If
                            ' The engine is started only after a clean check, so the Evaluate
                            ' calls in pass 1 can run the functions.
                            oBasic.Run = True
                        End If
                    Next
                End With
            Next
        Next

        CalculateFormula = True
SortirError:
        ' Runs on success and on every failure path, releasing the engine that was created for
        ' this call.
        If oBasic IsNot Nothing Then
            oBasic.Shutdown()
            oBasic.Disconnect()
            oBasic = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True when S, after trimming, is an identifier: an ASCII letter or underscore first,
    ''' then only ASCII letters, digits or underscores. For example, "Net_2" gives True, while
    ''' "2Net" and "Net Sales" give False. An empty string gives False. S is trimmed in place, so
    ''' the caller's variable changes.
    ''' </summary>
    Private Function IsKeyword(ByRef S As String) As Boolean
        Dim c As Integer, p As Integer

        S = Trim(S)
        If Len(S) = 0 Then Exit Function
        c = AscW(Left(S, 1))

        If (c >= Asc("a") And c <= Asc("z")) Or (c >= Asc("A") And c <= Asc("Z")) Or c = Asc("_") Then
            For p = 1 To Len(S)
                c = AscW(Mid(S, p, 1))
                If (c >= Asc("0") And c <= Asc("9")) Or (c >= Asc("a") And c <= Asc("z")) Or (c >= Asc("A") And _
                    c <= Asc("Z")) Or c = Asc("_") Then
                Else
                    Exit Function
                End If
            Next
            IsKeyword = True
        End If
    End Function

    ' Process Operations
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, _
        Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        ' Callers may pass no params. A fresh set is then created, and a nonzero pID becomes its
        ' first ID, because a zero pID converts to False.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then SAFServFunctions.ParamsValue(params, "ID", 1) = pID
        End If
        ' Under Option Compare Text the names match without regard to case, so "makequery" also
        ' runs MakeQuery.
        Select Case name
            Case "AfterUpdate"
                Return AfterUpdate(params)

            Case "CalculateFormula"
                Return CalculateFormula(params)

            Case "MakeQuery"
                Return MakeQuery(params)

            Case Else
                ' Any other operation name is passed to the inner object with an ID of 0.
                Return mData.Execute(name, params, 0)
        End Select

    End Function



    ''' <summary>
    ''' Defines the field list of the inner object. It is called once, from the SAFConnect setter,
    ''' when mData is created. The list holds the system fields, calculated text fields, twelve
    ''' period begin/end pairs, the list and statement keys, and three link fields, followed by the
    ''' base query.
    ''' </summary>
    Private Sub InitFields()

        Dim fld As ISAFField

        '---- SAFFIELDS
        With mData.Fields
            ' Clearing first means the field list is exactly the one defined below.
            .Clear()

            fld = .newField
            With fld
                .Name = "ID"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeIsRequired) = True
                .IndexType = 2
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "SYS_FLAGS"
                .FType = 3
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeIsRequired) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "TS"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeIsRequired) = True
            End With
            .Add(fld)

            '---- Fields to complete structure
            fld = .newField
            With fld
                .Name = "SAFINDEX"
                .FType = 10
                ' Integer division gives a size of 127.
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeIsRequired) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME9"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME8"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME7"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME6"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME5"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME4"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME3"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME2"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME12"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME11"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME10"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME1"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "NAME"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "DXCODE"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
                ' Matches the unique U_BQBudget_DXCODE index declared in the custom table design
                ' attribute.
                .IndexType = 3
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "CODE"
                .FType = 10
                .Size = 255 \ 2
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeCalculated) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
                ' Matches the unique U_BQBudget_CODE index declared in the custom table design
                ' attribute.
                .IndexType = 3    'SAFIndexUnique
            End With
            .Add(fld)

            'Fecha Final Periodo 9 
            fld = .newField
            With fld
                ' The twelve B<n>BEGIN/B<n>END pairs are the dates MakeQuery reads as
                ' B<n>Begin/B<n>End from the template record to build its period params.
                .Name = "B9END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 9 
            fld = .newField
            With fld
                .Name = "B9BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 8 
            fld = .newField
            With fld
                .Name = "B8END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 8 
            fld = .newField
            With fld
                .Name = "B8BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 7 
            fld = .newField
            With fld
                .Name = "B7END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 7 
            fld = .newField
            With fld
                .Name = "B7BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 6 
            fld = .newField
            With fld
                .Name = "B6END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 6 
            fld = .newField
            With fld
                .Name = "B6BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 5 
            fld = .newField
            With fld
                .Name = "B5END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 5 
            fld = .newField
            With fld
                .Name = "B5BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 4 
            fld = .newField
            With fld
                .Name = "B4END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 4 
            fld = .newField
            With fld
                .Name = "B4BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 3 
            fld = .newField
            With fld
                .Name = "B3END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 3 
            fld = .newField
            With fld
                .Name = "B3BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 2 
            fld = .newField
            With fld
                .Name = "B2END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 2 
            fld = .newField
            With fld
                .Name = "B2BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 1 
            fld = .newField
            With fld
                .Name = "B1END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 1  
            fld = .newField
            With fld
                .Name = "B1BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 12 
            fld = .newField
            With fld
                .Name = "B12END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 12 
            fld = .newField
            With fld
                .Name = "B12BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 11 
            fld = .newField
            With fld
                .Name = "B11END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 11 
            fld = .newField
            With fld
                .Name = "B11BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Final Periodo 10 
            fld = .newField
            With fld
                .Name = "B10END"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            'Fecha Inicial Periodo 10 
            fld = .newField
            With fld
                .Name = "B10BEGIN"
                .FType = 8
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNoSQL) = True
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDBQLIST"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeIsRequired) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNullable) = True
                ' A non-unique index, matching I_BQBudget_IDBQLIST in the table design. MakeQuery
                ' treats a value of 0 as no list.
                .IndexType = IndexTypeEnum.SAFIndexNonUnique
            End With
            .Add(fld)

            fld = .newField
            With fld
                .Name = "IDBQSTATEMENT"
                .FType = 4
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeIsRequired) = True
                .Attributes(ISAFFieldAttributeEnum.safFieldAttributeNullable) = True
            End With
            .Add(fld)

            ' Child rows of the template are reached through IDBQBUDGET=<?>, with the value taken
            ' from this record's ID. The flags are added together to combine save, delete and
            ' auto-link behaviour.
            fld = .newField
            With fld
                .Name = "BQBUDGETROW"
                .FType = 1000
                .LinkObject = "BQBUDGETROW"
                .LinkAttributes = LinkAttributeEnum.safSaveLink + LinkAttributeEnum.safDeleteLink + LinkAttributeEnum.safAutoLink
                .LinkQuery = "IDBQBUDGET=<?>"
                With .LinkProperty
                    .Name = "IDBQBUDGET"
                    .Value = "ID"
                End With
            End With
            .Add(fld)

            'add fldLink
            fld = .newField
            With fld
                .Name = "BQLIST"
                .FType = 1000
                .LinkObject = "BQLIST"
                .LinkAttributes = LinkAttributeEnum.safAutoLinkAll
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBQLIST"
                End With
            End With
            .Add(fld)

            ' A lookup link to the statement through IDBQSTATEMENT, built the same way as the list
            ' link.
            fld = .newField
            With fld
                .Name = "BQSTATEMENT"
                .FType = 1000
                .LinkObject = "BQSTATEMENT"
                .LinkAttributes = LinkAttributeEnum.safAutoLinkAll
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBQSTATEMENT"
                End With
            End With
            .Add(fld)

        End With

        ' The base query covers the whole table. Filter and Order are applied through the
        ' forwarding properties.
        mData.Query = "SELECT * FROM BQBUDGET"

    End Sub


    '---+----|----+----|----+----|----+----|----+----|----+----|----+----|----+----|
    '--- SERVER OBJECT INTERFACE
    '---+----|----+----|----+----|----+----|----+----|----+----|----+----|----+----|

    '------------- implementations of ISAFObject -------------
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "BQBudget"
        End Get
    End Property
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    'Nuevo registro
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    'Actualizar
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        ' An empty or null DXCode is generated by the shared helper. Otherwise, when the user
        ' option is on, DXCode is refreshed from Code.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        ' The timestamp is set on every save.
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears only bit 256. For 260 this gives 260 And 4, which is 4. For 4
        ' it gives 4 And 260, which is also 4.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ISAFObject_Update = mData.Update
    End Function

    'Cancelar la actualizacion
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    'Borrar el objeto
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    'Navegar por el data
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
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    'Refrescar los datos
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, _
        Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    'Encontrar en los datos
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindStart) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function


    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, _
        Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routed through the Field setter so dotted names and object values get the same handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings are assigned by reference. A dotted name such as
            ' "BQLIST.Name" switches on subfield creation and writes Name into the BQLIST
            ' sub-object. Only the first dot splits the name, so "A.B.C" writes "B.C" into A.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjAttributeCreateSubfields Or _
                    ISAFObjectAttributeEnum.SAFObjAttributeIsSubField, True)
                Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim pSubObject As ISAFObject = mData.Field(Left(pIndex, p - 1))
                pSubObject.Field(Mid(pIndex, p + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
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


    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' A few attributes are answered here. All others are passed to the inner object.
            Select Case index
                Case ISAFObjectAttributeEnum.SAFObjAttributeCustomUserTableDesign
                    ' Table design: ID is clustered and primary, DXCODE and CODE each have a
                    ' unique index, and IDBQLIST has a plain index.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_BQBudget_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_BQBudget_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_BQBudget_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_BQBudget_CODE", "Field_1") = "CODE"
                    SAFServFunctions.ParamsValue(params, "I_BQBudget_IDBQLIST", "Field_1") = "IDBQLIST"
                    Return params
                Case ISAFObjectAttributeEnum.SAFObjAttributeDefaultLinks
                    ' Each row gives a dependent object type, its foreign-key column pointing at
                    ' this budget, and a False flag.
                    Dim arr(0 To 1, 0 To 2) As Object
                    arr(0, 0) = "BQBudgetRow" : arr(0, 1) = "IDBQBUDGET" : arr(0, 2) = False
                    arr(1, 0) = "BPBudget" : arr(1, 1) = "IDBQBUDGET" : arr(1, 2) = False
                    Return arr
                Case ISAFObjectAttributeEnum.SAFObjAttributeLastError
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFObjAttributeEmpty
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjAttributeDeleteOnDeletingOwner
                    Return False
                Case ISAFObjectAttributeEnum.SAFObjAttributeIconIndex
                    Return 3051
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: object values other than strings are assigned by
            ' reference, and everything else goes through let_Attributes.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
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
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The first assignment creates the inner object, makes this wrapper its parent, gives
            ' it the connection and defines its fields. Later assignments change only mSAFConnect,
            ' and the inner object keeps the connection it was given first.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' Always reports the object as valid.
            ISAFObject_IsValid = True
        End Get
    End Property

End Class
