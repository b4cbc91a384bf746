' Wraps an inner SAF object taken from the connection and forwards most ISAFObject members to it,
' adding its own field layout, SortNo ordering and a few attribute answers. SAFConnect must be set
' first, because that setter creates the inner object, makes this class its parent and builds the
' fields and query. Init comes next: it sorts by SortNo and loads. AddNew takes the next sort
' number from the last row, and move or go-to attribute reads go to MoveRecord with the inner
' object and direction packed in a params object. Option Compare Text makes plain string
' comparisons such as the Select Case in Execute case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)> <ProgId("BPDaybookView_NET.BPDaybookView")> <ComDefaultInterface(GetType(ISAFObject))> <ComVisible(True)> Public Class BPDaybookView
    Implements ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect setter; used to create the inner object and every
    ''' params object built here.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object behind nearly every member; it stays Nothing until SAFConnect is first set, so
    ''' any member that touches it fails before then.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid when the inner object reports invalid data, and returned by the
    ''' saoErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Order is set before the inner Init so loaded rows come sorted by SortNo. The result is the
    ''' inner Init result, and the LastRec/FirstRec results are ignored, leaving the cursor on the
    ''' first row.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        mData.Order = "SortNo"
        ISAFObject_Init = mData.Init

        mData.LastRec()
        mData.FirstRec()
    End Function

    ''' <summary>
    ''' Reads SortNo on the last row, which holds the highest value while Order is still SortNo, and
    ''' adds one; if the last row has 7, the new row gets 8. The number is captured before AddNew
    ''' because AddNew moves the cursor to the new row.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim sortno As Integer
        With mData
            .LastRec()
            sortno = CInt(.Field("SortNo")) + 1
            ISAFObject_AddNew = .AddNew
            .Field("SortNo") = sortno
        End With
    End Function

    
    ''' <summary>
    ''' The getter answers some attributes itself and passes every other index to the inner object
    ''' unchanged.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.saoItemTemplate
                    ' Template names ID as clustered and primary key and adds an index entry on
                    ' IDBPDAYBOOK, matching the non-unique index declared for that field in
                    ' InitFields.
                    Dim pParams As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    With pParams
                        .ParamsValue("Clustered") = "ID"
                        .ParamsValue("Primary") = "ID"
                        .ParamsValue("I_BPDaybookView_IDBPDAYBOOK", "Field_1") = "IDBPDAYBOOK"
                    End With
                    Return pParams
                Case ISAFObjectAttributeEnum.saoErrorDescription
                    Return mErrorDescription
                ' Both attributes take the same route; the enum value goes in as Direction so
                ' MoveRecord can tell a relative move from a go-to, and "OB" carries the inner
                ' object the move acts on.
                Case ISAFObjectAttributeEnum.saoMoveRecord, ISAFObjectAttributeEnum.saoGoToRecord
                    Dim pParams As ISAFParams = mSAFConnect.Parent.newISAFParams

                    pParams.ParamsValue("OB") = mData

                    pParams.ParamsValue("Direction") = index

                    Return MoveRow(pParams)

                ' Unbound, Columns and Controls are fixed answers here and never reach the inner
                ' object.
                Case ISAFObjectAttributeEnum.saoUnbound
                    Return True

                Case ISAFObjectAttributeEnum.saoColumns
                    Return False

                Case ISAFObjectAttributeEnum.saoControls
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned with reference semantics through
            ' Attributes; strings and value types go through let_Attributes.
            If IsReference(value) And Not TypeOf value Is String Then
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
    ''' Passes the params object as received to MoveRecord and returns its result; Execute and the
    ''' move attributes both come through here.
    ''' </summary>
    Function MoveRow(ByRef pParams As ISAFParams) As Object
        MoveRow = MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' If no params object is passed, a new one is made, and a nonzero pID is stored under
    ''' "ID"/"1". With pID 42 the entry holds 42; with 0 nothing is added. "MoveRow" is matched
    ''' case-insensitively, and every other name goes to the inner Execute.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams

            If pID Then params.ParamsValue("ID", "1") = pID
        End If
        Select Case name
            Case "MoveRow"
                Return MoveRow(params)

            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Clears the inner field list and rebuilds it in a fixed order, then sets the query. It runs
    ''' only when SAFConnect creates the inner object, so the layout is defined once per instance.
    ''' </summary>
    Private Sub InitFields()
        Dim Fields As ISAFFields = mData.Fields
        With Fields
            .Clear()

            ' Hidden auto-increment key with a unique index; the item template names it as primary
            ' and clustered.
            Dim myField As ISAFField = Fields.newField()
            With myField
                .Name = "ID"
                .FType = SAFDataType.sdtLongInt
                .Attributes(ISAFFieldAttributeEnum.safAutoIncrement) = True
                .Attributes(ISAFFieldAttributeEnum.safHidden) = True
                .IndexType = IndexTypeEnum.UniqueIndex
            End With
            Fields.Add(myField)

            myField = Fields.newField()
            With myField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.sdtInt
                .Attributes(ISAFFieldAttributeEnum.safHidden) = True
            End With
            Fields.Add(myField)

            ' Sort position read by Init's ordering and AddNew's increment; marked not indexed.
            myField = Fields.newField()
            With myField
                .Name = "SORTNO"
                .FType = SAFDataType.sdtLongInt
                .Attributes(ISAFFieldAttributeEnum.safNotIndex) = True
            End With
            Fields.Add(myField)

            myField = Fields.newField()
            With myField
                .Name = "SAFINDEX"
                .FType = SAFDataType.sdtString
                .Size = 20
                .Attributes(ISAFFieldAttributeEnum.safHidden) = True
            End With
            Fields.Add(myField)

            myField = Fields.newField()
            With myField
                .Name = "ISGROUPING"
                .FType = SAFDataType.sdtBoolean
                .Attributes(ISAFFieldAttributeEnum.safNotIndex) = True
            End With
            Fields.Add(myField)

            myField = Fields.newField()
            With myField
                .Name = "FIELD"
                .FType = SAFDataType.sdtString
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.safNullsAllowed) = True
                .Attributes(ISAFFieldAttributeEnum.safNotIndex) = True
            End With
            Fields.Add(myField)


            ' Hidden foreign key with a non-unique index; its value feeds the BPDAYBOOK link
            ' below.
            myField = Fields.newField()
            With myField
                .Name = "IDBPDAYBOOK"
                .FType = SAFDataType.sdtLongInt
                .Attributes(ISAFFieldAttributeEnum.safHidden) = True
                .Attributes(ISAFFieldAttributeEnum.safForeignKey) = True
                .IndexType = IndexTypeEnum.NonUniqueIndex
            End With
            Fields.Add(myField)

            ' Reference field resolved by querying BPDAYBOOK with ID=<?>, where the link property
            ' ID takes its value from IDBPDAYBOOK and the link is updated through the linked
            ' object.
            myField = Fields.newField()
            With myField
                .Name = "BPDAYBOOK"
                .FType = SAFDataType.sdtReference
                .LinkObject = "BPDAYBOOK"
                .LinkAttributes = LinkAttributeEnum.sdaUpdateByLink
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBPDAYBOOK"
                End With
            End With
            Fields.Add(myField)
        End With

        ' The query is set after the fields so the inner object reads the view with the layout
        ' above.
        mData.Query = "SELECT * FROM BPDAYBOOKVIEW"
    End Sub
    
    ''' <summary>
    ''' Fixed type name, independent of the inner object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "BPDaybookView"
        End Get
    End Property

    ''' <summary>
    ''' Update, CancelUpdate, Delete and the navigation, count and search members below forward to
    ''' the inner object and return its result unchanged.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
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
    ''' Routes the let form into the Field setter so both assignment paths share the same
    ''' dotted-name and reference handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get

            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)

            ' Non-string object references are assigned directly to the inner field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.saoMultipleLinkFields, True)

                Dim lPosition As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim tempOb As ISAFObject

                tempOb = mData.Field(Left(pIndex, lPosition - 1))

                tempOb.Field(Mid(pIndex, lPosition + 1)) = value
            Else
                ' Plain values without a dot go through let_Field on the inner object.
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

    ''' <summary>
    ''' When the inner object is invalid, its error description is copied to mErrorDescription for
    ''' the saoErrorDescription attribute and False is returned; otherwise the result is True
    ''' whether or not the cursor is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saoErrorDescription)
                Return False
            End If

            If mData.EOF Then Return True
            Return ISAFObject_IsValid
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
    ''' Routes the let form into the Attributes setter so reference and value handling stays in one
    ''' place.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates the inner object, sets this class as its parent so the inner
    ''' object can reach the wrapper, passes the connection, then builds the fields. Later
    ''' assignments only replace the connection held here, and the inner object keeps the one it was
    ''' given.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value

            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()

                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                Me.InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept only in this class and never passed to the inner object, whose parent is this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
        Get
            ISAFObject_Parent = mParent
        End Get
    End Property

End Class
