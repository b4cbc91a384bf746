' Implements a COM-visible business object for period-beginning records by wrapping an inner
' generic object, mData, that the connection supplies. Nearly every interface member passes
' straight through to mData. This class adds the field schema, a required-Code check in IsValid,
' stamping of DXCode, TS and SYS_FLAGS before Update, dotted-path writes into linked objects, and
' fixed index and link metadata in Attributes. SAFConnect must be set before any other member is
' used, because that setter creates mData and builds its fields, and the other members dereference
' mData or mSAFConnect.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ProgId("BRPeriodBeginning_NET.BRPeriodBeginning")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Public Class BRPeriodBeginning
    Implements ISAFObject

    ''' <summary>
    ''' The connection is assigned through the SAFConnect property. Its Parent supplies translations
    ''' and new parameter sets.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object holds the records, cursor, fields and query. It is created once, in the
    ''' SAFConnect setter, and most members below delegate to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' This is only stored and returned by the Parent property; mData.Parent is set to this wrapper
    ''' instead.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Holds the last message produced by a failed IsValid, and the ObjectError attribute returns
    ''' it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs three checks in order: the inner object's own validity, whose error text is copied; an
    ''' EOF cursor, which counts as valid because there is no current record to check; and a
    ''' non-empty Code on the current record.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ObjectError)
                ISAFObject_IsValid = False
                Exit Property
            End If
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If
            ' OrElse short-circuits, so CStr is never applied to DBNull. The message joins the
            ' translated label "Code" with the translated "Err_MustHaveAValue" text, with no
            ' separator added here.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.slCurrent, SAFLanguageEnum.slEnglish) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.slCurrent, SAFLanguageEnum.slEnglish)
                ISAFObject_IsValid = False
                Exit Property
            End If
            ISAFObject_IsValid = True
        End Get
    End Property

    ''' <summary>
    ''' When the caller passes no params, a fresh set is created. A non-zero pID is then stored
    ''' under "ID", "1". Because params is ByRef, the caller receives that new set back.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Dim lName As String = name

        ' The id has already been folded into params, so 0 is passed on as pID.
        ISAFObject_Execute = mData.Execute(name, params, 0)
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's schema from scratch and sets its base query. It is called only
    ''' from the SAFConnect setter, right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim wField As ISAFField
        Dim wFields As ISAFFields

        wFields = mData.Fields
        wFields.Clear()
        'Add fields for the Objects current data record..
        wField = wFields.newField
        ' ID is the long key field, and it has a unique index.
        With wField
            .Name = "ID"
            .FType = SAFDataType.dtLong         'We have Field Description/Type given here
            .Attributes(ISAFFieldAttributeEnum.Key) = True
            .Attributes(ISAFFieldAttributeEnum.File) = True
            .IndexType = IndexTypeEnum.itUnique
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.
        'Add fields for the Objects current data record..
        wField = wFields.newField
        ' SYS_FLAGS is a bit combination; Update clears its &H100 bit on every save.
        With wField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.dtBitCombination         'We have Field Description/Type given here
            .Attributes(ISAFFieldAttributeEnum.File) = True
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.
        'Add fields for the Objects current data record..
        wField = wFields.newField
        With wField
            .Name = "TS"
            ' TS is overwritten with Now by Update.
            .FType = SAFDataType.dtTimestamp         'We have Field Description/Type given here
            .Attributes(ISAFFieldAttributeEnum.File) = True
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.
        'Add fields for the Objects current data record..
        wField = wFields.newField
        ' The string-like fields use dtStretch with size 127 and the Stretchable attribute.
        With wField
            .Name = "STRETCH"
            .FType = SAFDataType.dtStretch
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Stretchable) = True
            .Attributes(ISAFFieldAttributeEnum.Updatable) = True
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.
        'Add fields for the Objects current data record..
        wField = wFields.newField
        With wField
            .Name = "SAFINDEX"
            .FType = SAFDataType.dtStretch         'We have Field Description/Type given here
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Stretchable) = True
            .Attributes(ISAFFieldAttributeEnum.File) = True
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.
        'Add fields for the Objects current data record..
        wField = wFields.newField
        With wField
            .Name = "NAME"
            .FType = SAFDataType.dtStretch         'We have Field Description/Type given here
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Stretchable) = True
            .Attributes(ISAFFieldAttributeEnum.Updatable) = True
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.
        'Add fields for the Objects current data record..
        wField = wFields.newField
        With wField
            .Name = "DXCODE"
            .FType = SAFDataType.dtStretch         'We have Field Description/Type given here
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Stretchable) = True
            .Attributes(ISAFFieldAttributeEnum.Updatable) = True
            ' DXCODE and CODE use the same index type. They match the two unique indexes that the
            ' ClassParams attribute declares.
            .IndexType = IndexTypeEnum.itUniqueDuplNulls
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.
        'Add fields for the Objects current data record..
        wField = wFields.newField
        With wField
            .Name = "CODE"
            .FType = SAFDataType.dtStretch         'We have Field Description/Type given here
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.Stretchable) = True
            .Attributes(ISAFFieldAttributeEnum.Updatable) = True
            .IndexType = IndexTypeEnum.itUniqueDuplNulls
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.

        'Add fields for the Objects current data record..
        wField = wFields.newField
        With wField
            ' Unlike the other text fields, BEGINTIME is limited to size 10 and is not marked
            ' Stretchable.
            .Name = "BEGINTIME"
            .FType = SAFDataType.dtStretch         'We have Field Description/Type given here
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.Updatable) = True
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.

        'Add fields for the Objects current data record..
        wField = wFields.newField
        With wField
            ' This is an object-valued field that links one-to-one to a BRPERIOD record. The
            ' LinkProperty maps BRPERIOD's IDBEGINPERIOD to this record's ID, filling the <?>
            ' placeholder in LinkQuery.
            .Name = "BEGINPERIODBRP"
            .FType = SAFDataType.dtObject         'We have Field Description/Type given here
            .LinkObject = "BRPERIOD"
            .LinkAttributes = LinkAttributeEnum.laLink1to1
            .LinkQuery = "IDBEGINPERIOD=<?>"
            With .LinkProperty
                .Name = "IDBEGINPERIOD"
                .Value = "ID"

            End With
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.

        'Add fields for the Objects current data record..
        wField = wFields.newField
        With wField
            ' Mirrors BEGINPERIODBRP, but joins through BRPERIOD.IDENDPERIOD instead.
            .Name = "ENDPERIODBRP"
            .FType = SAFDataType.dtObject         'We have Field Description/Type given here
            .LinkObject = "BRPERIOD"
            .LinkAttributes = LinkAttributeEnum.laLink1to1
            .LinkQuery = "IDENDPERIOD=<?>"
            With .LinkProperty
                .Name = "IDENDPERIOD"
                .Value = "ID"

            End With
        End With
        wFields.Add(wField) 'Add the field describing object to the fields collection.

        ' This is the default query. The Query property setter can replace it later.
        mData.Query = "SELECT * FROM BRPERIODBEGINNING"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' A constant type name that does not depend on the data.
            ISAFObject_SAFType = "BRPeriodBeginning"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim bRet As Boolean
        bRet = mData.AddNew
        ISAFObject_AddNew = bRet
    End Function

    ''' <summary>
    ''' Adjusts DXCode, TS and SYS_FLAGS before delegating to mData.Update, so these values are
    ''' saved along with the record.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' If DXCode is empty or null, a new one is generated. Otherwise, when the
        ' UpdateRegisterXML user option is on, DXCode is overwritten with the current Code.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now
        ' x And (x Xor &H100) clears only bit &H100 and keeps every other bit. For example, &H105
        ' Xor &H100 gives &H005, and &H105 And &H005 gives &H005. For &H005, Xor gives &H105, and
        ' the And still gives &H005.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor &H100))

        Dim bRet As Boolean

        bRet = mData.Update
        ISAFObject_Update = bRet
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Move and the record-navigation members below pass straight through, so the cursor position
    ''' lives only in mData.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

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
    ''' All three flags are forwarded unchanged, and their defaults are the interface defaults.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.fndNext) As Boolean Implements ISAFObject.Find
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

    ''' <summary>
    ''' The defaults, -1 rows with no start and no field list, are forwarded as given.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter so that dotted paths and object values get the same handling
    ''' there.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are assigned with property Set semantics.
            ' Strings and plain values go through let_Field or the dotted-path branch.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name such as "BEGINPERIODBRP.NAME" is split at its first dot: Left
                ' gives "BEGINPERIODBRP", which is read as the linked object, and Mid gives
                ' "NAME", which is set on that object. LinksForUpdate is switched on first, so the
                ' change to the linked record is part of the update.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.LinksForUpdate, True)
                    Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim lObject As ISAFObject
                    lObject = mData.Field(Left(pIndex, i - 1))
                    lObject.Field(Mid(pIndex, i + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are stored only in mData. The Query setter replaces the SELECT set
    ''' in InitFields.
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
    ''' The Bookmark value is opaque here and is handed back to mData unchanged.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes setter so that object and plain values are split in the same
    ''' way.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Each call builds a new parameter set. It declares ID as the clustered and
                ' primary key, plus unique indexes on DXCODE and CODE, matching the fields defined
                ' in InitFields.
                Case ISAFObjectAttributeEnum.ClassParams
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "U_BRPeriodBeginning_DXCODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_BRPeriodBeginning_DXCODE", "Field_1") = "DXCODE"
                    SAFServFunctions.ParamsValue(params, "U_BRPeriodBeginning_CODE", "Unique") = True
                    SAFServFunctions.ParamsValue(params, "U_BRPeriodBeginning_CODE", "Field_1") = "CODE"
                    ISAFObject_Attributes = params
                Case ISAFObjectAttributeEnum.LinkArray
                    ' New Object(1, 2) gives a 2 by 3 array. Each row holds a linked type, the
                    ' field in that type pointing back to this record's ID, and a flag set to
                    ' True. There is one row for each BRPeriod link.
                    Dim lArr As Object(,)
                    lArr = New Object(1, 2) {}
                    lArr(0, 0) = "BRPeriod"
                    lArr(0, 1) = "IDBEGINPERIOD"
                    lArr(0, 2) = True
                    lArr(1, 0) = "BRPeriod"
                    lArr(1, 1) = "IDENDPERIOD"
                    lArr(1, 2) = True
                    Return lArr
                ' ObjectError, the read-only flags and ObjectType are answered here. Every other
                ' attribute comes from mData.
                Case ISAFObjectAttributeEnum.ObjectError
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.ReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.IsReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.ObjectType
                    Return 104
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Mirrors the Field setter: object references other than strings use property Set, and
            ' other values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is kept only on mData.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Every set replaces the stored connection. Only the first set creates mData, points its
    ''' Parent at this wrapper, gives it the connection and builds its fields. mData.SAFConnect is
    ''' assigned before InitFields, which works on mData.Fields. Later sets do not pass the new
    ''' connection on to mData.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept apart from mData.Parent, which always refers to this wrapper after SAFConnect has first
    ''' been set.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
