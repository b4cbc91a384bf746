' Implements the SAF object interface for BPGLedger by forwarding nearly every member to an inner
' ISAFObject held in mData, which the connection supplies. mData is created only when SAFConnect
' is first assigned, so SAFConnect has to be set before Init, AddNew or any other forwarded member
' is used. A few members do their own work. Update runs CheckIDFields before writing. The Field
' setter splits dotted names to reach a related object. Attributes answers several attribute kinds
' itself before falling back to the inner object. Parent and SAFConnect are kept in this class's
' own fields.
Option Explicit On

Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class BPGLedger
    Implements SAFTypeLibNET.ISAFObject

    '/ SAF Object Type
    Private ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            SAFType = "BPGLedger"
        End Get
    End Property

    '/ Internal reference to the connected SAFConnect object

    ''' <summary>
    ''' Implementation of .Init method.
    '''  Creates this object calling the SAFConnect object and initilizing attributes.
    ''' </summary>
    ''' <returns>A boolean indicating if the Init method suceeded.</returns>
    ''' <remarks></remarks>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ' Needs mData to exist already, which happens only once SAFConnect has been assigned.
        Return mData.Init()
    End Function

    ''' <summary>
    ''' Implementation of .AddNew method.  Creates a new record.
    ''' </summary>
    ''' <returns>A boolean indicating if the AddNew method suceeded.</returns>
    ''' <remarks></remarks>
    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Dim vReturn As Boolean
        vReturn = mData.AddNew()
        AddNew = vReturn
    End Function

    ''' <summary>
    ''' Implementation of .Update method.  Updates the currently active record.
    ''' </summary>
    ''' <returns>A boolean indicating if the Update method suceeded.</returns>
    ''' <remarks></remarks>
    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        ' CheckIDFields runs on the inner object before its Update, so whatever it does to the ID
        ' fields is in place when the record is written.
        CheckIDFields(mData)
        Dim vReturn As Boolean
        vReturn = mData.Update()
        Update = vReturn
    End Function

    ''' <summary>
    ''' Implementation of .CancelUpdate method.
    ''' </summary>
    ''' <returns>A boolean indicating if the CancelUpdate method suceeded.</returns>
    ''' <remarks></remarks>
    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' When the caller omits start, Nothing is passed on unchanged.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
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
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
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

    ''' <summary>
    ''' The defaults are passed on as given, including rows = -1.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Sends the Let-style entry point through the Field setter, so both ways of assigning get the
    ''' same reference and dotted-name handling.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are stored through property assignment. Strings and value
            ' types go through let_Field, or through the dotted-name path when the name contains a
            ' dot.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' ExpandNavigation is switched on before the navigation field is read and is not
                ' switched off again afterwards.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.ExpandNavigation, True)
                Dim mp As Integer
                mp = InStr(1, pIndex, ".")
                Dim mFld As SAFTypeLibNET.ISAFObject
                ' The value of the part before the dot is used as an ISAFObject, and the
                ' assignment then goes to that object's own Field.
                mFld = mData.Field(Left(pIndex, mp - 1))
                mFld.Field(Mid(pIndex, mp + 1)) = value
            Else
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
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
        Me.Attributes(pIndex) = pValue
    End Sub

    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' A case that returns ends the getter at once. Any index not listed here is answered
            ' by mData.Attributes.
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ClusterAutomation
                    'To avoid an autoSAF problem
                    Dim cluster As SAFParamsTypeLib.ISAFParams
                    ' Builds a fresh parameter set from the connection's parent on every call,
                    ' naming ID as both the clustered and the primary key.
                    cluster = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(cluster, "Clustered") = "ID"
                    ParamsValue(cluster, "Primary") = "ID"
                    Return cluster

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.Indices
                    ' The bounds (1, 2) are upper bounds, giving two rows and three columns. Each
                    ' row holds a name, the column IDBPGLEDGER and False.
                    Dim vReturn As Object(,) = New Object(1, 2) {}
                    vReturn(0, 0) = "BPGLedgerRow"
                    vReturn(0, 1) = "IDBPGLEDGER"
                    vReturn(0, 2) = False
                    vReturn(1, 0) = "BPGLedgerView"
                    vReturn(1, 1) = "IDBPGLEDGER"
                    vReturn(1, 2) = False
                    Return vReturn

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ErrorDescription
                    ' mErrorDescription is read from this class's own field, not from the inner
                    ' object.
                    Return mErrorDescription

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SchemaView
                    Return False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.HelpBehavior
                    Return False

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.UseName
                    Return 77
            End Select

            ' Fallback for every attribute the Select Case does not handle.
            Attributes = mData.Attributes(index)
        End Get

        Set(ByVal value As Object)
            ' Uses the same object-versus-value split as the Field setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    '/ Private Implementation of .SAFConnect
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value
            ' Only the first assignment creates the inner object. A later assignment replaces
            ' mSAFConnect, but the inner object that already exists keeps the connection it was
            ' given at creation.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object's Parent is this wrapper, and both Parent and SAFConnect are
                ' set before InitFields runs.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    '/ Owner of this embedded object
    Private Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            ' This is the owner of the wrapper. It is kept apart from mData.Parent, which always
            ' points back at this instance.
            mParent = value
        End Set
    End Property

    '/ Stores an internal reference to the Parent object

End Class
