' Exposes the BPSTATEMENTROW table to COM clients as an ISAFObject by forwarding nearly every
' member to an inner ISAFObject, mData, that the connection supplies. SAFConnect must be assigned
' first: that setter creates mData, makes this object its parent, hands it the connection and
' builds the field schema and query, so members that touch mData or mSAFConnect before then fail
' on a null reference. The wrapper answers a few attributes itself, sends dotted field names into
' linked child objects, and keeps the last validation error for the ErrorDescription attribute.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterfaceType.None with ComDefaultInterface makes ISAFObject the only interface COM clients
''' see, and the ProgId is the name they use to create the class.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject)), ProgId("BPStatementRow_NET.BPStatementRow"), ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Public Class BPStatementRow
    Implements ISAFObject

    ''' <summary>
    ''' Besides being returned by the SAFConnect property, this connection's Parent makes the new
    ''' parameter sets used by Execute and the IOClusteredKey attribute.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Holds fields, query and current record; it is created once, on the first SAFConnect
    ''' assignment, and never replaced.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Set only when IsValid finds an invalid row, and not cleared when a later check passes.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' With no params a new set is made and passed back through ByRef; a nonzero pID is stored
    ''' under the path "ID","1", so Execute("X", , 42) forwards a set holding 42 there. The Select
    ''' has no cases, so every name reaches mData.Execute unchanged.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
If params Is Nothing Then
  params = mSAFConnect.Parent.newISAFParams
  If pID <> 0 Then
    ParamsValue(params, New String() {"ID", "1"}) = pID
  End If
End If
  Select Case name



  End Select
  Execute = mData.Execute(name, params)
End Function

  ''' <summary>
  ''' Clears the fields before adding them, so the schema holds exactly these eight: five columns,
  ''' then three link objects built from them. It is called only from the SAFConnect setter, when
  ''' mData has just been created.
  ''' </summary>
  Private Sub InitFields()
    Dim fs As ISAFFields
    Dim auxf As ISAFField
    fs = mData.Fields
    fs.Clear()

      ' The clustered index on ID matches the "Clustered" and "Primary" entries that the
      ' IOClusteredKey attribute reports.
      auxf = fs.newField
      With auxf
      .Name = "ID"
      .FType = SAFDataType.sdtLong
      .Attributes(ISAFFieldAttributeEnum.sysnMandatory) = True
      .Attributes(ISAFFieldAttributeEnum.sysnNoInsert) = True
      .IndexType = IndexTypeEnum.sintClusteredIndex
      End With
      fs.Add(auxf)

      auxf = fs.newField
      With auxf
      .Name = "SYS_FLAGS"
      .FType = SAFDataType.sdtText
      .Attributes(ISAFFieldAttributeEnum.sysnNoInsert) = True
      End With
      fs.Add(auxf)

      auxf = fs.newField
      With auxf
      ' The three foreign key columns are barred from both insert and update, unlike ID and
      ' SYS_FLAGS, which are barred only from insert.
      .Name = "IDSAFUSER"
      .FType = SAFDataType.sdtLong
      .Attributes(ISAFFieldAttributeEnum.sysnNoInsert) = True
      .Attributes(ISAFFieldAttributeEnum.sysnNoUpdate) = True
      End With
      fs.Add(auxf)

      auxf = fs.newField
      With auxf
      .Name = "IDBBOOKINGROW"
      .FType = SAFDataType.sdtLong
      .Attributes(ISAFFieldAttributeEnum.sysnNoInsert) = True
      .Attributes(ISAFFieldAttributeEnum.sysnNoUpdate) = True
      End With
      fs.Add(auxf)

      auxf = fs.newField
      With auxf
      .Name = "IDBPSTATMAMOUNT"
      .FType = SAFDataType.sdtLong
      .Attributes(ISAFFieldAttributeEnum.sysnNoInsert) = True
      .Attributes(ISAFFieldAttributeEnum.sysnNoUpdate) = True
      ' The key layout in the IOClusteredKey attribute reports this index as
      ' I_BPStatementRow_IDBPSTATMAMOUNT.
      .IndexType = IndexTypeEnum.sintUniqueIndex
      End With
      fs.Add(auxf)

      auxf = fs.newField
      With auxf
      .Name = "SAFUSER"
      .FType = SAFDataType.sdtObject
      .LinkObject = "SAFUSER"
      ' The LinkProperty below pairs the linked object's ID with this row's IDSAFUSER column, the
      ' same pattern the next two links follow.
      .LinkAttributes = LinkAttributeEnum.sysnLinkOut
      .LinkQuery = "ID=<?>"
      With .LinkProperty
      .Name = "ID"
      .Value = "IDSAFUSER"
      End With
      End With
      fs.Add(auxf)

      auxf = fs.newField
      With auxf
      .Name = "BBOOKINGROW"
      .FType = SAFDataType.sdtObject
      .LinkObject = "BBOOKINGROW"
      .LinkAttributes = LinkAttributeEnum.sysnLinkOut
      .LinkQuery = "ID=<?>"
      With .LinkProperty
      .Name = "ID"
      .Value = "IDBBOOKINGROW"
      End With
      End With
      fs.Add(auxf)

      auxf = fs.newField
      With auxf
      .Name = "BPSTATMAMOUNT"
      .FType = SAFDataType.sdtObject
      .LinkObject = "BPSTATMAMOUNT"
      .LinkAttributes = LinkAttributeEnum.sysnLinkOut
      .LinkQuery = "ID=<?>"
      With .LinkProperty
      .Name = "ID"
      .Value = "IDBPSTATMAMOUNT"
      End With
      End With
      fs.Add(auxf)

    ' Reads every column of the table; clients can replace it through the Query property.
    mData.Query = "SELECT * FROM BPSTATEMENTROW"
  End Sub

  Private ReadOnly Property SAFType$() Implements ISAFObject.SAFType
    Get
      SAFType = "BPStatementRow"
    End Get
  End Property

  ''' <summary>
  ''' This member and the record members down to Fields return mData's result unchanged.
  ''' </summary>
  Private Function Init() As Boolean Implements ISAFObject.Init
    Init = mData.Init
  End Function

  Private Function AddNew() As Boolean Implements ISAFObject.AddNew
    AddNew = mData.AddNew

  End Function

  Private Function Update() As Boolean Implements ISAFObject.Update
    Update = mData.Update
  End Function

  Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    CancelUpdate = mData.CancelUpdate
  End Function

  Private Function Delete() As Boolean Implements ISAFObject.Delete
    Delete = mData.Delete
  End Function

  Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Move = mData.Move(off, start)
  End Function

  Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
    FirstRec = mData.FirstRec
  End Function

  Private Function LastRec() As Boolean Implements ISAFObject.LastRec
    LastRec = mData.LastRec
  End Function

  Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
    PrevRec = mData.PrevRec
  End Function

  Private Function NextRec() As Boolean Implements ISAFObject.NextRec
    NextRec = mData.NextRec
  End Function

  Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
    Get
      Count = mData.Count
    End Get
  End Property

  Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Requery = mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sfndDefault) As Boolean Implements ISAFObject.Find
    Find = mData.Find(vFind, direction)
  End Function

  Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    ChangeStructure = mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      LinkProperty = mData.LinkProperty
    End Get
  End Property

  Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      Fields = mData.Fields
    End Get
  End Property


  ''' <summary>
  ''' Routes through the Field setter so both write paths share the dotted-name handling.
  ''' </summary>
  Private Sub lISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
    lISAFObject_Field(pIndex) = pValue
  End Sub

  Private Property lISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      lISAFObject_Field = mData.Field(pIndex)
    End Get
    Set(ByVal Value As Object)
      ' Non-string references are assigned through mData.Field with the whole name, even one that
      ' contains a dot. Strings and values take one of the two branches below.
      If IsReference(Value) AndAlso Not TypeOf Value Is String Then
        mData.Field(pIndex) = Value
      ElseIf InStr(1, pIndex, ".") > 0 Then
        ' These two attributes are switched on in mData, one call each, before the child
        ' field is written.
        mData.let_Attributes(ISAFObjectAttributeEnum.sysnObject_AllCriteria, True)
        mData.let_Attributes(ISAFObjectAttributeEnum.sysnObject_PersistentChildObject, True)
        ' For "BBOOKINGROW.AMOUNT" pos is 12, so the child is field "BBOOKINGROW" and "AMOUNT" is
        ' written on it. Only the first dot splits, and any later dots stay in the child field
        ' name.
        Dim pos As Integer = InStr(1, pIndex, ".")

        Dim o As ISAFObject
        ' If the named field holds no object, the write on the next line fails.
        o = mData.Field(Left$(pIndex, pos - 1))
        o.Field(Mid$(pIndex, pos + 1)) = Value
      Else
        mData.let_Field(pIndex, Value)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Order, Filter and Query read and write mData directly, with no checks here.
  ''' </summary>
  Private Property lISAFObject_Order() As String Implements ISAFObject.Order
    Get
      lISAFObject_Order = mData.Order
    End Get
    Set(ByVal Value As String)
      mData.Order = Value
    End Set
  End Property

  Private Property lISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
      lISAFObject_Filter = mData.Filter
    End Get
    Set(ByVal Value As String)
      mData.Filter = Value
    End Set
  End Property

  Private Property lISAFObject_Query() As String Implements ISAFObject.Query
    Get
      lISAFObject_Query = mData.Query
    End Get
    Set(ByVal Value As String)
      mData.Query = Value
    End Set
  End Property

  Private ReadOnly Property lISAFObject_BOF() As Boolean Implements ISAFObject.BOF
    Get
      lISAFObject_BOF = mData.BOF
    End Get
  End Property

  Private ReadOnly Property lISAFObject_EOF() As Boolean Implements ISAFObject.EOF
    Get
      lISAFObject_EOF = mData.EOF
    End Get
  End Property

  Private Property lISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      lISAFObject_Bookmark = mData.Bookmark
    End Get

    Set(ByVal Value As Object)

      mData.Bookmark = Value

    End Set

  End Property

  Private ReadOnly Property lISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      ' An invalid result from mData is returned as False after its error text is copied. A valid
      ' one stays True, at EOF as well.
      lISAFObject_IsValid = mData.IsValid
      If Not lISAFObject_IsValid Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.sysnObject_ErrorDescription)
        Exit Property
      End If
      If mData.EOF Then
        lISAFObject_IsValid = True
        Exit Property
      End If

    End Get
  End Property

  ''' <summary>
  ''' Goes through the Attributes setter, so both write paths share the reference and value split.
  ''' </summary>
  Private Sub lISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
    lISAFObject_Attributes(pIndex) = pValue
  End Sub

  Private Property lISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Dim lph As ISAFParams
      Select Case index


        ' A new parameter set is built on each read: Clustered and Primary are both ID, and the
        ' named unique index lists IDBPSTATMAMOUNT as Field_1, matching the indexes set in
        ' InitFields.
        Case ISAFObjectAttributeEnum.sysnObject_IOClusteredKey
          lph = mSAFConnect.Parent.newISAFParams
          ParamsValue(lph, New String() {"Clustered"}) = "ID"
          ParamsValue(lph, New String() {"Primary"}) = "ID"
          ParamsValue(lph, New String() {"I_BPStatementRow_IDBPSTATMAMOUNT", "Field_1"}) = "IDBPSTATMAMOUNT"
          lISAFObject_Attributes = lph
        Case ISAFObjectAttributeEnum.sysnObject_ErrorDescription
          lISAFObject_Attributes = mErrorDescription
        ' IsClosed and CloseOnBreakReference are always False here, whatever mData holds for them.
        Case ISAFObjectAttributeEnum.sysnObject_IsClosed
          lISAFObject_Attributes = False
        Case ISAFObjectAttributeEnum.sysnObject_CloseOnBreakReference
          lISAFObject_Attributes = False
        ' Always 80; mData's own value for this attribute is never asked.
        Case ISAFObjectAttributeEnum.sysnObject_MaxFieldSize
          lISAFObject_Attributes = 80
        ' All other attributes, the two object flags set by the Field setter among them, are read
        ' from mData.
        Case Else
          lISAFObject_Attributes = mData.Attributes(index)
      End Select


    End Get

    Set(ByVal Value As Object)

      ' Same split as the Field setter: non-string references go through the Attributes property,
      ' everything else through let_Attributes.
      If IsReference(Value) AndAlso Not TypeOf Value Is String Then
        mData.Attributes(index) = Value
      Else
        mData.let_Attributes(index, Value)
      End If

    End Set

  End Property

  ''' <summary>
  ''' Tag is stored on mData, not in a field of this class.
  ''' </summary>
  Private Property lISAFObject_Tag() As Object Implements ISAFObject.Tag
    Get
      lISAFObject_Tag = mData.Tag
    End Get

    Set(ByVal Value As Object)

      mData.Tag = Value

    End Set
  End Property

  Private Property lISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      lISAFObject_SAFConnect = mSAFConnect
    End Get

    Set(ByVal Value As ISAFConnect)
      ' The first assignment sets mData's parent before its connection and builds the fields last,
      ' once mData exists. Later assignments change only mSAFConnect, so mData keeps the first
      ' connection.
      mSAFConnect = Value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set

  End Property

  Private Property lISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      lISAFObject_Parent = mParent
    End Get
    Set(ByVal Value As ISAFObject)
      ' Stored only here and never passed to mData, whose parent is always this wrapper.
      mParent = Value
    End Set


  End Property

End Class
