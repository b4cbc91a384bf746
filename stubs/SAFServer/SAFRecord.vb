' Stands in for the host's record engine (the ISAFObject that GetISAFObjectImpl hands each class as mData): the
' class's fields, its rows opened from Query with Filter and Order, navigation, link fields, and saving to SQLite.
Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Class SAFRecord
        Implements ISAFObject

        Private mConnect As SAFConnect
        Private ReadOnly mFields As New SAFFields
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)
        Private mParent As ISAFObject
        Private mQuery As String = ""
        Private mFilter As String = ""
        Private mOrder As String = ""
        Private mType As String = ""
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer = -1
        Private mEdit As Dictionary(Of String, Object)
        Private mAdding As Boolean
        Private ReadOnly mLinks As New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
        Private mLinksRow As Object

        Public Const ErrorAttribute As Integer = 1

        Public Sub New(ByVal connect As SAFConnect, Optional ByVal typeName As String = "")
            mConnect = connect
            mType = typeName
        End Sub

        ''' <summary>For the objects of other modules: a record over the table of their type name, connected by the
        ''' server as it connects a class.</summary>
        Protected Sub New(ByVal typeName As String)
            mType = typeName
            mQuery = "SELECT * FROM " & typeName
        End Sub

        Protected ReadOnly Property Connect As SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        Public Property Tag As Object Implements ISAFObject.Tag

        Public Property Parent As ISAFObject Implements ISAFObject.Parent
            Get
                Return mParent
            End Get
            Set(ByVal value As ISAFObject)
                mParent = value
                If value IsNot Nothing Then mEngines.AddOrUpdate(value, Me)
            End Set
        End Property

        Private Shared ReadOnly mEngines As New Runtime.CompilerServices.ConditionalWeakTable(Of ISAFObject, SAFRecord)

        ''' <summary>The engine that a module class wraps (the object itself for a bare engine).</summary>
        Public Shared Function EngineOf(ByVal obj As ISAFObject) As SAFRecord
            If TypeOf obj Is SAFRecord Then Return CType(obj, SAFRecord)
            Dim r As SAFRecord = Nothing
            If obj IsNot Nothing Then mEngines.TryGetValue(obj, r)
            Return r
        End Function

        ''' <summary>The columns of the rows read (for a SELECT or a table of another module).</summary>
        Public Function ColumnNames() As List(Of String)
            Return If(mRows.Count > 0, mRows(0).Keys.ToList(), New List(Of String))
        End Function

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
            Set(ByVal value As ISAFConnect)
                If mConnect Is Nothing Then mConnect = CType(value, SAFConnect)
            End Set
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                If mType <> "" Then Return mType
                Return TableName
            End Get
        End Property

        ''' <summary>The table the rows are saved to: the first table after FROM in Query.</summary>
        Public ReadOnly Property TableName As String
            Get
                Dim m As Match = Regex.Match(SourceQuery, "\bFROM\s+\[?(\w+)", RegexOptions.IgnoreCase)
                Return If(m.Success, m.Groups(1).Value, mType)
            End Get
        End Property

        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mQuery
            End Get
            Set(ByVal value As String)
                mQuery = If(value, "")
            End Set
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(ByVal value As String)
                mFilter = If(value, "")
            End Set
        End Property

        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
            Set(ByVal value As String)
                mOrder = If(value, "")
            End Set
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mFields
            End Get
        End Property

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return New SAFProperty
            End Get
        End Property

        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Dim v As Object = Nothing
                If Not mAttributes.TryGetValue(CInt(index), v) AndAlso index = ISAFObjectAttributeEnum.safObjIsModified Then Return mEdit IsNot Nothing
                Return v
            End Get
            Set(ByVal value As Object)
                mAttributes(CInt(index)) = value
            End Set
        End Property

        Public Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
            mAttributes(CInt(pIndex)) = pValue
        End Sub

        Public ReadOnly Property ErrorText As String
            Get
                Return CStr(If(Attributes(CType(ErrorAttribute, ISAFObjectAttributeEnum)), ""))
            End Get
        End Property

        ' ---- opening and navigation ------------------------------------------------------------------

        ''' <summary>Query, or the base query (saAttrBaseQuery) that a class reads its rows from when its Query names a
        ''' type stored in another table.</summary>
        Private ReadOnly Property SourceQuery As String
            Get
                Dim b As Object = Attributes(ISAFObjectAttributeEnum.saAttrBaseQuery)
                Return If(TypeOf b Is String AndAlso CStr(b) <> "", CStr(b), mQuery)
            End Get
        End Property

        ''' <summary>The SELECT that Init runs: the source query, narrowed by Filter and sorted by Order.</summary>
        Public Function SelectText() As String
            Dim sql As String = SourceQuery
            If mFilter.Trim() <> "" Then sql = EngineCommands.FilterSelect(Me, sql, mFilter)
            If mOrder.Trim() <> "" Then
                If mFilter.Trim() = "" Then sql = "SELECT * FROM (" & sql & ")"
                sql &= " ORDER BY " & mOrder
            End If
            Return sql
        End Function

        Public Function Init() As Boolean Implements ISAFObject.Init
            mEdit = Nothing : mAdding = False
            Try
                Dim cols As List(Of String) = If(mType = "" AndAlso mFields.Count = 0, New List(Of String), Nothing)
                mRows = mConnect.ReadRows(SelectText(), mFields, Nothing, cols)
                ' a SELECT opened as it is has the result's columns as its fields
                If cols IsNot Nothing Then
                    For Each c As String In cols.Distinct(StringComparer.OrdinalIgnoreCase) : mFields.Add(New SAFField With {.Name = c}) : Next
                End If
            Catch ex As Exception
                mRows = New List(Of Dictionary(Of String, Object))
                mPos = 0
                Attributes(CType(ErrorAttribute, ISAFObjectAttributeEnum)) = ex.Message
                Return False
            End Try
            mPos = 0
            Return True
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Dim id As Object = If(EOF OrElse BOF, Nothing, CurrentValue("ID"))
            If Not Init() Then Return False
            If id IsNot Nothing Then
                Dim i As Integer = mRows.FindIndex(Function(r) r.ContainsKey("ID") AndAlso Equals(r("ID"), id))
                If i >= 0 Then mPos = i
            End If
            Return True
        End Function

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mEdit Is Nothing AndAlso mPos >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mEdit Is Nothing AndAlso (mPos < 0 OrElse mRows.Count = 0)
            End Get
        End Property

        Private Function GoTo_(ByVal pos As Integer) As Boolean
            mEdit = Nothing : mAdding = False
            mPos = Math.Max(-1, Math.Min(pos, mRows.Count))
            Return mPos >= 0 AndAlso mPos < mRows.Count
        End Function

        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return GoTo_(0)
        End Function

        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            Return GoTo_(mRows.Count - 1)
        End Function

        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return GoTo_(mPos + 1)
        End Function

        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return GoTo_(mPos - 1)
        End Function

        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            Return GoTo_(If(start Is Nothing, mPos, CInt(start)) + off)
        End Function

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mPos
            End Get
            Set(ByVal value As Object)
                GoTo_(CInt(value))
            End Set
        End Property

        ''' <summary>Moves to the first row of the set that meets the condition; EOF when none does.</summary>
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
            Dim ids As New HashSet(Of String)
            For Each r In mConnect.ReadRows("SELECT ID FROM (" & SelectText() & ") WHERE " & vFind, Nothing)
                ids.Add(CStr(r("ID")))
            Next
            Dim match As Predicate(Of Dictionary(Of String, Object)) = Function(r) r.ContainsKey("ID") AndAlso r("ID") IsNot Nothing AndAlso ids.Contains(CStr(r("ID")))
            Dim i As Integer = mRows.FindIndex(match)
            If i < 0 AndAlso ids.Count > 0 AndAlso Init() Then i = mRows.FindIndex(match) ' not opened yet (or the row came later): open the set
            Return GoTo_(If(i < 0, mRows.Count, i))
        End Function

        ''' <summary>Rows from the current one as an array (field, row), moving past them.</summary>
        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            If start IsNot Nothing Then GoTo_(CInt(start))
            Dim names As New List(Of String)
            If fields Is Nothing Then
                If mRows.Count > 0 Then names.AddRange(mRows(0).Keys)
            ElseIf TypeOf fields Is String Then
                names.Add(CStr(fields))
            Else
                For Each f As Object In CType(fields, Array) : names.Add(CStr(f)) : Next
            End If
            Dim n As Integer = If(rows < 0, mRows.Count - mPos, Math.Min(rows, mRows.Count - mPos))
            Dim res(Math.Max(names.Count, 1) - 1, Math.Max(n, 1) - 1) As Object
            For j As Integer = 0 To n - 1
                For i As Integer = 0 To names.Count - 1
                    res(i, j) = CurrentValue(names(i))
                Next
                NextRec()
            Next
            Return res
        End Function

        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            mFields.Clear()
            For Each f As ISAFField In newFields : mFields.Add(f) : Next
            Return True
        End Function

        ' ---- field values --------------------------------------------------------------------------------

        Private Function CurrentRow() As Dictionary(Of String, Object)
            If mEdit IsNot Nothing Then Return mEdit
            If mPos < 0 OrElse mPos >= mRows.Count Then Return Nothing
            Return mRows(mPos)
        End Function

        Private Function CurrentValue(ByVal name As String) As Object
            Dim r As Dictionary(Of String, Object) = CurrentRow()
            Dim v As Object = Nothing
            If r IsNot Nothing Then r.TryGetValue(name, v)
            Return v
        End Function

        Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                Dim dot As Integer = pIndex.IndexOf("."c)
                If dot > 0 Then
                    Dim linked As ISAFObject = TryCast(Field(pIndex.Substring(0, dot)), ISAFObject)
                    If linked Is Nothing OrElse linked.EOF Then Return Nothing
                    Return linked.Field(pIndex.Substring(dot + 1))
                End If
                Dim f As SAFField = CType(mFields(pIndex), SAFField)
                If f IsNot Nothing AndAlso f.IsLink Then Return LinkedObject(f)
                Dim v As Object = CurrentValue(pIndex)
                ' an integer field left empty reads 0 on a row, as the classes test it ("0" = none picked)
                If v Is Nothing AndAlso f IsNot Nothing AndAlso (f.FType = 3 OrElse f.FType = 4) AndAlso CurrentRow() IsNot Nothing Then Return 0
                Return v
            End Get
            Set(ByVal value As Object)
                let_Field(pIndex, value)
            End Set
        End Property

        Public Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
            Dim dot As Integer = pIndex.IndexOf("."c)
            If dot > 0 Then
                Dim linked As ISAFObject = TryCast(Field(pIndex.Substring(0, dot)), ISAFObject)
                If linked IsNot Nothing Then linked.Field(pIndex.Substring(dot + 1)) = pValue
                Return
            End If
            If mEdit Is Nothing Then
                If mPos < 0 OrElse mPos >= mRows.Count Then Return
                mEdit = New Dictionary(Of String, Object)(mRows(mPos), StringComparer.OrdinalIgnoreCase)
                mAdding = False
            End If
            Dim f As ISAFField = mFields(pIndex)
            If f IsNot Nothing AndAlso (f.FType = 10 OrElse f.FType = 12) AndAlso pValue IsNot Nothing AndAlso Not TypeOf pValue Is DBNull Then pValue = CStr(pValue) ' a text field holds text
            mEdit(pIndex) = If(TypeOf pValue Is DBNull, Nothing, pValue)
        End Sub

        ''' <summary>The object a link field points at, opened with its LinkQuery for the current row.</summary>
        Private Function LinkedObject(ByVal f As SAFField) As ISAFObject
            Dim row As Object = CurrentRow()
            If Not ReferenceEquals(row, mLinksRow) Then mLinks.Clear() : mLinksRow = row
            Dim obj As ISAFObject = Nothing
            If mLinks.TryGetValue(f.Name, obj) Then Return obj
            Dim key As Object = CurrentValue(CStr(If(f.LinkProperty.Value, "ID")))
            Dim filter As String = If(key Is Nothing, "1=0", f.LinkQuery.Replace("<?>", SqlLiteral(key)))
            obj = mConnect.Server.InitObject(f.LinkObject, "", filter, "")
            If f.LinkOrder <> "" Then obj.Order = f.LinkOrder : obj.Init()
            mLinks(f.Name) = obj
            Return obj
        End Function

        Friend Shared Function SqlLiteral(ByVal v As Object) As String
            If v Is Nothing Then Return "NULL"
            If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
            If TypeOf v Is Date Then Return Mellaria.SAF.ServFunctions.SAFServFunctions.SQLDate(v, True)
            If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        ' ---- changing rows -----------------------------------------------------------------------------------

        Public Function AddNew() As Boolean Implements ISAFObject.AddNew
            mEdit = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            mAdding = True
            For Each f As SAFField In mFields.List
                If Not f.IsLink Then mEdit(f.Name) = If(f.DefaultValue Is Nothing OrElse TypeOf f.DefaultValue Is DBNull, Nothing, f.DefaultValue)
            Next
            Return True
        End Function

        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            mEdit = Nothing : mAdding = False
            Return True
        End Function

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return True
            End Get
        End Property

        ''' <summary>Inserts or updates the row with parameters, then asks the class whether it is valid (its checks
        ''' read the stored row), in one transaction: a refused row is rolled back, a new one gets no ID and the edit
        ''' stays pending.</summary>
        Public Overridable Function Update() As Boolean Implements ISAFObject.Update
            If mEdit Is Nothing Then Return True
            Dim oldID As Object = Nothing
            mEdit.TryGetValue("ID", oldID)
            Dim kept As Boolean = False
            mConnect.BeginSave()
            Try
                Try
                    mEdit("ID") = mConnect.SaveRow(TableName, mEdit, mAdding, mFields)
                    mLinksRow = Nothing
                Catch ex As Exception
                    Attributes(CType(ErrorAttribute, ISAFObjectAttributeEnum)) = ex.Message
                    Return False
                End Try
                If mParent IsNot Nothing AndAlso Not mParent.IsValid Then
                    Dim msg As Object = mParent.Attributes(CType(ErrorAttribute, ISAFObjectAttributeEnum))
                    If msg IsNot Nothing AndAlso CStr(msg) <> "" Then Attributes(CType(ErrorAttribute, ISAFObjectAttributeEnum)) = msg
                    Return False
                End If
                kept = True
            Finally
                mConnect.EndSave(kept)
                If Not kept AndAlso mEdit IsNot Nothing Then mEdit("ID") = oldID : mLinksRow = Nothing
            End Try
            If mAdding Then
                mRows.Add(mEdit) : mPos = mRows.Count - 1
            Else
                mRows(mPos) = mEdit
            End If
            mEdit = Nothing : mAdding = False
            mLinksRow = Nothing
            Return True
        End Function

        Public Function Delete() As Boolean Implements ISAFObject.Delete
            ' a record being added and not saved is only discarded, not the row that was current before AddNew
            If mEdit IsNot Nothing Then
                Dim adding As Boolean = mAdding
                CancelUpdate()
                If adding Then Return True
            End If
            Dim id As Object = CurrentValue("ID")
            If id Is Nothing Then Return False
            Try
                mConnect.Run("DELETE FROM " & TableName & " WHERE ID=@id", New Dictionary(Of String, Object) From {{"@id", id}})
            Catch ex As Exception
                Attributes(CType(ErrorAttribute, ISAFObjectAttributeEnum)) = ex.Message
                Return False
            End Try
            mRows.RemoveAt(mPos)
            Return True
        End Function

        ' ---- the engine's own commands -------------------------------------------------------------------------

        Public Overridable Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            Select Case name
                Case "UpdateTableStruc"
                    If params Is Nothing OrElse CStr(params.ParamsValue("Action")) <> "Update_View" Then
                        mConnect.CreateTable(TableName, mFields)
                        ' the unique indexes the class declares in its index params (e.g. U_BRPeriod_CODE)
                        If mParent IsNot Nothing Then mConnect.CreateUniqueIndexes(TableName, TryCast(mParent.Attributes(CType(2, ISAFObjectAttributeEnum)), ISAFParams))
                    End If
                    Return True
                Case "AfterUpdate", "Lock", "UnLock"
                    Return True
                Case Else
                    Return EngineCommands.Execute(Me, name, params)
            End Select
        End Function

    End Class

End Namespace
