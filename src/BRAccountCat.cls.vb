' Wraps a record-set object (mData) that the connection supplies, and passes most ISAFObject
' members straight through to it. On top of that it adds its own field layout, a validation rule
' for Code and duplicate category names, pre-save handling of DXCode, TS and SYS_FLAGS, the schema
' and relations attributes, and an AggregateRecords command reached through Execute. Setting
' SAFConnect must come first, because that setter creates mData and builds its fields; every other
' member uses mData. mErrorDescription is written by IsValid and Update and read back through the
' lastErrorDescription attribute. Option Compare Text makes the string comparisons in this file
' case-insensitive, including the Select Case in Execute.
Option Compare Text
Imports Mellaria.SAF.ServFunctions

<System.Runtime.InteropServices.ComVisible(True)> _
 <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> <System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> <System.Runtime.InteropServices.ProgId("BRAccountCat_NET.BRAccountCat")> Public Class BRAccountCat : Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Assigned by the SAFConnect setter; its Parent supplies translation, parameter objects and ad
    ''' hoc queries.
    ''' </summary>
    Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' The delegate that does the real record-set work, created once from the first connection; it
    ''' is Nothing until SAFConnect is set.
    ''' </summary>
    Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Only stored and returned by Parent; mData's own Parent is this object, not this value.
    ''' </summary>
    Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Returned by the lastErrorDescription attribute in place of mData's value, so only failures
    ''' recorded here are reported.
    ''' </summary>
    Private mErrorDescription As String

#Region "Component Code"
	Public Sub New()
        MyBase.New()
        ' Makes lastErrorDescription read as an empty string, not Nothing, before any failure.
        mErrorDescription = ""
    End Sub

    ''' <summary>
    ''' Checks run in order: delegate validity, then no current record, then a required Code, then
    ''' duplicate category names; in the first and third branches the Get ends without a Return, so
    ''' the property yields False.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_lastErrorDescription)
            ElseIf mData.EOF Then
                ' With no current record there is nothing to check, so the object counts as valid.
                Return True
            ElseIf IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The translated field caption is joined directly to the translated error text,
                ' with no separator.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_LANG_FIELDS, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_LANG_CAPTIONS) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_LANG_FIELDS, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_LANG_CAPTIONS)
            Else
                ' Drops the last three characters of the type name, so "BRAccountCat" (12
                ' characters) gives "BRAccount"; the tables become BRAccountCatRel and
                ' BRAccountCat, and the key columns become IDBRAccount and IDBRAccountCat.
                Dim nameCatRel As String = Left(ISAFObject_SAFType, Len(ISAFObject_SAFType) - 3)
                Dim mySAFRecordSet As Mellaria.SAF.SAFTypeLibNET.ISAFObject
                ' The duplicate check only runs when the category, after trimming, is not blank.
                If Not IsDBNull(mData.Field("Category")) AndAlso Trim(CStr(mData.Field("Category"))) <> "" Then
                    ' Finds any account linked to this category that has more than one relation
                    ' row to categories stored under this name. Doubling apostrophes keeps the
                    ' name inside its N'' literal. Names are compared as stored, so this record's
                    ' own row counts only if its saved name already matches.
                    mySAFRecordSet = mSAFConnect.Parent.InitObject("select top 1 A.ID" & nameCatRel & ", B.Category" & vbCrLf & _
                                                                  "from " & nameCatRel & "CatRel A with (nolock) inner join " & nameCatRel & "Cat B with (nolock) on A.ID" & nameCatRel & "Cat=B.ID" & vbCrLf & _
                                                                   "where B.Category=N'" & Replace(Trim(CStr(mData.Field("Category"))), "'", "''") & "'" & vbCrLf & _
                                                                   "      and A.ID" & nameCatRel & " in (select ID" & nameCatRel & " from " & nameCatRel & "CatRel where ID" & nameCatRel & "Cat=" & CStr(Val(mData.Field("ID"))) & ")" & vbCrLf & _
                                                                   "group by A.ID" & nameCatRel & ", B.Category" & vbCrLf & _
                                                                   "having Count(*)>1", "", "", "", Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.SAF_RECORDSET_READONLY)
                    ' Any returned row means some account would see two categories with the same
                    ' name.
                    If mySAFRecordSet.EOF = False Then
						mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName", Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_LANG_FIELDS, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_LANG_CAPTIONS) & " " & mSAFConnect.Parent.Translate("Err_CatRel", Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_LANG_FIELDS, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum.SAF_LANG_CAPTIONS)
						mySAFRecordSet = Nothing
						Return False
                    End If
                    mySAFRecordSet = Nothing
                End If
                ' Reached when the category is blank or no duplicate was found.
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when every nonzero ID aggregates successfully; otherwise the result is
    ''' never assigned and the function returns Nothing.
    ''' </summary>
    Public Function AggregateRecords(ByRef Params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
		Dim id As Integer
		Dim sr As Mellaria.SAF.SAFTypeLibNET.ISAFObject
		Dim success As Boolean = True
		Dim mySAFParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams

        ' Each entry under "ID" supplies one record ID; a failure marks the whole call as failed
        ' but the remaining IDs are still processed.
        For Each mySAFParams In ParamsObject(Params, "ID")
            id = ParamsValue(mySAFParams, "")
            If id <> 0 Then
                ' The delegate and the full parameter set are passed on for each ID, so TargetID
                ' and any other options reach every call.
                If Not AggrRec(mData, id, Params) Then success = False
            End If
        Next

        If success Then
            ' Writes a log entry only when auditing of this type is in forced mode; it runs after
            ' all aggregation and only if every ID succeeded.
            If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, Mellaria.SAF.SAFTypeLibNET.SacAuditModeEnum.SAC_AUDIT_MODE_FORCED) = Mellaria.SAF.SAFTypeLibNET.SacAuditModeEnum.SAC_AUDIT_MODE_FORCED Then
                ' TargetID passes through CInt before it goes into the SQL text, so only an
                ' integer literal is inserted; "17" becomes WHERE ID=17.
                sr = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CStr(CInt(ParamsValue(Params, "TargetID"))), "", "", "", Mellaria.SAF.SAFTypeLibNET.SAFRecordSetType.SAF_RECORDSET_READONLY)
                ' If the target row no longer exists, nothing is logged, but the call still
                ' reports success.
                If sr.EOF = False Then
                    mSAFConnect.WriteLog(Mellaria.SAF.SAFTypeLibNET.LogActionEnum.ACTION_UPDATE, ISAFObject_SAFType, ParamsValue(Params, "TargetID"), ISAFObject_SAFType + " Aggregated/Updated", sr.Field("Code"), 0)
                End If
                sr = Nothing
            End If
            AggregateRecords = True
        End If
    End Function

	''' <summary>
	''' Also used to build table names in IsValid and AggregateRecords, so changing it changes those
	''' queries.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
		Get
			Return "BRAccountCat"
		End Get
    End Property

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        ' The part after the colon belongs to the same single-line If, so pID is applied only when
        ' the caller passed no parameters; it becomes ID entry "1", which AggregateRecords then
        ' reads as a single ID.
        If params Is Nothing Then params = mSAFConnect.Parent.newISAFParams() : If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        Select Case name
            Case "AggregateRecords" : Return AggregateRecords(params)
            ' Any other command goes to the delegate with an ID of 0; pID is not forwarded.
            Case Else : Return mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Clears and rebuilds the delegate's field list; the order of the Add calls sets the field
    ''' order. It is called once, from the SAFConnect setter.
    ''' </summary>
    Private Sub InitFields()
		Dim fields As Mellaria.SAF.SAFTypeLibNET.ISAFFields
		Dim field As Mellaria.SAF.SAFTypeLibNET.ISAFField
		fields = mData.Fields
		fields.Clear()
		field = fields.newField
		With field
			.Name = "ID"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_INT32
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_readOnly) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_hidden) = True
			' ID is the primary key, matching the Primary and Clustered entries in the schema
			' attribute.
			.IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.IDX_PRIMARY
		End With
		fields.Add(field)
		field = fields.newField
		With field
			' Update clears bit value 256 in this field before every save.
			.Name = "SYS_FLAGS"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_INT16
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_hidden) = True
		End With
		fields.Add(field)
		field = fields.newField
		With field
			.Name = "RECORD_STATE"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
			.Size = 1
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_serviceUsage) = True
		End With
		fields.Add(field)
		field = fields.newField
		With field
			' Set to the current time by Update on each save.
			.Name = "TS"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_DATETIME
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_hidden) = True
		End With
		fields.Add(field)
		field = fields.newField
		With field
			.Name = "SAFINDEX"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
			.Size = 127
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_calculated) = True
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_hidden) = True
		End With
		fields.Add(field)
		field = fields.newField
		With field
			.Name = "NAME"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
			.Size = 127
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_calculated) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_serviceUsage) = True
        End With
		fields.Add(field)
        field = fields.newField
        With field
            .Name = "DXCODE"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
            .Size = 127
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_calculated) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_serviceUsage) = True
            ' These unique indexes on DXCODE and CODE match the U_BRAccountCat_DXCODE and
            ' U_BRAccountCat_CODE entries in the schema attribute.
            .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.IDX_UNIQUE
        End With
        fields.Add(field)
		field = fields.newField
		With field
			.Name = "CODE"
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
			.Size = 127
			.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_calculated) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_serviceUsage) = True
            .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.IDX_UNIQUE
        End With
		fields.Add(field)
        field = fields.newField
        With field
            .Name = "CATEGORY"
            .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_STRING
            .Size = 127
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_calculated) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.PROPERTY_serviceUsage) = True
        End With
        fields.Add(field)
		field = fields.newField
		With field
			.Name = "BRACCOUNTCATREL"
			' A one-to-many dependent child collection: its rows are those whose IDBRACCOUNTCAT
			' equals this record's ID, as set by the link property below.
			.FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.SAF_ARRAY
			.LinkObject = "BRACCOUNTCATREL"
			.LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.LINK_ECARDINALITY_ONE_TO_MANY Or Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.LINK_EMANAGEMENT_DEPENDENT Or Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.LINK_FORWARD_RELATION
			.LinkQuery = "IDBRACCOUNTCAT=<?>"
			With .LinkProperty
				.Name = "IDBRACCOUNTCAT"
				.Value = "ID"
			End With
		End With
		fields.Add(field)
		' The query is set after the fields are defined, so it reads every column of the table
		' into the layout above.
		mData.Query = "SELECT * FROM BRACCOUNTCAT"
	End Sub

	Private Function ISAFObject_Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
		' Initialisation is left to the delegate, which uses the fields and query built by
		' InitFields.
		Return mData.Init()
	End Function

	Private Function ISAFObject_AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
		' Editing, navigation and counting members from here on pass straight to mData, adding
		' nothing of their own.
		ISAFObject_AddNew = mData.AddNew
	End Function
    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        ' A missing DXCode is generated; an existing one is overwritten with Code only when the
        ' UpdateRegisterXML user option is on.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = SAFServFunctions.GetDXCode(mData, "")
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now
        ' x And (x Xor 256) clears bit 256 and keeps the others. For example, 260 Xor 256 = 4 and
        ' 260 And 4 = 4; for 4, 4 Xor 256 = 260 and 4 And 260 = 4.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        Dim pError As String
		' The uniqueness check runs before the delegate writes anything. On failure the pending
		' edit is cancelled first, then refresh is switched off and the error is stored on both
		' the delegate and this object.
		pError = SAFServFunctions.CheckUniqueFields(mData)
		If Not pError = "" Then
			ISAFObject_CancelUpdate()
			mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_refreshRecordSet) = False
			mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_lastErrorDescription) = pError
			mErrorDescription = pError
			Return False
		End If
		ISAFObject_Update = mData.Update
	End Function

	Private Function ISAFObject_CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
		' Also called by Update when the uniqueness check fails.
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function
	Private Function ISAFObject_Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
		ISAFObject_Delete = mData.Delete
	End Function
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function

	Private Function ISAFObject_FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec()
	End Function

	Private Function ISAFObject_LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec()
	End Function

	Private Function ISAFObject_PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec()
	End Function

	Private Function ISAFObject_NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec()
	End Function

	Private ReadOnly Property ISAFObject_Count() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count
		End Get
	End Property

	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function

	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum.SAF_FIND_NEXT) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
		ISAFObject_Find = mData.Find(vFind, direction)
	End Function

	Private Function ISAFObject_ChangeStructure(ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
		ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function

	Private ReadOnly Property Mellaria_SAF_ISAFObject_LinkProperty() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
		Get
			Return mData.LinkProperty
		End Get
	End Property

	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
		ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function

	Private ReadOnly Property ISAFObject_Fields() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
		Get
			Return mData.Fields
		End Get
	End Property

	Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
		' Goes through the Field setter, so dotted names and object values get the same handling
		' there.
		ISAFObject_Field(pIndex) = pValue
	End Sub

	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Object references other than strings go through property assignment; strings and
			' other values go through let_Field.
			If IsReference(Value) AndAlso Not TypeOf Value Is String Then
				mData.Field(pIndex) = Value
			Else
				' A name such as "A.B" is split at the first dot only. Child A gets field "B", so
				' "A.B.C" sets "B.C" on A. The getChild attribute is switched on first and is not
				' reset afterwards.
				If InStr(1, pIndex, ".") > 0 Then
					'utilizzato per gestire i campi associati tramite unique
                    mData.let_Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_getChild, True)
                    Dim dotPos As Integer = InStr(1, pIndex, ".")
					Dim child As Mellaria.SAF.SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
					child.Field(Mid(pIndex, dotPos + 1)) = Value
				Else
					mData.let_Field(pIndex, Value)
				End If
			End If
		End Set
	End Property

	Private Property ISAFObject_Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
		Get
			Return mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property

	Private Property ISAFObject_Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property

	Private Property ISAFObject_Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property

	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
		Get
			Return mData.BOF()
		End Get
	End Property
	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
	End Property

	Private Property ISAFObject_Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
		Get
			Return mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property

    Private Sub ISAFObject_let_Attributes(pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' Answers schema, relations, error, read-only, locked and behaviour locally; every
            ' other attribute comes from the delegate.
            Select Case index
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_schema
                    Dim mySAFParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
                    mySAFParams = mSAFConnect.Parent.newISAFParams()
                    ' Describes the same indexes that InitFields declares on the fields: ID as
                    ' clustered and primary, plus one unique index each on DXCODE and CODE.
                    ParamsValue(mySAFParams, "Clustered") = "ID" 'indice principale
                    ParamsValue(mySAFParams, "Primary") = "ID" 'indice primario
                    ParamsValue(mySAFParams, "U_BRAccountCat_DXCODE", "Unique") = True
                    ParamsValue(mySAFParams, "U_BRAccountCat_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(mySAFParams, "U_BRAccountCat_CODE", "Unique") = True
                    ParamsValue(mySAFParams, "U_BRAccountCat_CODE", "Field_1") = "CODE"
                    Return mySAFParams
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_relations
                    ' Eleven rows, 0 to 10, each holding a type name, the column that refers to
                    ' this record, and False. VPSettlements appears twice because two of its
                    ' columns point here.
                    Dim Relations(10, 2) As Object
                    Relations(0, 0) = "BRAccountCatRel" : Relations(0, 1) = "IDBRACCOUNTCAT" : Relations(0, 2) = False
                    Relations(1, 0) = "BQStatementRow" : Relations(1, 1) = "IDBRACCOUNTCAT" : Relations(1, 2) = False
                    Relations(2, 0) = "BPBalance" : Relations(2, 1) = "IDBRACCOUNTCAT" : Relations(2, 2) = False
                    Relations(3, 0) = "BPDaybook" : Relations(3, 1) = "IDBRACCOUNTCAT" : Relations(3, 2) = False
                    Relations(4, 0) = "BPFlow" : Relations(4, 1) = "IDBRACCOUNTCAT" : Relations(4, 2) = False
                    Relations(5, 0) = "BPGLedger" : Relations(5, 1) = "IDBRACCOUNTCAT" : Relations(5, 2) = False
                    Relations(6, 0) = "VPBalanceDebt" : Relations(6, 1) = "IDBRACCOUNTCAT" : Relations(6, 2) = False
                    Relations(7, 0) = "VPInvoicesMadeOut" : Relations(7, 1) = "IDBRACCOUNTCAT" : Relations(7, 2) = False
                    Relations(8, 0) = "VPFlow" : Relations(8, 1) = "IDBRACCOUNTCAT" : Relations(8, 2) = False
                    Relations(9, 0) = "VPSettlements" : Relations(9, 1) = "IDBRACCOUNTCAT" : Relations(9, 2) = False
                    Relations(10, 0) = "VPSettlements" : Relations(10, 1) = "IDINVOICEACCOUNTCAT" : Relations(10, 2) = False
                    Return Relations
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_lastErrorDescription
                    Return mErrorDescription
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_readOnly
                    ' Read-only and locked are always reported as False, whatever the delegate
                    ' holds.
                    Return False
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_locked
                    Return False
                Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.PROPERTY_behaviour
                    Return 97
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Uses the same reference-versus-value split as the Field setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property


    Private Property ISAFObject_Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            ' The delegate is created and its fields built only on the first assignment. Later
            ' assignments change only mSAFConnect, and mData keeps the connection it was given
            ' first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The delegate's Parent is set to this wrapper, so it can reach the wrapper's
                ' members.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property
#End Region
End Class
