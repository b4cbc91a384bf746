' Stands in for the host application server (ISAFServer): creates the module's classes by type name, opens objects
' and SELECTs, params, texts and the server attributes (the licences among them answer False).
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Class SAFServerHost
        Implements ISAFServer

        Private ReadOnly mConnect As SAFConnect
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private Shared ReadOnly mTypes As Dictionary(Of String, Type) = FindTypes()

        ''' <summary>Opens the database file; a new file gets the schema of every module class, as on an upgrade.</summary>
        Public Sub New(ByVal dbPath As String)
            Dim isNew As Boolean = Not IO.File.Exists(dbPath)
            mConnect = New SAFConnect(Me, dbPath)
            If isNew Then CreateSchema()
        End Sub

        Public ReadOnly Property Connect As SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        ''' <summary>The module's classes (and the stand-ins of other modules' objects) by ProgId and by name.</summary>
        Private Shared Function FindTypes() As Dictionary(Of String, Type)
            Dim res As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
            For Each asm As Assembly In {GetType(Mellaria.SAF.SAFAccount.BRAccount).Assembly, GetType(SAFServerHost).Assembly}
                For Each t As Type In asm.GetTypes()
                    If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(ISAFObject).IsAssignableFrom(t) AndAlso t IsNot GetType(SAFRecord) Then
                        Dim pid As ProgIdAttribute = t.GetCustomAttribute(Of ProgIdAttribute)()
                        If pid IsNot Nothing Then res(pid.Value.Split("."c)(0).Replace("_NET", "")) = t
                        If Not res.ContainsKey(t.Name) Then res(t.Name) = t
                    End If
                Next
            Next
            Return res
        End Function

        Public Shared ReadOnly Property ModuleTypes As IEnumerable(Of Type)
            Get
                Return mTypes.Values.Where(Function(t) t.Assembly Is GetType(Mellaria.SAF.SAFAccount.BRAccount).Assembly).Distinct()
            End Get
        End Property

        Public Function NewObject(ByVal typeName As String) As ISAFObject Implements ISAFServer.NewObject
            Dim t As Type = Nothing
            If typeName <> "ISAFObject" AndAlso mTypes.TryGetValue(typeName, t) Then
                Dim obj As ISAFObject = CType(Activator.CreateInstance(t), ISAFObject)
                obj.SAFConnect = mConnect
                Return obj
            End If
            Dim rec As New SAFRecord(mConnect, If(typeName = "ISAFObject", "", typeName))
            If typeName <> "ISAFObject" Then rec.Query = "SELECT * FROM " & typeName
            Return rec
        End Function

        ''' <summary>Opens a type's rows (with filter and order) or a SELECT as it is; Nothing when it can't be opened.</summary>
        Public Function InitObject(ByVal source As String, Optional ByVal order As String = "", Optional ByVal filter As String = "", Optional ByVal extra As String = "", Optional ByVal rsType As Object = Nothing) As ISAFObject Implements ISAFServer.InitObject
            Dim obj As ISAFObject
            If source.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                obj = New SAFRecord(mConnect)
                obj.Query = source
            Else
                obj = NewObject(source)
            End If
            If filter <> "" Then obj.Filter = filter
            If order <> "" Then obj.Order = order
            ' A source that can't be opened (a bad SELECT or filter) gives Nothing, as the callers test.
            If Not obj.Init() Then Return Nothing
            Return obj
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams()
        End Function

        ''' <summary>The host's dictionary of texts is not here: a key stands for its text.</summary>
        Public Function Translate(ByVal key As String, Optional ByVal lang1 As Object = Nothing, Optional ByVal lang2 As Object = Nothing) As String Implements ISAFServer.Translate
            Return key
        End Function

        ''' <summary>Server attributes; every licence reads False unless a test sets it with SetLicence.</summary>
        Public Property Attributes(ByVal index As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                Dim v As Object = Nothing
                If mAttributes.TryGetValue(CInt(index), v) Then Return v
                Return False
            End Get
            Set(ByVal value As Object)
            End Set
        End Property

        ''' <summary>For a test's own use only: grants or withdraws one licence attribute.</summary>
        Public Sub SetLicence(ByVal index As SAFServerAttributeEnum, ByVal value As Boolean)
            mAttributes(CInt(index)) = value
        End Sub

        ''' <summary>Creates the other modules' tables, then every module class's table and views, as an upgrade does.</summary>
        Private Sub CreateSchema()
            Dim schema As String = IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")
            mConnect.Run(IO.File.ReadAllText(schema))
            For Each action As String In {"Update_Table", "Update_View"}
                For Each t As Type In ModuleTypes
                    Dim p As ISAFParams = newISAFParams()
                    p.ParamsValue("Action") = action
                    Try
                        Dim obj As ISAFObject = CType(Activator.CreateInstance(t), ISAFObject)
                        obj.SAFConnect = mConnect
                        obj.Execute("UpdateTableStruc", p, 0)
                    Catch ex As Exception
                        Console.Error.WriteLine("UpdateTableStruc " & t.Name & " (" & action & "): " & ex.Message)
                    End Try
                Next
            Next
            mConnect.SetOption(0, "Database", "LastStrucChange", CInt(Today.ToOADate()))
        End Sub

    End Class

End Namespace
