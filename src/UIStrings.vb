' Holds the user-interface text for each safStrings entry in three language columns and returns it
' formatted, and converts dates to and from short text. SStr fills the table on its first call
' with a valid id. It then picks the column for gSAFLanguage, falls back to English, and puts its
' arguments in place of each %s in order. CDStr and CSDate convert dates using the current
' culture. Option Compare Text makes string comparisons in this module case-insensitive.
Option Compare Text

Module UIStrings
	''' <summary>
	''' Read on every SStr call; values 3 to 5 pick a column of strArray, and any other value yields
	''' the English text.
	''' </summary>
	Public gSAFLanguage As SAFTypeLibNET.SAFLanguageEnum
	
	''' <summary>
	''' Filled only by Map_Str, with one row per enum value and one column per language; columns 0
	''' to 2 are never set.
	''' </summary>
	Private strArray(,) As String
''' <summary>
''' Values run 0 to 30 and index rows of strArray, so an entry added before str_Last needs the ReDim
''' in LoadSAFStrings enlarged.
''' </summary>
Enum safStrings
    'strings
    str_First = 0
    
    str_NoBQClosingRelation
    str_BQClosingRelation
    
    str_BQC_Constant
    str_BQC_UnfinishedProduction
    str_BQC_SeparateRegisters
    str_BQC_StartAmountBDate
    
    str_BQC_StartAmountEDate
    str_BQC_QueryBDate
    str_BQC_QueryEDate
    str_BQC_ProductionBDate
    str_BQC_ProductionEDate
    str_BQS_ComputingQuery
    str_BQS_ComputingFormulas
    str_BQS_ComputingPFormulas
    
    str_BQC_EnterValue
    str_BQC_GreaterValueNeeded
    str_QRowsExist
    str_ErrParseError
    str_ErrBRPeriodNotFound
    str_ErrBQListNotFound
    str_ErrBQClosingRelationNotFound
    str_ErrInvalidBRPeriod
    str_ErrCompute
    str_ErrBQCNotEnabled
    str_ErrBudgetNotEnabled
    str_ErrIncorrectFormulaName
    str_ErrFormulaError
    str_ErrIncorrectPeriod
    str_NoSuchObject
    str_Last
End Enum
	
		Public Sub LoadSAFStrings()
		' Rows 0..30 cover every enum value; only columns 3 (English), 4 (Estonian) and 5
		' (Russian) are used.
		ReDim strArray(30, 5)
		
		Map_Str(safStrings.str_BQS_ComputingFormulas, "Computing formulas...", "Arvutatakse valemeid...")
		Map_Str(safStrings.str_BQS_ComputingPFormulas, "Computing period formulas...", "Arvutatakse perioodi valemeid...")
		Map_Str(safStrings.str_BQS_ComputingQuery, "Computing query...", "Arvutatakse aruannet...")
		Map_Str(safStrings.str_NoBQClosingRelation, "No closing relations exist", "Ühtegi sulgemisseost ei ole sisestatud")
		Map_Str(safStrings.str_BQClosingRelation, "Closing relation", "Sulgemisseos")
		
		Map_Str(safStrings.str_BQC_Constant, "Constant", "Konstant")
		Map_Str(safStrings.str_BQC_UnfinishedProduction, "Unfinished production", "Lõpetamata toodang")
		Map_Str(safStrings.str_BQC_SeparateRegisters, "Separate registers", "Iga kulukoht eraldi")
		Map_Str(safStrings.str_BQC_StartAmountBDate, "Start amount begin", "Lähtesumma algus")
		
		Map_Str(safStrings.str_BQC_StartAmountEDate, "Start amount end", "Lähtesumma lõpp")
		Map_Str(safStrings.str_BQC_QueryBDate, "Query begin", "Päringute algus")
		Map_Str(safStrings.str_BQC_QueryEDate, "Query end", "Päringute lõpp")
		Map_Str(safStrings.str_BQC_ProductionBDate, "Production begin", "Toodangu algus")
		Map_Str(safStrings.str_BQC_ProductionEDate, "Production end", "Toodangu lõpp")
		Map_Str(safStrings.str_BQC_EnterValue, "Enter %s", "Sisesta %s")
		Map_Str(safStrings.str_BQC_GreaterValueNeeded, "%s must be grater than %s", "%s peab olema suurem kui %s")
		
		Map_Str(safStrings.str_QRowsExist, "Overwrite rows?", "Dokumendil on read juba olemas. Kas kirjutada üle?")
		
		Map_Str(safStrings.str_ErrParseError, "Parse error", "Viga valemi kirjelduses")
		Map_Str(safStrings.str_ErrBRPeriodNotFound, "Period %s not found", "Ei leitud ajavahemikku %s")
		Map_Str(safStrings.str_ErrBQListNotFound, "Query %s not found", "Ei leitud päringut %s")
		Map_Str(safStrings.str_ErrBQClosingRelationNotFound, "Closing relation %s not found", "Ei leitud sulgemisseost %s")
		Map_Str(safStrings.str_ErrInvalidBRPeriod, "Invalid period %s", "Vigane ajavahemik %s")
		Map_Str(safStrings.str_ErrCompute, "Error: %s", "Viga arvutamisel: %s")
		Map_Str(safStrings.str_ErrBQCNotEnabled, "Closing relations not allowed by license", "Sulgemisseoste arvutus ei ole litsentsiga lubatud")
		Map_Str(safStrings.str_ErrBudgetNotEnabled, "Budgeting not allowed by license", "Eelarved ei ole litsentsiga lubatud")
		Map_Str(safStrings.str_ErrIncorrectFormulaName, "Incorrect formula name: %s", "Vigane lühinimi: %s")
		Map_Str(safStrings.str_ErrFormulaError, "Error in formula definiton: ", "Viga valemi kirjelduses: ")
		Map_Str(safStrings.str_ErrIncorrectPeriod, "Incorrect period '%s'", "Vigane ajavahemik '%s'")
		Map_Str(safStrings.str_NoSuchObject, "%s not found", "%s ei leitud")
	End Sub
	
	''' <summary>
	''' Returns the text for sID in the current language with each %s replaced by the next argument.
	''' For example, str_ErrBRPeriodNotFound with "Q1" splits into "Period " and " not found" and
	''' joins to "Period Q1 not found". Extra arguments are appended at the end, and a missing
	''' argument drops its placeholder. With no arguments at all, the %s stays in the text.
	''' </summary>
	Public Function SStr(ByVal sID As safStrings, ParamArray Params() As Object) As String
		' The table is built once, on the first call whose id passes the range check below.
		Static First_St As Boolean
		Dim i As Integer
		Dim MaxParamsCount As Integer
		SStr = ""
		' str_First and str_Last only mark the bounds; they and any value outside them give an
		' empty string.
		If sID > safStrings.str_First And sID < safStrings.str_Last Then
