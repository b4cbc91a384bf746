' Presents a booking record set as a COM-visible business object by wrapping an inner generic
' object, mData, which the connection supplies and to which nearly every interface member
' forwards. The wrapper adds its own field schema, index and child-link metadata, a delete guard
' against linked documents, and a batch certification routine that named calls reach through
' Execute. mData only exists once SAFConnect has been assigned, because that setter creates it and
' builds the field list, so SAFConnect must be set before any other member is used. Option Compare
' Text makes every string comparison here case-insensitive, so Execute("certifybooking") and an
' Action of "update_view" still match.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients see only
''' ISAFObject members, so the public CertifyBooking and UpdateTableStruc are reached from outside
''' only by name through Execute.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("BBooking_NET.BBooking")> Public Class BBooking
    Implements ISAFObject

    ''' <summary>
    ''' Assigned through the SAFConnect property. Its Parent creates objects and parameter sets and
    ''' translates messages, and ExecuteSQL runs direct updates.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the cursor, the field values and the real data operations. It stays
    ''' Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. The inner object's own Parent is this
    ''' wrapper, not this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when the inner object fails validation, and returned by
    ''' Attributes(SAFObjectTextError).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Blocks deletion while the record's IDDoc points to an existing GDocument row. For example,
    ''' IDDoc = 0 skips the lookup and deletes at once, while IDDoc = 57 with a matching document
    ''' raises an error instead of deleting.
    ''' </summary>
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        If CInt(mData.Field("IDDoc")) <> 0 Then
            ' Existence check only: any returned row means the linked document is still present.
            Dim rsObj As ISAFObject = mSAFConnect.Parent.InitObject("SELECT * FROM GDocument WHERE ID=" & CStr(mData.Field("IDDoc")), , , , SAFRecordSetType.SAFStaticServerCursor)
            If rsObj.EOF = False Then
                ISAFObject_Delete = False
                Err.Clear()
                Err.Source = "SAFServer"
                Err.Description = mSAFConnect.Parent.Translate("Err_DeletionAborted") & " - " & mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc")
                ' Err.Raise ends the call with an exception carrying the source and translated
                ' text set above, so the caller sees the error rather than a False result.
                Err.Raise(&H80040264)
                Exit Function
            End If
        End If
        ISAFObject_Delete = mData.Delete
    End Function

    ''' <summary>
    ''' Certifies each booking whose ID is listed under "ID" in params. If a booking is not yet
    ''' certified, its linked GDocument is certified first when needed. The booking is then flagged
    ''' IsCertified=1 only if the document now reads as certified. Progress goes to an optional
    ''' CallBack entry. The result is True with ReturnID set to the first ID, or Nothing when no IDs
    ''' were passed.
    ''' </summary>
    Public Function CertifyBooking(ByRef params As SAFParamsTypeLib.ISAFParams)
        Dim count As Integer
        Dim pCallBack As ISAFCallback = Nothing
        With params
            Dim ricNumber As Integer
            ' Number of entries under "ID". With none, the function exits before any callback or
            ' query and returns Nothing.
            ricNumber = SAF.ServFunctions.SAFServFunctions.ParamsCount(params, "ID")
            If (ricNumber < 1) Then Exit Function
            Dim pagRicNumber As Integer
            ' Progress step size. With 25 IDs it is 2, so a processing notice goes out every
            ' second booking. With fewer than 10 IDs it is 0, so count >= 0 holds and every
            ' booking sends a notice.
            pagRicNumber = ricNumber \ 10
            If .Exists("CallBack") Then pCallBack = SAFServFunctions.ParamsValue(params, "CallBack")
            If (pCallBack IsNot Nothing) Then
                ' Opens the progress block with the same figure of 10 that the ID count was
                ' divided by.
                pCallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyStartBlock, "", 10)
            End If
            ' This fresh, initialised BBooking serves only to reach its Doc link object.
            ' CertifyDoc receives the document ID through paramsChild, not through this object's
            ' current record.
            Dim bookObj As ISAFObject = mSAFConnect.Parent.NewObject("BBooking")
            bookObj.Init()
            ' One parameter set reused across iterations. It is cleared after each CertifyDoc
            ' call, so IDs do not pile up.
            Dim paramsChild As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
            With bookObj
                Dim prm As SAFParamsTypeLib.ISAFParams
                Dim idObj As Object
                Dim rsObj As ISAFObject
                Dim idDoc As Integer
                ' Each entry is one ID item, and its value under the empty key is the booking ID.
                For Each prm In SAFServFunctions.ParamsObject(params, "ID")
                    idObj = CInt(SAFServFunctions.ParamsValue(prm, ""))

                    ' Any failure while handling this booking jumps to LoopUpdate, so the batch
                    ' goes on with the next ID and this booking keeps its current flag.
                    On Error GoTo LoopUpdate
                    ' Counted before the query, so bookings that fail still advance the progress
                    ' step.
                    count += 1
                    ' The join reads both certification flags in one query. A booking with no
                    ' matching GDocument returns no row, reaches EOF and is skipped. The ID passed
                    ' through CInt, so only a number is concatenated here.
                    rsObj = mSAFConnect.Parent.InitObject("select B.IDDoc, D.IsCertified as D_IsCertified, B.IsCertified as B_IsCertified" & vbCrLf & _
                    "from BBooking B with (nolock)" & vbCrLf & _
                    vbTab & "inner join GDocument D with (nolock) on D.ID=B.IDDoc" & vbCrLf & _
                    "where B.ID=" & CStr(idObj), , , , SAFRecordSetType.SAFForwardOnly)
                    If rsObj.EOF = False Then
                        ' Bookings already flagged as certified are left untouched.
                        If Not CBool(rsObj.Field("B_IsCertified")) Then
                            idDoc = rsObj.Field("IDDoc")
                            'certifica il documento se non lo è gia
                            If Not CBool(rsObj.Field("D_IsCertified")) Then
                                ' The document ID is put in slot "1" of "ID", the shape CertifyDoc
                                ' reads its targets from.
                                SAFServFunctions.ParamsValue(paramsChild, "ID", "1") = idDoc
                                CType(.Field("Doc"), ISAFObject).Execute("CertifyDoc", paramsChild)
                                SAFServFunctions.ParamsObject(paramsChild, "ID").Clear()
                            End If

                            'aggiorna il booking a certificato nel caso il doc sia certificato
                            rsObj = Nothing
                            ' Re-reads the document flag because CertifyDoc may leave the document
                            ' uncertified. The booking is flagged only when the document ended up
                            ' certified, and a document that was already certified also qualifies.
                            rsObj = mSAFConnect.Parent.InitObject("select D.IsCertified from GDocument D with (nolock) where D.ID=" & idDoc, , , , SAFRecordSetType.SAFForwardOnly)
                            If rsObj.Field("IsCertified") Then
                                ' Runs in transaction mode, and only for the single booking ID of
                                ' this iteration.
                                mSAFConnect.ExecuteSQL("update BBooking set IsCertified=1 where ID=" & CStr(idObj), SQLExecuteEnum.SQLExec_Transaction)
                            End If
                            rsObj = Nothing
                        End If
                    End If
