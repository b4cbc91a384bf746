' Defines a record-set object for the BRACCOUNT table. It wraps an inner ISAFObject obtained from
' the connection and passes nearly every ISAFObject member through to it. Setting SAFConnect
' creates that inner object once, makes this wrapper its Parent, and builds the field list and
' base query, so that setter has to run before any other member. On top of the pass-through, the
' class adds its own validation and a pre-save step that fills DXCode, ExportCode, TS and
' SYS_FLAGS and then checks uniqueness. It also offers an AggregateRecords command reached through
' Execute, and fixed answers for several attributes such as index definitions and the table of
' objects that reference an account. Option Compare Text makes string = and Select Case
' comparisons in this file case-insensitive, so Execute matches "aggregaterecords" in any letter
' case.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None no class interface is generated and ISAFObject is the default
''' interface, so COM clients see only ISAFObject members. From COM, the public AggregateRecords is
''' reachable only through Execute.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
<System.Runtime.InteropServices.ProgId("BRAccount_NET.BRAccount")> _
Public Class BRAccount
    Implements ISAFObject
    ''' <summary>
    ''' Connection given to the SAFConnect setter. It is used for translation, new params objects,
    ''' user options, audit lookup and logging. Each later set replaces it without rebuilding mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the actual record-set work. It stays Nothing until SAFConnect is
    ''' first set, and only that setter assigns it. Calling any forwarding member before then raises
    ''' NullReferenceException.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent of this wrapper as assigned by the caller. It is kept apart from mData.Parent, which
    ''' the SAFConnect setter points at this wrapper.
    ''' </summary>
    Private mParent As ISAFObject

    ''' <summary>
    ''' Filled by IsValid and by a failed Update, and read back through the SAFLastErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Checks run in a fixed order: the inner object's own validity, then EOF, then Code. When the
    ''' inner object fails, its error text is copied into mErrorDescription, so reading
    ''' SAFLastErrorDescription from this wrapper still reports the inner reason.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If (Not mData.IsValid) Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFLastErrorDescription)
                Return False
            End If

            ' With no current record there is no Code to test, so an empty or exhausted set counts
            ' as valid.
            If mData.EOF Then Return True

            ' A Code of DBNull or "" fails. A value made only of spaces passes, because the test
            ' is a literal comparison with "".
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated field name followed directly by the translated
                ' error text, with no separator added here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Runs AggrRec against mData for each ID listed under the "ID" group of Params, then logs the
    ''' TargetID record if auditing is on. The result stays Nothing unless at least one AggrRec call
    ''' returns True, in which case it is the Boolean True. A caller therefore sees Nothing rather
    ''' than False when nothing was aggregated.
    ''' </summary>
    Public Function AggregateRecords(ByRef Params As ISAFParams) As Object
        Dim ID As Integer

        AggregateRecords = Nothing
        ' Each child of the "ID" group carries one record ID as its unnamed value. When Execute is
        ' given only pID, it builds exactly such a group with a single child "1".
        For Each vDefElem As ISAFParams In ParamsObject(Params, "ID")
            ID = ParamsValue(vDefElem, "")
            ' An ID of 0 is skipped, so an entry whose value converts to 0 triggers no AggrRec
            ' call.
            If ID <> 0 Then
                If AggrRec(mData, ID, Params) Then
                    AggregateRecords = True
                End If
            End If
        Next vDefElem

        ' Logging depends only on GetAudit returning 4 for this type. It runs whether or not any
        ' record above was aggregated.
        If mSAFConnect.GetAudit(0, "REGISTER", SAFType, 0, 4) = 4 Then
            ' CInt before CStr forces TargetID into whole-number text in the SQL, e.g. a TargetID
            ' of 12 gives "SELECT Code FROM BRAccount WHERE ID=12". A TargetID that cannot convert
            ' to Integer throws here. The table name comes from the SAFType string.
            Dim vTempRecordSet As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CStr(CInt(ParamsValue(Params, "TargetID"))))
            ' If the target record is not found, no log entry is written.
            If Not (vTempRecordSet.EOF) Then
                mSAFConnect.WriteLog(LogActionEnum.SAFToLog, SAFType, ParamsValue(Params, "TargetID"), SAFType & " Aggregated/Updated", vTempRecordSet.Field("Code"))
            End If
            vTempRecordSet = Nothing

        End If
    End Function


    ''' <summary>
    ''' Only "AggregateRecords" is handled here. Every other command name goes, with the same
    ''' params, to mData.Execute.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' params is ByRef, so a params object created here is handed back to the caller. pID is
        ' used only when no params were passed; when params are supplied, pID is ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ' Stores pID as child "1" of the "ID" group, the shape AggregateRecords iterates.
                ' For example, Execute("AggregateRecords", Nothing, 7) ends up passing 7 to
                ' AggrRec.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
        End Select

        Return mData.Execute(name, params)
    End Function

