' Wraps a generic data object behind the ISAFObject interface to describe one table of rows that
' relate an account type to an account. Setting SAFConnect first obtains the inner object from the
' connection, makes this class its parent and builds the field list and base query once. After
' that, almost every member forwards to that inner object. A few are handled here: named commands
' in Execute, dotted link paths in the Field setter, the cached error text in IsValid, and fixed
' answers for some attribute indexes. Option Compare Text makes the command names in Execute's
' Select Case match case-insensitively.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' COM sees this class only through ISAFObject because no class interface is generated, so COM
''' callers reach the public UpdateTableStruc only by name through Execute.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("BRAccountTypeRel_NET.BRAccountTypeRel")> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
Public Class BRAccountTypeRel
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect setter; its Parent creates parameter sets and it
    ''' supplies the inner data object.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the fields, cursor and query; nearly every member forwards
    ''' to it, so any call made before SAFConnect is set fails on Nothing.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Held only here; the inner object's own Parent is set to this instance instead.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only when IsValid finds the inner object invalid, and returned for attribute index 37
    ''' until the next failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region " Main Methods "

    ''' <summary>
    ''' Hands the command to the inner object under the same name, so the result is whatever the
    ''' inner Execute returns for it.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
        UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams)
    End Function


#End Region

#Region " ISAFObject implementation "

    ''' <summary>
    ''' params is ByRef, so when the caller passes Nothing, the new parameter set built here is
    ''' handed back to the caller after the call.
    ''' </summary>
    Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A nonzero pID is stored under "ID" with the extra argument "1"; when pID is 0 the
            ' new parameter set stays empty.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        ' Under Option Compare Text, "updatetablestruc" also matches the first case; any other
        ' name goes unchanged to the inner object.
        Select Case name
            Case "UpdateTableStruc"  'definite userfunc
                Return Me.UpdateTableStruc(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Called once from the SAFConnect setter; it clears the inner field list first, so running it
    ''' again rebuilds the same columns in the same order and does not append duplicates.
    ''' </summary>
    Private Sub InitFields()
        Dim pField As ISAFField, pFields As ISAFFields
        pFields = mData.Fields
        pFields.Clear()

        'Begin field creation
        pField = pFields.newField
        ' ID is read-only and marked as a system field with a system index, which matches the
        ' clustered and primary "ID" entries that attribute index 55 returns.
        With pField
            .Name = "ID"
            .FType = SAFDataType.dtSAFNumeric
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaReadOnly) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaSys) = True
            .IndexType = IndexTypeEnum.sitSys
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.dtSAFNumeric
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaSys) = True
        End With
        Call pFields.Add(pField)

        ' TYPE holds a single character and may not be null.
        pField = pFields.newField
        With pField
            .Name = "TYPE"
            .FType = SAFDataType.dtSAFChar
            .Size = 1
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        ' Each REQ column from here through REQDRSTORE is a not-null boolean; they differ only by
        ' name.
        pField = pFields.newField
        With pField
            .Name = "REQWORKER"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQQUANTITY"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGRTAX"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGRPROJECT"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGRDEPARTMENT"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGRCURRENCY"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGRCOMPANY"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGRARTICLE"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGBREGISTER5"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGBREGISTER4"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGBREGISTER3"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGBREGISTER2"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGBREGISTER1"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGAREGISTER5"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGAREGISTER4"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGAREGISTER3"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGAREGISTER2"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQGAREGISTER1"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQEREMPLOYEE"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "REQDRSTORE"
            .FType = SAFDataType.dtSAFBoolean
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNotNull) = True
        End With
        Call pFields.Add(pField)

        ' The two numeric key columns are system fields that may not be blank and carry a unique
        ' index; attribute index 55 lists one index entry for each, with the column as Field_1.
        pField = pFields.newField
        With pField
            .Name = "IDBRACCOUNTTYPE"
            .FType = SAFDataType.dtSAFNumeric
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaSys) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNoBlank) = True
            .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.sitUnique
        End With
        Call pFields.Add(pField)

        pField = pFields.newField
        With pField
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.dtSAFNumeric
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaSys) = True
            .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.saffaNoBlank) = True
            .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.sitUnique
        End With
        Call pFields.Add(pField)

        ' The link field is keyed through its LinkProperty: the property named ID carries the
        ' column name IDBRACCOUNTTYPE, and LinkQuery is the pattern "ID=<?>".
        pField = pFields.newField
        With pField
            .Name = "BRACCOUNTTYPE"
            .FType = SAFDataType.dtSAFLink
            .LinkObject = "BRACCOUNTTYPE"
            ' The link is set to catch field updates, the same attribute that the BRACCOUNT link
            ' below uses.
            .LinkAttributes = LinkAttributeEnum.slaCatchFieldUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNTTYPE"
            End With
        End With
        Call pFields.Add(pField)

        ' Same pattern as the account type link, but it points at BRACCOUNT and uses IDBRACCOUNT
        ' as the key column.
        pField = pFields.newField
        With pField
            .Name = "BRACCOUNT"
            .FType = SAFDataType.dtSAFLink
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.slaCatchFieldUpdate
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With
        End With
        Call pFields.Add(pField)

        ' The base query is set only after the field list is complete; Requery, Filter and Order
        ' all act through the inner object.
        mData.Query = "SELECT * FROM BRACCOUNTTYPEREL"

    End Sub

    ''' <summary>
    ''' This fixed type name is independent of the ProgId given in the class attributes.
    ''' </summary>
    ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "BRAccountTypeRel"
        End Get
    End Property


    ''' <summary>
    ''' Init, AddNew, Update, CancelUpdate and Delete all return the inner object's result unchanged
    ''' and add no checks here.
    ''' </summary>
    Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function


    Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update
    End Function

    Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function


    Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' The offset and the optional start position go through untouched, so how they are read
    ''' depends entirely on the inner object.
    ''' </summary>
    Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags are forwarded as given, with the same defaults as the interface: member
    ''' query on, deep off, local off.
    ''' </summary>
    Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sfdCursorDefault) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Row count, start, field selection and bookmark flag go through as given; the default rows
    ''' value of -1 is simply passed on.
    ''' </summary>
    Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Field setter, so callers using let_Field get the same reference,
    ''' dotted-path and plain-value handling.
    ''' </summary>
    Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned with the property setter so the inner object
            ' receives the reference itself; strings and scalars use the let_Field path below.
            If IsReference(value) AndAlso Not TypeOf value Is String Then ' assumes default property (.Value for Field)
                mData.Field(pIndex) = value
            Else
                ' Only the first dot splits the index. For "BRACCOUNT.NAME" the dot is at position
                ' 10, so Left gives "BRACCOUNT" and Mid from 11 gives "NAME", and NAME is set on
                ' the linked object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then  'assume a link path
                    ' The data-path attribute is switched on in the inner object before the linked
                    ' field is read; it is not switched off again afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.soaDataPath, True)
                    Dim p As Integer
                    p = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim tObj As ISAFObject
                    ' The first segment must name a field whose value is an ISAFObject, such as
                    ' the BRACCOUNT or BRACCOUNTTYPE link; any other value makes CType throw.
                    tObj = CType(mData.Field(Left(pIndex, p - 1)), ISAFObject)
                    tObj.Field(Mid(pIndex, p + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' A failed check stores the inner object's error text for attribute index 37. A valid record
    ''' at EOF returns True at once. Otherwise IsValid is asked a second time and its result is
    ''' returned.
    ''' </summary>
    ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.soaErrorDescription))
                Return False
            Else
                If mData.EOF Then
                    Return True
                End If
            End If
            Return mData.IsValid
        End Get
    End Property

    Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the Attributes setter, so the reference versus scalar split below applies here
    ''' too.
    ''' </summary>
    Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Index 55 gets a new parameter set on every read: clustered and primary on ID, plus
            ' one named index each for IDBRACCOUNTTYPE and IDBRACCOUNT.
            If index = 55 Then
                Dim params As ISAFParams = Me.SAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                SAFServFunctions.ParamsValue(params, "I_BRAccountTypeRel_IDBRACCOUNTTYPE", "Field_1") = "IDBRACCOUNTTYPE"
                SAFServFunctions.ParamsValue(params, "I_BRAccountTypeRel_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                Return params
            ElseIf index = 37 Then
                Return mErrorDescription
            ElseIf index = 3 Then
                Return False
            ElseIf index = 6 Then
                Return False
            ElseIf index = 28 Then
                Return 3021
            Else
                Return mData.Attributes(index)
            End If
        End Get
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string objects are assigned by reference,
            ' everything else goes through let_Attributes.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then ' assumes default property (.Value for Property)
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Public Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property


    ''' <summary>
    ''' SAFConnect must be the first member set, since it creates the inner object that the rest of
    ''' the class uses.
    ''' </summary>
    Public Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value

            ' The inner object is created only on the first assignment. Later assignments replace
            ' mSAFConnect here but leave the inner object with the connection it was first given.
            If mData Is Nothing Then  'If we was not correctly initializad before
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's Parent and SAFConnect are set before InitFields, so it is
                ' fully wired when its field list is cleared and rebuilt.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parent is stored only in mParent and is not passed on to the inner object, whose parent
    ''' stays this instance.
    ''' </summary>
    Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal pVal As ISAFObject)
            mParent = pVal
        End Set
    End Property

#End Region

End Class