' Both the normal path and the error jump land here, so progress counting happens once per booking
' either way.
LoopUpdate:
                    ' GoTo -1 clears the active error state so the handler can catch again on the
                    ' next iteration. GoTo 0 then disarms it, so errors in the progress code below
                    ' are not swallowed.
                    On Error GoTo -1
                    On Error GoTo 0
                    ' Resets count after each notice, so notices repeat every pagRicNumber
                    ' bookings.
                    If (count >= pagRicNumber) Then
                        count = 0
                        If pCallBack IsNot Nothing Then
                            pCallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProcessing, "", Nothing)
                        End If
                    End If
                Next
            End With

            ' From here on, failures in the callback or in setting ReturnID are ignored, so the
            ' function still returns True.
            On Error Resume Next
            If (pCallBack IsNot Nothing) Then
                ' A last processing notice and then EndBlock, closing the block opened by
                ' StartBlock.
                pCallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyProcessing, "", Nothing)
                pCallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.SAFNotifyEndBlock, "", Nothing)
            End If
            ' Reports back the first ID of the input list as ReturnID.
            SAFServFunctions.ParamsValue(params, "ReturnID") = SAFServFunctions.ParamsValue(params, "ID", "1")
            Return True
        End With
    End Function

    ''' <summary>
    ''' When Action is "Update_View", every nonzero SessionID in BBooking is reset to 0 before the
    ''' structure update is handed to the inner object. Any other Action only delegates.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef params As SAFParamsTypeLib.ISAFParams)
        With params
            If CStr(SAFServFunctions.ParamsValue(params, "Action")) = "Update_View" Then
                mSAFConnect.ExecuteSQL("UPDATE BBooking SET SessionID=0 WHERE SessionID<>0", SQLExecuteEnum.SQLExec_Normal)
            End If
            Return mData.Execute("UpdateTableStruc", params)
        End With
    End Function

    ''' <summary>
    ''' When no params are given, an empty set is created, and a nonzero pID becomes ID slot "1".
    ''' Since params is ByRef, a caller that passed a variable holding Nothing gets the new set
    ''' back. Names this class does not handle fall through to the inner object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' An Integer tested as a condition, so any nonzero pID counts as true.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        'call virtual method
        Select Case name
            Case "CertifyBooking"
                Return CertifyBooking(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
        End Select

        'default behavior
        ISAFObject_Execute = mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list and sets its base query. It runs once, from the
    ''' SAFConnect setter, when the inner object is created. Scalar fields map columns, and object
    ''' fields describe links: LinkQuery has a &lt;?&gt; placeholder, LinkProperty.Name is the
    ''' linked object's field and LinkProperty.Value is this record's field paired with it.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields

            ' Clearing first means the list holds only the fields defined below, with none left
            ' over from the inner object.
            .Clear()
            Dim pField As ISAFField
            'ID
            pField = .newField()
            With pField
                .Name = "ID"
                .FType = SAFDataType.SAFIntegerType
                ' ID is written once, is the key, and has a unique ascending index.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldWriteOnce) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldKeyAttribute) = True
                .IndexType = IndexTypeEnum.Index_ASC_Unique
            End With
            .Add(pField)
            'SYS_FLAGS
            pField = .newField()
            With pField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLongVarCharType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldKeyAttribute) = True
            End With
            .Add(pField)

            'SOURCEDOCNO
            pField = .newField()
            With pField
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.SAFVarCharType
                ' SOURCEDOCNO holds at most 127 characters.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
            End With
            .Add(pField)

            'SESSIONID
            pField = .newField()
            With pField
                .Name = "SESSIONID"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
                .IndexType = IndexTypeEnum.Index_ASC
            End With
            .Add(pField)

            'ISCERTIFIED
            pField = .newField()
            With pField
                .Name = "ISCERTIFIED"
                .FType = SAFDataType.SAFBitType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
            End With
            .Add(pField)

            'DOCNO
            pField = .newField()
            With pField
                .Name = "DOCNO"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
            End With
            .Add(pField)

            'DOCDATE
            pField = .newField()
            With pField
                .Name = "DOCDATE"
                .FType = SAFDataType.SAFDateType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
            End With
            .Add(pField)

            'DESCRIPTION
            pField = .newField()
            With pField
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFNTextType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
            End With
            .Add(pField)

            'DEALDATE
            pField = .newField()
            With pField
                .Name = "DEALDATE"
                .FType = SAFDataType.SAFDateType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
            End With
            .Add(pField)

            'CLOSINGENTRY
            pField = .newField()
            With pField
                .Name = "CLOSINGENTRY"
                .FType = SAFDataType.SAFBitType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
            End With
            .Add(pField)

            'BTBOOKINGID
            pField = .newField()
            With pField
                .Name = "BTBOOKINGID"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUniquePrimaryKey) = True
            End With
            .Add(pField)

            'IDDOC
            pField = .newField()
            With pField
                .Name = "IDDOC"
                .FType = SAFDataType.SAFIntegerType
                ' IDDOC, like the three Id columns after it, is nullable. Delete reads it through
                ' CInt, so a null value there reaches that conversion.
                .Attributes(ISAFFieldAttributeEnum.SAFFieldKeyAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
                .IndexType = IndexTypeEnum.Index_ASC
            End With
            .Add(pField)

            'IDGRCURRENCY
            pField = .newField()
            With pField
                .Name = "IDGRCURRENCY"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldKeyAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True

            End With
            .Add(pField)

            'IDGRDOCTYPE
            pField = .newField()
            With pField
                .Name = "IDGRDOCTYPE"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldKeyAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
                .IndexType = IndexTypeEnum.Index_ASC
            End With
            .Add(pField)

            'IDEREMPLOYEE
            pField = .newField()
            With pField
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.SAFIntegerType
                .Attributes(ISAFFieldAttributeEnum.SAFFieldKeyAttribute) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldNullable) = True
            End With
            .Add(pField)

            'DOC
            pField = .newField()
            ' One-to-one link to GDOCUMENT: its ID is paired with this record's IDDOC. This is the
            ' Doc field that CertifyBooking calls CertifyDoc on.
            With pField
                .Name = "DOC"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOne
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDDOC"
                End With
            End With
            .Add(pField)

            'BBOOKINGROW
            pField = .newField()
            ' Inverse link: BBOOKINGROW records whose IDBBOOKING equals this ID. It is the only
            ' link here that also carries SAFLinkRestrict.
            With pField
                .Name = "BBOOKINGROW"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "BBOOKINGROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkInverse Or LinkAttributeEnum.SAFLinkRestrict
                .LinkQuery = "IDBBOOKING=<?>"
                With .LinkProperty
                    .Name = "IDBBOOKING"
                    .Value = "ID"
                End With
            End With
            .Add(pField)

            'GRCURRENCY
            pField = .newField()
            ' GRCURRENCY, GRDOCTYPE and EREMPLOYEE below are read-only lookups, each pairing the
            ' target's ID with the matching Id column here.
            With pField
                .Name = "GRCURRENCY"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRCURRENCY"
                End With
            End With
            .Add(pField)

            'GRDOCTYPE
            pField = .newField()
            With pField
                .Name = "GRDOCTYPE"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "GRDOCTYPE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCTYPE"
                End With
            End With
            .Add(pField)

            'EREMPLOYEE
            pField = .newField()
            With pField
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(pField)

            'BTBOOKING
            pField = .newField()
            ' BTBOOKING and BTBOOKINGROW are inverse links on IDBBOOKING, like BBOOKINGROW but
            ' without the restrict flag.
            With pField
                .Name = "BTBOOKING"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "BTBOOKING"
                .LinkAttributes = LinkAttributeEnum.SAFLinkInverse
                .LinkQuery = "IDBBOOKING=<?>"
                With .LinkProperty
                    .Name = "IDBBOOKING"
                    .Value = "ID"
                End With
            End With
            .Add(pField)

            'BTBOOKINGROW
            pField = .newField()
            With pField
                .Name = "BTBOOKINGROW"
                .FType = SAFDataType.SAFObjectType
                .LinkObject = "BTBOOKINGROW"
                .LinkAttributes = LinkAttributeEnum.SAFLinkInverse
                .LinkQuery = "IDBBOOKING=<?>"
                With .LinkProperty
                    .Name = "IDBBOOKING"
                    .Value = "ID"
                End With
            End With
            .Add(pField)

        End With

        ' Base query over the whole table, with no filter.
        mData.Query = "SELECT * FROM BBOOKING"
    End Sub

    ''' <summary>
    ''' Returns the same type name that CertifyBooking passes to NewObject to create a BBooking.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "BBooking"
        End Get
    End Property

    ''' <summary>
    ''' Init and the cursor, edit and query members that follow forward unchanged to the inner
    ''' object, so position, BOF/EOF and pending edits all live there.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function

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

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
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

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through this wrapper's Field setter, so dotted names and the reference/value split
    ''' apply here too.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        CType(Me, ISAFObject).Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reading always goes straight to the inner object. Writing sends object references (strings
    ''' excepted) by reference assignment, splits a dotted name at its first dot to set a field on a
    ''' linked object, and sends any other name to let_Field.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            'apri normalmente il campo
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' IsReference is also true for strings, so strings are excluded on purpose and treated
            ' as plain values.
            If IsReference(Value) AndAlso TypeOf Value Is String = False Then
                mData.Field(pIndex) = Value
            Else
                ' Binary compare is used for the dot search. For "DOC.ABC" the dot is at 4, so the
                ' linked object from field "DOC" receives "ABC". For "A.B.C", object A gets "B.C"
                ' and handles the remaining dot itself.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The inner object's field-level attribute flags are switched on before the
                    ' linked object is fetched.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectField Or ISAFObjectAttributeEnum.SAFObjectFieldLevelFields, True)
                    Dim point As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim [alias] As ISAFObject = mData.Field(Left(pIndex, point - 1))
                    [alias].Field(Mid(pIndex, point + 1)) = Value
                Else
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
    ''' If the inner object fails validation, its error text is copied into mErrorDescription and
    ''' False is returned. Both other paths return True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim isValidChildren As Boolean = mData.IsValid
            If Not isValidChildren Then
                mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectTextError)
                Return False
            End If
            If mData.EOF Then Return True
            Return isValidChildren
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the Attributes setter, so the same reference/value split applies.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        CType(Me, ISAFObject).Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' A few attributes are answered here and never reach the inner object. All others are read
    ''' from it, and every write goes to it.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectAttributeDefault
                    ' Index definitions are keyed by index name, with Field_1, Field_2 and so on
                    ' giving column order. The clustered and primary keys are both on ID, and a
                    ' new parameter set is built on each read.
                    Dim prm As SAFParamsTypeLib.ISAFParams = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(prm, "Clustered") = "ID"

                    SAFServFunctions.ParamsValue(prm, "I_BBooking_DealDate_IDEREmployee_IDGR", "Field_1") = "DealDate"
                    SAFServFunctions.ParamsValue(prm, "I_BBooking_DealDate_IDEREmployee_IDGR", "Field_2") = "IDEREmployee"
                    SAFServFunctions.ParamsValue(prm, "I_BBooking_DealDate_IDEREmployee_IDGR", "Field_3") = "IDGRCurrency"

                    SAFServFunctions.ParamsValue(prm, "Primary") = "ID"

                    SAFServFunctions.ParamsValue(prm, "I_BBooking_SESSIONID", "Field_1") = "SESSIONID"

                    SAFServFunctions.ParamsValue(prm, "I_BBooking_IDDOC", "Field_1") = "IDDOC"

                    SAFServFunctions.ParamsValue(prm, "I_BBooking_IDGRDOCTYPE", "Field_1") = "IDGRDOCTYPE"

                    Return prm
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectLinkInformation
                    ' Bounds are upper bounds, so this is 4 rows by 3 columns. Each row gives a
                    ' child type, its column pointing back to this ID, and False. BPBookingRow is
                    ' listed here although no field links to it.
                    Dim vect(3, 2) As Object
                    vect(0, 0) = "BBookingRow"
                    vect(0, 1) = "IDBBOOKING"
                    vect(0, 2) = False

                    vect(1, 0) = "BTBooking"
                    vect(1, 1) = "IDBBOOKING"
                    vect(1, 2) = False

                    vect(2, 0) = "BTBookingRow"
                    vect(2, 1) = "IDBBOOKING"
                    vect(2, 2) = False

                    vect(3, 0) = "BPBookingRow"
                    vect(3, 1) = "IDBBOOKING"
                    vect(3, 2) = False

                    Return vect
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectTextError
                    Return mErrorDescription
                ' Findable and updatable both report False whatever the inner object says.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectIsFindable
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectIsUpdatable
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFObjectVersion
                    Return 52
            End Select
            Return mData.Attributes(index)
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string references are assigned by reference, and
            ' everything else goes through let_Attributes.
            If IsReference(Value) AndAlso TypeOf Value Is String = False Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Only the first assignment creates the inner object, makes this wrapper its parent
            ' and builds the fields. Later assignments replace mSAFConnect alone, and the inner
            ' object keeps the connection it was created with.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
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
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
