' Stands in for the host's helper library (Mellaria.SAF.ServFunctions.SAFServFunctions), written from its callers
' in src/: the params helpers, SQL text and SQL running helpers, and the record helpers that the classes call.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.ServFunctions

    Public Module SAFServFunctions

        ' ---- params ----------------------------------------------------------------------------------------

        ''' <summary>The value at a key path; ("") or no key is the entry's own value; a missing key reads Nothing.</summary>
        Public Property ParamsValue(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As Object
            Get
                If p Is Nothing Then Return Nothing
                Return p.ParamsValue(keys)
            End Get
            Set(ByVal value As Object)
                p.ParamsValue(keys) = value
            End Set
        End Property

        Public Function ParamsCount(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As Integer
            If p Is Nothing Then Return 0
            Return p.ParamsCount(keys)
        End Function

        ''' <summary>The entry at a key path, whose children are enumerable; an empty entry when it is missing.</summary>
        Public Function ParamsObject(ByVal p As ISAFParams, ByVal ParamArray keys() As Object) As ISAFParams
            Dim node As ISAFParams = If(p Is Nothing, Nothing, p.Child(False, keys))
            Return If(node, New SAFParams())
        End Function

        ' ---- SQL text ----------------------------------------------------------------------------------------

        ''' <summary>A date literal that compares with the host's stored dates ('yyyy-MM-dd HH:mm:ss').</summary>
        Public Function SQLDate(ByVal value As Object, Optional ByVal withTime As Boolean = False, Optional ByVal quoted As Boolean = True) As String
            Dim d As Date = CDate(value)
            If Not withTime Then d = d.Date
            Dim s As String = d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return If(quoted, "'" & s & "'", s)
        End Function

        ''' <summary>An invariant numeric literal from a Decimal, Double or numeric String.</summary>
        Public Function SQLDouble(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return "0"
            If TypeOf value Is String Then
                Dim t As String = CStr(value).Trim().Replace(" ", "")
                Dim dd As Decimal
                If Decimal.TryParse(t, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, dd) Then Return dd.ToString(Globalization.CultureInfo.InvariantCulture)
                If Decimal.TryParse(t, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, dd) Then Return dd.ToString(Globalization.CultureInfo.InvariantCulture)
                Return CDbl(t).ToString("R", Globalization.CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is Double OrElse TypeOf value Is Single Then Return CDbl(value).ToString("R", Globalization.CultureInfo.InvariantCulture)
            Return CDec(value).ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The 1-based position of text in s outside quoted literals, from start; 0 if none.</summary>
        Public Function InWhereStr(ByVal s As String, ByVal text As String, Optional ByVal start As Integer = 1) As Integer
            If s Is Nothing OrElse String.IsNullOrEmpty(text) Then Return 0
            Dim inQuote As Boolean = False
            For i As Integer = 0 To s.Length - 1
                If s(i) = "'"c Then
                    inQuote = Not inQuote
                ElseIf Not inQuote AndAlso i + 1 >= start AndAlso String.Compare(s, i, text, 0, text.Length, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Return i + 1
                End If
            Next
            Return 0
        End Function

        ''' <summary>Rounds half away from zero, as the host's Round on a variant does.</summary>
        Public Function Round(ByVal value As Object, Optional ByVal digits As Integer = 0) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return 0D
            Return Math.Round(CDec(value), digits, MidpointRounding.AwayFromZero)
        End Function

        ' ---- SQL running ---------------------------------------------------------------------------------------

        Public Function SQLDelete(ByVal conn As ISAFConnect, ByVal sql As String, Optional ByVal mode As Object = Nothing) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function SQLUpdate(ByVal conn As ISAFConnect, ByVal sql As String, Optional ByVal mode As Object = Nothing, Optional ByVal keyField As String = "", Optional ByVal batch As Integer = 0) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function RunQuery(ByVal conn As ISAFConnect, ByVal sql As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function ExistsTable(ByVal conn As ISAFConnect, ByVal table As String) As Boolean
            Throw New NotImplementedException()
        End Function

        ' ---- records -------------------------------------------------------------------------------------------

        Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal prefix As String = "") As String
            Throw New NotImplementedException()
        End Function

        Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
            Throw New NotImplementedException()
        End Function

        Public Function CheckIDFields(ByVal obj As ISAFObject) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function CheckCategory(ByVal conn As ISAFConnect, ByVal table As String, ByVal id As Object, ByVal idCat As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function AggrRec(ByVal obj As ISAFObject, ByVal id As Integer, ByVal params As ISAFParams) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function MoveRecord(ByVal params As ISAFParams) As Object
            Throw New NotImplementedException()
        End Function

        Public Function QueryIDToCode(ByVal field As Object, ByVal condition As Object, ByVal argument As Object, ByVal rowObj As ISAFObject, ByVal queryTable As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function FillCodes(ByVal obj As ISAFObject) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function GetTableFilter(ByVal conn As ISAFConnect, ByVal table As String, Optional ByVal withAlias As Boolean = False, Optional ByVal aliasName As String = "", Optional ByVal flag1 As Boolean = False, Optional ByVal flag2 As Boolean = False) As String
            Throw New NotImplementedException()
        End Function

        Public Function SwitchCurFields(ByVal conn As ISAFConnect, ByVal table As String, ByVal params As ISAFParams, ByVal where As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function CalculateRefFields(ByVal conn As ISAFConnect, ByVal table As String, ByVal where As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function CurRate(ByVal conn As ISAFConnect, ByVal idCurrency As Object, ByVal rateDate As Object) As Double
            Throw New NotImplementedException()
        End Function

    End Module

    Public Module SAFServFunctionsSetters
        ''' <summary>The setter of ParamsValue called by its accessor name: set_ParamsValue(p, keys, value).</summary>
        Public Sub set_ParamsValue(ByVal p As ISAFParams, ByVal keys As Object, ByVal value As Object)
            p.ParamsValue(keys) = value
        End Sub
    End Module

End Namespace
