' Defines a COM-visible budget-row business object that implements ISAFObject by forwarding nearly
' every member to an inner ISAFObject obtained from the connection. Assigning SAFConnect must come
' first: on the first assignment it creates the inner object, makes this wrapper its parent and
' calls InitFields, which declares the columns, the link fields to the budget and statement-row
' objects, and the base SELECT query. Init then sets the sort order and loads data, after which
' navigation, editing, querying and bookmarks pass straight through. The wrapper adds its own
' behaviour in a few places: it deletes dependent BPBudgetRow rows before a record delete, routes
' dotted field names into linked objects, supplies index definitions and export targets, reports
' the row as neither updatable nor insertable, and keeps the last validation error text.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFParser
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients reach this
''' class only through ISAFObject, so every implemented member can stay Private.
''' </summary>
<ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("BQBudgetRow_NET.BQBudgetRow")> _
<ComVisible(True)> _
Public Class BQBudgetRow
    Implements ISAFObject
    ''' <summary>
    ''' Connection set through the SAFConnect property, and used directly for raw SQL and for
    ''' creating parameter objects.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the field definitions, query and cursor, and does the real work for
    ''' every forwarded member. It stays Nothing until SAFConnect is first assigned, so any earlier
    ''' call that touches it fails.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent reported to callers. It is stored only here and is never passed to mData, whose
    ''' parent is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Text of the last failed IsValid check, returned through the oaIsValidText attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Returns only the result of mData.Init, after setting the order to SortNo. LastRec and
    ''' FirstRec run whatever that result is, and their own results are discarded.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init

        mData.Order = "SortNo"

        ISAFObject_Init = mData.Init
        ' Moving to the last record and then back to the first leaves the cursor on the first row
        ' in SortNo order.
        mData.LastRec()
        mData.FirstRec()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' Dependent BPBudgetRow rows go first, keyed by the ID of the current record, so the
        ' caller must position the cursor on the target row. If mData.Delete then returns False,
        ' nothing here restores those rows.
        mSAFConnect.ExecuteSQL("DELETE FROM BPBudgetRow WHERE IDBQBudgetRow = " & CStr(mData.Field("ID")), SQLExecuteEnum.execNonQuery)
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' params is ByRef, so when the caller passes Nothing it gets back the parameter object created
    ''' here.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then
                ' pID is written under the path ID/1; for example pID 42 gives that entry the
                ' value 42. A pID of 0 writes nothing, and pID is ignored when the caller supplies
                ' params. The inner Execute always receives 0, because the ID travels in params.
                SAFServFunctions.ParamsValue(params, New String(1) {"ID", "1"}) = pID
            End If
        End If

        ISAFObject_Execute = mData.Execute(name, params, 0)

    End Function

    ''' <summary>
    ''' Clears the inner field list and rebuilds it, then sets the base query. Only the SAFConnect
    ''' setter calls it, once per instance, when the inner object is created.
    ''' </summary>
    Private Sub InitFields()
        Dim field As ISAFField
        Dim fields As ISAFFields = mData.Fields

        fields.Clear()

        ' Primary key: a non-null Int32 flagged as DB-generated, with IndexType 2. The two foreign
        ' keys below use 1. It is the Clustered and Primary column listed in oaIndexDefinitions.
        field = fields.newField
        With field
            .Name = "ID"
            .FType = SAFDataType.ftInt32
            .Attributes(ISAFFieldAttributeEnum.faDBFunction) = True
            .Attributes(ISAFFieldAttributeEnum.faNotNull) = True
            .IndexType = 2
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.ftInt16
            .Attributes(ISAFFieldAttributeEnum.faNotNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "SORTNO"
            .FType = SAFDataType.ftInt32
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        ' Twenty-four nullable float columns follow in pairs, BnAMOUNTREF then BnAMOUNT. They are
        ' added for n from 9 down to 1 and then from 12 down to 10, so the fields are added in
        ' that sequence rather than 1 to 12.
        field = fields.newField()
        With field
            .Name = "B9AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B9AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B8AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B8AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B7AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B7AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B6AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B6AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B5AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)


        field = fields.newField()
        With field
            .Name = "B5AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B4AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B4AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B3AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B3AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B2AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B2AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B1AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B1AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B12AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B12AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "B11AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B11AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B10AMOUNTREF"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        field = fields.newField()
        With field
            .Name = "B10AMOUNT"
            .FType = SAFDataType.ftFloat
            .Attributes(ISAFFieldAttributeEnum.faCanBeNull) = True
        End With
        fields.Add(field)

        ' Foreign key to the budget. It is non-null, indexed with IndexType 1, and matches the
        ' I_BQBudgetRow_IDBQBUDGET entry in oaIndexDefinitions.
        field = fields.newField()
        With field
            .Name = "IDBQBUDGET"
            .FType = SAFDataType.ftInt32
            .Attributes(ISAFFieldAttributeEnum.faNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.faIndexed) = True
            .IndexType = 1
        End With
        fields.Add(field)

        ' Foreign key to the statement row, declared the same way and matching
        ' I_BQBudgetRow_IDBQSTATEMENTROW.
        field = fields.newField()
        With field
            .Name = "IDBQSTATEMENTROW"
            .FType = SAFDataType.ftInt32
            .Attributes(ISAFFieldAttributeEnum.faNotNull) = True
            .Attributes(ISAFFieldAttributeEnum.faIndexed) = True
            .IndexType = 1
        End With
        fields.Add(field)

        ' Object-valued link field of type BQBUDGET. LinkProperty pairs the linked object's ID
        ' with this row's IDBQBUDGET column, and LinkQuery ID=<?> selects the linked record by
        ' that value, so a row with IDBQBUDGET 7 links to the budget whose ID is 7.
        field = fields.newField()
        With field
            .Name = "BQBUDGET"
            .FType = SAFDataType.ftSAFObject
            .LinkObject = "BQBUDGET"
            .LinkAttributes = LinkAttributeEnum.laFieldSameValue
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQBUDGET"
            End With
        End With
        fields.Add(field)

        ' Same link pattern for the statement row, driven by IDBQSTATEMENTROW.
        field = fields.newField
        With field
            .Name = "BQSTATEMENTROW"
            .FType = SAFDataType.ftSAFObject
            .LinkObject = "BQSTATEMENTROW"
            .LinkAttributes = LinkAttributeEnum.laFieldSameValue
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQSTATEMENTROW"
            End With
        End With
        fields.Add(field)

        ' Base query of the inner object. A later assignment to the Query property replaces it.
        mData.Query = "SELECT * FROM BQBUDGETROW"

    End Sub
    ''' <summary>
    ''' Constant type name, independent of the inner object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "BQBudgetRow"
        End Get
    End Property

    ''' <summary>
    ''' AddNew, Update and CancelUpdate forward unchanged. oaUpdatable and oaInsertable still report
    ''' False, so any caller that checks those attributes treats the row as read-only.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    ''' <summary>
    ''' Offset and optional start position pass through untouched, and the move is resolved by the
    ''' inner object.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    ''' <summary>
    ''' FirstRec, LastRec, PrevRec and NextRec each forward directly and return the inner object's
    ''' success flag.
    ''' </summary>
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' Defaults match the interface: member query on, deep and local off. The inner object receives
    ''' them as given.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' When direction is omitted it arrives as the enum's zero value and is passed on as such.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional direction As SAFFindDirectionEnum = Nothing) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The default of -1 rows and the Nothing start and field list are passed through for the inner
    ''' object to interpret.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows

        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns the inner object's field collection, which InitFields populated.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property


    ''' <summary>
    ''' Routes through the interface's own Field setter, so let_Field callers get the same object
    ''' and dotted-name handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        CType(Me, ISAFObject).Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object values are assigned as references. Strings and value types take
            ' the let_Field or dotted-name path below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' For a dotted name such as BQBUDGET.Name, i is 9, so Left gives BQBUDGET and
                    ' Mid gives Name. The value is written into the linked object held in that
                    ' field. Only the first dot splits the name, and any further dots go to the
                    ' linked object's own Field setter. The synchronize attribute is switched on
                    ' first and is not switched off afterwards. If the named field holds no
                    ' object, item is Nothing and the write throws.
                    mData.let_Attributes(ISAFObjectAttributeEnum.oaSynchronizeFieldValues, True)
                    Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim item As ISAFObject = mData.Field(Left(pIndex, i - 1))
                    item.Field(Mid(pIndex, i + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If

        End Set
    End Property
    ''' <summary>
    ''' Order, Filter and Query read and write the inner object's values directly.
    ''' </summary>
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

    ''' <summary>
    ''' BOF and EOF report the inner cursor state.
    ''' </summary>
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

    ''' <summary>
    ''' On failure, the inner object's validation text is copied into mErrorDescription. That text
    ''' is not cleared on success, so oaIsValidText keeps the last failure.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ISAFObject_IsValid = mData.IsValid
            If Not ISAFObject_IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.oaIsValidText)
                Return False
            End If

            ' Both remaining paths return True: the EOF branch explicitly, and the fall-through
            ' because the property variable already holds the True from mData.IsValid.
            If mData.EOF Then
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' Bookmark reads and writes pass the inner object's value as an opaque Object.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark() = value
        End Set
    End Property


    ''' <summary>
    ''' Routes through the interface's Attributes setter so both entry points share its reference
    ''' and value split.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        CType(Me, ISAFObject).Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' A few attributes are answered here, and every other index is forwarded to the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.oaIndexDefinitions
                    ' Builds a new parameter set on every read. ID is both clustered and primary
                    ' key, and each named index lists a single column under Field_1.
                    Dim indexDefinitions As ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(indexDefinitions, New String(0) {"Clustered"}) = "ID"
                    SAFServFunctions.ParamsValue(indexDefinitions, New String(0) {"Primary"}) = "ID"
                    SAFServFunctions.ParamsValue(indexDefinitions, New String(1) {"I_BQBudgetRow_IDBQBUDGET", "Field_1"}) = "IDBQBUDGET"
                    SAFServFunctions.ParamsValue(indexDefinitions, New String(1) {"I_BQBudgetRow_IDBQSTATEMENTROW", "Field_1"}) = "IDBQSTATEMENTROW"
                    ISAFObject_Attributes = indexDefinitions
                Case ISAFObjectAttributeEnum.oaExportTargets
                    ' One export target as a 1x3 array: the BPBudgetRow table, its IDBQBUDGETROW
                    ' column and a False flag. It is the same table whose rows Delete removes.
                    Dim t(0, 2) As Object
                    t(0, 0) = "BPBudgetRow"
                    t(0, 1) = "IDBQBUDGETROW"
                    t(0, 2) = False
                    ISAFObject_Attributes = t
                ' Returns the text stored by IsValid rather than asking the inner object.
                Case ISAFObjectAttributeEnum.oaIsValidText
                    ISAFObject_Attributes = mErrorDescription
                ' Updatable and insertable are always False, whatever the inner object reports.
                Case ISAFObjectAttributeEnum.oaUpdatable
                    Return False
                Case ISAFObjectAttributeEnum.oaInsertable
                    Return False
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string references use property assignment, and
            ' everything else goes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Tag passes through to the inner object.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag() = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates the inner object. Later assignments replace mSAFConnect
    ''' here, but the inner object keeps the connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The wrapper, not mParent, becomes the inner object's parent, and the connection
                ' is set before InitFields defines the fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Me.InitFields()
            End If

        End Set
    End Property
    ''' <summary>
    ''' Stores the parent locally and does not forward it to mData.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
