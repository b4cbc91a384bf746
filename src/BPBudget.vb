' Business object for a budget record. It wraps a generic SAF data object (mData) that the
' connection creates, and most ISAFObject members simply forward to it. Assigning SAFConnect must
' come first: the first assignment creates mData and defines the field schema, and the other
' members dereference mSAFConnect or mData. Execute handles two custom commands and forwards every
' other name to mData. MakeReport deletes the budget's existing rows, reads the budget header, and
' runs a BQBudget query, optionally restricted by a BQList filter. Option Compare Text makes
' string comparisons such as Select Case in Execute case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

<ComVisible(True)> _
<ProgId("BPBudget_NET.BPBudget")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class BPBudget
    Implements ISAFObject
    ''' <summary>
    ''' Connection set through the SAFConnect property. Its Parent serves as the factory for new
    ''' objects, loaded records and parameter sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Generic implementation that the forwarding members delegate to. It is created only on the
    ''' first SAFConnect assignment.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Returned by Attributes(snError_Description). Nothing in the class assigns it, so it keeps
    ''' its initial value.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Always reports True without consulting mData.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim res As Boolean
            res = True
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Has no declared return type, so the result is whatever BQBudget's MakeQuery returns. If any
    ''' step raises an error, control jumps to L2 and the function returns Nothing.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams)
        On Error GoTo L2

        ' Removes this budget's existing BPBudgetRow rows before the report regenerates them. The
        ' ID goes through CLng then CStr, so only an integer reaches the SQL: "42" gives "DELETE
        ' FROM BPBudgetRow WHERE IDBPBudget = 42". A non-numeric ID raises an error and jumps to
        ' L2, as does a failed delete.
        If Not SAFServFunctions.SQLDelete(mSAFConnect, "DELETE FROM BPBudgetRow WHERE IDBPBudget = " & CStr(CLng(SAFServFunctions.ParamsValue(pParams, "ID", "1"))), SQLExecuteEnum.snConnection) Then
            GoTo L2
        End If
        Dim dataReport As ISAFObject
        dataReport = mSAFConnect.Parent.NewObject("BQBudget")
        Dim dataForm As ISAFObject
        ' Loads the budget header with the same ID. Its IDBQBudget, EndDate and IDBQList fields
        ' drive the rest of the method.
        dataForm = mSAFConnect.Parent.InitObject("SELECT * FROM BPBudget WHERE ID = " & CStr(CLng(SAFServFunctions.ParamsValue(pParams, "ID", "1"))))
        'qui costruisco l'archivio

        'qui costruisco i parametri interrogazione dei dati report
        Dim paramDataReport As ISAFParams
        Dim paramDataQuery As ISAFParams

        ' Parameter set for the BQBudget query. Row "1" of ID selects which BQBudget to run, and
        ' IDBPBudget carries this budget's ID alongside it.
        paramDataReport = mSAFConnect.Parent.newISAFParams()
        SAFServFunctions.ParamsValue(paramDataReport, "ID", "1") = dataForm.Field("IDBQBudget")
        SAFServFunctions.ParamsValue(paramDataReport, "IDBPBudget") = SAFServFunctions.ParamsValue(pParams, "ID", "1")
        SAFServFunctions.ParamsValue(paramDataReport, "EndDate") = dataForm.Field("EndDate")
        ' CallBack is copied only when the caller supplied it. RptCurMode below is copied
        ' unconditionally.
        If pParams.Exists("CallBack") Then
            SAFServFunctions.ParamsValue(paramDataReport, "CallBack") = SAFServFunctions.ParamsValue(pParams, "CallBack")
        End If
        SAFServFunctions.ParamsValue(paramDataReport, "RptCurMode") = SAFServFunctions.ParamsValue(pParams, "RptCurMode")
        'qui gestisco il filtro

        Dim dataQueryList As ISAFObject
        Dim IDListSQL As String

        ' The filter is built only when the header names a list; an IDBQList of 0 leaves the
        ' report unfiltered.
        If CLng(dataForm.Field("IDBQList")) <> 0 Then
            dataQueryList = mSAFConnect.Parent.NewObject("BQList")
            paramDataQuery = mSAFConnect.Parent.newISAFParams()
            SAFServFunctions.ParamsValue(paramDataQuery, "ID", "1") = dataForm.Field("IDBQList")
            ' A window of 30 years either side of now is passed as BeginDate and EndDate, each
            ' explicitly typed as DateTime.
            SAFServFunctions.ParamsValue(paramDataQuery, "BeginDate") = Now.AddYears(-30)
            SAFServFunctions.ParamsValue(paramDataQuery, "BeginDate", "Type") = SAFDataType.snDateTime
            SAFServFunctions.ParamsValue(paramDataQuery, "EndDate") = Now.AddYears(30)
            SAFServFunctions.ParamsValue(paramDataQuery, "EndDate", "Type") = SAFDataType.snDateTime
            ' After Execute, the SQL is read back from IDListSQLGeneric in this same parameter
            ' set, so MakeQuery returns its output through the params object.
            SAFServFunctions.ParamsValue(paramDataQuery, "SQLOnly") = True
            dataQueryList.Execute("MakeQuery", paramDataQuery)
            '' qui costruisco il filtro

            IDListSQL = Trim(CStr(SAFServFunctions.ParamsValue(paramDataQuery, "IDListSQLGeneric")))
            ' Wraps the list SQL as a subquery aliased FQ. For example, "SELECT ID FROM T" becomes
            ' "<ROW_ALIAS>.ID IN (SELECT ID FROM (SELECT ID FROM T) FQ)", with the <ROW_ALIAS>
            ' token left as it is.
            IDListSQL = "<ROW_ALIAS>.ID IN (SELECT ID FROM (" & IDListSQL & ") FQ)"
            ' Set through the params default indexer rather than ParamsValue, under the key
            ' "Filter".
            paramDataReport("Filter") = IDListSQL
            paramDataQuery = Nothing
        End If

        ' Runs the report query; its result becomes this function's return value.
        MakeReport = dataReport.Execute("MakeQuery", paramDataReport)

        ' The result is converted to Boolean here. On success the caller's params receive ReturnID
        ' equal to the budget ID.
        If MakeReport Then
            SAFServFunctions.ParamsValue(pParams, "ReturnID") = SAFServFunctions.ParamsValue(pParams, "ID", "1")
        End If