if not First_St then
 LoadSAFStrings
 First_St = True
end if
			If gSAFLanguage >= 3 And gSAFLanguage <= 5 Then
				SStr = strArray(sID, gSAFLanguage)
			End If
			' Covers a language outside 3 to 5 or an entry with no text.
			If Len(SStr) = 0 Then SStr = strArray(sID, 3)
			If UBound(Params) >= 0 Then
				Dim s() As String
				' The text comparison also treats %S as a placeholder.
				s = Split(SStr, "%s", , CompareMethod.Text)
				
				SStr = ""
				
				' The loop runs to the larger of the two upper bounds so that neither text pieces
				' nor arguments are dropped.
				MaxParamsCount = UBound(Params)
				If UBound(s) > MaxParamsCount Then
					MaxParamsCount = UBound(s)
				End If
				For i = 0 To MaxParamsCount
					If i <= UBound(s) Then SStr = SStr & s(i)
					If i <= UBound(Params) Then SStr = SStr & Params(i)
				Next 
			End If
		Else
			SStr = ""
		End If
	End Function
	
	Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")
		strArray(sID, 3) = s_Eng
		' Blank Estonian or Russian text falls back to English. No call in LoadSAFStrings passes
		' Russian, so column 5 holds the English text.
		strArray(sID, 4) = IIf(Len(s_Est) > 0, s_Est, s_Eng)
		strArray(sID, 5) = IIf(Len(s_Rus) > 0, s_Rus, s_Eng)
	End Sub
	
	''' <summary>
	''' Returns the current culture's short date, or an empty string for any date on or before 1
	''' January 1900, which includes an unset Date.
	''' </summary>
	Public Function CDStr(ByVal InDate As Date) As String
		
		CDStr = ""
		
		If InDate > #1/1/1900# Then
			CDStr = Format(InDate, "short date")
		End If
	End Function
	
	''' <summary>
	''' Calls CDate only when splitting Text on the current culture's date separator gives exactly
	''' three parts. Otherwise, or when CDate raises an error and control jumps to the handler, the
	''' result is the default Date, which CDStr shows as empty.
	''' </summary>
	Public Function CSDate(ByRef Text As String) As Date
		On Error GoTo ErrorHandler
		Dim t As String
		
		t = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator
		
		Dim Result As Object
		Result = Split(Text, t, -1, CompareMethod.Text)
		If IsArray(Result) Then
			If UBound(Result) = 2 Then
				CSDate = CDate(Text)
			End If
		End If
ErrorHandler: 
	End Function
End Module
