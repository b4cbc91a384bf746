' Stands in for the host's parser library (Mellaria.SAF.SAFParser): Expression, an arithmetic evaluator that hands
' each function call to its ISAFParserCallback, and DateExpr, which moves a date by a stretch such as "+1M-1D".
Imports System.Globalization
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFParser

    Public Interface ISAFParserCallback
        Function ComputeFunction(ByVal name As String, ByVal ParamArray paramValues() As String) As Object
    End Interface

    ''' <summary>
    ''' Numbers ("." or "," before the decimals, optional exponent), ( ), + - * /, unary minus and plus, and
    ''' function calls Name(arg, ...), Name() or a bare Name, which go to the callback with each argument's text
    ''' trimmed. Evaluate returns a Decimal; on an error it returns 0 and IsError/ErrMsg tell why.
    ''' </summary>
    Public Class Expression
        Private ReadOnly mCallback As ISAFParserCallback
        Private mErrMsg As String = ""
        Private mText As String = ""
        Private mPos As Integer

        Public Sub New(ByVal callback As ISAFParserCallback)
            mCallback = callback
        End Sub

        Public ReadOnly Property IsError As Boolean
            Get
                Return mErrMsg <> ""
            End Get
        End Property

        Public ReadOnly Property ErrMsg As String
            Get
                Return mErrMsg
            End Get
        End Property

        Public Function Evaluate(ByVal text As String) As Object
            mErrMsg = ""
            mText = If(text, "")
            mPos = 0
            Try
                Dim v As Decimal = Sum()
                If Peek() <> ChrW(0) Then Throw Fail("unexpected '" & Peek() & "'")
                Return v
            Catch ex As Exception
                mErrMsg = ex.Message
                Return 0D
            End Try
        End Function

        Private Function Fail(ByVal what As String) As Exception
            Return New FormatException("Syntax error at position " & (mPos + 1) & " in """ & mText & """: " & what)
        End Function

        ' The next character that is not a blank, or ChrW(0) at the end.
        Private Function Peek() As Char
            Do While mPos < mText.Length AndAlso Char.IsWhiteSpace(mText(mPos))
                mPos += 1
            Loop
            Return If(mPos < mText.Length, mText(mPos), ChrW(0))
        End Function

        Private Function Sum() As Decimal
            Dim v As Decimal = Term()
            Do
                Select Case Peek()
                    Case "+"c : mPos += 1 : v += Term()
                    Case "-"c : mPos += 1 : v -= Term()
                    Case Else : Return v
                End Select
            Loop
        End Function

        Private Function Term() As Decimal
            Dim v As Decimal = Unary()
            Do
                Select Case Peek()
                    Case "*"c
                        mPos += 1 : v *= Unary()
                    Case "/"c
                        mPos += 1
                        Dim d As Decimal = Unary()
                        If d = 0 Then Throw New DivideByZeroException("Division by zero in """ & mText & """")
                        v /= d
                    Case Else
                        Return v
                End Select
            Loop
        End Function

        Private Function Unary() As Decimal
            Select Case Peek()
                Case "-"c : mPos += 1 : Return -Unary()
                Case "+"c : mPos += 1 : Return Unary()
            End Select
            Return Primary()
        End Function

        Private Function Primary() As Decimal
            Dim c As Char = Peek(), st As Integer = mPos
            If c = "("c Then
                mPos += 1
                Dim v As Decimal = Sum()
                If Peek() <> ")"c Then Throw Fail("')' expected")
                mPos += 1
                Return v
            ElseIf Char.IsDigit(c) OrElse ((c = "."c OrElse c = ","c) AndAlso IsDigitAt(mPos + 1)) Then
                Do While IsDigitAt(mPos)
                    mPos += 1
                Loop
                If mPos < mText.Length AndAlso (mText(mPos) = "."c OrElse mText(mPos) = ","c) AndAlso IsDigitAt(mPos + 1) Then
                    mPos += 1
                    Do While IsDigitAt(mPos)
                        mPos += 1
                    Loop
                End If
                If mPos < mText.Length AndAlso (mText(mPos) = "e"c OrElse mText(mPos) = "E"c) AndAlso
                   (IsDigitAt(mPos + 1) OrElse (mPos + 2 < mText.Length AndAlso "+-".IndexOf(mText(mPos + 1)) >= 0 AndAlso IsDigitAt(mPos + 2))) Then
                    mPos += 2
                    Do While IsDigitAt(mPos)
                        mPos += 1
                    Loop
                End If
                Return Decimal.Parse(mText.Substring(st, mPos - st).Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture)
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                Do While mPos < mText.Length AndAlso (Char.IsLetterOrDigit(mText(mPos)) OrElse mText(mPos) = "_"c OrElse mText(mPos) = "."c)
                    mPos += 1
                Loop
                Dim name As String = mText.Substring(st, mPos - st)
                Dim args As New List(Of String)
                If Peek() = "("c Then args = ArgTexts()
                Return ToNumber(name, mCallback.ComputeFunction(name, args.ToArray()))
            End If
            Throw Fail(If(c = ChrW(0), "unexpected end", "unexpected '" & c & "'"))
        End Function

        Private Function IsDigitAt(ByVal i As Integer) As Boolean
            Return i < mText.Length AndAlso Char.IsDigit(mText(i))
        End Function

        ' The texts between the parentheses at mPos, split at commas outside nested parentheses and quotes.
        Private Function ArgTexts() As List(Of String)
            Dim r As New List(Of String), depth As Integer = 0, quote As Char = ChrW(0)
            mPos += 1
            Dim st As Integer = mPos
            Do While mPos < mText.Length
                Dim c As Char = mText(mPos)
                If quote <> ChrW(0) Then
                    If c = quote Then quote = ChrW(0)
                ElseIf c = """"c OrElse c = "'"c Then
                    quote = c
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c AndAlso depth > 0 Then
                    depth -= 1
                ElseIf c = ","c AndAlso depth = 0 Then
                    r.Add(mText.Substring(st, mPos - st).Trim())
                    st = mPos + 1
                ElseIf c = ")"c Then
                    r.Add(mText.Substring(st, mPos - st).Trim())
                    mPos += 1
                    If r.Count = 1 AndAlso r(0) = "" Then r.Clear()
                    Return r
                End If
                mPos += 1
            Loop
            Throw Fail("')' expected")
        End Function

        Private Shared Function ToNumber(ByVal name As String, ByVal v As Object) As Decimal
            If v Is Nothing OrElse IsDBNull(v) Then Return 0D
            If TypeOf v Is String Then
                Dim d As Decimal, s As String = CStr(v).Trim()
                If s = "" Then Return 0D
                If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) OrElse
                   Decimal.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return d
            ElseIf TypeOf v Is Boolean OrElse (Type.GetTypeCode(v.GetType()) >= TypeCode.SByte AndAlso Type.GetTypeCode(v.GetType()) <= TypeCode.Decimal) Then
                Return CDec(v)
            End If
            Throw New InvalidCastException("Function " & name & " did not return a number")
        End Function
    End Class

    ''' <summary>
    ''' Moves a date by a stretch: terms [sign][count][unit] applied left to right, unit D (days), W (weeks),
    ''' M (months, AddMonths keeps the day or takes the month's last), Y (years), any case, blanks allowed. A count
    ''' without a unit is days ("+1M-1" is a month less a day); a unit without a count is one; "" leaves the date.
    ''' </summary>
    Public Class DateExpr
        Public Property SAFServer As ISAFServer

        Public Function ComputeDate(ByVal refDate As Date, ByVal stretch As String) As Date
            Dim d As Date = refDate, s As String = If(stretch, "").ToUpperInvariant(), i As Integer = 0
            Do While i < s.Length
                Dim sign As Integer = 1
                Do While i < s.Length AndAlso (Char.IsWhiteSpace(s(i)) OrElse s(i) = "+"c OrElse s(i) = "-"c)
                    If s(i) = "-"c Then sign = -sign
                    i += 1
                Loop
                Dim st As Integer = i
                Do While i < s.Length AndAlso Char.IsDigit(s(i))
                    i += 1
                Loop
                Dim n As Integer = If(i > st, CInt(s.Substring(st, i - st)), 1) * sign
                Do While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
                    i += 1
                Loop
                Select Case If(i < s.Length, s(i), "+"c)
                    Case "D"c : d = d.AddDays(n) : i += 1
                    Case "W"c : d = d.AddDays(7 * n) : i += 1
                    Case "M"c : d = d.AddMonths(n) : i += 1
                    Case "Y"c : d = d.AddYears(n) : i += 1
                    Case Else
                        ' A bare count is days; any other character is passed over.
                        If i > st Then
                            d = d.AddDays(n)
                        ElseIf i < s.Length Then
                            i += 1
                        End If
                End Select
            Loop
            Return d
        End Function
    End Class

End Namespace
