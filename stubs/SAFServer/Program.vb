' The host's console start (stand-in):
'   dotnet run --project stubs/SAFServer -- <db> add <Type> Field=Value ...
'   ... <db> exec <Type> <Command> <ID> [Key=Value ...]   (a key path is written with "/", e.g. SumFields/1/Name=Amount)
'   ... <db> edit <Type> <ID> Field=Value ...  |  <db> list <Type|SELECT> [filter]  |  <db> delete <Type> <ID>  |  <db> sql "<statement>"
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    ''' <summary>Prints notifications and messages, and answers a dialog with its default.</summary>
    Public Class ConsoleCallback
        Implements ISAFCallback

        Public Function Notify(ByVal id As Integer, ByVal kind As Integer, Optional ByVal text As String = "", Optional ByVal value As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            If Not String.IsNullOrWhiteSpace(text) Then Console.WriteLine("[notify] " & text)
            Return True
        End Function

        Public Function MsgBox(ByVal id As Integer, ByVal text As String, Optional ByVal style As Integer = 0, Optional ByVal title As String = "", Optional ByVal helpFile As String = "", Optional ByVal helpContext As Integer = 0) As Integer Implements ISAFCallback.MsgBox
            Console.WriteLine("[message] " & text)
            ' No one is asked, unlike a VB MsgBox: only the button set (style And 7) and the
            ' second-default flag (256) are read. For example, 4 + 32 (Yes/No) gives Yes (6), and
            ' 4 + 32 + 256 gives No (7). The third-default flag (512) is not read, so
            ' Yes/No/Cancel never answers Cancel (2) here.
            Dim buttons As Integer = style And 7
            Dim second As Boolean = (style And 256) <> 0
            Select Case buttons
                Case 1 : Return If(second, 2, 1)          ' OK / Cancel
                Case 4 : Return If(second, 7, 6)          ' Yes / No
                Case 3 : Return If(second, 7, 6)          ' Yes / No / Cancel
                ' Abort/Retry/Ignore (2) and Retry/Cancel (5) also land here and get 1, the OK
                ' code, which a VB MsgBox returns only for the OK and OK/Cancel sets.
                Case Else : Return 1
            End Select
        End Function

        Public Function InputBox(ByVal id As Integer, ByVal params As ISAFParams, Optional ByVal style As Integer = 0, Optional ByVal title As String = "") As Boolean Implements ISAFCallback.InputBox
            For Each e As ISAFParams In params
                If e.Exists("DefaultValue") Then e.Value = e.ParamsValue("DefaultValue")
                Console.WriteLine("[input] " & e.Name & " -> " & Show(e.Value))
            Next
            Return True
        End Function
    End Class

    Module Program

        ''' <summary>A value typed on the command line: a number, a date (yyyy-mm-dd), True/False, or text.</summary>
        Function ParseValue(ByVal s As String) As Object
            Dim i As Integer, d As Decimal, dt As Date, b As Boolean
            If Integer.TryParse(s, i) Then Return i
            If Decimal.TryParse(s, Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            If Text.RegularExpressions.Regex.IsMatch(s, "^\d{4}-\d\d-\d\d") AndAlso Date.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then Return dt
            If Boolean.TryParse(s, b) Then Return b
            Return s
        End Function

        Function Show(ByVal v As Object) As String
            If v Is Nothing Then Return "NULL"
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd" & If(CDate(v).TimeOfDay.Ticks = 0, "", " HH:mm:ss"))
            If TypeOf v Is Array Then
                Dim parts As New List(Of String)
                For Each x As Object In CType(v, Array) : parts.Add(Show(x)) : Next
                Return "(" & String.Join(", ", parts) & ")"
            End If
            If TypeOf v Is ISAFObject Then Return "<object>"
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Sub PrintRows(ByVal obj As ISAFObject)
            If obj Is Nothing Then Console.WriteLine("Error: can't be opened") : Return
            Dim rec As SAFRecord = TryCast(obj, SAFRecord)
            Dim names As New List(Of String)
            For Each f As ISAFField In obj.Fields
                If f.FType <> 1000 AndAlso String.IsNullOrEmpty(f.LinkObject) Then names.Add(f.Name)
            Next
            If names.Count = 0 AndAlso rec IsNot Nothing Then names.AddRange(rec.ColumnNames())
            Console.WriteLine(String.Join(" | ", names))
            obj.FirstRec()
            While Not obj.EOF
                Console.WriteLine(String.Join(" | ", names.Select(Function(n) Show(obj.Field(n)))))
                obj.NextRec()
            End While
            Console.WriteLine("(" & obj.Count & " rows)")
        End Sub

        ''' <summary>The other values a command wrote into its params (e.g. SumFields/1/Value, SQL), by key path.</summary>
        Sub PrintOutputs(ByVal node As ISAFParams, ByVal prefix As String, ByVal given As HashSet(Of String))
            For Each c As ISAFParams In node
                Dim path As String = prefix & c.Name
                If c.Value IsNot Nothing AndAlso Not given.Contains(path) AndAlso Not {"ID/1", "CallBack", "Result", "ReturnID", "Error"}.Contains(path) Then Console.WriteLine(path & ": " & Show(c.Value))
                PrintOutputs(c, path & "/", given)
            Next
        End Sub

        Function ErrorText(ByVal obj As ISAFObject) As String
            Dim t As String = Convert.ToString(obj.Attributes(CType(SAFRecord.ErrorAttribute, ISAFObjectAttributeEnum)))
            If t = "" Then t = SAFRecord.EngineOf(obj)?.ErrorText
            Return If(t, "")
        End Function

        ''' <summary>Sets the Field=Value arguments; False (and says so) for a field name the type doesn't declare.</summary>
        Function SetFields(ByVal obj As ISAFObject, ByVal typeName As String, ByVal fieldArgs As IEnumerable(Of String)) As Boolean
            For Each a As String In fieldArgs
                Dim eq As Integer = a.IndexOf("="c)
                Dim name As String = a.Substring(0, eq)
                If obj.Fields.Count > 0 AndAlso Not name.Contains("."c) AndAlso obj.Fields(name) Is Nothing Then
                    Console.WriteLine("Error: " & typeName & " has no field " & name)
                    Return False
                End If
                obj.Field(name) = ParseValue(a.Substring(eq + 1))
            Next
            Return True
        End Function

        Function Main(ByVal args As String()) As Integer
            If args.Length < 2 Then
                Console.Error.WriteLine("usage: <db> add|edit|exec|list|delete|sql ...")
                Return 2
            End If
            Dim server As New SAFServerHost(args(0))
            Select Case args(1).ToLowerInvariant()
                Case "add"
                    Dim obj As ISAFObject = server.NewObject(args(2))
                    ' "?<filter>" opens the type's rows first (as a form shows a document's rows), e.g. ?IDBDBookingO=1
                    Dim open As String = args.Skip(3).FirstOrDefault(Function(a) a.StartsWith("?"))
                    If open IsNot Nothing Then obj = server.InitObject(args(2), "", open.Substring(1), "")
                    obj.AddNew()
                    If Not SetFields(obj, args(2), args.Skip(3).Where(Function(x) Not x.StartsWith("?"))) Then Return 1
                    If obj.Update() Then
                        Console.WriteLine("ID " & Show(obj.Field("ID")))
                        Return 0
                    End If
                    Console.WriteLine("Error: " & ErrorText(obj))
                    Return 1
                Case "edit"
                    ' A saved record opened through its class (as exec opens it), changed and saved, as a form does.
                    Dim obj As ISAFObject = server.NewObject(args(2))
                    obj.Filter = "ID=" & CInt(args(3)) : obj.Init() : obj.Filter = ""
                    If obj.EOF Then Console.WriteLine("Error: no " & args(2) & " " & args(3)) : Return 1
                    If Not SetFields(obj, args(2), args.Skip(4)) Then Return 1
                    If obj.Update() Then
                        Console.WriteLine("Saved " & args(3))
                        Return 0
                    End If
                    Console.WriteLine("Error: " & ErrorText(obj))
                    Return 1
                Case "exec"
                    Dim obj As ISAFObject = server.NewObject(args(2))
                    Dim id As Integer = If(args.Length > 4, CInt(args(4)), 0)
                    Dim p As ISAFParams = server.newISAFParams()
                    If id <> 0 Then p.ParamsValue("ID", "1") = id
                    ' The command runs on the object opened at its record, as a client's open form holds it.
                    If id <> 0 Then obj.Filter = "ID=" & id : obj.Init() : obj.Filter = ""
                    p.ParamsValue("CallBack") = New ConsoleCallback()
                    For Each a As String In args.Skip(5)
                        Dim eq As Integer = a.IndexOf("="c)
                        Dim v As String = a.Substring(eq + 1)
                        ' "@<Type>:<ID>" hands the command that record, opened (e.g. OB=@BDBookingORow:2)
                        Dim ref As Match = Regex.Match(v, "^@(\w+):(\d+)$")
                        p.ParamsValue(a.Substring(0, eq).Split("/"c)) = If(ref.Success, server.InitObject(ref.Groups(1).Value, "", "ID=" & ref.Groups(2).Value, ""), ParseValue(v))
                    Next
                    Dim res As Object = obj.Execute(args(3), p, id)
                    Console.WriteLine("Result: " & Show(res))
                    If p.Exists("ReturnID") Then Console.WriteLine("ReturnID: " & Show(p.ParamsValue("ReturnID")))
                    If p.Exists("Error") Then Console.WriteLine("Error: " & Show(p.ParamsValue("Error")))
                    PrintOutputs(p, "", New HashSet(Of String)(args.Skip(5).Select(Function(a) a.Substring(0, a.IndexOf("="c))), StringComparer.OrdinalIgnoreCase))
                    Return 0
                Case "list"
                    PrintRows(server.InitObject(args(2), "", If(args.Length > 3, args(3), ""), ""))
                    Return 0
                Case "delete"
                    Dim obj As ISAFObject = server.InitObject(args(2), "", "ID=" & CInt(args(3)), "")
                    If obj Is Nothing OrElse obj.EOF Then Console.WriteLine("Error: no " & args(2) & " " & args(3)) : Return 1
                    Try
                        If obj.Delete() Then Console.WriteLine("Deleted") : Return 0
                    Catch ex As Exception
                        Console.WriteLine("Error: " & ex.Message) : Return 1
                    End Try
                    Console.WriteLine("Error: " & ErrorText(obj))
                    Return 1
                Case "sql"
                    If args(2).TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                        PrintRows(server.InitObject(args(2)))
                    Else
                        server.Connect.ExecuteSQL(args(2))
                        Console.WriteLine("OK")
                    End If
                    Return 0
            End Select
            Console.Error.WriteLine("unknown command " & args(1))
            Return 2
        End Function

    End Module

End Namespace
