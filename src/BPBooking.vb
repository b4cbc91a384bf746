' Implements a COM-visible booking object that keeps a generic SAF data object (mData) and passes
' nearly every ISAFObject member through to it. Assigning SAFConnect creates mData and defines its
' fields, so it must happen before any other member is used. Execute sends "MakeReport" and
' "SwitchBaseRefFields" to the local methods and forwards every other name to mData. MakeReport
' reads one BPBooking record, may run an unbooked-document check, builds an optional extra filter
' from a second query, and runs the main BQList query. When that query succeeds, it post-processes
' the BPBookingRow rows. Option Compare Text makes plain string comparisons, including the Select
' Case on command names, case-insensitive.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None plus ComDefaultInterface exposes ISAFObject as the default COM
''' interface. COM clients therefore reach MakeReport and SwitchBaseRefFields through Execute.
''' </summary>
<ProgId("BPBooking_NET.BPBooking")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
Public Class BPBooking
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property. MakeReport, Execute and the Attributes getter use
    ''' it to create objects, params and SQL calls.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that receives the forwarded calls. It stays Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. mData's own parent is this instance, not
    ''' this value.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid when validation fails and returned by the VALIDATOR attribute. It stays
    ''' empty until the first failure.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Returns Nothing on every early exit; otherwise it returns the result of the main BQList
    ''' MakeQuery. On success it writes ReturnID into Params. If the callback refuses a later
    ''' notification, it writes Cancelled instead.
    ''' </summary>
    Public Function MakeReport(ByRef Params As ISAFParams) As Object
        MakeReport = Nothing
        Dim CallBack As ISAFCallback = Nothing
        Dim filter As String = ""
        Dim p As ISAFParams = Params

        ' At least one ID value is required; without it the report returns Nothing.
        If ParamsCount(p, "ID") <= 0 Then
            Exit Function
        End If
        ' Val turns the first ID value into a number before it is concatenated into the SQL. For
        ' example, "12abc" gives 12 and non-numeric text gives 0.
        Dim bpb As ISAFObject = mSAFConnect.Parent.InitObject("SELECT * FROM BPBooking WHERE ID = " & Val(ParamsValue(Params, "ID", 1)), "", "", "", 4)

        ' If no booking matches the ID, the function returns Nothing.
        If bpb.EOF Then
            Exit Function
        End If

        ' The option defaults to 0, so the unbooked-document check runs only when the user has
        ' turned it on.
        If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "GDocument", "CheckUnBookedDoc", 0)) Then
            ' #12/30/1899# is day zero of the OLE Automation date scale. The booking's end date is
            ' passed as EndPeriod only when it is later than that.
            If CDate(bpb.Field("EndDate")) > #12/30/1899# Then
                ParamsValue(Params, "EndPeriod") = bpb.Field("EndDate")
            End If
            ' GDocument gets the caller's own Params, so anything it writes there stays visible to
            ' the caller. If it sets CancelReport, the report stops and returns Nothing.
            Dim gd As ISAFObject = mSAFConnect.Parent.NewObject("GDocument")
            gd.Execute("CheckUnBookedDoc", Params)
            If CBool(ParamsValue(Params, "CancelReport")) Then
                gd = Nothing
                Exit Function
            End If
            gd = Nothing
        End If

        If Params.Exists("CallBack") Then
            CallBack = ParamsValue(Params, "CallBack")
        End If

        If Not CallBack Is Nothing Then
            ' If the Progress notification is refused, the function exits without setting
            ' Cancelled. The StopProgress refusals below jump to Exit1 instead.
            If Not CallBack.Notify(1001, enuSAFNotifies.Progress, "", 3) Then Exit Function
        End If

        If Not CallBack Is Nothing Then
            If Not CallBack.Notify(1001, enuSAFNotifies.StopProgress, "") Then GoTo Exit1
        End If

        'Query BQList
        Dim bql As ISAFObject = mSAFConnect.Parent.NewObject("BQList")
        ' The same variable holds the add-query params first and the main-query params after that.
        Dim qParams As ISAFParams
        ' A nonzero IDAddQuery names a second BQList query. It runs in SQLOnly mode so that only
        ' its generated SQL text comes back.
        If CInt(bpb.Field("IDAddQuery")) <> 0 Then
            qParams = mSAFConnect.Parent.newISAFParams()
            ParamsValue(qParams, "ID", 1) = bpb.Field("IDAddQuery")
            ParamsValue(qParams, "BeginDate") = bpb.Field("BeginDate")
            ParamsValue(qParams, "BeginDate", "Type") = SAFDataType.TYPE_DATE
            ParamsValue(qParams, "EndDate") = bpb.Field("EndDate")
            ParamsValue(qParams, "EndDate", "Type") = SAFDataType.TYPE_DATE
            ParamsValue(qParams, "IDBPBooking") = bpb.Field("ID")
            ParamsValue(qParams, "SQLOnly") = True
            ' This result is overwritten at the main query, so only the main query's result is
            ' returned.
            MakeReport = bql.Execute("MakeQuery", qParams, 0)
            filter = Trim(ParamsValue(qParams, "IDListSQLGeneric"))
            ' The generated SQL becomes a subquery filter. For example, "SELECT ID FROM X" becomes
            ' "<ROW_ALIAS>.ID IN (SELECT ID FROM (SELECT ID FROM X) FQ)", and <ROW_ALIAS> is kept
            ' as literal text for BQList.
            filter = "<ROW_ALIAS>.ID IN (SELECT ID FROM (" & filter & ") FQ)"
            qParams = Nothing
        End If

        ' The main query uses the booking's IDBQList and date range. Its filter is the empty
        ' string when no add query ran. The callback is passed along for progress reporting.
        qParams = mSAFConnect.Parent.newISAFParams()
        ParamsValue(qParams, "ID", 1) = bpb.Field("IDBQList")
        ParamsValue(qParams, "BeginDate") = bpb.Field("BeginDate")
        ParamsValue(qParams, "BeginDate", "Type") = SAFDataType.TYPE_DATE
        ParamsValue(qParams, "EndDate") = bpb.Field("EndDate")
        ParamsValue(qParams, "EndDate", "Type") = SAFDataType.TYPE_DATE
        ParamsValue(qParams, "IDBPBooking") = bpb.Field("ID")
        ParamsValue(qParams, "AdditionalFilter") = filter
        ParamsValue(qParams, "CallBack") = CallBack
        MakeReport = bql.Execute("MakeQuery", qParams, 0)
        bql = Nothing

        ' Post-processing runs only when the MakeQuery result converts to True.
        If CBool(MakeReport) Then
            ' SwitchCurFields works on the BPBookingRow rows of this booking. If it fails, the
            ' function exits with the MakeQuery result but without setting ReturnID.
            If Not SwitchCurFields(mSAFConnect, "BPBookingRow", Params, "IDBPBooking = " & CStr(bpb.Field("ID"))) Then
                Exit Function
            End If

            'Nascondo le righe con differenza Importo Territoriale 0 e Importo 0
            If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "Reports", "HideRefDifference", 0)) Then
                ' This removes the rows from the table for good, not just from view. Only rows
                ' where Amount, AmountBase and Quantity are all zero are deleted, and only when
                ' the user option is on (it defaults to 0).
                mSAFConnect.ExecuteSQL("DELETE FROM BPBookingRow WHERE IDBPBooking = " & CStr(bpb.Field("ID")) & " AND Amount = 0 AND AmountBase = 0 AND Quantity = 0")
            End If

            If Not CallBack Is Nothing Then
                If Not CallBack.Notify(1001, enuSAFNotifies.StopProgress, "") Then GoTo Exit1
            End If
            ' ReturnID gets the requested ID, not the booking's own ID field.
            ParamsValue(Params, "ReturnID") = ParamsValue(Params, "ID", 1)
        End If
        ' Exiting here keeps the success path from falling into Exit1.
        Exit Function

