' A COM-visible ledger-view record object that wraps an inner generic ISAFObject (mData) and
' forwards most interface calls to it. Setting SAFConnect creates the inner object once and gives
' it its field layout and base query through InitFields, so SAFConnect must be assigned before
' Init or any other member runs. On top of the forwarding it keeps rows ordered by SortNo, numbers
' new rows after the last one, sends row moves to SAFServFunctions.MoveRecord, writes dotted field
' names through to the linked object, and saves validation errors for the SAFErrDescription
' attribute.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("BPGLedgerView_NET.BPGLedgerView")>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Public Class BPGLedgerView
    Implements ISAFObject

    ''' <summary>
    ''' Connection passed in through the SAFConnect setter; Attributes and Execute also use its
    ''' Parent to build new parameter sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records and does the real work; it stays Nothing until
    ''' SAFConnect is first set.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last error copied by IsValid and is returned for the SAFErrDescription attribute;
    ''' it starts empty and is never cleared here.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Order is set before the inner Init so the rows come back sorted by SortNo, which AddNew
    ''' depends on; the cursor ends on the first record, and Init's own result is returned whatever
    ''' the moves return.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        mData.Order = "SortNo"
        Dim ret As Boolean
        ret = mData.Init
        mData.LastRec()
        mData.FirstRec()
        Return ret
    End Function

    ''' <summary>
    ''' Reads SortNo from the last row before calling AddNew, because after AddNew the current row
    ''' is the new one; with the SortNo order set in Init, a last SortNo of 7 gives the new row 8.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        With mData
            Dim lastSortNo As Integer
            .LastRec()
            lastSortNo = CInt(.Field("SortNo")) + 1
            ISAFObject_AddNew = .AddNew
            ' SortNo is written whatever AddNew returned.
            .Field("SortNo") = lastSortNo
        End With
    End Function

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim retParams As ISAFParams
            Select Case index
                ' Describes the keys: ID is both the clustered and the primary key, and index
                ' I_BPGLedgerView_IDBPGLEDGER covers IDBPGLEDGER as its first field.
                Case ISAFObjectAttributeEnum.iclustered
                    retParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(retParams, "Clustered") = "ID"
                    ParamsValue(retParams, "Primary") = "ID"
                    ParamsValue(retParams, "I_BPGLedgerView_IDBPGLEDGER", "Field_1") = "IDBPGLEDGER"
                    Return retParams
                Case ISAFObjectAttributeEnum.SAFErrDescription
                    ISAFObject_Attributes = mErrorDescription
                ' Both row-action IDs are handled by MoveRow, with the inner object under "OB" and
                ' the requested attribute itself under "Direction".
                Case ISAFObjectAttributeEnum.SAFRowActionConnectId, ISAFObjectAttributeEnum.SAFInsertActionConnectID
                    retParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(retParams, "OB") = mData
                    ParamsValue(retParams, "Direction") = index
                    ISAFObject_Attributes = MoveRow(retParams)
                Case ISAFObjectAttributeEnum.SAFSupportDeepQueries
                    ISAFObject_Attributes = True
                Case ISAFObjectAttributeEnum.SAFMulti
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.SAFReadOnly
                    ISAFObject_Attributes = False
                ' Every attribute not handled above comes from the inner object.
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings are assigned by reference, while strings and plain
            ' values go through let_Attributes.
            If IsReference(Value) And Not TypeOf Value Is String Then
                If IsReference(Value) Then
                    mData.Attributes(index) = Value
                Else
                    mData.let_Attributes(index, Value)
                End If
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Public so that Execute and the row-action attributes share one path into
    ''' SAFServFunctions.MoveRecord; pParams is passed ByRef and unchanged.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As ISAFParams) As Object
        Return SAFServFunctions.MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' When no parameter set is given, a new one is built and, for a nonzero pID, the ID is stored
    ''' under "ID"/"1". Because params is ByRef, the caller gets that new set back.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal Name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If Not pID = 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' Option Compare Text makes this match case-insensitive, so "moverow" also reaches
        ' MoveRow.
        Select Case Name
            Case "MoveRow"
                Return MoveRow(params)
        End Select
        ' Other commands go to the inner object with pID 0, since any ID is already in params.
        Return mData.Execute(Name, params, 0)
    End Function

    ''' <summary>
    ''' Clears the inner field list and rebuilds it, and the order of the Add calls sets the field
    ''' order. Called once, from the SAFConnect setter, right after the inner object is created.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim newField As ISAFField
            newField = .newField
            With newField
                .Name = "ID"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
                .IndexType = IndexTypeEnum.Ascending
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtSmallint
                .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "SORTNO"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.SAFLocked) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "SAFINDEX"
                .FType = SAFDataType.sdtString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "ISGROUPING"
                .FType = SAFDataType.sdtBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFLocked) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "FIELD"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFLocked) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "IDBPGLEDGER"
                .FType = SAFDataType.sdtInteger
                .Attributes(ISAFFieldAttributeEnum.SAFMandatory) = True
                .Attributes(ISAFFieldAttributeEnum.SAFForeignKey) = True
                .IndexType = IndexTypeEnum.Clustered
            End With
            .Add(newField)

            ' Link field with no column of its own: the linked BPGLEDGER record is found with the
            ' query "ID=<?>", and LinkProperty pairs the link's ID with this row's IDBPGLEDGER
            ' value. LinkAttributes adds the cache and can-delete flags together.
            newField = .newField
            With newField
                .Name = "BPGLEDGER"
                .FType = SAFDataType.sdtLink
                .LinkObject = "BPGLEDGER"
                .LinkAttributes = LinkAttributeEnum.cCacheLink + LinkAttributeEnum.cCanDelete
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBPGLEDGER"
                End With
            End With
            .Add(newField)

            ' Base query for the record set; Order, Filter and Requery later act on this query.
            mData.Query = "SELECT * FROM BPGLEDGERVIEW"
        End With
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "BPGLedgerView"
        End Get
    End Property

    ''' <summary>
    ''' Update, CancelUpdate, Delete, navigation, Count, Requery, Find and the other members below
    ''' forward straight to the inner object and return its result unchanged.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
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

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sffdFIRST_OCCURENCE) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' Sends value assignments through the Field setter so dotted names are handled there too.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string objects are stored by reference. A name with a dot is split at its first
            ' dot: for "BPGLEDGER.Code" the dot is at 10, so Left gives "BPGLEDGER" and Mid gives
            ' "Code".
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' The inner object is locked before the linked object is changed. The part before
                ' the dot must name a field that returns an ISAFObject, such as the BPGLEDGER
                ' link.
                mData.let_Attributes(ISAFObjectAttributeEnum.Locked, True)
                Dim cPOS As Integer
                cPOS = InStr(1, pIndex, ".")
                Dim obj As ISAFObject
                obj = mData.Field(Left(pIndex, cPOS - 1))
                ' Any further dots stay in the name that is handed to the linked object's own
                ' Field.
                obj.Field(Mid(pIndex, cPOS + 1)) = Value
            Else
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

    ''' <summary>
    ''' When the inner object is invalid, its error text is copied into mErrorDescription so it can
    ''' be read later through Attributes(SAFErrDescription).
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrDescription)
                Return False
            Else
                If mData.EOF Then Return True
                Return ISAFObject_IsValid
            End If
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

    ''' <summary>
    ''' Routes value assignments through the Attributes setter so the same object and value rules
    ''' apply.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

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
            ' The connection is always stored, but the inner object is created and set up only the
            ' first time. Later assignments do not pass the new connection on to mData.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object is given this wrapper as its parent, not the caller's parent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only in this wrapper and never passed to the inner object.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
