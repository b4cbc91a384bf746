' Implements one filter condition row (field, condition, argument, stored codes and sort number)
' by wrapping a generic object that the connection supplies, and passes most interface calls on to
' it unchanged. Assigning SAFConnect must come first, because that setter creates the inner object
' and defines its fields; every other member reads mData. Init loads rows in SortNo order, AddNew
' continues that numbering, IsValid checks a row before saving, and Update recomputes the Codes
' column from the other three columns. Option Compare Text makes string comparisons in this file
' case-insensitive, so a condition of "OR" matches "Or" and Execute matches command names in any
' case.
Option Compare Text

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("BQStatmCondition_NET.BQStatmCondition")> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
Public Class BQStatmCondition
    Implements SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Assigned through SAFConnect and used for translation, creating helper objects, reading
    ''' options and running SQL.
    ''' </summary>
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Inner object that holds the rows and cursor; it stays Nothing until SAFConnect is first set,
    ''' so any call before that raises a NullReferenceException.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    Private mParent As SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Filled by IsValid and returned by Attributes(SAFErrorDescription); a passing check does not
    ''' reset it, so it keeps the last failure message.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            With mData
                ' A row needs both Field and Argument unless Condition is a grouping or joining
                ' token (Or, +-, parentheses) or contains "exists". For example Field "Amount",
                ' Argument "" and Condition "=" fails here, while an empty Field with Condition
                ' "NOT EXISTS" goes on to the inner check. AndAlso skips the token tests whenever
                ' both values are present.
                If ((CStr(.Field("Field")) = "") Or (CStr(.Field("Argument")) = "")) AndAlso _
                        ((CStr(.Field("Condition")) <> "Or") And _
                        (CStr(.Field("Condition")) <> "+-") And _
                        (CStr(.Field("Condition")) <> "(") And _
                        (CStr(.Field("Condition")) <> ")") And _
                        (InStr(CStr(.Field("Condition")), "exists", CompareMethod.Text) = 0)) Then
                    ' The message key is translated from the server language into the user's
                    ' language.
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_FieldAndArgumentNeeded",
                                        SAFTypeLibNET.SAFLanguageEnum.SAFServerLanguage,
                                        SAFTypeLibNET.SAFLanguageEnum.SAFUserLanguage)
                    Return False
                Else
                    ' Once the local rule passes, the inner object's own validation decides, and
                    ' its error text is copied so callers read it through this object.
                    IsValid = mData.IsValid
                    If Not IsValid Then
                        mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription)
                    End If
                End If
            End With
        End Get
    End Property

    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' Order is set before the inner Init so that rows load sorted by SortNo, which AddNew
        ' relies on; LastRec then FirstRec leaves the cursor on the first row without changing the
        ' returned result.
        mData.Order = "SortNo"
        Init = mData.Init()
        mData.LastRec()
        mData.FirstRec()
    End Function

    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Dim lSortNo As Integer
        With mData
            ' The new number is read from the last row before AddNew moves the cursor to the empty
            ' new row. With SortNo ordering, a last SortNo of 4 gives the new row 5. If Order has
            ' been changed since Init, the last row need not hold the highest number.
            .LastRec()
            lSortNo = CInt(.Field("SortNo")) + 1
            AddNew = .AddNew()
            .Field("SortNo") = lSortNo
        End With
    End Function

    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        'default update routine
        Dim tmpObj As SAFTypeLibNET.ISAFObject
        ' A BBookingRow helper object is passed to the encoder together with the list name
        ' "BQList", and it is released after the call.
        tmpObj = mSAFConnect.Parent.NewObject("BBookingRow")
        ' Codes is rebuilt from Field, Condition and Argument on every save, so it always matches
        ' the edited values before the inner Update writes the row.
        mData.Field("Codes") = ServFunctions.SAFServFunctions.QueryIDToCode(mData.Field("Field"), mData.Field("Condition"), mData.Field("Argument"), tmpObj, "BQList")
        tmpObj = Nothing
        Return mData.Update()
    End Function

    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' Some keys are answered here and every other key is passed to the inner object.
            Select Case index
                ' The child and parent links describe the same layout: ID as the clustered primary
                ' key and a non-clustered index on IDBQSTATEMENTROW, matching the fields defined
                ' in InitFields.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFDefaultChildLink
                    Dim res As SAFParamsTypeLib.ISAFParams
                    res = mSAFConnect.Parent.newISAFParams()
                    With res
                        ServFunctions.SAFServFunctions.ParamsValue(res, "Clustered") = "ID"
                        ServFunctions.SAFServFunctions.ParamsValue(res, "Primary") = "ID"
                        ServFunctions.SAFServFunctions.ParamsValue(res, "I_BQStatmCondition_IDBQSTATEMENTROW", "Field_1") = "IDBQSTATEMENTROW"
                    End With
                    Return res
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFDefaultParentLink
                    Dim res As SAFParamsTypeLib.ISAFParams
                    res = mSAFConnect.Parent.newISAFParams()
                    With res
                        ServFunctions.SAFServFunctions.ParamsValue(res, "Clustered") = "ID"
                        ServFunctions.SAFServFunctions.ParamsValue(res, "Primary") = "ID"
                        ServFunctions.SAFServFunctions.ParamsValue(res, "I_BQStatmCondition_IDBQSTATEMENTROW", "Field_1") = "IDBQSTATEMENTROW"
                    End With
                    Return res
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Reading either of these keys moves a row: the inner object and the requested
                ' direction are packed into params and handed to MoveRow, so this getter acts as a
                ' command.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFMoveUp, SAFTypeLibNET.ISAFObjectAttributeEnum.SAFMoveDown
                    Dim res As SAFParamsTypeLib.ISAFParams
                    res = mSAFConnect.Parent.newISAFParams()
                    With res
                        ServFunctions.SAFServFunctions.ParamsValue(res, "OB") = mData
                        ServFunctions.SAFServFunctions.ParamsValue(res, "Direction") = index
                    End With
                    Return MoveRow(res)
                ' The list reports itself as sorted, which matches the SortNo ordering set in
                ' Init; default find behaviour is turned off.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFIsSorted
                    Return True
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFDefaultFindField
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFDefaultFindNextOnSave
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings are assigned by reference through the inner Attributes
            ' property, while strings and value types go through let_Attributes.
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
    ''' Reached both through Execute("MoveRow") and through the SAFMoveUp and SAFMoveDown attribute
    ''' reads; the actual move is done by the shared MoveRecord routine.
    ''' </summary>
    Public Function MoveRow(ByRef Params As SAFParamsTypeLib.ISAFParams)
        'VBD6ignore Broken link warning
        Return ServFunctions.SAFServFunctions.MoveRecord(Params)
    End Function

    Public Function UpdateTableStruc(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        Dim cod As String
        Dim QueryID As SAFTypeLibNET.ISAFObject
        Dim tmpObj As SAFTypeLibNET.ISAFObject
        Dim tmpCtn As Integer

        ' LastStrucChange defaults to 0. Comparing it with False means a value of 0 skips
        ' re-encoding; for example 39000 runs the block, while 0 or 39149 do not.
        tmpCtn = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
        If tmpCtn <> False And tmpCtn < 39149 Then
            With pParams
                ' Only the "Update_View" action re-encodes stored conditions; other actions go
                ' straight to the inner Execute at the end.
                If CStr(ServFunctions.SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then 'Encoding a query

                    ' With CodeToID switched off, one statement copies Argument into Codes for the
                    ' whole table; otherwise each row is encoded separately below.
                    If CInt(mSAFConnect.GetOption(0, "SAFQuery", "CodeToID", 0, False)) = 0 Then
                        mSAFConnect.ExecuteSQL("UPDATE " & SAFType & " SET Codes=Argument", SAFTypeLibNET.SQLExecuteEnum.SQLExecNoRecords)
                    Else
                        tmpObj = mSAFConnect.Parent.NewObject("BBookingRow")
                        ' A forward-only read over every row of the table named by SAFType, using
                        ' one shared helper object for encoding.
                        QueryID = mSAFConnect.Parent.InitObject("SELECT ID, Field, Argument, Condition FROM " & SAFType, "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFRSForwardOnly)
                        With QueryID
                            While Not .EOF
                                cod = ServFunctions.SAFServFunctions.QueryIDToCode(.Field("Field"), .Field("Condition"), .Field("Argument"), tmpObj, "BQList")
                                ' Single quotes in the code are doubled so that it fits inside the
                                ' N'...' literal, and each row is updated by its own ID.
                                mSAFConnect.ExecuteSQL("UPDATE " & SAFType & " SET Codes=N'" & Replace(cod, "'", "''") & "' WHERE ID=" & CStr(.Field("ID")), SAFTypeLibNET.SQLExecuteEnum.SQLExecDefault)
                                .NextRec()
                            End While
                        End With
                        QueryID = Nothing
                        tmpObj = Nothing
                    End If
                End If
            End With
        End If

        ' The same params are always forwarded to the inner object, whether or not re-encoding
        ' ran.
        UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams, 0)
    End Function

    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        ' Because params is ByRef, a caller that passes Nothing receives the new set, and a
        ' nonzero pID is stored in it under "ID" with sub-key "1".
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "MoveRow"
                Return MoveRow(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
        End Select

        ' Unmatched names are passed on with pID 0, since any ID is already in params.
        Return mData.Execute(name, params, 0)

    End Function

    ''' <summary>
    ''' Defines the schema once, when SAFConnect first creates the inner object; Clear removes any
    ''' existing definitions first.
    ''' </summary>
    Private Sub InitFields()
        Dim lFields As SAFTypeLibNET.ISAFFields
        Dim lField As SAFTypeLibNET.ISAFField

        lFields = mData.Fields
        lFields.Clear()

        lField = lFields.newField
        With lField
            ' A read-only numeric key that must be known, with a clustered index that matches the
            ' "Clustered" and "Primary" link settings.
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTNumber
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFMustBeKnown) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsReadOnly) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIdx_Clustered
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsReadOnly) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            ' Sort position: Init orders by it and AddNew fills it with the last value plus one.
            .Name = "SORTNO"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTNumber
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsUpdateable) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            .Name = "SAFINDEX"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTUnicode
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFMustRegister) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsReadOnly) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            .Name = "FIELD"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTUnicode
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFMustRegister) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsUpdateable) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            .Name = "CONDITION"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTUnicode
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFMustRegister) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsUpdateable) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            ' Computed text that Update and UpdateTableStruc derive from FIELD, CONDITION and
            ' ARGUMENT.
            .Name = "CODES"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTText
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsUpdateable) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            .Name = "ARGUMENT"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTText
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsUpdateable) = True
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            ' Hidden, read-only foreign key to the owning statement row, indexed under the name
            ' used in the link attributes.
            .Name = "IDBQSTATEMENTROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTNumber
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsReadOnly) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIsHidden) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFIdx_NonClustered
        End With
        lFields.Add(lField)
        lField = lFields.newField
        With lField
            ' A link field that resolves to the BQSTATEMENTROW row whose ID equals this row's
            ' IDBQSTATEMENTROW, by putting that value into the "ID=<?>" query.
            .Name = "BQSTATEMENTROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFDTLink
            .LinkObject = "BQSTATEMENTROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFForeignCluster
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQSTATEMENTROW"
            End With
        End With
        lFields.Add(lField)

        ' Base query over the table that UpdateTableStruc also updates through SAFType.
        mData.Query = "SELECT * FROM BQSTATMCONDITION"


    End Sub

    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' Also used as the table name in the SQL built by UpdateTableStruc.
            SAFType = "BQStatmCondition"
        End Get
    End Property

    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ' The cursor, navigation and editing members from here to Bookmark pass their arguments
        ' and results to mData unchanged.
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Count = mData.Count()
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFirstEqual) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        ' Goes through the Field setter so that dotted names and object values get the same
        ' handling.
        Me.Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Objects other than strings are assigned by reference; names containing a dot are
            ' treated as a path into a child object.
            If (IsReference(Value) AndAlso Not TypeOf Value Is String) Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                Dim tmpPos As Integer
                ' Child loading is switched on before the child is read so the linked object is
                ' present, and it stays switched on afterwards.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFMustLoadChilds, True)
                tmpPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                Dim tmpObj As SAFTypeLibNET.ISAFObject
                ' The name is split only at the first dot: "A.B.C" reads the object in field "A"
                ' and sets "B.C" on it as one name.
                tmpObj = mData.Field(Left(pIndex, tmpPos - 1))
                tmpObj.Field(Mid(pIndex, tmpPos + 1)) = Value
            Else
                'Let
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
        ' Goes through the Attributes setter so that object and value assignments are handled the
        ' same way.
        Me.Attributes(pIndex) = pValue
    End Sub

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            ' The inner object is created only on the first assignment; later assignments replace
            ' mSAFConnect but leave the inner object with the connection it was created with.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and connection are set on the inner object before InitFields defines its
                ' fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            ' Stored only here and not passed to the inner object, whose Parent is always this
            ' wrapper.
            mParent = Value
        End Set
    End Property
End Class
