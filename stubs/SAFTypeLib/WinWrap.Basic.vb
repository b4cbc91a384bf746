' Stands in for the script engine (WinWrap.Basic.BasicNoUIObj): runs just the Basic that the statement, budget and
' statement-report classes build. The key that callers pass in Secret is kept as given.
'
' The language: Option lines; Public/Private Function and Sub blocks (parameters allowed) and module Dims; in a
' body Dim, Name = expression, calls (Name args / obj.Member args / Call X(...)), On Error Resume Next / GoTo 0,
' Exit Function/Sub, ":" between statements, ' and Rem comments. Expressions: numbers (Decimal), "strings",
' True/False/Nothing/Empty/Null, vbCrLf and the like, ^ - * / \ Mod + - & comparisons Like Is Not And Or Xor Eqv
' Imp, calls of the Code's procedures, a handful of built-in functions, and the objects added with AddExtension
' (obj.Member, obj(index); on a record, DocData.Field("X"), DocData("X") and DocData.X read the field X).
' Under Option Explicit an unknown name is a syntax error, as is any unknown name in an Evaluate text.
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CompilerServices
Imports Mellaria.SAF.SAFTypeLibNET

Namespace WinWrap.Basic

    Public Class BasicError
        Public Property Line As Integer
        Public Property Offset As Integer
        Public Property Text As String = ""
    End Class

    ''' <summary>A syntax or run error at a line of Code (1-based; 0 for the Evaluate text) and column (1-based).</summary>
    Friend Class BasicException
        Inherits Exception
        Public Line As Integer, Col As Integer

        Public Sub New(ByVal message As String, Optional ByVal line As Integer = 0, Optional ByVal col As Integer = 0)
            MyBase.New(message)
            Me.Line = line
            Me.Col = col
        End Sub
    End Class

    Friend Class Tok
        Public Kind As Char ' n number, s string, i identifier, o operator
        Public Text As String, Val As Object, Col As Integer
    End Class

    ''' <summary>Expressions: Const, Name, Member, Neg, Not, Bin. Statements: Assign, Call, Dim, OnErr, Exit.</summary>
    Friend Class Node
        Public Kind As String, Name As String, Val As Object, A As Node, B As Node
        Public Args As List(Of Node) ' Nothing when a name has no parentheses
        Public Line As Integer, Col As Integer
    End Class

    Friend Class Proc
        Public Name As String, IsFunction As Boolean, Line As Integer
        Public Params As New List(Of String)
        Public Body As New List(Of Node)
        Public Locals As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' A function without parameters whose body only sets its value: its result is kept for one Evaluate.
        Public Pure As Boolean
    End Class

    Friend Class Frame
        Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ResumeNext As Boolean, Done As Boolean
    End Class

    ''' <summary>Turns one line into tokens and parses statements and expressions from them.</summary>
    Friend Class Parser
        Public Shared ReadOnly Reserved As New HashSet(Of String)(Split("And Or Not Xor Mod Eqv Imp Is Like If Then Else ElseIf End Function Sub Dim As Call Exit Do Loop For Next While Wend Select Case With Public Private Friend Option On GoTo Resume Const Set Let New Static ReDim True False Nothing Empty Null ByVal ByRef Optional ParamArray Rem Until To Step Each In"), StringComparer.OrdinalIgnoreCase)
        Public Shared ReadOnly Consts As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"True", True}, {"False", False}, {"Nothing", Nothing}, {"Empty", Nothing}, {"Null", DBNull.Value},
            {"vbCrLf", vbCrLf}, {"vbNewLine", vbCrLf}, {"vbCr", vbCr}, {"vbLf", vbLf}, {"vbTab", vbTab}}
        ' Binary operators by precedence, lowest first; the empty level is Not.
        Private Shared ReadOnly Levels As String() = Split("Imp|Eqv|Xor|Or|And||= <> < > <= >= Like Is|&|+ -|Mod|\|* /", "|")
        Private ReadOnly mToks As List(Of Tok), mLine As Integer
        Private mPos As Integer

        Public Sub New(ByVal toks As List(Of Tok), ByVal line As Integer)
            mToks = toks
            mLine = line
        End Sub

        Public Shared Function Lex(ByVal s As String, ByVal line As Integer) As List(Of Tok)
            Dim r As New List(Of Tok), i As Integer = 0
            Do While i < s.Length
                Dim c As Char = s(i), st As Integer = i
                If Char.IsWhiteSpace(c) Then
                    i += 1
                    Continue Do
                ElseIf c = "'"c Then
                    Exit Do
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1)) AndAlso (r.Count = 0 OrElse (r(r.Count - 1).Kind <> "i"c AndAlso r(r.Count - 1).Text <> ")"))) Then
                    Do While i < s.Length AndAlso Char.IsDigit(s(i))
                        i += 1
                    Loop
                    If i < s.Length AndAlso s(i) = "."c Then
                        i += 1
                        Do While i < s.Length AndAlso Char.IsDigit(s(i))
                            i += 1
                        Loop
                    End If
                    If i + 1 < s.Length AndAlso "EeDd".IndexOf(s(i)) >= 0 AndAlso (Char.IsDigit(s(i + 1)) OrElse (i + 2 < s.Length AndAlso "+-".IndexOf(s(i + 1)) >= 0 AndAlso Char.IsDigit(s(i + 2)))) Then
                        i += 2
                        Do While i < s.Length AndAlso Char.IsDigit(s(i))
                            i += 1
                        Loop
                    End If
                    Dim d As Decimal
                    If Not Decimal.TryParse(s.Substring(st, i - st).Replace("d"c, "e"c).Replace("D"c, "E"c), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Throw New BasicException("Overflow", line, st + 1)
                    If i < s.Length AndAlso "#!@%".IndexOf(s(i)) >= 0 Then i += 1
                    r.Add(New Tok With {.Kind = "n"c, .Val = d, .Text = s.Substring(st, i - st), .Col = st + 1})
                ElseIf c = """"c Then
                    Dim sb As New Text.StringBuilder
                    i += 1
                    Do
                        If i >= s.Length Then Throw New BasicException("Expected: """, line, st + 1)
                        If s(i) = """"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = """"c Then
                                sb.Append(""""c)
                                i += 2
                                Continue Do
                            End If
                            i += 1
                            Exit Do
                        End If
                        sb.Append(s(i))
                        i += 1
                    Loop
                    r.Add(New Tok With {.Kind = "s"c, .Val = sb.ToString(), .Text = s.Substring(st, i - st), .Col = st + 1})
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Do While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c)
                        i += 1
                    Loop
                    If i < s.Length AndAlso s(i) = "$"c Then i += 1
                    Dim w As String = s.Substring(st, i - st)
                    If String.Equals(w, "Rem", StringComparison.OrdinalIgnoreCase) AndAlso (r.Count = 0 OrElse r(r.Count - 1).Text = ":") Then Exit Do
                    r.Add(New Tok With {.Kind = "i"c, .Text = w, .Col = st + 1})
                Else
                    ' A # that does not end a number is an invalid character here, so a #...# date
                    ' literal fails to lex, where the engine reads it as a date.
                    Dim op As String = If(i + 1 < s.Length, s.Substring(i, 2), "")
                    If op <> "<=" AndAlso op <> ">=" AndAlso op <> "<>" Then
                        op = c
                        If "+-*/\^&=<>(),.:".IndexOf(c) < 0 Then Throw New BasicException("Invalid character: " & c, line, st + 1)
                    End If
                    i += op.Length
                    r.Add(New Tok With {.Kind = "o"c, .Text = op, .Col = st + 1})
                End If
            Loop
            Return r
        End Function

        Public Function AtEnd() As Boolean
            Return mPos >= mToks.Count
        End Function

        Private Function Peek() As Tok
            Return If(mPos < mToks.Count, mToks(mPos), Nothing)
        End Function

        Public Function Accept(ByVal word As String) As Boolean
            Dim t As Tok = Peek()
            If t Is Nothing OrElse t.Kind = "s"c OrElse Not String.Equals(t.Text, word, StringComparison.OrdinalIgnoreCase) Then Return False
            mPos += 1
            Return True
        End Function

        Public Function Fail(ByVal message As String) As BasicException
            Dim t As Tok = Peek()
            If t Is Nothing Then Return New BasicException(message, mLine, If(mToks.Count = 0, 1, mToks(mToks.Count - 1).Col + mToks(mToks.Count - 1).Text.Length))
            Return New BasicException(message, mLine, t.Col)
        End Function

        Public Sub Expect(ByVal word As String)
            If Not Accept(word) Then Throw Fail("Expected: " & word)
        End Sub

        Public Sub EndOfStatement()
            If Not AtEnd() Then Throw Fail("Expected: end of statement")
        End Sub

        Public Function Ident(Optional ByVal anyWord As Boolean = False) As Tok
            Dim t As Tok = Peek()
            If t Is Nothing OrElse t.Kind <> "i"c OrElse (Not anyWord AndAlso Reserved.Contains(t.Text)) Then Throw Fail("Expected: identifier")
            mPos += 1
            Return t
        End Function

        Public Function Expr(Optional ByVal lvl As Integer = 0) As Node
            If lvl = 5 Then
                Dim nt As Tok = Peek()
                If Accept("Not") Then Return New Node With {.Kind = "Not", .A = Expr(5), .Line = mLine, .Col = nt.Col}
                Return Expr(6)
            End If
            If lvl >= Levels.Length Then Return Unary()
            Dim a As Node = Expr(lvl + 1)
            Do
                Dim t As Tok = Peek()
                If t Is Nothing OrElse t.Kind = "s"c Then Return a
                Dim op As String = Array.Find(Levels(lvl).Split(" "c), Function(o) String.Equals(o, t.Text, StringComparison.OrdinalIgnoreCase))
                If op Is Nothing Then Return a
                mPos += 1
                a = New Node With {.Kind = "Bin", .Name = op, .A = a, .B = Expr(lvl + 1), .Line = mLine, .Col = t.Col}
            Loop
        End Function

        Private Function Unary() As Node
            Dim t As Tok = Peek()
            If Accept("-") Then Return New Node With {.Kind = "Neg", .A = Unary(), .Line = mLine, .Col = t.Col}
            If Accept("+") Then Return Unary()
            Dim a As Node = Primary()
            Do While Peek() IsNot Nothing AndAlso Peek().Text = "^"
                Dim c As Integer = Peek().Col
                mPos += 1
                Dim neg As Tok = Peek()
                Dim b As Node = If(Accept("-"), New Node With {.Kind = "Neg", .A = Primary(), .Line = mLine, .Col = neg.Col}, Primary())
                a = New Node With {.Kind = "Bin", .Name = "^", .A = a, .B = b, .Line = mLine, .Col = c}
            Loop
            Return a
        End Function

        Private Function Primary() As Node
            Dim t As Tok = Peek()
            If t Is Nothing Then Throw Fail("Expected: expression")
            If t.Kind = "n"c OrElse t.Kind = "s"c OrElse (t.Kind = "i"c AndAlso Consts.ContainsKey(t.Text)) Then
                mPos += 1
                Return New Node With {.Kind = "Const", .Val = If(t.Kind = "i"c, Consts(t.Text), t.Val), .Line = mLine, .Col = t.Col}
            End If
            If Accept("(") Then
                Dim n As Node = Expr()
                Expect(")")
                Return n
            End If
            If t.Kind <> "i"c OrElse Reserved.Contains(t.Text) Then Throw Fail("Expected: expression")
            Return Postfix()
        End Function

        ''' <summary>A name with its arguments and any .Member(arguments) after it.</summary>
        Public Function Postfix() As Node
            Dim id As Tok = Ident()
            Dim n As New Node With {.Kind = "Name", .Name = id.Text, .Line = mLine, .Col = id.Col, .Args = ArgList()}
            Do While Accept(".")
                Dim m As Tok = Ident(True)
                n = New Node With {.Kind = "Member", .A = n, .Name = m.Text, .Line = mLine, .Col = m.Col, .Args = ArgList()}
            Loop
            Return n
        End Function

        Private Function ArgList() As List(Of Node)
            If Peek() Is Nothing OrElse Peek().Text <> "(" Then Return Nothing
            mPos += 1
            Dim r As New List(Of Node)
            If Accept(")") Then Return r
            Do
                r.Add(Expr())
                If Accept(")") Then Return r
                Expect(",")
            Loop
        End Function

        ''' <summary>
        ''' Only Dim and Static, On Error, Exit, Call, plain assignments and calls parse here. If,
        ''' the loops, Select Case, With, Set, Const and ReDim are reserved words that fail with
        ''' "Expected: identifier", where the engine runs them.
        ''' </summary>
        Public Function Statement(ByVal pr As Proc) As Node
            Dim t As Tok = Peek()
            Dim st As New Node With {.Line = mLine, .Col = t.Col}
            ' Static is read as Dim. Each CallProc starts a new Frame, so a Static local does not
            ' keep its value from one call to the next as it does in the engine.
            If Accept("Dim") OrElse Accept("Static") Then
                st.Kind = "Dim"
                Do
                    pr.Locals.Add(Ident().Text)
                    If Accept("As") Then
                        ' As New creates nothing here: the variable stays Empty until it is
                        ' assigned, where the engine creates the object.
                        Accept("New")
                        Ident(True)
                    End If
                Loop While Accept(",")
            ElseIf Accept("On") Then
                Expect("Error")
                st.Kind = "OnErr"
                If Accept("Resume") Then
                    Expect("Next")
                    st.Val = True
                Else
                    Expect("GoTo")
                    ' Only On Error GoTo 0 and On Error Resume Next parse; On Error GoTo a label
                    ' is a syntax error here. No Err object is defined either, so Err.Number is an
                    ' unknown name, unlike in the engine.
                    Expect("0")
                    st.Val = False
                End If
            ElseIf Accept("Exit") Then
                If Not (Accept(If(pr.IsFunction, "Function", "Sub"))) Then Throw Fail("Expected: " & If(pr.IsFunction, "Function", "Sub"))
                st.Kind = "Exit"
            ElseIf Accept("Call") Then
                st.Kind = "Call"
                st.A = Postfix()
            Else
                Dim target As Node = Postfix()
                If Accept("=") Then
                    ' Only a plain variable can be assigned. obj.Prop = x fails with "Invalid
                    ' assignment" here, while the engine sets the property.
                    If target.Kind <> "Name" OrElse target.Args IsNot Nothing Then Throw New BasicException("Invalid assignment", mLine, t.Col)
                    st.Kind = "Assign"
                    st.Name = target.Name
                    st.A = Expr()
                Else
                    st.Kind = "Call"
                    st.A = target
                    If Not AtEnd() AndAlso target.Args Is Nothing Then
                        target.Args = New List(Of Node)
                        Do
                            target.Args.Add(Expr())
                        Loop While Accept(",")
                    End If
                End If
            End If
            EndOfStatement()
            Return st
        End Function
    End Class

    Public Class BasicNoUIObj
        Public Event DoEvents()

        Private Shared ReadOnly Builtins As New Dictionary(Of String, Integer())(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly InProgress As New Object
        Private ReadOnly mExt As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mMemo As New Dictionary(Of Proc, Object)
        Private mProcs As Dictionary(Of String, Proc)
        Private mGlobals As Dictionary(Of String, Object)
        Private mCode As String = ""
        Private mRun As Boolean
        Private mCalls As Integer

        Shared Sub New()
            ' Name, least and most arguments.
            For Each b As String In Split("Round 1 2|Abs 1 1|Int 1 1|Fix 1 1|Sgn 1 1|Sqr 1 1|CStr 1 1|Str 1 1|CDbl 1 1|CSng 1 1|CDec 1 1|CCur 1 1|CInt 1 1|CLng 1 1|CBool 1 1|CDate 1 1|Val 1 1|IIf 3 3|Len 1 1|Left 2 2|Right 2 2|Mid 2 3|Trim 1 1|LTrim 1 1|RTrim 1 1|UCase 1 1|LCase 1 1|Replace 3 3|InStr 2 3|Space 1 1|Chr 1 1|ChrW 1 1|Asc 1 1|AscW 1 1|Format 1 2|Year 1 1|Month 1 1|Day 1 1|DateSerial 3 3|MonthName 1 2|Now 0 0|Date 0 0|IsNumeric 1 1|IsEmpty 1 1|IsNull 1 1", "|")
                Dim w() As String = b.Split(" "c)
                Builtins(w(0)) = New Integer() {CInt(w(1)), CInt(w(2))}
            Next
        End Sub

        Public Property Secret As Guid
        Public Property EventMode As Boolean
        Public ReadOnly Property [Error] As New BasicError

        ''' <summary>The program text; setting it drops the compiled program and the last error.</summary>
        Public Property Code As String
            Get
                Return mCode
            End Get
            Set(ByVal value As String)
                mCode = If(value, "")
                mProcs = Nothing
                SetError(Nothing)
            End Set
        End Property

        ''' <summary>Setting it True compiles Code and runs its Sub Main, if any; Evaluate works either way.</summary>
        Public Property Run As Boolean
            Get
                Return mRun
            End Get
            Set(ByVal value As Boolean)
                If value AndAlso Not mRun Then
                    SetError(Nothing)
                    Try
                        Compile()
                        mRun = True
                        Dim main As Proc = Nothing
                        mMemo.Clear()
                        If mProcs.TryGetValue("Main", main) AndAlso Not main.IsFunction Then CallProc(main, New Object() {})
                    Catch ex As Exception
                        SetError(Wrap(ex))
                    End Try
                Else
                    mRun = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Initialize has an empty body in this stub, and Code, Run and Evaluate here work without
        ''' calling it, whereas the engine's Initialize sets the engine up before use. Disconnect is
        ''' empty too.
        ''' </summary>
        Public Sub Initialize()
        End Sub

        Public Sub Shutdown()
            mRun = False
        End Sub

        Public Sub Disconnect()
        End Sub

        ''' <summary>"-Name." makes obj known to the code as Name; "$Feature ..." switches are taken as given.</summary>
        Public Sub AddExtension(ByVal name As String, Optional ByVal obj As Object = Nothing)
            Dim n As String = If(name, "").Trim("-"c, "."c, " "c)
            If n.StartsWith("$") OrElse n.Contains(" ") OrElse n = "" OrElse obj Is Nothing Then Return
            mExt(n) = obj
            mProcs = Nothing
        End Sub

        ''' <summary>Parses Code; False with Error.Line (1-based in Code), Offset (1-based column) and Text on an error.</summary>
        Public Function SyntaxCheck() As Boolean
            Try
                Compile()
                Return True
            Catch ex As BasicException
                SetError(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Evaluates an expression (usually a call of one of the Code's functions) and returns the result as text:
        ''' numbers with "." and no trailing zeros. On an error it returns "" and sets Error (Line 0 when the error
        ''' is in the expression itself).
        ''' </summary>
        Public Function Evaluate(ByVal expression As String) As String
            SetError(Nothing)
            Try
                Compile()
                Dim ps As New Parser(Parser.Lex(If(expression, ""), 0), 0)
                Dim n As Node = ps.Expr()
                If Not ps.AtEnd() Then Throw ps.Fail("Expected: end of expression")
                Check(Nothing, n, True)
                mMemo.Clear()
                Return ToText(Eval(n, Nothing))
            Catch ex As Exception
                SetError(Wrap(ex))
                Return ""
            End Try
        End Function

        Private Sub SetError(ByVal ex As BasicException)
            [Error].Line = If(ex Is Nothing, 0, ex.Line)
            [Error].Offset = If(ex Is Nothing, 0, ex.Col)
            [Error].Text = If(ex Is Nothing, "", ex.Message)
        End Sub

        Private Shared Function Wrap(ByVal ex As Exception) As BasicException
            Do While TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing
                ex = ex.InnerException
            Loop
            Dim be As BasicException = TryCast(ex, BasicException)
            If be Is Nothing Then
                be = New BasicException(ex.Message)
                If TypeOf ex Is DivideByZeroException Then be = New BasicException("Division by zero")
                If TypeOf ex Is OverflowException Then be = New BasicException("Overflow")
                If TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException Then be = New BasicException("Type mismatch")
            End If
            If be.Line = 0 AndAlso ex.Data.Contains("Line") Then
                be.Line = CInt(ex.Data("Line"))
                be.Col = CInt(ex.Data("Col"))
            End If
            Return be
        End Function

        ' ---- Compiling ---------------------------------------------------------------------------------------------

        Private Sub Compile()
            If mProcs IsNot Nothing Then Return
            Dim procs As New Dictionary(Of String, Proc)(StringComparer.OrdinalIgnoreCase)
            Dim globals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim explicit As Boolean, cur As Proc = Nothing
            ' Each line is lexed on its own, so a trailing " _" is not joined to the next line as
            ' it is in the engine. The _ is read as a name, and the next line becomes a statement
            ' of its own.
            Dim lines() As String = Text.RegularExpressions.Regex.Split(mCode, "\r\n|\n|\r")
            For ln As Integer = 1 To lines.Length
                Dim toks As List(Of Tok) = Parser.Lex(lines(ln - 1), ln)
                Dim parts As New List(Of List(Of Tok)) From {New List(Of Tok)}
                For Each t As Tok In toks
                    If t.Kind = "o"c AndAlso t.Text = ":" Then parts.Add(New List(Of Tok)) Else parts(parts.Count - 1).Add(t)
                Next
                For Each part As List(Of Tok) In parts
                    If part.Count = 0 Then Continue For
                    Dim ps As New Parser(part, ln)
                    If cur IsNot Nothing Then
                        If Array.Exists({"Public", "Private", "Friend", "Function", "Sub"}, Function(w) String.Equals(w, part(0).Text, StringComparison.OrdinalIgnoreCase)) Then
                            Throw New BasicException("Expected: End " & If(cur.IsFunction, "Function", "Sub"), ln, part(0).Col)
                        ElseIf ps.Accept("End") Then
                            ps.Expect(If(cur.IsFunction, "Function", "Sub"))
                            ps.EndOfStatement()
                            cur = Nothing
                        Else
                            cur.Body.Add(ps.Statement(cur))
                        End If
                    ElseIf ps.Accept("Option") Then
                        ' Any other Option line is accepted, and the rest of it is ignored without
                        ' checks. So Option Compare Text leaves = and < comparing text
                        ' case-sensitively (ordinal), unlike in the engine.
                        If ps.Accept("Explicit") Then explicit = True
                    Else
                        Dim scoped As Boolean = ps.Accept("Public") OrElse ps.Accept("Private") OrElse ps.Accept("Friend")
                        ps.Accept("Static")
                        Dim isFunction As Boolean = ps.Accept("Function")
                        If isFunction OrElse ps.Accept("Sub") Then
                            Dim id As Tok = ps.Ident()
                            If procs.ContainsKey(id.Text) Then Throw New BasicException("Duplicate definition: " & id.Text, ln, id.Col)
                            cur = New Proc With {.Name = id.Text, .IsFunction = isFunction, .Line = ln}
                            procs.Add(cur.Name, cur)
                            If isFunction Then cur.Locals.Add(cur.Name)
                            If ps.Accept("(") AndAlso Not ps.Accept(")") Then
                                Do
                                    ' Optional, ByVal and ByRef are skipped. An Optional parameter
                                    ' with a default (= value) fails at Expect(")"), and a missing
                                    ' argument is simply Empty.
                                    Do While ps.Accept("Optional") OrElse ps.Accept("ByVal") OrElse ps.Accept("ByRef")
                                    Loop
                                    cur.Params.Add(ps.Ident().Text)
                                    cur.Locals.Add(cur.Params(cur.Params.Count - 1))
                                    If ps.Accept("As") Then ps.Ident(True)
                                Loop While ps.Accept(",")
                                ps.Expect(")")
                            End If
                            If ps.Accept("As") Then ps.Ident(True)
                        ElseIf scoped OrElse ps.Accept("Dim") Then
                            Do
                                globals(ps.Ident().Text) = Nothing
                                If ps.Accept("As") Then ps.Ident(True)
                            Loop While ps.Accept(",")
                        Else
                            Throw ps.Fail("Expected: Function or Sub")
                        End If
                        ps.EndOfStatement()
                    End If
                Next
            Next
            If cur IsNot Nothing Then Throw New BasicException("Expected: End " & If(cur.IsFunction, "Function", "Sub"), cur.Line, 1)
            mProcs = procs
            mGlobals = globals
            Try
                For Each pr As Proc In procs.Values
                    For Each st As Node In pr.Body
                        Check(pr, st, explicit)
                    Next
                    ' A Pure function runs once per Run or Evaluate, and its first result is
                    ' reused (mMemo is cleared only there). So a body such as F = Now, or one that
                    ' reads an extension object, returns the same value on every call in that
                    ' Evaluate, where the engine runs the body each time.
                    pr.Pure = pr.IsFunction AndAlso pr.Params.Count = 0 AndAlso pr.Body.Count = 1 AndAlso pr.Body(0).Kind = "Assign" AndAlso String.Equals(pr.Body(0).Name, pr.Name, StringComparison.OrdinalIgnoreCase)
                Next
            Catch
                mProcs = Nothing
                Throw
            End Try
        End Sub

        ''' <summary>Every name must be a local, a procedure, an extension, a module variable or a built-in.</summary>
        Private Sub Check(ByVal pr As Proc, ByVal n As Node, ByVal explicit As Boolean)
            If n Is Nothing Then Return
            Dim p As Proc = Nothing, ar As Integer() = Nothing
            Dim argc As Integer = If(n.Args Is Nothing, 0, n.Args.Count)
            Select Case n.Kind
                Case "Name"
                    If n.Args Is Nothing AndAlso pr IsNot Nothing AndAlso pr.Locals.Contains(n.Name) Then
                    ElseIf mProcs.TryGetValue(n.Name, p) Then
                        If argc > p.Params.Count Then Throw New BasicException("Wrong number of arguments: " & n.Name, n.Line, n.Col)
                    ElseIf mExt.ContainsKey(n.Name) OrElse (n.Args Is Nothing AndAlso mGlobals.ContainsKey(n.Name)) Then
                    ElseIf Builtins.TryGetValue(n.Name.TrimEnd("$"c), ar) Then
                        If argc < ar(0) OrElse argc > ar(1) Then Throw New BasicException("Wrong number of arguments: " & n.Name, n.Line, n.Col)
                    ElseIf Not explicit AndAlso n.Args Is Nothing AndAlso pr IsNot Nothing Then
                        pr.Locals.Add(n.Name)
                    Else
                        Throw New BasicException(If(n.Args Is Nothing, "Variable not defined: ", "Sub or Function not defined: ") & n.Name, n.Line, n.Col)
                    End If
                Case "Assign"
                    If Not pr.Locals.Contains(n.Name) AndAlso Not mGlobals.ContainsKey(n.Name) Then
                        If explicit Then Throw New BasicException("Variable not defined: " & n.Name, n.Line, n.Col)
                        pr.Locals.Add(n.Name)
                    End If
            End Select
            Check(pr, n.A, explicit)
            Check(pr, n.B, explicit)
            If n.Args IsNot Nothing Then
                For Each a As Node In n.Args
                    Check(pr, a, explicit)
                Next
            End If
        End Sub

        ' ---- Running -----------------------------------------------------------------------------------------------

        Private Function CallProc(ByVal p As Proc, ByVal args As Object()) As Object
            Dim v As Object = Nothing
            If p.Pure AndAlso mMemo.TryGetValue(p, v) Then
                If v Is InProgress Then Throw New BasicException("Out of stack space: " & p.Name & " depends on itself")
                Return v
            End If
            If Not RuntimeHelpers.TryEnsureSufficientExecutionStack() Then Throw New BasicException("Out of stack space")
            mCalls = (mCalls + 1) Mod 1000
            If mCalls = 0 Then RaiseEvent DoEvents()
            Dim f As New Frame
            For Each l As String In p.Locals
                f.Vars(l) = Nothing
            Next
            For i As Integer = 0 To Math.Min(args.Length, p.Params.Count) - 1
                ' Arguments are copied into the new Frame, so every parameter behaves as ByVal.
                ' The engine passes by reference by default and writes changes back to the
                ' caller's variable.
                f.Vars(p.Params(i)) = args(i)
            Next
            If p.Pure Then mMemo(p) = InProgress
            Dim done As Boolean
            Try
                Exec(p.Body, f)
                done = True
            Finally
                If p.Pure AndAlso Not done Then mMemo.Remove(p)
            End Try
            v = If(p.IsFunction, f.Vars(p.Name), Nothing)
            If p.Pure Then mMemo(p) = v
            Return v
        End Function

        Private Sub Exec(ByVal body As List(Of Node), ByVal f As Frame)
            For Each st As Node In body
                If f.Done Then Exit For
                Try
                    Select Case st.Kind
                        Case "Assign"
                            Dim v As Object = Eval(st.A, f)
                            If f.Vars.ContainsKey(st.Name) Then f.Vars(st.Name) = v Else mGlobals(st.Name) = v
                        Case "Call"
                            If st.A.Kind = "Member" Then
                                Member(Eval(st.A.A, f), st.A.Name, EvalArgs(st.A.Args, f), True)
                            Else
                                Eval(st.A, f)
                            End If
                        Case "OnErr"
                            f.ResumeNext = CBool(st.Val)
                        Case "Exit"
                            f.Done = True
                    End Select
                Catch ex As Exception When Caught(ex, st, f)
                    ' On Error Resume Next: the statement is passed over.
                End Try
            Next
        End Sub

        ' A filter, so that an error passes up through deep calls without being caught and thrown again at each one:
        ' the innermost statement gives the error its line; only On Error Resume Next catches it.
        Private Shared Function Caught(ByVal ex As Exception, ByVal st As Node, ByVal f As Frame) As Boolean
            If Not ex.Data.Contains("Line") Then
                ex.Data("Line") = st.Line
                ex.Data("Col") = st.Col
            End If
            Return f.ResumeNext
        End Function

        Private Function EvalArgs(ByVal args As List(Of Node), ByVal f As Frame) As Object()
            If args Is Nothing Then Return New Object() {}
            Return args.Select(Function(a) Eval(a, f)).ToArray()
        End Function

        Private Function Eval(ByVal n As Node, ByVal f As Frame) As Object
            Select Case n.Kind
                Case "Const"
                    Return n.Val
                Case "Neg"
                    Return -ToNum(Eval(n.A, f))
                Case "Not"
                    Dim v As Object = Eval(n.A, f)
                    If TypeOf v Is Boolean Then Return Not CBool(v)
                    Return CDec(Not CLng(ToNum(v)))
                Case "Bin"
                    Return Binary(n.Name, Eval(n.A, f), Eval(n.B, f))
                Case "Member"
                    Return Member(Eval(n.A, f), n.Name, EvalArgs(n.Args, f), False)
            End Select
            Dim o As Object = Nothing, p As Proc = Nothing
            If n.Args Is Nothing AndAlso f IsNot Nothing AndAlso f.Vars.TryGetValue(n.Name, o) Then Return o
            If mProcs.TryGetValue(n.Name, p) Then Return CallProc(p, EvalArgs(n.Args, f))
            If mExt.TryGetValue(n.Name, o) Then Return If(n.Args Is Nothing, o, Member(o, "", EvalArgs(n.Args, f), False))
            If n.Args Is Nothing AndAlso mGlobals.TryGetValue(n.Name, o) Then Return o
            Return Builtin(n.Name, EvalArgs(n.Args, f))
        End Function

        ''' <summary>obj.name(args), or obj(args) when name is "". A record reads its fields: Field(x), (x) or .x.</summary>
        Private Shared Function Member(ByVal obj As Object, ByVal name As String, ByVal args As Object(), ByVal asStatement As Boolean) As Object
            If obj Is Nothing Then Throw New BasicException("Object variable not set")
            Dim rec As ISAFObject = TryCast(obj, ISAFObject)
            ' a generic object over a data record (the statement report's DocData) reads that record
            If rec IsNot Nothing AndAlso TypeOf rec.Attributes(ISAFObjectAttributeEnum.fmarrData) Is ISAFObject Then rec = rec.Attributes(ISAFObjectAttributeEnum.fmarrData)
            If rec IsNot Nothing Then
                If name = "" OrElse String.Equals(name, "Field", StringComparison.OrdinalIgnoreCase) Then
                    If args.Length <> 1 Then Throw New BasicException("Wrong number of arguments: Field")
                    Return rec.Field(ToText(args(0)))
                End If
                Dim m() As MemberInfo = GetType(ISAFObject).GetMember(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If m.Length = 0 AndAlso args.Length = 0 Then Return rec.Field(name)
                Return GetType(ISAFObject).InvokeMember(name, BindingFlags.InvokeMethod Or BindingFlags.GetProperty Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase Or BindingFlags.OptionalParamBinding, Nothing, rec, args, CultureInfo.InvariantCulture)
            End If
            If name = "" Then Return NewLateBinding.LateIndexGet(obj, args, Nothing)
            If asStatement Then
                NewLateBinding.LateCall(obj, Nothing, name, args, Nothing, Nothing, Nothing, True)
                Return Nothing
            End If
            Return NewLateBinding.LateGet(obj, Nothing, name, args, Nothing, Nothing, Nothing)
        End Function

        Private Shared Function Builtin(ByVal name As String, ByVal a As Object()) As Object
            Dim ar As Integer() = Nothing
            name = name.TrimEnd("$"c)
            If Not Builtins.TryGetValue(name, ar) Then Throw New BasicException("Sub or Function not defined: " & name)
            If a.Length < ar(0) OrElse a.Length > ar(1) Then Throw New BasicException("Wrong number of arguments: " & name)
            Dim s As String = If(a.Length > 0, ToText(a(0)), "")
            Select Case name.ToUpperInvariant()
                Case "ROUND"
                    ' Halves round away from zero here, so Round(2.5) is 3 and Round(0.125, 2) is
                    ' 0.13. Basic's Round rounds halves to even, giving 2 and 0.12.
                    Dim r As Decimal = Math.Round(ToNum(a(0)), If(a.Length > 1, CInt(ToNum(a(1))), 0), MidpointRounding.AwayFromZero)
                    Return If(r = 0, 0D, r)
                Case "ABS" : Return Math.Abs(ToNum(a(0)))
                Case "INT" : Return Math.Floor(ToNum(a(0)))
                Case "FIX" : Return Math.Truncate(ToNum(a(0)))
                Case "SGN" : Return CDec(Math.Sign(ToNum(a(0))))
                Case "SQR" : Return CDec(Math.Sqrt(CDbl(ToNum(a(0)))))
                ' Str matches CStr here, so Str(5) is "5"; Basic's Str puts a leading space before
                ' a positive number, giving " 5".
                Case "CSTR", "STR" : Return s
                Case "CDBL", "CSNG", "CDEC", "CCUR" : Return ToNum(a(0))
                ' CInt and CLng return a rounded Decimal with no range check, so CInt(40000) is
                ' 40000 here, where the engine raises Overflow outside -32768..32767.
                Case "CINT", "CLNG" : Return Math.Round(ToNum(a(0)), MidpointRounding.ToEven)
                Case "CBOOL" : Return ToBool(a(0))
                Case "CDATE" : Return CDate(a(0))
                Case "VAL" : Return CDec(Conversion.Val(s))
                Case "IIF" : Return If(ToBool(a(0)), a(1), a(2))
                Case "LEN" : Return CDec(s.Length)
                Case "LEFT" : Return Strings.Left(s, CInt(ToNum(a(1))))
                Case "RIGHT" : Return Strings.Right(s, CInt(ToNum(a(1))))
                Case "MID" : Return If(a.Length > 2, Strings.Mid(s, CInt(ToNum(a(1))), CInt(ToNum(a(2)))), Strings.Mid(s, CInt(ToNum(a(1)))))
                Case "TRIM" : Return Trim(s)
                Case "LTRIM" : Return LTrim(s)
                Case "RTRIM" : Return RTrim(s)
                Case "UCASE" : Return UCase(s)
                Case "LCASE" : Return LCase(s)
                Case "REPLACE" : Return If(Strings.Replace(s, ToText(a(1)), ToText(a(2))), "")
                Case "INSTR" : Return CDec(If(a.Length > 2, InStr(CInt(ToNum(a(0))), ToText(a(1)), ToText(a(2))), InStr(s, ToText(a(1)))))
                Case "SPACE" : Return Space(CInt(ToNum(a(0))))
                Case "CHR", "CHRW" : Return CStr(ChrW(CInt(ToNum(a(0)))))
                Case "ASC", "ASCW" : Return CDec(AscW(s))
                Case "FORMAT" : Return If(a.Length > 1, Strings.Format(a(0), ToText(a(1))), s)
                Case "YEAR" : Return CDec(CDate(a(0)).Year)
                Case "MONTH" : Return CDec(CDate(a(0)).Month)
                Case "DAY" : Return CDec(CDate(a(0)).Day)
                Case "DATESERIAL" : Return DateSerial(CInt(ToNum(a(0))), CInt(ToNum(a(1))), CInt(ToNum(a(2))))
                Case "MONTHNAME" : Return MonthName(CInt(ToNum(a(0))), a.Length > 1 AndAlso ToBool(a(1)))
                Case "NOW" : Return Now
                Case "DATE" : Return Today
                ' IsNumeric(Empty) is False here, though Basic counts Empty as numeric and returns
                ' True.
                Case "ISNUMERIC" : Return a(0) IsNot Nothing AndAlso Not IsDBNull(a(0)) AndAlso IsNumeric(a(0))
                Case "ISEMPTY" : Return a(0) Is Nothing
                Case "ISNULL" : Return IsDBNull(a(0))
            End Select
            Throw New BasicException("Sub or Function not defined: " & name)
        End Function

        ' ---- Values ------------------------------------------------------------------------------------------------

        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            If v Is Nothing Then Return False
            Dim c As TypeCode = Type.GetTypeCode(v.GetType())
            Return c >= TypeCode.SByte AndAlso c <= TypeCode.Decimal
        End Function

        ''' <summary>Numbers are Decimal; Empty and Null are 0, True is -1, text is read with "." (else the culture's).</summary>
        Friend Shared Function ToNum(ByVal v As Object) As Decimal
            If v Is Nothing OrElse IsDBNull(v) Then Return 0D
            If TypeOf v Is Boolean Then Return If(CBool(v), -1D, 0D)
            If TypeOf v Is Date Then Return CDec(CDate(v).ToOADate())
            If IsNumber(v) Then Return CDec(v)
            If TypeOf v Is String Then
                Dim d As Decimal, s As String = CStr(v).Trim()
                If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) OrElse
                   Decimal.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, d) Then Return d
            End If
            Throw New BasicException("Type mismatch")
        End Function

        Private Shared Function ToBool(ByVal v As Object) As Boolean
            If TypeOf v Is Boolean Then Return CBool(v)
            If TypeOf v Is String AndAlso (String.Equals(CStr(v), "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(v), "False", StringComparison.OrdinalIgnoreCase)) Then Return CStr(v).Length = 4
            Return ToNum(v) <> 0
        End Function

        ''' <summary>Text of a value: numbers with "." and no trailing zeros or exponent, Empty and Null as "".</summary>
        Friend Shared Function ToText(ByVal v As Object) As String
            ' Null gives "" here, so CStr(Null) returns "" where Basic fails with "Invalid use of
            ' Null".
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is String Then Return CStr(v)
            If TypeOf v Is Boolean Then Return If(CBool(v), "True", "False")
            If TypeOf v Is Date Then Return CStr(CDate(v))
            If IsNumber(v) Then
                Try
                    Return CDec(v).ToString("0.############################", CultureInfo.InvariantCulture)
                Catch ex As OverflowException
                    Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
                End Try
            End If
            Return v.ToString()
        End Function

        Private Shared Function Binary(ByVal op As String, ByVal a As Object, ByVal b As Object) As Object
            Dim o As String = op.ToUpperInvariant()
            Select Case o
                Case "&"
                    Return ToText(a) & ToText(b)
                Case "IS"
                    Return a Is b
                Case "LIKE"
                    Return LikeOperator.LikeString(ToText(a), ToText(b), CompareMethod.Binary)
                Case "=", "<>", "<", ">", "<=", ">="
                    Dim c As Integer
                    If (a Is Nothing OrElse TypeOf a Is String) AndAlso (b Is Nothing OrElse TypeOf b Is String) Then
                        c = String.CompareOrdinal(ToText(a), ToText(b))
                    ElseIf TypeOf a Is Date OrElse TypeOf b Is Date Then
                        c = CDate(a).CompareTo(CDate(b))
                    Else
                        c = ToNum(a).CompareTo(ToNum(b))
                    End If
                    Select Case o
                        Case "=" : Return c = 0
                        Case "<>" : Return c <> 0
                        Case "<" : Return c < 0
                        Case ">" : Return c > 0
                        Case "<=" : Return c <= 0
                        Case Else : Return c >= 0
                    End Select
                Case "AND", "OR", "XOR", "EQV", "IMP"
                    If TypeOf a Is Boolean AndAlso TypeOf b Is Boolean Then
                        Dim x As Boolean = CBool(a), y As Boolean = CBool(b)
                        Select Case o
                            Case "AND" : Return x And y
                            Case "OR" : Return x Or y
                            Case "XOR" : Return x Xor y
                            Case "EQV" : Return x = y
                            Case Else : Return (Not x) Or y
                        End Select
                    End If
                    Dim i As Long = CLng(ToNum(a)), j As Long = CLng(ToNum(b))
                    Select Case o
                        Case "AND" : Return CDec(i And j)
                        Case "OR" : Return CDec(i Or j)
                        Case "XOR" : Return CDec(i Xor j)
                        Case "EQV" : Return CDec(Not (i Xor j))
                        Case Else : Return CDec((Not i) Or j)
                    End Select
                Case "+"
                    If TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
            End Select
            Dim m As Decimal = ToNum(a), n As Decimal = ToNum(b)
            Select Case o
                Case "+" : Return m + n
                Case "-" : Return m - n
                Case "*" : Return m * n
                Case "^" : Return CDec(Math.Pow(CDbl(m), CDbl(n)))
            End Select
            If o <> "/" Then
                m = Math.Round(m, MidpointRounding.ToEven)
                n = Math.Round(n, MidpointRounding.ToEven)
            End If
            If n = 0 Then Throw New BasicException("Division by zero")
            Select Case o
                Case "/" : Return m / n
                Case "\" : Return Math.Truncate(m / n)
                Case Else : Return m Mod n
            End Select
        End Function
    End Class

End Namespace
