' Exposes a COM-visible ISAFObject that passes nearly all record work to an inner ISAFObject held
' in mData and adds a few rules of its own on top. The first assignment to SAFConnect creates that
' inner object from the connection, sets its Parent to this wrapper and defines its columns and
' query. SAFConnect must therefore be set before Init or any other member that uses mData. Init
' sorts by SortNo, AddNew numbers new rows after the current last one, and Attributes answers some
' attributes itself while forwarding the rest. Option Compare Text makes string comparisons such
' as the Select Case in Execute case-insensitive.
Option Compare Text

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("BQListView_NET.BQListView")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class BQListView
    Implements SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Set only through the SAFConnect property; its Parent supplies the fresh ISAFParams objects
    ''' built in Attributes and Execute.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Created on the first SAFConnect assignment; every delegating member dereferences it, so
    ''' calls made before then fail with a null reference.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner object reports itself invalid and returned for
    ''' SAFAttributeLastErrorDescription; it starts empty and nothing here resets it.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' The order is set before Init so the inner object loads rows sorted by SortNo, which
        ' AddNew relies on to find the highest sort number on the last row.
        mData.Order = "SortNo"
        ISAFObject_Init = mData.Init()
        ' These moves leave the cursor on the first row; their results are ignored, so Init
        ' returns only the inner Init result.
        mData.LastRec()
        mData.FirstRec()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        With mData
            ' Under SortNo order the last row holds the largest sort number, e.g. a last SortNo of
            ' 7 gives the new row 8; it is read before AddNew because afterwards the cursor sits
            ' on the new blank row.
            .LastRec()
            Dim sortNo As Integer = CInt(.Field("SortNo")) + 1
            ISAFObject_AddNew = .AddNew()
            ' Written after AddNew so it lands on the new row; the AddNew result is returned
            ' whatever this assignment does.
            .Field("SortNo") = sortNo
        End With
    End Function

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim params As SAFParamsTypeLib.ISAFParams
            Select Case index
                ' Describes keys matching InitFields: ID is both clustered and primary, and an
                ' index named I_BQListView_IDBQLIST covers IDBQLIST.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeDefaultLinkDefinition_
                    params = mSAFConnect.Parent.newISAFParams()
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_BQListView_IDBQLIST", "Field_1") = "IDBQLIST"
                    Return params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeLastErrorDescription
                    Return mErrorDescription
                ' Both directions share one path: the inner object and the requested enum value go
                ' into params, and MoveRow passes them on to MoveRecord.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeCurrentRowNext, _
                        SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeCurrentRowPrev
                    params = mSAFConnect.Parent.newISAFParams()
                    ServFunctions.SAFServFunctions.ParamsValue(params, "OB") = mData
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Direction") = index
                    Return MoveRow(params)
                ' These three answers are fixed here and never consult the inner object.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeAllowNotification
                    Return True
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeAllowDelete
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeAllowUpdate
                    Return False
                Case Else
                    ' Every attribute not listed above is read from the inner object.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Non-string object references are stored through the Attributes property, while
            ' strings and value types go through let_Attributes, keeping COM's distinction between
            ' setting a reference and letting a value.
            If IsReference(value) And Not TypeOf (value) Is String Then
                If IsReference(value) Then
                    mData.Attributes(index) = value
                Else
                    mData.let_Attributes(index, value)
                End If
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shared by the row-move attributes and Execute("MoveRow"); the actual move is done by
    ''' MoveRecord using the params it is given.
    ''' </summary>
    Public Function MoveRow(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        MoveRow = ServFunctions.SAFServFunctions.MoveRecord(Params)
    End Function

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object _
            Implements SAFTypeLibNET.ISAFObject.Execute
        ' Without params a fresh set is built; a non-zero pID converts to True and is stored under
        ' "ID" with the extra key "1", e.g. pID 5 stores 5, while pID 0 leaves the params empty.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID Then
                ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Only "MoveRow", matched without regard to case, is handled here; any other name goes to
        ' the inner Execute with the params, including any set built above.
        Select Case name
            Case "MoveRow"
                Return MoveRow(params)
        End Select
        Return mData.Execute(name, params)
    End Function


    ''' <summary>
    ''' Clears the inner field list and defines eight columns in order, each built with newField,
    ''' configured, then added; it runs only from the SAFConnect setter when the inner object is
    ''' first created.
    ''' </summary>
    Private Sub InitFields()
        Dim lFields As SAFTypeLibNET.ISAFFields
        Dim lField As SAFTypeLibNET.ISAFField
        lFields = mData.Fields
        lFields.Clear()
        lField = lFields.newField
        With lField
            ' ID is the clustered, unique key named as Clustered and Primary in the default link
            ' definition.
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFTypeLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeClusteredIndex) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributePrimaryKeyAll) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.index_Unique
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            ' SYS_FLAGS, ID, SAFINDEX and IDBQLIST carry the PrimaryKeyAll attribute.
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.SAFTypeInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributePrimaryKeyAll) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            ' SORTNO is the column Init orders by and AddNew increments.
            .Name = "SORTNO"
            .FType = SAFTypeLibNET.SAFDataType.SAFTypeLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        lFields.Add(lField)


        lField = lFields.newField
        With lField
            .Name = "SAFINDEX"
            .FType = SAFTypeLibNET.SAFDataType.SAFTypeChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeOB) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributePrimaryKeyAll) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "ISGROUPING"
            .FType = SAFTypeLibNET.SAFDataType.SAFTypeBit
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "FIELD"
            .FType = SAFTypeLibNET.SAFDataType.SAFTypeChar
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeOB) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeSystem) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            ' IDBQLIST has a non-unique index and supplies the key value the BQLIST link below
            ' resolves through.
            .Name = "IDBQLIST"
            .FType = SAFTypeLibNET.SAFDataType.SAFTypeLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributePrimaryKeyAll) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFFieldAttributeFIELD) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.index_NonUnique
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            ' BQLIST is an object-valued field linked to a BQLIST object with LinkQuery "ID=<?>",
            ' whose link property takes the name ID and the value IDBQLIST, and it carries the
            ' SAFLinkSave attribute.
            .Name = "BQLIST"
            .FType = SAFTypeLibNET.SAFDataType.SAFTypeObject
            .LinkObject = "BQLIST"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLinkSave
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQLIST"
            End With
        End With
        lFields.Add(lField)

        ' The query is assigned only after all fields are defined.
        mData.Query = "SELECT * FROM BQLISTVIEW"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Fixed type name, independent of the inner object.
            ISAFObject_SAFType = "BQListView"
        End Get
    End Property
    ''' <summary>
    ''' Update, CancelUpdate, Delete and the navigation members below forward straight to the inner
    ''' object and return its result unchanged.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Requery passes all three flags through exactly as received.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindDirectionNext) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routed through the Field setter so dotted names get the same handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string references are assigned directly, even when the name contains a dot; only
            ' value types and strings reach the dotted-name path below.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name is split at its first dot: the left part names an object-valued
                ' field and the rest is assigned on that object, e.g. "A.B.C" sets "B.C" on the
                ' object held in field A.
                If InStr(1, pIndex, ".") > 0 Then
                    ' SAFAttributeDotReference is switched on for the inner object before the
                    ' nested assignment is made.
                    mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeDotReference, True)
                    Dim posi As Integer = InStr(1, pIndex, ".")
                    ' The field named before the dot must hold an ISAFObject; otherwise the
                    ' conversion or the following Field call fails.
                    Dim ob As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, posi - 1))
                    ob.Field(Mid(pIndex, posi + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' When the inner object is invalid, its last error description is copied here so the
            ' LastErrorDescription attribute can report it.
            Dim ret As Boolean = mData.IsValid
            If Not ret Then
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFAttributeLastErrorDescription)
                Return False
            End If
            ' Otherwise the result is True, whether or not the cursor is at EOF.
            If mData.EOF Then
                Return True
            End If
            Return ret
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Routed through the Attributes setter so the reference-versus-value split applies.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Tag() As System.Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As System.Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            ' Every assignment replaces the stored connection, but only the first creates the
            ' inner object; later ones leave it with the connection it was first given.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object's Parent is this wrapper, not mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            ' Stored and returned only; the value is not passed on to the inner object.
            mParent = value
        End Set
    End Property
End Class
