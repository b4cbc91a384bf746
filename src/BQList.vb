Option Compare Text
Option Explicit On
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' COM-visible business object for the BQList table. It implements ISAFObject by wrapping a generic
''' ISAFObject held in mData, which is created when SAFConnect is first set. Most members forward to
''' mData unchanged. The class adds the table schema, index and dependency metadata, save-time rules
''' in Update, and the MakeQuery command that builds a booking query from this list.
''' </summary>
<System.Runtime.InteropServices.ProgId("BQList_NET.BQList"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class BQList
    Implements ISAFObject

    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records, cursor, fields and query. It stays Nothing
    ''' until SAFConnect is assigned, so every member that touches it needs the connection to be set
    ''' first.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation or uniqueness message. The saIsValidError attribute getter returns this
    ''' value, not mData's own attribute. It is written only by a failing IsValid or a rejected
    ''' Update.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' When mData reports invalid, its error text is copied here. This lets a later read of
            ' the saIsValidError attribute through this wrapper return the same message.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saIsValidError)
                ISAFObject_IsValid = False
                Exit Property
            End If
            ISAFObject_IsValid = True
        End Get
    End Property

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim sUniqueError As String

        ' A null or empty DXCode is filled from GetDXCode. A non-empty DXCode is overwritten with
        ' Code only when the UpdateRegisterXML user option converts to True. Otherwise it is left
        ' as it is.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now
        ' Clears bit 256 whether or not it is set, because x And (x Xor 256) keeps every other
        ' bit. For example, 257 And (257 Xor 256) = 257 And 1 = 1, and 1 And (1 Xor 256) = 1 And
        ' 257 = 1.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256)) 'clear bit
        ' A non-empty string from CheckUniqueFields means a unique-field conflict. That string
        ' becomes the error text.
        sUniqueError = CheckUniqueFields(mData)
        If Not sUniqueError = "" Then
            ' On a conflict, CancelUpdate runs first. Then row touching is switched off, and the
            ' message is stored both on mData and in mErrorDescription before returning False
            ' without writing.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.saRowTouchOnUpdate) = False
            mData.Attributes(ISAFObjectAttributeEnum.saIsValidError) = sUniqueError
            mErrorDescription = sUniqueError
            ISAFObject_Update = False
        Else
            ISAFObject_Update = mData.Update()
        End If
    End Function

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim pa As ISAFParams

            Select Case index
                Case ISAFObjectAttributeEnum.saClustered
                    ' Describes the physical keys. ID is both clustered and primary, DXCODE and
                    ' CODE each get a unique index, and IDDEFAULTREPORT gets a plain index. This
                    ' matches the IndexType settings made in InitFields.
                    pa = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(pa, "Clustered") = "ID"
                    ParamsValue(pa, "Primary") = "ID"
                    ParamsValue(pa, "U_BQList_DXCODE", "Unique") = True
                    ParamsValue(pa, "U_BQList_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(pa, "U_BQList_CODE", "Unique") = True
                    ParamsValue(pa, "U_BQList_CODE", "Field_1") = "CODE"
                    ParamsValue(pa, "I_BQList_IDDEFAULTREPORT", "Field_1") = "IDDEFAULTREPORT"
                    ISAFObject_Attributes = pa

                Case ISAFObjectAttributeEnum.saLinkDepend
                    ' Sixteen rows, indexes 0 to 15, of three columns: dependent table, its field
                    ' that refers to this list, and a Boolean flag. Adding a table means enlarging
                    ' the first bound. Six of these tables, for example BQBudget, SAFShortcut and
                    ' BPStatement, have no matching link field in InitFields.
                    Dim sD(15, 2) As Object
                    sD(0, 0) = "BPBookingRow" : sD(0, 1) = "IDBQLIST" : sD(0, 2) = False
                    sD(1, 0) = "BPBooking" : sD(1, 1) = "IDBQLIST" : sD(1, 2) = False
                    sD(2, 0) = "BPBooking" : sD(2, 1) = "IDADDQUERY" : sD(2, 2) = False
                    sD(3, 0) = "BQBudget" : sD(3, 1) = "IDBQLIST" : sD(3, 2) = True
                    sD(4, 0) = "BQClosingRelationRow" : sD(4, 1) = "IDPRODUCTIONLIST" : sD(4, 2) = True
                    sD(5, 0) = "BQClosingRelationRow" : sD(5, 1) = "IDBQLIST" : sD(5, 2) = True
                    sD(6, 0) = "BQListRow" : sD(6, 1) = "IDBQLIST" : sD(6, 2) = False
                    sD(7, 0) = "BQListView" : sD(7, 1) = "IDBQLIST" : sD(7, 2) = False
                    sD(8, 0) = "GRReport" : sD(8, 1) = "IDBQLIST" : sD(8, 2) = True
                    sD(9, 0) = "BQStatementRow" : sD(9, 1) = "IDBQLIST" : sD(9, 2) = True
                    sD(10, 0) = "BQStatement" : sD(10, 1) = "IDBQLIST" : sD(10, 2) = True
                    sD(11, 0) = "SAFShortcut" : sD(11, 1) = "IDBQLIST" : sD(11, 2) = True
                    sD(12, 0) = "BPStatement" : sD(12, 1) = "IDBQLIST" : sD(12, 2) = False
                    sD(13, 0) = "BPBudget" : sD(13, 1) = "IDBQLIST" : sD(13, 2) = False
                    sD(14, 0) = "BTBooking" : sD(14, 1) = "IDBQLIST" : sD(14, 2) = False
                    sD(15, 0) = "BTBookingRow" : sD(15, 1) = "IDBQLIST" : sD(15, 2) = False
                    ISAFObject_Attributes = sD

                Case ISAFObjectAttributeEnum.saIsValidError
                    ISAFObject_Attributes = mErrorDescription

                Case ISAFObjectAttributeEnum.saNoInsert
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.saNoDelete
                    ISAFObject_Attributes = False

                Case ISAFObjectAttributeEnum.saStorageType
                    ' Returns a fixed storage type code instead of asking mData.
                    ISAFObject_Attributes = 86

                Case Else
                    ' Any attribute not handled above falls through to mData, so this class
                    ' overrides only the listed ones.
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get

        Set(ByVal value As Object)
            ' Non-string object references are assigned by reference into mData. Strings and value
            ' types go through let_Attributes, except saQuery.
            If IsReference(value) And Not TypeOf value Is String Then
                If IsReference(value) Then
                    mData.Attributes(index) = value
                Else
                    mData.let_Attributes(index, value)
                End If
            Else
                Select Case index
                    ' A string or value assigned to saQuery is dropped here. The Query property is
                    ' the route that reaches mData.Query.
                    Case ISAFObjectAttributeEnum.saQuery
                    Case Else
                        mData.let_Attributes(index, value)
                End Select
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills a SAFQuery.QueryInfo that names the source booking tables, this list's row, condition
    ''' and sort tables, and the BPBookingRow output table. It adds an output-delete condition and a
    ''' DealDate filter, then hands everything to SAFQuery.MakeQuery with the caller's params.
    ''' </summary>
    Public Function MakeQuery(ByRef pParams As ISAFParams)
        Dim QueryInfo As New SAFQuery.QueryInfo

        QueryInfo.HeaderTable = "BBooking"
        QueryInfo.RowTable = "BBookingRow"
        QueryInfo.RowIDField = "IDBBooking"
        QueryInfo.OutputTable = "BPBookingRow"
        QueryInfo.QueryTable = "BQList"
        QueryInfo.QueryRowTable = "BQListRow"
        QueryInfo.QueryIDField = "IDBQList"
        QueryInfo.StatmTable = "BQStatmCondition"
        QueryInfo.StatmIDField = "IDBQStatementRow"
        QueryInfo.SortTable = "BQListView"
        QueryInfo.SortIDField = "IDBQList"
        ' Without an IDBPBooking parameter, old output rows are selected by the current user and
        ' by the list ID read from parameter ID, sub-key 1. Both go through CLng, so a non-numeric
        ' ID raises a conversion error.
        If Trim(ParamsValue(pParams, "IDBPBooking")) = "" Then
            'if not from bookingproposals
            QueryInfo.OutputDelete = "IDSAFUser = " & CStr(mSAFConnect.UserID) & " AND IDBQList = " & CStr(CLng(ParamsValue(pParams, "ID", "1")))
        Else
            ' With an IDBPBooking parameter, old output rows are selected by that booking proposal
            ' instead. ConstFields gets one row that pairs the IDBPBooking column with the trimmed
            ' parameter value.
            QueryInfo.OutputDelete = "IDBPBooking = " & CStr(CLng(Trim(ParamsValue(pParams, "IDBPBooking"))))
            ReDim QueryInfo.ConstFields(0, 1)
            QueryInfo.ConstFields(0, 0) = "IDBPBooking"
            QueryInfo.ConstFields(0, 1) = Trim(ParamsValue(pParams, "IDBPBooking"))
        End If
        ' A date before 1 Jan 1900 counts as not given. If BeginDate is not given and EndDate is
        ' 31 Mar, the filter becomes (DealDate <= 31 Mar OR DealDate Is Null). If only BeginDate
        ' is given, rows with a null DealDate are not kept. If neither date is given, there is no
        ' date filter at all.
        If CDate(ParamsValue(pParams, "BeginDate")) < #1/1/1900# And CDate(ParamsValue(pParams, "EndDate")) < #1/1/1900# Then
            QueryInfo.FilterRenamed = ""
        ElseIf CDate(ParamsValue(pParams, "BeginDate")) < #1/1/1900# Then
            ' <ALIAS> is passed on as a literal token inside the filter text. SQLDate formats each
            ' bound.
            QueryInfo.FilterRenamed = "(<ALIAS>.DealDate <= " & SQLDate(ParamsValue(pParams, "EndDate"), False, True) & " OR <ALIAS>.DealDate Is Null)"
        ElseIf CDate(ParamsValue(pParams, "EndDate")) < #1/1/1900# Then
            QueryInfo.FilterRenamed = "<ALIAS>.DealDate >= " & SQLDate(ParamsValue(pParams, "BeginDate"), False, True)
        Else
            QueryInfo.FilterRenamed = "<ALIAS>.DealDate >= " & SQLDate(ParamsValue(pParams, "BeginDate"), False, True) & _
            " AND <ALIAS>.DealDate <= " & SQLDate(ParamsValue(pParams, "EndDate"), False, True)
        End If
        If Trim(ParamsValue(pParams, "AdditionalFilter")) <> "" Then
            ' Extra filter text is always wrapped in parentheses. It is prefixed with AND only
            ' when a date filter exists. For example, only BeginDate plus "Kind=1" gives
            ' "<ALIAS>.DealDate >= ... AND (Kind=1)". With no dates, the same input gives
            ' "(Kind=1)".
            QueryInfo.FilterRenamed = QueryInfo.FilterRenamed & If(QueryInfo.FilterRenamed = "", "(", " AND (") & Trim(ParamsValue(pParams, "AdditionalFilter")) & ")"
        End If
        MakeQuery = SAFQuery.MakeQuery(mSAFConnect, QueryInfo, pParams)
    End Function

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Params are created only when the caller passed none. pID is then stored as parameter ID,
        ' sub-key 1, which is the key MakeQuery reads. When the caller passes params, pID is
        ' ignored. Because params is ByRef, the caller receives the created object.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case "MakeQuery"
                Return MakeQuery(params)
            Case Else
                ' Every other command goes to mData with pID 0, because any ID has already been
                ' placed in params.
                Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the schema from scratch on mData: key and system columns, data columns, and
    ''' linked-object fields. It ends by setting the default query. It is called once, right after
    ''' mData is created in the SAFConnect setter.
    ''' </summary>
    Private Sub InitFields()
        Dim loField As ISAFField
        Dim loFields As ISAFFields

        loFields = mData.Fields
        loFields.Clear()

        loField = loFields.newField()
        With loField
            .Name = "ID"
            .FType = SAFDataType.dxInteger
            ' ID is the calculated key and the primary-key index, and every link below refers to
            ' it.
            .Attributes(ISAFFieldAttributeEnum.saKey) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculated) = True
            .IndexType = IndexTypeEnum.dxIndexedPrimaryKey
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.dxShort
            .Attributes(ISAFFieldAttributeEnum.saCalculated) = True
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "TS"
            .FType = SAFDataType.dxDateTime
            .Attributes(ISAFFieldAttributeEnum.saCalculated) = True
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "SAFINDEX"
            .FType = SAFDataType.dxString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saUnicode) = True
            .Attributes(ISAFFieldAttributeEnum.saCalculated) = True
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "NAME"
            .FType = SAFDataType.dxString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saUnicode) = True
            .Attributes(ISAFFieldAttributeEnum.saAllowNull) = True
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "ISCERTIFIED"
            .FType = SAFDataType.dxBoolean
            .Attributes(ISAFFieldAttributeEnum.saAllowNull) = True
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "DXCODE"
            .FType = SAFDataType.dxString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saUnicode) = True
            .Attributes(ISAFFieldAttributeEnum.saAllowNull) = True
            ' DXCODE is a unique index, matching U_BQList_DXCODE in the saClustered attribute and
            ' the uniqueness check in Update.
            .IndexType = IndexTypeEnum.dxIndexedUnique
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "DIRECTSQL"
            .FType = SAFDataType.dxMemo
            .Attributes(ISAFFieldAttributeEnum.saAllowNull) = True
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.dxMemo
            .Attributes(ISAFFieldAttributeEnum.saAllowNull) = True
        End With
        loFields.Add(loField)


        loField = loFields.newField()
        With loField
            .Name = "CODE"
            .FType = SAFDataType.dxString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saUnicode) = True
            .Attributes(ISAFFieldAttributeEnum.saAllowNull) = True
            .IndexType = IndexTypeEnum.dxIndexedUnique
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "ADDQUERY"
            .FType = SAFDataType.dxBoolean
            .Attributes(ISAFFieldAttributeEnum.saAllowNull) = True
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "IDDEFAULTREPORT"
            .FType = SAFDataType.dxInteger
            ' Foreign key to a GRREPORT row, followed by the DEFAULTREPORT link field below.
            .Attributes(ISAFFieldAttributeEnum.saCalculated) = True
            .Attributes(ISAFFieldAttributeEnum.saForeignKey) = True
            .IndexType = IndexTypeEnum.dxIndexedYes
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "BPBOOKINGROW"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "BPBOOKINGROW"
            .LinkAttributes = LinkAttributeEnum.dxLinkedAllowDepend
            ' Each child link selects rows of the linked object whose IDBQLIST equals this row's
            ' ID. The <?> slot is filled from the LinkProperty pair, with Name as the child field
            ' and Value as this object's field.
            .LinkQuery = "IDBQLIST=<?>"
            .LinkProperty.Name = "IDBQLIST"
            .LinkProperty.Value = "ID"
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "BPBOOKING"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "BPBOOKING"
            .LinkAttributes = LinkAttributeEnum.dxLinkedAllowDepend
            .LinkQuery = "IDBQLIST=<?>"
            .LinkProperty.Name = "IDBQLIST"
            .LinkProperty.Value = "ID"
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "BQLISTROW"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "BQLISTROW"
            ' BQLISTROW and BQLISTVIEW add insert and dxLinkedWith2 flags. Most other child links
            ' here carry only dxLinkedAllowDepend, and DEFAULTREPORT is dxLinkedSingle.
            .LinkAttributes = LinkAttributeEnum.dxLinkedAllowDepend + _
            LinkAttributeEnum.dxLinkedAllowInsert + LinkAttributeEnum.dxLinkedWith2
            .LinkQuery = "IDBQLIST=<?>"
            .LinkProperty.Name = "IDBQLIST"
            .LinkProperty.Value = "ID"
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "BQLISTVIEW"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "BQLISTVIEW"
            .LinkAttributes = LinkAttributeEnum.dxLinkedAllowDepend + _
            LinkAttributeEnum.dxLinkedAllowInsert + LinkAttributeEnum.dxLinkedWith2
            .LinkQuery = "IDBQLIST=<?>"
            .LinkProperty.Name = "IDBQLIST"
            .LinkProperty.Value = "ID"
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "GRREPORT"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "GRREPORT"
            .LinkAttributes = LinkAttributeEnum.dxLinkedAllowDepend
            .LinkQuery = "IDBQLIST=<?>"
            .LinkProperty.Name = "IDBQLIST"
            .LinkProperty.Value = "ID"
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "BQSTATEMENTROW"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "BQSTATEMENTROW"
            .LinkAttributes = LinkAttributeEnum.dxLinkedAllowDepend
            .LinkQuery = "IDBQLIST=<?>"
            .LinkProperty.Name = "IDBQLIST"
            .LinkProperty.Value = "ID"
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "DEFAULTREPORT"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "GRREPORT"
            ' This is the reverse direction: a single GRREPORT whose ID equals this row's
            ' IDDEFAULTREPORT, rather than children pointing back to ID.
            .LinkAttributes = LinkAttributeEnum.dxLinkedSingle
            .LinkQuery = "ID=<?>"
            .LinkProperty.Name = "ID"
            .LinkProperty.Value = "IDDEFAULTREPORT"
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "BTBOOKING"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.dxLinkedAllowDepend
            .LinkQuery = "IDBQLIST=<?>"
            .LinkProperty.Name = "IDBQLIST"
            .LinkProperty.Value = "ID"
        End With
        loFields.Add(loField)

        loField = loFields.newField()
        With loField
            .Name = "BTBOOKINGROW"
            .FType = SAFDataType.dxSAFObject
            .LinkObject = "BTBOOKINGROW"
            .LinkAttributes = LinkAttributeEnum.dxLinkedAllowDepend
            .LinkQuery = "IDBQLIST=<?>"
            .LinkProperty.Name = "IDBQLIST"
            .LinkProperty.Value = "ID"
        End With
        loFields.Add(loField)

        ' Default query over the whole table. The Query property and filters can narrow it later.
        mData.Query = "SELECT * FROM BQLIST"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "BQList"
        End Get
    End Property

    ''' <summary>
    ''' Init and the plain members that follow, navigation, editing, Count, Requery, Find, GetRows,
    ''' Fields, Order, Filter, Query, BOF, EOF, Bookmark and Tag, forward straight to mData. Record
    ''' state and the cursor therefore live only there.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean _
    Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.saForward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, _
    Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Routed through the Field property so that let-style assignments follow the same dot-path
        ' rules.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            Dim lPos As Integer
            Dim lo As ISAFObject
            ' Non-string object references are assigned directly. A dotted name writes into a
            ' linked object. Any other value goes through let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The row is marked touched before the linked object is changed.
                mData.let_Attributes(ISAFObjectAttributeEnum.dxRowTouch, True)
                ' The name is split at the first dot only. For "DEFAULTREPORT.NAME" the dot is at
                ' position 14, so Left gives "DEFAULTREPORT" and Mid from 15 gives "NAME". Any
                ' further dots stay in the part passed to the linked object's Field.
                lPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                lo = mData.Field(Left(pIndex, lPos - 1))
                lo.Field(Mid(pIndex, lPos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ' Goes through the Attributes property so that saQuery and the reference rules apply here
        ' too.
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' mData is created only on the first assignment, then given this wrapper as Parent and
            ' the connection, and InitFields builds the schema. Assigning a new connection later
            ' replaces only mSAFConnect, so mData keeps the one it was given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Stored and returned only. Nothing else in this class reads it.
            mParent = value
        End Set
    End Property
End Class