#Region "SAFObject"
    ''' <summary>
    ''' Builds the schema from scratch. Clear comes first so a repeat call does not duplicate
    ''' fields. Each field is then configured through newField and appended, so the Add order is the
    ''' field order. The base query is set last.
    ''' </summary>
    Private Sub InitFields()
        Dim mField As ISAFField
        With mData.Fields
            .Clear()
            mField = .newField
            With mField
                ' ID is the only field marked as primary key and the only field given a unique
                ' index here. The SAFParams attribute also names it as the clustered and primary
                ' index.
                .Name = "ID"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFPrimaryKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNotOnReport) = True
                .IndexType = IndexTypeEnum.SAFUnique
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFLongInteger
                .Attributes(ISAFFieldAttributeEnum.SAFNotOnReport) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' RECORD_STATE, TYPE and the REQ... fields that follow all share one shape:
                ' one-character text with SAFCollection set. A further field of this kind is added
                ' by copying one block and keeping the newField/Add pair around it.
                .Name = "RECORD_STATE"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "TYPE"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "TS"
                .FType = SAFDataType.SAFDateTime
                .Attributes(ISAFFieldAttributeEnum.SAFNotOnReport) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' SAFINDEX is 127-character entered text kept off reports. It is the only entered
                ' text field without SAFCollection.
                .Name = "SAFINDEX"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFEntered) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNotOnReport) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQWORKER"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGRTAX"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGRPROJECT"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGRDEPARTMENT"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGRCOMPANY"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGRARTICLE"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGBREGISTER5"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGBREGISTER4"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGBREGISTER3"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGBREGISTER2"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGBREGISTER1"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGAREGISTER5"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGAREGISTER4"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGAREGISTER3"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGAREGISTER2"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQGAREGISTER1"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "REQDRSTORE"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' NAME_ENG, NAME, EXPORTCODE, DXCODE and CODE are 127-character entered text
                ' fields in collections. Only DXCODE and CODE also get an index.
                .Name = "NAME_ENG"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFEntered) = True
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "NAME"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFEntered) = True
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "EXPORTCODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFEntered) = True
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' DXCODE and CODE are given a non-unique field index here. The SAFParams attribute
                ' declares the unique indexes U_BRAccount_DXCODE and U_BRAccount_CODE on these
                ' same columns, and Update calls CheckUniqueFields before saving.
                .Name = "DXCODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFEntered) = True
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
                .IndexType = IndexTypeEnum.SAFNonUnique

            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "CODE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFEntered) = True
                .Attributes(ISAFFieldAttributeEnum.SAFCollection) = True
                .IndexType = IndexTypeEnum.SAFNonUnique

            End With
            .Add(mField)
            mField = .newField
            With mField
                ' In a link field, LinkProperty ties the linked object's IDBRACCOUNT column to
                ' this record's ID, and LinkQuery selects linked rows by that column. Both the
                ' category and type relations carry cascade notification and cascade update.
                .Name = "BRACCOUNTCATREL"
                .FType = SAFDataType.SAFLink
                .LinkObject = "BRACCOUNTCATREL"
                .LinkAttributes = LinkAttributeEnum.SAFCascadeNotification + LinkAttributeEnum.SAFCascadeUpdate
                .LinkQuery = "IDBRACCOUNT=<?>"
                With .LinkProperty
                    .Name = "IDBRACCOUNT"
                    .Value = "ID"
                End With
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "BRACCOUNTTYPEREL"
                .FType = SAFDataType.SAFLink
                .LinkObject = "BRACCOUNTTYPEREL"
                .LinkAttributes = LinkAttributeEnum.SAFCascadeNotification + LinkAttributeEnum.SAFCascadeUpdate
                .LinkQuery = "IDBRACCOUNT=<?>"
                With .LinkProperty
                    .Name = "IDBRACCOUNT"
                    .Value = "ID"
                End With
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' Two links point at BBOOKINGROW, one through IDD_ACCOUNT and one through
                ' IDC_ACCOUNT, so both account columns of a booking row are covered. Unlike the
                ' relation links above, these carry cascade update only.
                .Name = "D_BOOKINGROW"
                .FType = SAFDataType.SAFLink
                .LinkObject = "BBOOKINGROW"
                .LinkAttributes = LinkAttributeEnum.SAFCascadeUpdate
                .LinkQuery = "IDD_ACCOUNT=<?>"
                With .LinkProperty
                    .Name = "IDD_ACCOUNT"
                    .Value = "ID"
                End With
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "C_BOOKINGROW"
                .FType = SAFDataType.SAFLink
                .LinkObject = "BBOOKINGROW"
                .LinkAttributes = LinkAttributeEnum.SAFCascadeUpdate
                .LinkQuery = "IDC_ACCOUNT=<?>"
                With .LinkProperty
                    .Name = "IDC_ACCOUNT"
                    .Value = "ID"
                End With
            End With
            .Add(mField)
        End With
        ' Base query, returned by the Query property until a caller replaces it.
        mData.Query = "SELECT * FROM BRACCOUNT"
    End Sub

    ''' <summary>
    ''' Type name used for the audit lookup, in log entries, and as the table name in the SQL of
    ''' AggregateRecords. It is separate from the numeric SAFType attribute, which the Attributes
    ''' getter reports as 53.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "BRAccount"
        End Get
    End Property

    ''' <summary>
    ''' Init, AddNew, CancelUpdate, Delete, the navigation members and the properties below pass
    ''' straight through to mData; Update is the one save-path member that adds work of its own.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    ''' <summary>
    ''' Prepares the current record before the inner save. It fills DXCode, stamps TS, clears one
    ''' SYS_FLAGS bit, fills ExportCode and then checks uniqueness. IsValid is not called here. A
    ''' uniqueness conflict stops the save and leaves the conflict text for SAFLastErrorDescription.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim vResult As String

        ' An empty DXCode is generated from the record. A filled DXCode is overwritten with Code
        ' only when the GDocument / UpdateRegisterXML user option is true, which keeps DXCode
        ' following Code on each save.
        If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData)
        Else
            If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML")) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        ' TS takes the local time from Now on every save attempt, including attempts that the
        ' uniqueness check then rejects.
        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears only the bit worth 256 and leaves every other bit alone. For
        ' example, 257 gives 257 And 1 = 1, and 1 gives 1 And 257 = 1. The value is written
        ' through mData.let_Field directly, bypassing this class's dotted-name handling.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))
        ' ExportCode is filled only when empty and, unlike DXCode, is never overwritten from Code.
        If IsDBNull(mData.Field("ExportCode")) OrElse CStr(mData.Field("ExportCode")) = "" Then
            mData.Field("ExportCode") = GetDXCode(mData)
        End If
        'Uniqueness check...
        vResult = CheckUniqueFields(mData)
        ' A non-empty result is the error text. The pending edit is cancelled and
        ' SAFFromRelationInsert is reset. The text is then stored both on the inner object and in
        ' mErrorDescription, so it is visible whichever object's attribute is read.
        If vResult <> "" Then
            CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.SAFFromRelationInsert) = False
            mData.Attributes(ISAFObjectAttributeEnum.SAFLastErrorDescription) = vResult
            mErrorDescription = vResult
            Return False
        End If
        ' Reached only when no conflict was found; the inner Update result is returned unchanged.
        Return mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    ''' <summary>
    ''' Delete is forwarded as is; this class does not consult its own SAFObjectLinks table before
    ''' deleting.
    ''' </summary>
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

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFromFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Changes structure on the inner object only. Setting SAFConnect again later does not rerun
    ''' InitFields, because mData already exists by then.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults (-1 rows, Nothing start and fields, bookmarks included) are passed unchanged to
    ''' the inner GetRows.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter, so dotted names and object values get the same handling as a
    ''' direct property assignment.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The setter picks one of three paths, in this order: object references, dotted names, plain
    ''' values.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Set(ByVal Value As Object)
            Dim vDotPosition As Integer
            Dim mSAFObject As ISAFObject
            ' Checked first, so an object value is assigned to mData.Field under the full name
            ' even if that name contains a dot. Strings are reference types, but they are sent
            ' down the value paths.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                mData.let_Attributes(ISAFObjectAttributeEnum.SAFSorting, True)
                vDotPosition = InStr(1, pIndex, ".", CompareMethod.Binary)
                mSAFObject = mData.Field(Left(pIndex, vDotPosition - 1))
                mSAFObject.Field(Mid(pIndex, vDotPosition + 1)) = Value
            Else
                ' Plain values use let_Field, the value-assignment form, instead of the object
                ' assignment used above.
                mData.let_Field(pIndex, Value)
            End If
        End Set
        Get
            ' Reads do not split dotted names; the whole index string goes to mData.Field.
            Field = mData.Field(pIndex)
        End Get
    End Property

    ''' <summary>
    ''' Exposed to ISAFObject as Order; only the private name differs, and it reads and writes
    ''' mData.Order.
    ''' </summary>
    Private Property Sort() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter

        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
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
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the Attributes setter, so object and value assignments are split the same way
    ''' as a direct set.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The setter never intercepts: every attribute is written to mData. The getter answers some
    ''' attributes itself, so for those a value written here is not what this wrapper reads back.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Set(ByVal Value As Object)
            'This is the only way to Set object references...
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
        Get
            ' Several attributes are answered here rather than by the inner object. SAFToSave
            ' and SAFMemberQuery are always False and SAFType is always 53.
            ' SAFLastErrorDescription returns the last message IsValid or Update stored in
            ' mErrorDescription. Every other attribute falls
            ' through to mData.
            Select Case index
                ' Builds a fresh params object on each read. ID is named as both the clustered and
                ' the primary index. Two unique indexes, U_BRAccount_DXCODE and U_BRAccount_CODE,
                ' each list their single column under Field_1.
                Case ISAFObjectAttributeEnum.SAFParams
                    Dim mParams As ISAFParams
                    mParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(mParams, "Clustered") = "ID"
                    ParamsValue(mParams, "Primary") = "ID"
                    ParamsValue(mParams, "U_BRAccount_DXCODE", "Unique") = True
                    ParamsValue(mParams, "U_BRAccount_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(mParams, "U_BRAccount_CODE", "Unique") = True
                    ParamsValue(mParams, "U_BRAccount_CODE", "Field_1") = "CODE"
                    Return mParams
                Case ISAFObjectAttributeEnum.SAFObjectLinks
                    ' Each row holds an object name, the column in that object that refers to an
                    ' account, and a Boolean. The bounds 97 and 2 give 98 rows of three cells.
                    ' Adding a row requires raising the first bound, or writing index 98 throws
                    ' IndexOutOfRangeException, and any row left unwritten stays Nothing. An
                    ' object appears once per referencing column, e.g. BBookingRow twice, for
                    ' IDD_ACCOUNT and IDC_ACCOUNT.
                    Dim vArray(,) As Object = New Object(97, 2) {}
                    vArray(0, 0) = "GRCompany"
                    vArray(0, 1) = "IDDEBTACCOUNT"
                    vArray(0, 2) = True

                    vArray(1, 0) = "GRCompany"
                    vArray(1, 1) = "IDPURCHASEACCOUNT"
                    vArray(1, 2) = True

                    vArray(2, 0) = "GRCompany"
                    vArray(2, 1) = "IDPADVANCEACCOUNT"
                    vArray(2, 2) = True

                    vArray(3, 0) = "GRCompany"
                    vArray(3, 1) = "IDSADVANCEACCOUNT"
                    vArray(3, 2) = True

                    vArray(4, 0) = "GRBankAccount"
                    vArray(4, 1) = "IDBRACCOUNT"
                    vArray(4, 2) = True

                    vArray(5, 0) = "GRArticle"
                    vArray(5, 1) = "IDEXPENSEACCOUNT"
                    vArray(5, 2) = True
                    vArray(6, 0) = "GRArticle"
                    vArray(6, 1) = "IDSTOREACCOUNT"
                    vArray(6, 2) = True
                    vArray(7, 0) = "GRArticle"
                    vArray(7, 1) = "IDREALACCOUNT"
                    vArray(7, 2) = True
                    vArray(8, 0) = "GRArticle"
                    vArray(8, 1) = "IDREALEXPENSEACCOUNT"
                    vArray(8, 2) = True
                    vArray(9, 0) = "CADocRow"
                    vArray(9, 1) = "IDBRACCOUNT"
                    vArray(9, 2) = True
                    vArray(10, 0) = "CADocRow"
                    vArray(10, 1) = "IDSENDERACCOUNT"
                    vArray(10, 2) = True
                    vArray(11, 0) = "CRCapitalAssets"
                    vArray(11, 1) = "IDREALEXPENSEACCOUNT"
                    vArray(11, 2) = True
                    vArray(12, 0) = "CRCapitalAssets"
                    vArray(12, 1) = "IDASSETSACCOUNT"
                    vArray(12, 2) = True
                    vArray(13, 0) = "CRCapitalAssets"
                    vArray(13, 1) = "IDAMORTACCOUNT"
                    vArray(13, 2) = True
                    vArray(14, 0) = "CRCapitalAssets"
                    vArray(14, 1) = "IDEXPENSEACCOUNT"
                    vArray(14, 2) = True
                    vArray(15, 0) = "CPReportRow"
                    vArray(15, 1) = "IDBRACCOUNT"
                    ' This is the first False entry. The third cell is False for CPReportRow,
                    ' BRAccountCatRel, BRAccountTypeRel, BTBookingRow, BPBookingRow, BPBalanceRow,
                    ' BPDaybookRow, BPFlowRow, BPGLedgerRow, VPIMadeOutDoc, VPIMadeOutVoucher,
                    ' GPCReportRow, WQReportRow, WPStatementRow, WPPersonRows, WPPayrollTaxRow and
                    ' WPReportRow, and True for every other row.
                    vArray(15, 2) = False
                    vArray(16, 0) = "GDDraftRow"
                    vArray(16, 1) = "IDBRACCOUNT"
                    vArray(16, 2) = True
                    vArray(17, 0) = "GUDocumentRow"
                    vArray(17, 1) = "IDBRACCOUNT"
                    vArray(17, 2) = True
                    vArray(18, 0) = "BRAccountCatRel"
                    vArray(18, 1) = "IDBRACCOUNT"
                    vArray(18, 2) = False
                    vArray(19, 0) = "BRAccountTypeRel"
                    vArray(19, 1) = "IDBRACCOUNT"
                    vArray(19, 2) = False
                    vArray(20, 0) = "BBookingRow"
                    vArray(20, 1) = "IDD_ACCOUNT"
                    vArray(20, 2) = True
                    vArray(21, 0) = "BBookingRow"
                    vArray(21, 1) = "IDC_ACCOUNT"
                    vArray(21, 2) = True
                    vArray(22, 0) = "BDBookingORow"
                    vArray(22, 1) = "IDD_ACCOUNT"
                    vArray(22, 2) = True
                    vArray(23, 0) = "BDBookingORow"
                    vArray(23, 1) = "IDC_ACCOUNT"
                    vArray(23, 2) = True
                    vArray(24, 0) = "BTBookingRow"
                    vArray(24, 1) = "IDD_ACCOUNT"
                    vArray(24, 2) = False
                    vArray(25, 0) = "BTBookingRow"
                    vArray(25, 1) = "IDC_ACCOUNT"
                    vArray(25, 2) = False
                    vArray(26, 0) = "BPBookingRow"
                    vArray(26, 1) = "IDD_ACCOUNT"
                    vArray(26, 2) = False
                    vArray(27, 0) = "BPBookingRow"
                    vArray(27, 1) = "IDC_ACCOUNT"
                    vArray(27, 2) = False
                    vArray(28, 0) = "BQClosingRelation"
                    vArray(28, 1) = "IDBRACCOUNT"
                    vArray(28, 2) = True
                    vArray(29, 0) = "BQClosingRelationRow"
                    vArray(29, 1) = "IDBRACCOUNT"
                    vArray(29, 2) = True
                    vArray(30, 0) = "BPBalanceRow"
                    vArray(30, 1) = "IDBRACCOUNT"
                    vArray(30, 2) = False
                    vArray(31, 0) = "BPDaybookRow"
                    vArray(31, 1) = "IDD_ACCOUNT"
                    vArray(31, 2) = False
                    vArray(32, 0) = "BPDaybookRow"
                    vArray(32, 1) = "IDC_ACCOUNT"
                    vArray(32, 2) = False
                    vArray(33, 0) = "BPFlowRow"
                    vArray(33, 1) = "IDBRACCOUNT"
                    vArray(33, 2) = False
                    vArray(34, 0) = "BPGLedgerRow"
                    vArray(34, 1) = "IDBRACCOUNT"
                    vArray(34, 2) = False
                    vArray(35, 0) = "BPGLedgerRow"
                    vArray(35, 1) = "IDCORRESPBRACCOUNT"
                    vArray(35, 2) = False
                    vArray(36, 0) = "VRCashDesk"
                    vArray(36, 1) = "IDBRACCOUNT"
                    vArray(36, 2) = True
                    vArray(37, 0) = "VDVoucherAddEntry"
                    vArray(37, 1) = "IDD_ACCOUNT"
                    vArray(37, 2) = True
                    vArray(38, 0) = "VDVoucherAddEntry"
                    vArray(38, 1) = "IDC_ACCOUNT"
                    vArray(38, 2) = True
                    vArray(39, 0) = "VDVoucherRow"
                    vArray(39, 1) = "IDBRACCOUNT"
                    vArray(39, 2) = True
                    vArray(40, 0) = "VDVoucherRow"
                    vArray(40, 1) = "IDRATEDIFFACCOUNT"
                    vArray(40, 2) = True
                    vArray(41, 0) = "VDVoucherRow"
                    vArray(41, 1) = "IDAPPROXDIFFACCOUNT"
                    vArray(41, 2) = True
                    vArray(42, 0) = "VPIMadeOutDoc"
                    vArray(42, 1) = "IDBRACCOUNT"
                    vArray(42, 2) = False
                    vArray(43, 0) = "VPIMadeOutVoucher"
                    vArray(43, 1) = "IDBRACCOUNT"
                    vArray(43, 2) = False
                    vArray(44, 0) = "PDInvoiceRow"
                    vArray(44, 1) = "IDBRACCOUNT"
                    vArray(44, 2) = True
                    vArray(45, 0) = "PDOrderRow"
                    vArray(45, 1) = "IDBRACCOUNT"
                    vArray(45, 2) = True
                    vArray(46, 0) = "SDInvoiceRow"
                    vArray(46, 1) = "IDBRACCOUNT"
                    vArray(46, 2) = True
                    vArray(47, 0) = "SDOrderRow"
                    vArray(47, 1) = "IDBRACCOUNT"
                    vArray(47, 2) = True
                    vArray(48, 0) = "SDSupplyRow"
                    vArray(48, 1) = "IDBRACCOUNT"
                    vArray(48, 2) = True
                    vArray(49, 0) = "GDContract"
                    vArray(49, 1) = "IDBRACCOUNT"
                    vArray(49, 2) = True
                    vArray(50, 0) = "GDContractRow"
                    vArray(50, 1) = "IDBRACCOUNT"
                    vArray(50, 2) = True
                    vArray(51, 0) = "GPCReportRow"
                    vArray(51, 1) = "IDBRACCOUNT"
                    vArray(51, 2) = False
                    vArray(52, 0) = "DDStoreDRow"
                    vArray(52, 1) = "IDREALINCOMEACCOUNT"
                    vArray(52, 2) = True
                    vArray(53, 0) = "DDStoreDRow"
                    vArray(53, 1) = "IDREALEXPENSEACCOUNT"
                    vArray(53, 2) = True
                    vArray(54, 0) = "DDStoreDRow"
                    vArray(54, 1) = "IDEXPENSEACCOUNT"
                    vArray(54, 2) = True
                    vArray(55, 0) = "DDStoreDRow"
                    vArray(55, 1) = "IDBRACCOUNT"
                    vArray(55, 2) = True
                    vArray(56, 0) = "SDConsignmD"
                    vArray(56, 1) = "IDDEBTACCOUNT"
                    vArray(56, 2) = True
                    vArray(57, 0) = "PDReceiptD"
                    vArray(57, 1) = "IDPURCHASEACCOUNT"
                    vArray(57, 2) = True
                    vArray(58, 0) = "WRPayAccount"
                    vArray(58, 1) = "IDEXPENSEACCOUNT"
                    vArray(58, 2) = True
                    vArray(59, 0) = "WRPayAccount"
                    vArray(59, 1) = "IDBRACCOUNT"
                    vArray(59, 2) = True
                    vArray(60, 0) = "WRPayHoldback"
                    vArray(60, 1) = "IDEXPENSEACCOUNT"
                    vArray(60, 2) = True
                    vArray(61, 0) = "WRPayHoldback"
                    vArray(61, 1) = "IDINTERIMACCOUNT"
                    vArray(61, 2) = True
                    vArray(62, 0) = "WRPayHoldback"
                    vArray(62, 1) = "IDBRACCOUNT"
                    vArray(62, 2) = True
                    vArray(63, 0) = "WRPerson"
                    vArray(63, 1) = "IDEXPENSEACCOUNT"
                    vArray(63, 2) = True
                    vArray(64, 0) = "WRPersonAccount"
                    vArray(64, 1) = "IDBRACCOUNT"
                    vArray(64, 2) = True
                    vArray(65, 0) = "WRPersonAccount"
                    vArray(65, 1) = "IDEXPENSEACCOUNT"
                    vArray(65, 2) = True
                    vArray(66, 0) = "WRPersonHoldback"
                    vArray(66, 1) = "IDEXPENSEACCOUNT"
                    vArray(66, 2) = True
                    vArray(67, 0) = "WRPersonHoldback"
                    vArray(67, 1) = "IDBRACCOUNT"
                    vArray(67, 2) = True
                    vArray(68, 0) = "WRPersonHoldback"
                    vArray(68, 1) = "IDINTERIMACCOUNT"
                    vArray(68, 2) = True
                    vArray(69, 0) = "WDocument"
                    vArray(69, 1) = "IDEXPENSEACCOUNT"
                    vArray(69, 2) = True
                    vArray(70, 0) = "WDocument"
                    vArray(70, 1) = "IDINTERIMACCOUNT"
                    vArray(70, 2) = True
                    vArray(71, 0) = "WDocumentRow"
                    vArray(71, 1) = "IDINTERIMACCOUNT"
                    vArray(71, 2) = True
                    vArray(72, 0) = "WDocumentRow"
                    vArray(72, 1) = "IDEXPENSEACCOUNT"
                    vArray(72, 2) = True
                    vArray(73, 0) = "WDocumentRow"
                    vArray(73, 1) = "IDBRACCOUNT"
                    vArray(73, 2) = True
                    vArray(74, 0) = "WQReportRow"
                    vArray(74, 1) = "IDBRACCOUNT"
                    vArray(74, 2) = False
                    vArray(75, 0) = "WQReportRow"
                    vArray(75, 1) = "IDINTERIMACCOUNT"
                    vArray(75, 2) = False
                    vArray(76, 0) = "WQReportRow"
                    vArray(76, 1) = "IDEXPENSEACCOUNT"
                    vArray(76, 2) = False
                    vArray(77, 0) = "WPStatementRow"
                    vArray(77, 1) = "IDBRACCOUNT"
                    vArray(77, 2) = False
                    vArray(78, 0) = "WPStatementRow"
                    vArray(78, 1) = "IDINTERIMACCOUNT"
                    vArray(78, 2) = False
                    vArray(79, 0) = "WPStatementRow"
                    vArray(79, 1) = "IDEXPENSEACCOUNT"
                    vArray(79, 2) = False
                    vArray(80, 0) = "WPPersonRows"
                    vArray(80, 1) = "IDBRACCOUNT"
                    vArray(80, 2) = False
                    vArray(81, 0) = "WPPersonRows"
                    vArray(81, 1) = "IDINTERIMACCOUNT"
                    vArray(81, 2) = False
                    vArray(82, 0) = "WPPersonRows"
                    vArray(82, 1) = "IDEXPENSEACCOUNT"
                    vArray(82, 2) = False
                    vArray(83, 0) = "WPPayrollTaxRow"
                    vArray(83, 1) = "IDBRACCOUNT"
                    vArray(83, 2) = False
                    vArray(84, 0) = "WPReportRow"
                    vArray(84, 1) = "IDBRACCOUNT"
                    vArray(84, 2) = False
                    vArray(85, 0) = "WPReportRow"
                    vArray(85, 1) = "IDINTERIMACCOUNT"
                    vArray(85, 2) = False
                    vArray(86, 0) = "WPReportRow"
                    vArray(86, 1) = "IDEXPENSEACCOUNT"
                    vArray(86, 2) = False
                    vArray(87, 0) = "WRScheduleDoc"
                    vArray(87, 1) = "IDBRACCOUNT"
                    vArray(87, 2) = True
                    vArray(88, 0) = "WRScheduleRecRow"
                    vArray(88, 1) = "IDBRACCOUNT"
                    vArray(88, 2) = True
                    vArray(89, 0) = "WRShiftRow"
                    vArray(89, 1) = "IDBRACCOUNT"
                    vArray(89, 2) = True
                    vArray(90, 0) = "GDocument"
                    vArray(90, 1) = "IDBRACCOUNT"
                    vArray(90, 2) = True
                    ' SDConsignmD also appears at row 56 with IDDEBTACCOUNT, so rows for one
                    ' object need not be adjacent.
                    vArray(91, 0) = "SDConsignmD"
                    vArray(91, 1) = "IDREALINCOMEACCOUNT"
                    vArray(91, 2) = True
                    vArray(92, 0) = "GRTax"
                    vArray(92, 1) = "IDTAXACCOUNT"
                    vArray(92, 2) = True
                    vArray(93, 0) = "GRDepartment"
                    vArray(93, 1) = "IDBRACCOUNT"
                    vArray(93, 2) = True
                    vArray(94, 0) = "GRArtCompletion"
                    vArray(94, 1) = "IDBRACCOUNT"
                    vArray(94, 2) = True
                    vArray(95, 0) = "GRArtCompletionRow"
                    vArray(95, 1) = "IDBRACCOUNT"
                    vArray(95, 2) = True
                    vArray(96, 0) = "GDTax"
                    vArray(96, 1) = "IDREALEXPENSEACCOUNT"
                    vArray(96, 2) = True
                    vArray(97, 0) = "GDTax"
                    vArray(97, 1) = "IDREALINCOMEACCOUNT"
                    vArray(97, 2) = True
                    Return vArray
                Case ISAFObjectAttributeEnum.SAFLastErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFToSave
                    Return False
                Case ISAFObjectAttributeEnum.SAFMemberQuery
                    Return False
                Case ISAFObjectAttributeEnum.SAFType
                    Return 53
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates mData from the connection, makes this wrapper its Parent, gives
    ''' it the same connection and builds the fields. Later assignments only replace mSAFConnect;
    ''' mData keeps the connection it received first.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields works through mData.Fields, so it can run only once mData exists.
                InitFields()
            End If
        End Set
        Get
            Return mSAFConnect
        End Get
    End Property

    ''' <summary>
    ''' Stored only; nothing in this class reads mParent except this getter.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property
#End Region
End Class
