' Exposes a BRACCOUNTINGYEAR record through ISAFObject, with an integer primary key ID, SYS_FLAGS
' and a required ACCYEARBEGIN date. Almost every member forwards to mData, the inner ISAFObject
' created when SAFConnect is first set. InitFields defines the fields and base query at that
' moment, so SAFConnect must be assigned before anything else is used. The class itself adds only
' dotted-path field writes, copying of the inner error text during validation, and fixed answers
' for several attributes, including marking the object as a root.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' With no class interface and ISAFObject as default, COM callers reach the Private members below
''' only through ISAFObject.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("BRAccountingYear_NET.BRAccountingYear")> _
Public Class BRAccountingYear
    Implements ISAFObject

    ''' <summary>
    ''' Connection from SAFConnect. Its Parent builds params sets, and it supplies the inner object.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object built on the first SAFConnect assignment. Until then, every forwarding member
    ''' dereferences Nothing.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Error text from the last failed IsValid, reported by the Error attribute. A later check that
    ''' passes leaves it unchanged.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Without params, a new set is made from the connection, holding a non-zero pID under ID and
    ''' "1". The ByRef argument returns that set to the caller, and the empty Select Case forwards
    ''' every name to mData.Execute as is.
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
    ''' Clears the field list first, so calling it again rebuilds the fields instead of duplicating
    ''' them.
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
                .Name = "ACCYEARBEGIN"
                .FType = SAFDataType.SAFDateField
                ' ID and SYS_FLAGS are marked not-null, while the begin date carries the Required
                ' attribute instead.
                .Attributes(SAFFieldAttributeEnum.ISAFFieldAttributeRequired) = True
            End With
            .Add(field)


        End With

        ' Base query over the whole table, kept on mData and exposed through the Query property.
        mData.Query = "SELECT * FROM BRACCOUNTINGYEAR"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Reported through the interface; nothing in this class reads it back.
            Return "BRAccountingYear"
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

    Private Sub Let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.Let_Field
        ' Uses the Field setter so that reference values and dotted names are handled the same way
        ' as direct writes.
        Me.Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string references are assigned as references. Strings and other plain values go
            ' on to the name check.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' For a dotted name such as "A.B", the dot is at 2. Left gives "A", whose field
                ' value is used as an ISAFObject, and Mid from 3 gives "B" to write on it. Only
                ' the first dot splits here.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Flags mData that a path write occurred before the linked object is changed.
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

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The inner check decides the result. On failure, its error text is copied into
            ' mErrorDescription and the property exits with False.
            IsValid = mData.IsValid
            If Not (IsValid) Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ISAFObjectAttributeError)
                Exit Property
            End If
            'Return true if EOF
            If mData.EOF Then
                Return True
            End If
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
    ''' Answers six attribute kinds itself and forwards every other index to mData.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a new params set on each read, with ID as both the clustered and the
                ' primary key and no further index.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeObjectParams
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    Attributes = params
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeError
                    Attributes = mErrorDescription
                ' Adding and editing are reported as not allowed, independent of the inner object.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeCanAdd
                    Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeCanEdit
                    Attributes = False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeVersion
                    Attributes = 3037
                ' Always reports this object as a root, unlike the attributes left to mData.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjectAttributeIsRoot
                    Attributes = True
            Case Else
                Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Non-string references use reference assignment on mData, and plain values go through
            ' Let_Attributes.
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
            ' Only the first assignment creates mData, sets this object as its parent, gives it
            ' the connection and defines the fields. Later assignments change mSAFConnect alone.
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
            ' Stored only here. mData's parent stays this object, set in SAFConnect.
            mParent = Value
        End Set
    End Property
End Class
