''' <summary>A stand-in server over a fresh copy of a database that was created once with every module table.</summary>
Public Class TestHost
    Implements IDisposable

    ''' <summary>
    ''' The shared initializer runs once per test process, before the first host is built, so all
    ''' hosts copy one template.
    ''' </summary>
    Private Shared ReadOnly Template As String = CreateTemplate()
    Private ReadOnly mPath As String
    Public ReadOnly Server As SAFServerHost

    Private Shared Function CreateTemplate() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "safaccount-template-" & Guid.NewGuid().ToString("N") & ".db")
        ' Constructing the server over a new path creates the database with its tables. Only the
        ' file is kept afterwards.
        Dim s As New SAFServerHost(path)
        ' Clearing the SQLite connection pools releases pooled connections that could keep the
        ' template open while it is copied.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        Return path
    End Function

    Public Sub New()
        ' A fresh GUID-named copy per host keeps tests from seeing each other's data.
        mPath = IO.Path.Combine(IO.Path.GetTempPath(), "safaccount-test-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(Template, mPath)
        Server = New SAFServerHost(mPath)
    End Sub

    ''' <summary>AddNew, the fields, Update through the module's class; returns the saved object (Nothing when refused).</summary>
    Public Function Add(ByVal typeName As String, ByVal ParamArray fieldValues() As Object) As ISAFObject
        Dim obj As ISAFObject = Server.NewObject(typeName)
        obj.AddNew()
        ' The arguments alternate field name and value. An odd count makes fieldValues(i + 1) go
        ' out of range.
        For i As Integer = 0 To fieldValues.Length - 1 Step 2
            obj.Field(CStr(fieldValues(i))) = fieldValues(i + 1)
        Next
        Return If(obj.Update(), obj, Nothing)
    End Function

    Public Function Exec(ByVal typeName As String, ByVal command As String, ByVal id As Integer, ByVal ParamArray keyValues() As Object) As ISAFParams
        Dim p As ISAFParams = Server.newISAFParams()
        ' An id of 0 adds no ID parameter.
        If id <> 0 Then p.ParamsValue("ID", "1") = id
        For i As Integer = 0 To keyValues.Length - 1 Step 2
            ' A key containing "/" is split into a path of parameter names.
            p.ParamsValue(CStr(keyValues(i)).Split("/"c)) = keyValues(i + 1)
        Next
        ' Execute's return value is stored as "Result", next to any values the command wrote into
        ' p.
        p.ParamsValue("Result") = Server.NewObject(typeName).Execute(command, p, id)
        Return p
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Dim o As SAFRecord = CType(Server.InitObject(sql), SAFRecord)
        ' Returns the first column of the first row, or Nothing when the query yields no rows.
        Return If(o.EOF, Nothing, o.Field(o.ColumnNames()(0)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pools are cleared before deleting, and a failed delete is ignored so Dispose never
        ' throws.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        Try : IO.File.Delete(mPath) : Catch : End Try
    End Sub
End Class

''' <summary>Records the notification kinds and messages a command shows; answers MsgBox with Answer and InputBox
''' with Values, else the defaults.</summary>
Public Class TestCallback
    Implements ISAFCallback
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Kinds As New List(Of Integer)
    ''' <summary>
    ''' 6 is the VB MsgBox value for Yes.
    ''' </summary>
    Public Answer As Integer = 6
    Public Values As New Dictionary(Of String, Object)
    ''' <summary>The number of the notification that the user cancels at (0: none).</summary>
    Public CancelAt As Integer
    Public Function Notify(id As Integer, kind As Integer, Optional text As String = "", Optional value As Object = Nothing) As Boolean Implements ISAFCallback.Notify
        Kinds.Add(kind)
        ' Returns False only for the notification whose ordinal equals CancelAt. With CancelAt 2,
        ' the first call returns True, the second False and the third True again. 0 never matches
        ' because Count is at least 1 here.
        Return Kinds.Count <> CancelAt
    End Function
    Public Function MsgBox(id As Integer, text As String, Optional style As Integer = 0, Optional title As String = "", Optional helpFile As String = "", Optional helpContext As Integer = 0) As Integer Implements ISAFCallback.MsgBox
        Messages.Add(text)
        Return Answer
    End Function
    Public Function InputBox(id As Integer, params As ISAFParams, Optional style As Integer = 0, Optional title As String = "") As Boolean Implements ISAFCallback.InputBox
        For Each e As ISAFParams In params
            ' Each parameter takes the configured value if present, otherwise its DefaultValue
            ' child, and otherwise keeps its own value.
            e.Value = If(Values.ContainsKey(e.Name), Values(e.Name), If(e.Exists("DefaultValue"), e.ParamsValue("DefaultValue"), e.Value))
        Next
        ' The dialog is always confirmed.
        Return True
    End Function
End Class
