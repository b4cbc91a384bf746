' Stands in for the host's connection (ISAFConnect): one SQLite database file, options, audit and log, transactions.
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Class SAFConnect
        Implements ISAFConnect

        Private ReadOnly mServer As SAFServerHost
        Private ReadOnly mDb As SqliteConnection
        Private mTx As SqliteTransaction
        Private mTxDepth As Integer
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Object)

        Public Sub New(ByVal server As SAFServerHost, ByVal dbPath As String)
            mServer = server
            mDb = New SqliteConnection("Data Source=" & dbPath)
            mDb.Open()
            TSqlBridge.RegisterFunctions(mDb)
        End Sub

        Public ReadOnly Property Server As SAFServerHost
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return 1
            End Get
        End Property

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFRecord(Me)
        End Function

        Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Dim v As Object = Nothing
                mAttributes.TryGetValue(CInt(index), v)
                Return v
            End Get
            Set(ByVal value As Object)
                mAttributes(CInt(index)) = value
            End Set
        End Property

        ' ---- SQL ------------------------------------------------------------------------------------------

        Private Function Command(ByVal sql As String, ByVal params As Dictionary(Of String, Object)) As SqliteCommand
            Dim cmd As SqliteCommand = mDb.CreateCommand()
            cmd.CommandText = sql
            cmd.Transaction = mTx
            If params IsNot Nothing Then
                For Each kv In params
                    cmd.Parameters.AddWithValue(kv.Key, TSqlBridge.ToDbValue(kv.Value))
                Next
            End If
            Return cmd
        End Function

        ''' <summary>Runs SQL the host writes itself (SQLite dialect, values as parameters).</summary>
        Public Function Run(ByVal sql As String, Optional ByVal params As Dictionary(Of String, Object) = Nothing) As Integer
            Using cmd As SqliteCommand = Command(sql, params)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Runs the module's T-SQL through the bridge. The DB_IGNORE_ERRORS mode swallows a failure.</summary>
        Public Function ExecuteSQL(ByVal sql As String, Optional ByVal mode As Object = Nothing) As Object Implements ISAFConnect.ExecuteSQL
            Try
                Run(TSqlBridge.ToSqlite(sql))
                Return True
            Catch ex As SqliteException When mode IsNot Nothing AndAlso TypeOf mode Is Integer AndAlso CInt(mode) = SAFConstants.DB_IGNORE_ERRORS
                Return False
            End Try
        End Function

        ''' <summary>Reads rows of a T-SQL SELECT, typed by the fields the class declares (else by the stored value).</summary>
        Public Function ReadRows(ByVal sql As String, ByVal fields As SAFFields, Optional ByVal params As Dictionary(Of String, Object) = Nothing, Optional ByVal columns As List(Of String) = Nothing) As List(Of Dictionary(Of String, Object))
            Dim res As New List(Of Dictionary(Of String, Object))
            Using cmd As SqliteCommand = Command(TSqlBridge.ToSqlite(sql), params)
                Using rd As SqliteDataReader = cmd.ExecuteReader()
                    If columns IsNot Nothing Then ' the result's columns, even when it has no rows
                        For i As Integer = 0 To rd.FieldCount - 1 : columns.Add(rd.GetName(i)) : Next
                    End If
                    While rd.Read()
                        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i As Integer = 0 To rd.FieldCount - 1
                            Dim name As String = rd.GetName(i)
                            If row.ContainsKey(name) Then Continue For
                            Dim f As ISAFField = If(fields Is Nothing, Nothing, fields(name))
                            row(name) = FromDb(If(rd.IsDBNull(i), Nothing, rd.GetValue(i)), If(f Is Nothing, 0, f.FType))
                        Next
                        res.Add(row)
                    End While
                End Using
            End Using
            Return res
        End Function

        Private Shared ReadOnly DateText As New Text.RegularExpressions.Regex("^\d{4}-\d\d-\d\d( \d\d:\d\d:\d\d(\.\d+)?)?$")

        ''' <summary>A stored value as the type the field declares (NULL reads Nothing).</summary>
        Public Shared Function FromDb(ByVal v As Object, ByVal ftype As Integer) As Object
            If v Is Nothing Then Return Nothing
            Select Case ftype
                Case 3, 4
                    Dim l As Long = Convert.ToInt64(v, Globalization.CultureInfo.InvariantCulture)
                    Return If(l >= Integer.MinValue AndAlso l <= Integer.MaxValue, CInt(l), CObj(l))
                Case 5 : Return Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture)
                Case 20 : Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
                Case 11 : Return Convert.ToInt64(v, Globalization.CultureInfo.InvariantCulture) <> 0
                Case 8 : Return ParseDate(v)
                Case 10, 12 : Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
            End Select
            If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
            If TypeOf v Is String AndAlso DateText.IsMatch(CStr(v)) Then Return ParseDate(v)
            Return v
        End Function

        Private Shared Function ParseDate(ByVal v As Object) As Object
            If TypeOf v Is String Then
                Dim d As Date
                If Date.TryParse(CStr(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
                Return v
            End If
            If TypeOf v Is Double Then Return Date.FromOADate(CDbl(v))
            Return v
        End Function

        Public Function ColumnsOf(ByVal table As String) As HashSet(Of String)
            Dim cols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each r In ReadRows("SELECT name FROM pragma_table_info(@t)", Nothing, New Dictionary(Of String, Object) From {{"@t", table}})
                cols.Add(CStr(r("name")))
            Next
            Return cols
        End Function

        Private Shared Function ColumnType(ByVal f As SAFField) As String
            Select Case f.FType
                Case 3, 4 : Return "INTEGER"
                Case 11 : Return "INTEGER DEFAULT 0"   ' a bit column reads 0 when an INSERT leaves it out
                Case 5, 20 : Return "REAL"
                Case 8 : Return "TEXT"
                Case Else : Return "TEXT COLLATE NOCASE"
            End Select
        End Function

        ''' <summary>Creates the class's table from its fields, or adds the columns it lacks.</summary>
        Public Sub CreateTable(ByVal table As String, ByVal fields As SAFFields)
            If table = "" Then Return
            Dim cols As HashSet(Of String) = ColumnsOf(table)
            If cols.Count = 0 Then Run("CREATE TABLE [" & table & "] (ID INTEGER PRIMARY KEY AUTOINCREMENT)") : cols.Add("ID")
            For Each f As SAFField In fields.List
                If f.IsLink OrElse cols.Contains(f.Name) Then Continue For
                ' the system flags read 0 on a row an INSERT leaves them out of
                Run("ALTER TABLE [" & table & "] ADD COLUMN [" & f.Name & "] " & ColumnType(f) & If(f.Name.Equals("SYS_FLAGS", StringComparison.OrdinalIgnoreCase), " DEFAULT 0", ""))
                cols.Add(f.Name)
            Next
        End Sub

        ''' <summary>Creates each index of the params whose "Unique" is set, on its Field_1, Field_2 ... columns.</summary>
        Public Sub CreateUniqueIndexes(ByVal table As String, ByVal indexes As ISAFParams)
            If indexes Is Nothing OrElse table = "" Then Return
            For Each ix As ISAFParams In indexes
                If Not CBool(If(ix.ParamsValue("Unique"), False)) Then Continue For
                Dim cols As New List(Of String)
                While ix.Exists("Field_" & (cols.Count + 1))
                    cols.Add("[" & CStr(ix.ParamsValue("Field_" & (cols.Count + 1))) & "]")
                End While
                If cols.Count > 0 Then Run("CREATE UNIQUE INDEX IF NOT EXISTS [" & ix.Name & "] ON [" & table & "] (" & String.Join(",", cols) & ")")
            Next
        End Sub

        ''' <summary>Inserts or updates one row with parameters; returns its ID.</summary>
        Public Function SaveRow(ByVal table As String, ByVal row As Dictionary(Of String, Object), ByVal adding As Boolean, ByVal fields As SAFFields) As Object
            Dim cols As HashSet(Of String) = ColumnsOf(table)
            Dim names As New List(Of String)
            Dim p As New Dictionary(Of String, Object)
            For Each kv In row
                If Not cols.Contains(kv.Key) OrElse kv.Key.Equals("ID", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim f As SAFField = CType(fields(kv.Key), SAFField)
                If f IsNot Nothing AndAlso f.IsLink Then Continue For
                If adding AndAlso kv.Value Is Nothing Then Continue For ' an unset value takes the column's default
                names.Add(kv.Key)
                p("@p" & p.Count) = kv.Value
            Next
            If adding Then
                Dim id As Object = Nothing
                If row.TryGetValue("ID", id) AndAlso id IsNot Nothing AndAlso Not (TypeOf id Is Integer AndAlso CInt(id) = 0) Then
                    names.Add("ID") : p("@p" & p.Count) = id
                End If
                If names.Count = 0 Then
                    Run("INSERT INTO [" & table & "] DEFAULT VALUES")
                Else
                    Run("INSERT INTO [" & table & "] (" & String.Join(",", names.Select(Function(n) "[" & n & "]")) & ") VALUES (" & String.Join(",", p.Keys) & ")", p)
                End If
                Return CInt(ReadRows("SELECT last_insert_rowid() AS ID", Nothing)(0)("ID"))
            End If
            Dim sets As New List(Of String)
            For i As Integer = 0 To names.Count - 1 : sets.Add("[" & names(i) & "]=@p" & i) : Next
            p("@id") = row("ID")
            If sets.Count > 0 Then Run("UPDATE [" & table & "] SET " & String.Join(",", sets) & " WHERE ID=@id", p)
            Return row("ID")
        End Function

        ' ---- options, audit, log ------------------------------------------------------------------------------

        ''' <summary>An option from the options table: the user's own row before the database-wide one, else the default.</summary>
        Public Function GetOption(ByVal user As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object Implements ISAFConnect.GetOption
            Dim rows = ReadRows("SELECT Value FROM SAFOptions WHERE Section=@s AND Name=@n AND IDSAFUser IN (0, @u) ORDER BY IDSAFUser DESC", Nothing,
                                New Dictionary(Of String, Object) From {{"@s", section}, {"@n", key}, {"@u", If(user Is Nothing, 0, CInt(user))}})
            If rows.Count = 0 OrElse rows(0)("Value") Is Nothing Then Return defaultValue
            Dim s As String = CStr(rows(0)("Value"))
            Dim b As Boolean, i As Integer, d As Double
            If Boolean.TryParse(s, b) Then Return b
            If Integer.TryParse(s, i) Then Return i
            If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return s
        End Function

        Public Function GetUserOption(ByVal user As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object Implements ISAFConnect.GetUserOption
            Return GetOption(user, section, key, defaultValue, flag)
        End Function

        Public Sub SetOption(ByVal user As Integer, ByVal section As String, ByVal key As String, ByVal value As Object)
            Dim p As New Dictionary(Of String, Object) From {{"@u", user}, {"@s", section}, {"@n", key}, {"@v", Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)}}
            Run("DELETE FROM SAFOptions WHERE IDSAFUser=@u AND Section=@s AND Name=@n", p)
            Run("INSERT INTO SAFOptions (IDSAFUser, Section, Name, Value) VALUES (@u, @s, @n, @v)", p)
        End Sub

        ''' <summary>The audit mode set for a kind of record (option Audit/&lt;kind&gt;.&lt;type&gt;), 0 when none.</summary>
        Public Function GetAudit(ByVal user As Object, ByVal kind As String, ByVal typeName As String, ByVal id As Object, ByVal mode As Object) As Integer Implements ISAFConnect.GetAudit
            Return CInt(GetOption(0, "Audit", kind & "." & typeName, 0))
        End Function

        Public Function WriteLog(ByVal action As Object, ByVal typeName As String, ByVal id As Object, ByVal text As String, ByVal code As Object, Optional ByVal extra As Object = Nothing) As Object Implements ISAFConnect.WriteLog
            Run("INSERT INTO SAFLog (TS, Action, Description, SAFType, RecID, Name, IDSAFUser) VALUES (@ts, @a, @d, @t, @r, @n, @u)",
                New Dictionary(Of String, Object) From {{"@ts", Now}, {"@a", action}, {"@d", text}, {"@t", typeName}, {"@r", id}, {"@n", code}, {"@u", UserID}})
            Return True
        End Function

        ' ---- commands and transactions -----------------------------------------------------------------------

        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
            Select Case name
                Case "Lock", "UnLock", "RefreshCache"
                    Return True
                Case Else
                    Return EngineCommands.ConnectExecute(Me, name, params)
            End Select
        End Function

        Public Sub BeginTrans(Optional ByVal mode As Object = Nothing) Implements ISAFConnect.BeginTrans
            If mTxDepth = 0 Then mTx = mDb.BeginTransaction()
            mTxDepth += 1
        End Sub

        Public Sub CommitTrans(Optional ByVal mode As Object = Nothing) Implements ISAFConnect.CommitTrans
            If mTxDepth = 0 Then Return
            mTxDepth -= 1
            If mTxDepth = 0 Then mTx.Commit() : mTx = Nothing
        End Sub

        Public Sub Rollback() Implements ISAFConnect.Rollback
            If mTx IsNot Nothing Then mTx.Rollback()
            mTx = Nothing : mTxDepth = 0
        End Sub

        ''' <summary>Begins one record's save: a savepoint in the open transaction (one is begun when none is).</summary>
        Public Sub BeginSave()
            BeginTrans()
            mTx.Save("rec" & mTxDepth)
        End Sub

        ''' <summary>Ends one record's save: keeps what it wrote, or undoes just that.</summary>
        Public Sub EndSave(ByVal keep As Boolean)
            If Not keep Then mTx.Rollback("rec" & mTxDepth)
            mTx.Release("rec" & mTxDepth)
            CommitTrans()
        End Sub

    End Class

End Namespace