' Reached both after success and after any error, so the references below are released on every
' path.
L2:
        ' From here on errors are ignored, so cleanup cannot raise and replace the return value.
        On Error Resume Next

        dataReport = Nothing
        dataForm = Nothing
        paramDataReport = Nothing
    End Function

    ''' <summary>
    ''' Never assigns its result, so it always returns Nothing. Errors are ignored.
    ''' </summary>
    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams)
        On Error Resume Next

        Dim idObj As Integer
        ' If ID cannot convert to Integer, the error is skipped and idObj stays 0, so the filter
        ' below becomes "IDBPBudget=0".
        idObj = SAFServFunctions.ParamsValue(pParams, "ID", "1")
        ' Applies SwitchCurFields to the BPBudgetRow rows of this budget, passing the caller's
        ' params through.
        SAFServFunctions.SwitchCurFields(mSAFConnect, "BPBudgetRow", pParams, "IDBPBudget=" & idObj)
    End Function
    ''' <summary>
    ''' params is ByRef, so a parameter set created here is visible to the caller. pID defaults to
    ''' 0.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' ID is set only for a nonzero pID. Otherwise the commands fall back to ParamsValue's
            ' default.
            If pID <> 0 Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Matching is case-insensitive under Option Compare Text, so "makereport" also reaches
        ' MakeReport.
        Select Case name
            Case "MakeReport"
                Return MakeReport(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
        End Select
        ' Any other command name goes to mData with the same params.
        Return mData.Execute(name, params)
    End Function
    ''' <summary>
    ''' Clears and rebuilds the whole schema, then sets mData.Query to read all BPBUDGET rows. It is
    ''' called from the SAFConnect setter once mData exists.
    ''' </summary>
    Private Sub InitFields()
        Dim fs As ISAFFields
        Dim f As ISAFField

        fs = mData.Fields
        fs.Clear()

        'add field ID

        f = fs.newField()
        With f
            .Name = "ID"
            .FType = SAFDataType.snInteger
            ' ID is the primary key and carries the key index. Attributes reports it as both the
            ' clustered and the primary key.
            .Attributes(ISAFFieldAttributeEnum.snPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.snNotNull) = True
            .IndexType = IndexTypeEnum.snKeyIndex
        End With
        fs.Add(f)

        'add field SYS_FLAGS

        f = fs.newField()
        With f
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.snDWord
            .Attributes(ISAFFieldAttributeEnum.snNotNull) = True
        End With
        fs.Add(f)

        'add field TS

        f = fs.newField()
        With f
            .Name = "TS"
            .FType = SAFDataType.snDateTime
            .Attributes(ISAFFieldAttributeEnum.snNotNull) = True
        End With
        fs.Add(f)

        'add field ENDDATE

        f = fs.newField()
        With f
            ' ENDDATE and CurrencyMode use snInitDefault. ENDDATE is the value MakeReport passes
            ' to the report as EndDate.
            .Name = "ENDDATE"
            .FType = SAFDataType.snDateTime
            .Attributes(ISAFFieldAttributeEnum.snInitDefault) = True
        End With
        fs.Add(f)

        'add field IDSAFUSER

        f = fs.newField()
        With f
            .Name = "IDSAFUSER"
            .FType = SAFDataType.snInteger
            .Attributes(ISAFFieldAttributeEnum.snNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.snCanBeNull) = True
        End With
        fs.Add(f)

        'add field IDBQBUDGET

        f = fs.newField()
        With f
            .Name = "IDBQBUDGET"
            .FType = SAFDataType.snInteger
            .Attributes(ISAFFieldAttributeEnum.snNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.snCanBeNull) = True
        End With
        fs.Add(f)

        'add field IDBQLIST

        f = fs.newField()
        With f
            .Name = "IDBQLIST"
            .FType = SAFDataType.snInteger
            .Attributes(ISAFFieldAttributeEnum.snNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.snCanBeNull) = True
        End With
        fs.Add(f)

        'add field IDSAFShortCut

        f = fs.newField()
        With f
            .Name = "IDSAFShortCut"
            .FType = SAFDataType.snInteger
            .Attributes(ISAFFieldAttributeEnum.snNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.snCanBeNull) = True
            ' IDSAFShortCut and IDSAFForms are the only fields here with a normal index.
            .IndexType = IndexTypeEnum.snNormalIndex
        End With
        fs.Add(f)

        'add field IDSAFForms

        f = fs.newField()
        With f
            .Name = "IDSAFForms"
            .FType = SAFDataType.snInteger
            .Attributes(ISAFFieldAttributeEnum.snNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.snCanBeNull) = True
            .IndexType = IndexTypeEnum.snNormalIndex
        End With
        fs.Add(f)

        'add field CurrencyMode

        f = fs.newField()
        With f
            .Name = "CurrencyMode"
            .FType = SAFDataType.snChar
            ' CurrencyMode is a fixed 10-character field.
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.snInitDefault) = True
        End With
        fs.Add(f)

        'add field BPBUDGETROW

        f = fs.newField()
        With f
            ' Object field for the child rows, linked as a foreign key. LinkProperty maps the
            ' child's IDBPBUDGET to this record's ID and fills the <?> in LinkQuery;
            ' Attributes(snSubObjects) repeats the same pairing.
            .Name = "BPBUDGETROW"
            .FType = SAFDataType.snObject
            .LinkObject = "BPBUDGETROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.snForeignKey
            .LinkQuery = "IDBPBUDGET=<?>"
            With .LinkProperty
                .Name = "IDBPBUDGET"
                .Value = "ID"
            End With
        End With
        fs.Add(f)

        'add field SAFUSER

        f = fs.newField()
        With f
            ' Standard link to the user record: the linked object's ID is matched against
            ' IDSAFUSER. BQBUDGET and BQLIST below follow the same pattern with their own ID
            ' columns.
            .Name = "SAFUSER"
            .FType = SAFDataType.snObject
            .LinkObject = "SAFUSER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.snStandard
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fs.Add(f)

        'add field BQBUDGET

        f = fs.newField()
        With f
            .Name = "BQBUDGET"
            .FType = SAFDataType.snObject
            .LinkObject = "BQBUDGET"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.snStandard
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQBUDGET"
            End With
        End With
        fs.Add(f)

        'add field BQLIST

        f = fs.newField()
        With f
            .Name = "BQLIST"
            .FType = SAFDataType.snObject
            .LinkObject = "BQLIST"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.snStandard
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQLIST"
            End With
        End With
        fs.Add(f)

        'set query
        mData.Query = "SELECT * FROM BPBUDGET"

    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name for this object.
            ISAFObject_SAFType = "BPBudget"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' CheckIDFields runs on mData before the update is forwarded.
        SAFServFunctions.CheckIDFields(mData)
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.snFindFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Routes through the Field setter so both assignment paths share the same dispatch.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned as references.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.snCanAccessLinkField, True)
                Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim f As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                f.Field(Mid(pIndex, pos + 1)) = Value
            Else
                ' Plain values, including strings, go through let_Field.
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' The attributes below are answered here; every other index goes to mData.
            Select Case pIndex
                Case ISAFObjectAttributeEnum.snPkeyFields
                    Dim param As ISAFParams
                    ' Returns a new parameter set naming ID as both the clustered and the primary
                    ' key.
                    param = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(param, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(param, "Primary") = "ID"
                    Return param
                Case ISAFObjectAttributeEnum.snSubObjects
                    ' One row of three columns: child type, linking column and a False flag.
                    Dim Subobjects(0, 2) As Object
                    Subobjects(0, 0) = "BPBudgetRow"
                    Subobjects(0, 1) = "IDBPBUDGET"
                    Subobjects(0, 2) = False
                    Return Subobjects
                Case ISAFObjectAttributeEnum.snError_Description
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.snISActivity
                    Return False
                Case ISAFObjectAttributeEnum.snModPrimaryKey
                    Return False
                Case ISAFObjectAttributeEnum.snError_Code
                    ' Constant error code, returned regardless of state.
                    Return 3051
                Case Else
                    Return mData.Attributes(pIndex)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Same reference-versus-value split as the Field setter.
            If IsReference(Value) AndAlso Not (TypeOf Value Is String) Then
                mData.Attributes(pIndex) = Value
            Else
                mData.let_Attributes(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates mData. Later assignments replace mSAFConnect but
            ' do not pass it on to mData or rebuild the fields.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Setting Parent to this wrapper ties mData to it, and mData receives the
                ' connection before InitFields defines the schema.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' Stored and returned only; nothing else in the class reads it.
            mParent = Value
        End Set
    End Property

End Class
