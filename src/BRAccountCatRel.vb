' Exposes a record that links a BRACCOUNT row to a BRACCOUNTCAT row through the ISAFObject
' interface. Almost every member forwards to mData, an inner ISAFObject that the connection
' supplies, so navigation, editing and queries all run there. Setting SAFConnect creates mData and
' defines the table's fields and query through InitFields, and every other member needs that to
' have happened first. The class adds its own handling only in validation (checking the account
' and category pairing), in field writes with dotted paths, and in a few fixed attribute answers.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM callers see only
''' ISAFObject, so the Private members below are reached only through that interface.
''' </summary>
<ComVisible(True), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject)), _
ProgId("BRAccountCatRel_NET.BRAccountCatRel")> _
Public Class BRAccountCatRel
    Implements ISAFObject

    ''' <summary>
    ''' Connection passed in through SAFConnect. Its Parent supplies new params sets and translated
    ''' messages, and it hands out the inner object stored in mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object created once, on the first SAFConnect assignment. Nearly every member forwards
    ''' to it, so calling them before that point dereferences Nothing.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Text of the last failed validation, returned by the Error attribute. It starts empty, and a
    ''' later check that passes does not clear it.
    ''' </summary>
    Private mErrorDescription As String = ""


    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get

            ' The category check runs only while the SysFlags attribute converts to False; when it
            ' is True, validation goes straight to the inner object.
            If Not CBool(mData.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeSysFlags)) Then
                ' Dropping the last six characters of SAFType turns "BRAccountCatRel" (15
                ' characters) into "BRAccount" (9). From that, the field names IDBRAccount and
                ' IDBRAccountCat are built.
                Dim objectSAFType As String = Left(SAFType, Len(SAFType) - 6) 'BRAccountCatRel-> BRAccount So if there is no field for BRAccount then don't check the validity of a not linked object
                With mData
                    ' The check runs only when both ids are non-zero, so a row missing either link
                    ' skips it. Because And does not short-circuit, both fields are read each
                    ' time.
                    If CInt(.Field("ID" & objectSAFType)) <> 0 And CInt(.Field("ID" & objectSAFType + "Cat")) <> 0 Then
                        ' CheckCategory gets the connection, the base type name and both ids. A
                        ' False result ends validation here with the translated Err_CatRel text,
                        ' and mData.IsValid is then not consulted.
                        If Not SAFServFunctions.CheckCategory(mSAFConnect, objectSAFType, _
                                                              CInt(.Field("ID" & objectSAFType)), _
                                                              CInt(.Field("ID" & objectSAFType + "Cat"))) Then
                            mErrorDescription = mSAFConnect.Parent.translate("Err_CatRel", SAFLanguageEnum.saflanDefault, SAFLanguageEnum.saflanGui)
                            Return False
                        End If
                    End If
                End With
            End If
            ' Reached when the category check passed or was skipped. The inner object's verdict
            ' becomes the result, and on failure its error text is copied for the Error attribute.
            IsValid = mData.IsValid
            If Not (IsValid) Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeError)
            End If
        End Get
    End Property

    ''' <summary>
    ''' With no params given, a new set is built from the connection and, for a non-zero pID, holds
    ''' that id under ID and "1". Since params is ByRef, the caller gets the built set back. The
    ''' empty Select Case passes every name on to mData.Execute unchanged.
    ''' </summary>
    Private Function Execute1(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case Else
        End Select
        Execute1 = mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears the field list before adding, so a repeat call replaces the fields rather than
    ''' duplicating them. ID is the not-null primary key. IDBRACCOUNTCAT carries a foreign index,
    ''' and both id columns are marked invisible.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim field As ISAFField
            field = .newField
            With field
                .Name = "ID"
                .FType = SAFDataType.SAFIntegerField
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeKey) = True
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeNotNull) = True
                .IndexType = IndexTypeEnum.Index_Primary
            End With
            .Add(field)

            'Default field of Vision
            field = .newField
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLongField
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeNotNull) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAFTextField
                .Size = 20
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeNotNull) = True
            End With
            .Add(field)

            'BRAccountCat
            field = .newField
            With field
                .Name = "IDBRACCOUNTCAT"
                .FType = SAFDataType.SAFIntegerField
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeNotNull) = True
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeInvisible) = True
                .IndexType = IndexTypeEnum.Index_Foreign
            End With
            .Add(field)

            'BRAccount
            field = .newField
            With field
                .Name = "IDBRACCOUNT"
                .FType = SAFDataType.SAFIntegerField
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeNotNull) = True
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeInvisible) = True
            End With
            .Add(field)

            'BRAccountCat
            field = .newField
            With field
                .Name = "BRACCOUNTCAT"
                .FType = SAFDataType.SAFLinkField
                .LinkObject = "BRACCOUNTCAT"
                ' The two link flags are added to combine them; the BRACCOUNT link below uses the
                ' same pair.
                .LinkAttributes = LinkAttributeEnum.Link_DeferredReadLink + LinkAttributeEnum.Link_LeftOuterJoin
                ' LinkProperty pairs the target's ID field with this row's IDBRACCOUNTCAT column,
                ' and the ID=<?> query matches on that pair.
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNTCAT"
                End With
            End With
            .Add(field)

            'BRAccount
            field = .newField
            With field
                .Name = "BRACCOUNT"
                .FType = SAFDataType.SAFLinkField
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.Link_DeferredReadLink + LinkAttributeEnum.Link_LeftOuterJoin
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBRACCOUNT"
                End With
            End With
            .Add(field)

        End With

        ' Base query for the whole table, stored on mData; the Query property reads and replaces
        ' this same value.
        mData.Query = "SELECT * FROM BRACCOUNTCATREL"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' IsValid builds its field names from this string, so changing it changes which fields
            ' the category check reads.
            Return "BRAccountCatRel"
        End Get
    End Property

    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update1() As Boolean Implements ISAFObject.Update
        Update1 = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function FindRecord(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FirstEqual) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter so that reference values and dotted paths get the same
    ''' handling here as in direct assignments.
    ''' </summary>
    Private Sub Let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.Let_Field
        Me.Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string object references are assigned to mData.Field as references. Strings and
            ' other plain values take the value path below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name writes into a linked object. For "BRACCOUNT.NAME", the dot is at
                ' position 10. Left gives "BRACCOUNT", whose field value is taken as an
                ' ISAFObject, and Mid from 11 gives "NAME" to set on it. Only the first dot is
                ' split here; any further dots are left for the linked object's own Field.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Marks mData as having had a path write before the linked object is changed.
                    mData.Let_Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeIsPathField, True)
                    Dim dotIndex As Integer
                    Dim tmpSAFObject As ISAFObject

                    dotIndex = InStr(1, pIndex, ".", CompareMethod.Binary)
                    tmpSAFObject = mData.Field(Left(pIndex, dotIndex - 1))
                    tmpSAFObject.Field(Mid(pIndex, dotIndex + 1)) = value
                Else
                    mData.Let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub Let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.Let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Answers five attribute kinds itself and forwards every other index to mData.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a fresh params set on each read: IDBRAccount as the clustered key, ID as
                ' primary, and an index named I_BRAccountCatRel_IDBRACCOUNTCAT whose Field_1 is
                ' IDBRACCOUNTCAT.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeObjectParams
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "IDBRAccount"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_BRAccountCatRel_IDBRACCOUNTCAT", "Field_1") = "IDBRACCOUNTCAT"
                    Attributes = params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeError
                    Attributes = mErrorDescription
                ' Adding and editing are reported as not allowed, whatever the inner object would
                ' say.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeCanAdd
                    Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeCanEdit
                    Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeVersion
                    Attributes = 98
                Case Else
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string references use reference assignment, and
            ' plain values go through Let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.Let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates mData, makes this object its parent, gives it the
            ' connection and defines its fields. Later assignments replace mSAFConnect but leave
            ' mData's connection as it was.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            ' Held only here. mData's own parent is this object, set in SAFConnect.
            mParent = Value
        End Set
    End Property
End Class
