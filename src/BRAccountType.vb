' Exposes one record type to COM as an ISAFObject by wrapping a generic inner object (mData) that
' the connection supplies. Assigning SAFConnect must come first: it creates mData, points it back
' at this wrapper and builds the field list and query in InitFields, and nearly every other member
' reads mData. Most members forward straight to mData. The local logic sits in a few places:
' IsValid requires a Code value, Update fills DXCode, stamps TS, clears a flag bit and checks
' uniqueness before saving, Attributes answers a few attributes itself, and Execute handles
' "AggregateRecords" locally.
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' ClassInterfaceType.None means COM clients see no generated class interface, only ISAFObject,
''' which is set as the default interface under this ProgId.
''' </summary>
<Runtime.InteropServices.ProgId("BRAccountType_NET.BRAccountType")>
<Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)>
<Runtime.InteropServices.ComVisible(True)>
Public Class BRAccountType
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Set through the SAFConnect property. It supplies mData, new parameter objects, translated
    ''' messages and user options.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records, cursor and fields. It stays Nothing until SAFConnect is
    ''' first assigned.
    ''' </summary>
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Last error found by IsValid or Update. Attributes returns it for ATT_OBJECT_ERRORDESCRIPTION
    ''' in place of mData's own text.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Runs its checks in order. If mData is invalid, its error text is copied and False returned.
    ''' Otherwise an empty cursor passes, and a current row must have a Code. The error text joins
    ''' the translations of "Code" and "Err_MustHaveAValue" with no separator.
    ''' </summary>
    Private ReadOnly Property IsValid As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.ATT_OBJECT_ERRORDESCRIPTION)
                Return False
            End If
            ' At EOF there is no current row, so the Code check cannot apply and the object counts
            ' as valid.
            If mData.EOF Then
                Return True
            End If

            ' OrElse stops at DBNull, so CStr never sees it (CStr of DBNull throws). A Code of
            ' spaces is not trimmed and passes.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                mErrorDescription = _
                  mSAFConnect.Parent.Translate("Code") + mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Public but outside the interface, so COM reaches it through Execute("AggregateRecords"). The
    ''' loop keeps going after a failed merge, so one bad ID does not stop the rest.
    ''' </summary>
    Function AggregateRecords(ByRef Params As SAFParamsTypeLib.ISAFParams) As Object
        Dim rc As Object = Nothing

        ' Each nonzero ID entry is merged into TargetID by AggrRec; rc turns True once one merge
        ' succeeds and stays Nothing otherwise.
        For Each idElem As ISAFParams In ParamsObject(Params, New String() {"ID"})
            Dim id As Integer = ParamsValue(idElem, New String() {""})
            ' An entry that converts to 0 is skipped and never passed to AggrRec.
            If id <> 0 Then
                If AggrRec(mData, id, Params) Then
                    rc = True
                End If
            End If
        Next
        Return rc
    End Function

    ''' <summary>
    ''' When no params are given, a new params object is made. A nonzero pID is stored under ID/1,
    ''' so AggregateRecords sees it as its single ID entry. For example, Execute("AggregateRecords",
    ''' Nothing, 42) merges ID 42. Because params is ByRef, the caller gets the new object back.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID defaults to Nothing, which is 0 for an Integer, so this test means pID <> 0.
            If pID <> Nothing Then
                ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If
        ' Under Option Compare Text this string match ignores case, so "aggregaterecords" also
        ' reaches AggregateRecords.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                ' Every other command name, with the same params, is left to the inner object.
                Return mData.Execute(name, params)
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds the schema from scratch. It is called once, from the first SAFConnect assignment,
    ''' and sets the table query after all fields exist.
    ''' </summary>
    Private Sub InitFields()
        Dim newField As Mellaria.SAF.SAFTypeLibNET.ISAFField
        With mData.Fields()
            .Clear()

            ' ID is calculated and read-only here. The BRACCOUNTTYPEREL link below takes its value
            ' from it.
            newField = .newField
            With newField
                .Name = "ID"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_BIGINT
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_READONLY) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_CALCULATED) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.DXAlternateKeyIndexType
            End With
            .Add(newField)

            ' Update clears bit 256 of this value on each save.
            newField = .newField
            With newField
                .Name = "SYS_FLAGS"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_INTEGER
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_CALCULATED) = True
            End With
            .Add(newField)

            newField = .newField
            With newField
                .Name = "RECORD_STATE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
                .Size = 1
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_PERSISTENT) = True
            End With
            .Add(newField)

            ' Update overwrites TS with the current time before each save.
            newField = .newField
            With newField
                .Name = "TS"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_TS
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_CALCULATED) = True
            End With
            .Add(newField)
            newField = .newField
            With newField
                .Name = "NAME"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
                .Size = 127
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_VISIBLE) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_PERSISTENT) = True
            End With
            .Add(newField)
            ' DXCODE has a unique index, which ATT_OBJECT_KEYS also reports. Update fills it when
            ' it is empty.
            newField = .newField
            With newField
                .Name = "DXCODE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
                .Size = 127
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_VISIBLE) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_PERSISTENT) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.DXUniqueIndexType
            End With
            .Add(newField)
            ' CODE also has a unique index, and IsValid requires it to be non-empty.
            newField = .newField
            With newField
                .Name = "CODE"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
                .Size = 127
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_VISIBLE) = True
                .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.ATT_PERSISTENT) = True
                .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.DXUniqueIndexType
            End With
            .Add(newField)
            ' BRACCOUNTTYPEREL is a child collection. The query's <?> pairs with LinkProperty,
            ' which names the child column IDBRACCOUNTTYPE and takes its value from this record's
            ' ID field. The cascade and composition flags tie the child rows to their parent.
            newField = .newField
            With newField
                .Name = "BRACCOUNTTYPEREL"
                .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_COLLECTION
                .LinkObject = "BRACCOUNTTYPEREL"
                .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.LINK_DELETECASCADE Or _
                                    Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.LINK_CALCULATED Or _
                                    Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.LINK_COMPOSITION Or _
                                    Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.LINK_ISAUTOQUERY
                .LinkQuery = "IDBRACCOUNTTYPE=<?>"
                With .LinkProperty
                    .Name = "IDBRACCOUNTTYPE"
                    .Value = "ID"
                End With
            End With
            .Add(newField)
        End With

        mData.Query = "SELECT * FROM BRACCOUNTTYPE"
    End Sub
    Private ReadOnly Property ISAFObject_SAFType As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "BRAccountType"
        End Get
    End Property

    ''' <summary>
    ''' Only forwards to mData. Fields already exist by now, provided SAFConnect was assigned first.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Dim rc As Boolean

        rc = mData.AddNew()

        Return rc
    End Function

    ''' <summary>
    ''' Prepares the row and then saves it. It fills DXCode, stamps TS, clears a SYS_FLAGS bit and
    ''' runs the unique check. Only when no conflict is found does mData.Update run.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Dim rc As Boolean

        ' An empty DXCode gets a generated value. Because of ElseIf, the user option can copy Code
        ' into DXCode only when DXCode already had a value, never in the same call that generated
        ' one.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(Nothing, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' Clears bit 256 and keeps the rest. For 260: 260 Xor 256 = 4 and 260 And 4 = 4. For 4: 4
        ' Xor 256 = 260 and 4 And 260 = 4. SYS_FLAGS must hold a number, since CInt of DBNull
        ' throws.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' Runs after DXCode is filled, so a generated or copied code is checked for uniqueness
        ' too. A non-empty message means a conflict.
        Dim msg As String = CheckUniqueFields(mData)
        If msg <> "" Then
            ' On a duplicate, the pending edit is cancelled and the dirty flag cleared, and
            ' mData.Update is never reached. The message is stored on mData and in
            ' mErrorDescription.
            ISAFObject_CancelUpdate()
            mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.ATT_OBJECT_ISDIRTY) = False
            mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.ATT_OBJECT_ERRORDESCRIPTION) = msg
            mErrorDescription = msg
            Return False
        End If
        ' Reached only when no unique conflict was found.
        rc = mData.Update()
        Return rc
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' Navigation and the members that follow keep no state of their own. Cursor position,
    ''' bookmarks, filter and order all live in mData.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routed through the Field setter so both entry points follow the same three-way dispatch.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The setter picks one of three paths. Non-string object references are assigned directly. A
    ''' dotted name writes into a sub-object. Any other value goes through let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.ATT_OBJECT_TMPOBJ, True)
                Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)

                ' The part before the dot must name a field that holds an ISAFObject, such as the
                ' BRACCOUNTTYPEREL collection. Otherwise the next line has nothing to write to.
                Dim obj As Mellaria.SAF.SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, p - 1))

                obj.Field(Mid(pIndex, p + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the Attributes setter, so references and plain values are told apart the same
    ''' way.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum. _
                  ATT_OBJECT_KEYS '= &H37
                    ' Describes the keys: ID as the clustered and primary key, plus two named
                    ' unique constraints on DXCODE and CODE. These match the unique indexes set in
                    ' InitFields.
                    Dim res As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(res, New String() {"Clustered"}) = "ID"
                    ParamsValue(res, New String() {"Primary"}) = "ID"
                    ParamsValue(res, New String() {"U_BRAccountType_DXCODE", "Unique"}) = True
                    ParamsValue(res, New String() {"U_BRAccountType_DXCODE", "Field_1"}) = "DXCODE"
                    ParamsValue(res, New String() {"U_BRAccountType_CODE", "Unique"}) = True
                    ParamsValue(res, New String() {"U_BRAccountType_CODE", "Field_1"}) = "CODE"

                    Return res
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum. _
                  ATT_OBJECT_ASSOCIATE_FIELDS '= &H27
                    ' VB array bounds are inclusive, so this is 4 rows by 3 columns. Each row
                    ' holds a related object name, its column pointing at this record type, and
                    ' False.
                    Dim tmp(3, 2) As Object

                    tmp(0, 0) = "BRAccountTypeRel"
                    tmp(0, 1) = "IDBRACCOUNTTYPE"
                    tmp(0, 2) = False

                    tmp(1, 0) = "BPBalance"
                    tmp(1, 1) = "IDBRACCOUNTTYPE"
                    tmp(1, 2) = False

                    tmp(2, 0) = "BPFlow"
                    tmp(2, 1) = "IDBRACCOUNTTYPE"
                    tmp(2, 2) = False

                    tmp(3, 0) = "BPGLedger"
                    tmp(3, 1) = "IDBRACCOUNTTYPE"
                    tmp(3, 2) = False

                    Return tmp

                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum. _
                  ATT_OBJECT_ERRORDESCRIPTION
                    ' Returns this wrapper's own error text, set by IsValid or Update, not
                    ' mData's.
                    Return mErrorDescription
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum. _
                  ATT_OBJECT_EDIT_INITILIZER '= 3
                    ' This and the next two attributes get fixed answers that never reach mData.
                    Return False
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum. _
                  ATT_OBJECT_REITERA '= 6
                    Return False
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum. _
                  ATT_OBJECT_NAMES_SHOWN '= 28
                    Return 3027
                Case Else
                    ' Any attribute not handled above comes from the inner object.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: non-string object references are assigned
            ' directly, and anything else goes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates mData, sets its Parent to this wrapper (not to mParent),
    ''' gives it the connection and builds the fields. Later assignments replace mSAFConnect only.
    ''' mData keeps the connection it was given first.
    ''' </summary>
    Private Property ISAFObject_SAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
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
    ''' mParent is only stored and returned here. It is not passed on to mData.
    ''' </summary>
    Private Property ISAFObject_Parent As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal RHS As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = RHS
        End Set
    End Property

End Class