' Reached only by GoTo, when the callback refuses a StopProgress notification.
Exit1:
        ParamsValue(Params, "Cancelled") = True
    End Function

    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams) As Object
        ' With On Error Resume Next, any failure, such as a non-numeric ID, is skipped silently.
        ' The function never assigns a return value, so it always returns Nothing.
        On Error Resume Next
        Dim nIDBPBooking As Integer
1:      nIDBPBooking = ParamsValue(pParams, "ID", 1)
2:      SwitchCurFields(mSAFConnect, "BPBookingRow", pParams, "IDBPBooking = " & nIDBPBooking)
    End Function

    ''' <summary>
    ''' When no params are supplied, it creates a fresh set and stores pID as ID only when pID is
    ''' nonzero. If params are supplied, pID is ignored for the local commands.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If Not pID = 0 Then
                ParamsValue(params, "ID", 1) = pID
            End If
        End If
        ' Because of Option Compare Text, "makereport" matches "MakeReport" here.
        Select Case name
            Case "MakeReport"
                Return MakeReport(params)
            Case "SwitchBaseRefFields"
                Return SwitchBaseRefFields(params)
            Case Else
                ' Names not handled here go to mData with the params, but pID is not passed on.
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the schema from scratch; Clear removes any earlier fields first. It is called once,
    ''' from the SAFConnect setter, right after mData is created.
    ''' </summary>
    Private Sub InitFields()
        Dim tField As ISAFField
        With mData.Fields
            .Clear()
            tField = .newField()
            With tField
                .Name = "ID"
                .FType = SAFDataType.TYPE_LONG
                .Attributes(enuSAFFieldAttributes.PRIMARYKEY) = True
                .Attributes(enuSAFFieldAttributes.REQUIRED) = True
                .IndexType = enuIndexType.DUPLICATE
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.TYPE_BYTE
                .Attributes(enuSAFFieldAttributes.REQUIRED) = True
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "NAME"
                .FType = SAFDataType.TYPE_STRING
                .Size = 127
                .Attributes(enuSAFFieldAttributes.FIELDSET) = True
                .Attributes(enuSAFFieldAttributes.CLUSTERED) = True
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "ENDDATE"
                .FType = SAFDataType.TYPE_DATE
                .Attributes(enuSAFFieldAttributes.CLUSTERED) = True
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "CLOSINGENTRY"
                .FType = SAFDataType.TYPE_BOOL
                .Attributes(enuSAFFieldAttributes.CLUSTERED) = True
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "BEGINDATE"
                .FType = SAFDataType.TYPE_DATE
                .Attributes(enuSAFFieldAttributes.CLUSTERED) = True
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.TYPE_LONG
                .Attributes(enuSAFFieldAttributes.REQUIRED) = True
                .Attributes(enuSAFFieldAttributes.FOREIGNKEY) = True
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "IDBQLIST"
                .FType = SAFDataType.TYPE_LONG
                .Attributes(enuSAFFieldAttributes.REQUIRED) = True
                .Attributes(enuSAFFieldAttributes.FOREIGNKEY) = True
                .IndexType = enuIndexType.INDEXED
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "IDADDQUERY"
                .FType = SAFDataType.TYPE_LONG
                .Attributes(enuSAFFieldAttributes.REQUIRED) = True
                .Attributes(enuSAFFieldAttributes.FOREIGNKEY) = True
                .IndexType = enuIndexType.INDEXED
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.TYPE_LONG
                .Attributes(enuSAFFieldAttributes.REQUIRED) = True
                .Attributes(enuSAFFieldAttributes.FOREIGNKEY) = True
                .IndexType = enuIndexType.INDEXED
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "IDSAFForms"
                .FType = SAFDataType.TYPE_LONG
                .Attributes(enuSAFFieldAttributes.REQUIRED) = True
                .Attributes(enuSAFFieldAttributes.FOREIGNKEY) = True
                .IndexType = enuIndexType.INDEXED
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "CurrencyMode"
                .FType = SAFDataType.TYPE_STRING
                .Size = 10
                .Attributes(enuSAFFieldAttributes.CLUSTERED) = True
            End With
            .Add(tField)
            tField = .newField()
            With tField
                ' A link to the detail rows: LinkProperty maps the child's IDBPBOOKING to this
                ' record's ID. This matches the DETAILS attribute and the BPBookingRow SQL in
                ' MakeReport.
                .Name = "BPBOOKINGROW"
                .FType = SAFDataType.TYPE_LINK
                .LinkObject = "BPBOOKINGROW"
                .LinkAttributes = 8193
                .LinkQuery = "IDBPBOOKING=<?>"
                With .LinkProperty
                    .Name = "IDBPBOOKING"
                    .Value = "ID"
                End With
            End With
            .Add(tField)
            tField = .newField()
            With tField
                ' SAFUSER, BQLIST and ADDQUERY are lookup links that resolve "ID=<?>" from a key
                ' field of this record.
                .Name = "SAFUSER"
                .FType = SAFDataType.TYPE_LINK
                .LinkObject = "SAFUSER"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(tField)
            tField = .newField()
            With tField
                .Name = "BQLIST"
                .FType = SAFDataType.TYPE_LINK
                .LinkObject = "BQLIST"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBQLIST"
                End With
            End With
            .Add(tField)
            tField = .newField()
            With tField
                ' This second link to BQLIST is told apart from the first only by its key field,
                ' IDADDQUERY instead of IDBQLIST.
                .Name = "ADDQUERY"
                .FType = SAFDataType.TYPE_LINK
                .LinkObject = "BQLIST"
                .LinkAttributes = 16384
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDADDQUERY"
                End With
            End With
            .Add(tField)
        End With
        ' The default query has no condition, so Requery without a filter loads every booking.
        mData.Query = "SELECT * FROM BPBOOKING"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "BPBooking"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Like every forwarding member, this needs mData, so SAFConnect must already be set.
        Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim nResult As Boolean
        nResult = mData.AddNew
        Return nResult
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim nResult As Boolean
        ' CheckIDFields gets mData before the update is forwarded.
        CheckIDFields(mData)
        nResult = mData.Update
        Return nResult
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.CURRENT) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Setting goes through the Field property so it uses the same reference/dotted/plain
        ' routing.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object references other than strings are set by reference assignment. A name with a
            ' dot sets a field on a linked object. Every other value goes through let_Field.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                Dim pos As Integer
                ' GLOBALOBJECTATTRIBUTES is set on mData before the linked object is read, each
                ' time a dotted name is assigned.
                mData.let_Attributes(enuSAFObjectAttributes.GLOBALOBJECTATTRIBUTES, True)
                ' Only the first dot splits the name. For example, "BQLIST.NAME" sets NAME on the
                ' object in field BQLIST, and "A.B.C" passes "B.C" on to object A.
                pos = InStr(1, pIndex, ".", CompareMethod.Binary)
                CType(mData.Field(Left(pIndex, pos - 1)), ISAFObject).Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' On failure, the validator text is copied into mErrorDescription so that the
            ' VALIDATOR attribute can return it later. Every other branch returns True.
            Dim nResult As Boolean
            nResult = mData.IsValid
            If Not nResult Then
                mErrorDescription = CStr(mData.Attributes(enuSAFObjectAttributes.VALIDATOR))
                Return False
            ElseIf mData.EOF Then
                Return True
            End If
            Return nResult
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter answers some attributes locally and forwards all others to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim oP As ISAFParams
            Select Case index
                ' Describes the keys: ID is both clustered and primary. Each named index maps
                ' Field_1 to one of the two INDEXED key fields defined in InitFields.
                Case enuSAFObjectAttributes.LINKPROPERTIES
                    oP = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(oP, "Clustered") = "ID"
                    ParamsValue(oP, "Primary") = "ID"
                    ParamsValue(oP, "I_BPBooking_IDBQLIST", "Field_1") = "IDBQLIST"
                    ParamsValue(oP, "I_BPBooking_IDADDQUERY", "Field_1") = "IDADDQUERY"
                    Return oP

                Case enuSAFObjectAttributes.DETAILS
                    ' Bounds (0, 2) give one row with three columns: detail object name, foreign
                    ' key field, and a False flag.
                    Dim arrDet(0, 2) As Object
                    arrDet(0, 0) = "BPBookingRow"
                    arrDet(0, 1) = "IDBPBOOKING"
                    arrDet(0, 2) = False
                    Return arrDet

                Case enuSAFObjectAttributes.VALIDATOR
                    ' Returns the last failure text from IsValid rather than asking mData.
                    Return mErrorDescription

                Case enuSAFObjectAttributes.LOCK
                    Return False

                Case enuSAFObjectAttributes.LOADLOCKED
                    Return False

                Case enuSAFObjectAttributes.ONLINE
                    Return 86

                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same reference/value split as the Field setter, and every attribute goes to
            ' mData. Values set here for LOCK, ONLINE and the other locally answered indexes are
            ' never read back by this getter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            mSAFConnect = value
            ' mData is created only on the first assignment. A later assignment changes
            ' mSAFConnect but leaves mData, and the fields it was given, untouched.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Only stored; mData is not told about this parent.
            mParent = value
        End Set
    End Property
End Class
