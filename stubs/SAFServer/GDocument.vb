' Stands in for the documents module's GDocument object (another module of the larger system): a record over its
' table, with the commands the accounting classes call doing the least real work they need.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Class GDocument
        Inherits ForeignObject

        Public Sub New()
            MyBase.New("GDocument")
        End Sub

        Public Overrides Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
            Select Case name
                Case "CertifyDoc"
                    ' Marks each document of the ID list certified.
                    For Each c As ISAFParams In Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsObject(params, "ID")
                        Connect.Run("UPDATE GDocument SET IsCertified=1 WHERE ID=@id", New Dictionary(Of String, Object) From {{"@id", c.Value}})
                    Next
                    Return True
                Case "CheckUnBookedDoc"
                    ' Documents up to EndPeriod that are not booked yet: asks whether to go on; No sets CancelReport.
                    Dim p As New Dictionary(Of String, Object) From {{"@end", If(params.ParamsValue("EndPeriod"), Date.MaxValue)}}
                    Dim n As Integer = CInt(Connect.ReadRows("SELECT COUNT(*) AS N FROM GDocument WHERE IFNULL(BookState,'')<>'OK' AND (DealDate IS NULL OR DealDate<=@end)", Nothing, p)(0)("N"))
                    Dim cb As ISAFCallback = TryCast(params.ParamsValue("CallBack"), ISAFCallback)
                    If n > 0 AndAlso cb IsNot Nothing Then
                        If cb.MsgBox(1001, n & " documents are not booked. Continue?", 4 + 32) = 7 Then params.ParamsValue("CancelReport") = True
                    End If
                    Return True
                Case "DocUpdate"
                    ' A new document gets its GDocument row first and takes that ID (and IDREF): ID = IDREF = GDocument.ID.
                    Dim doc As ISAFObject = TryCast(params.ParamsValue("DocObj"), ISAFObject)
                    If doc IsNot Nothing AndAlso CLng(If(doc.Field("ID"), 0)) = 0 Then
                        Dim cols() As String = {"DocDate", "DealDate", "Description", "SourceDocNo", "IDGRCurrency", "ExchangeRate", "ExchangeRateRef"}
                        Dim p As New Dictionary(Of String, Object) From {{"@RefType", If(doc.Field("RefType"), doc.Parent?.SAFType)}}
                        For Each c As String In cols : p("@" & c) = doc.Field(c) : Next
                        Connect.Run("INSERT INTO GDocument (RefType, " & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", p.Keys) & ")", p)
                        Dim id As Object = Connect.ReadRows("SELECT last_insert_rowid() AS ID", Nothing)(0)("ID")
                        doc.Field("ID") = id
                        If doc.Fields.Item("IDREF") IsNot Nothing Then doc.Field("IDREF") = id
                    End If
                    Return True
                Case "AfterUpdate"
                    Return True
            End Select
            Return MyBase.Execute(name, params, pID)
        End Function
    End Class

    ''' <summary>An object of another module: a record engine over its table, under its own type name.</summary>
    Public Class ForeignObject
        Implements ISAFObject

        Private ReadOnly mTypeName As String
        Protected mData As SAFRecord

        Public Sub New(ByVal typeName As String)
            mTypeName = typeName
        End Sub

        Protected ReadOnly Property Connect As SAFConnect
            Get
                Return CType(mData.SAFConnect, SAFConnect)
            End Get
        End Property

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return If(mData Is Nothing, Nothing, mData.SAFConnect)
            End Get
            Set(ByVal value As ISAFConnect)
                If mData IsNot Nothing Then Return
                mData = New SAFRecord(CType(value, SAFConnect), mTypeName)
                mData.Query = "SELECT * FROM " & mTypeName
                mData.Parent = Me
            End Set
        End Property

        Public Overridable Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
            Return mData.Execute(name, params, pID)
        End Function

        Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
            Return mData.Requery(memberQuery, deep, localQuery)
        End Function
        Public Function Init() As Boolean Implements ISAFObject.Init
            Return mData.Init()
        End Function
        Public Overridable Function AddNew() As Boolean Implements ISAFObject.AddNew
            Return mData.AddNew()
        End Function
        Public Overridable Function Update() As Boolean Implements ISAFObject.Update
            Return mData.Update()
        End Function
        Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
            Return mData.CancelUpdate()
        End Function
        Public Overridable Function Delete() As Boolean Implements ISAFObject.Delete
            Return mData.Delete()
        End Function
        Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
            Return mData.Move(off, start)
        End Function
        Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
            Return mData.FirstRec()
        End Function
        Public Function LastRec() As Boolean Implements ISAFObject.LastRec
            Return mData.LastRec()
        End Function
        Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
            Return mData.PrevRec()
        End Function
        Public Function NextRec() As Boolean Implements ISAFObject.NextRec
            Return mData.NextRec()
        End Function
        Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
            Return mData.Find(vFind, direction)
        End Function
        Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
            Return mData.ChangeStructure(newFields)
        End Function
        Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
            Return mData.GetRows(rows, start, fields, includeBookmarks)
        End Function
        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return mTypeName
            End Get
        End Property
        Public Overridable ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mData.Count
            End Get
        End Property
        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mData.EOF
            End Get
        End Property
        Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
            Get
                Return mData.BOF
            End Get
        End Property
        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return mData.Fields
            End Get
        End Property
        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
            Get
                Return mData.LinkProperty
            End Get
        End Property
        Public Property Parent As ISAFObject Implements ISAFObject.Parent
        Public Property Query As String Implements ISAFObject.Query
            Get
                Return mData.Query
            End Get
            Set(ByVal value As String)
                mData.Query = value
            End Set
        End Property
        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mData.Filter
            End Get
            Set(ByVal value As String)
                mData.Filter = value
            End Set
        End Property
        Public Property Order As String Implements ISAFObject.Order
            Get
                Return mData.Order
            End Get
            Set(ByVal value As String)
                mData.Order = value
            End Set
        End Property
        Public Property Tag As Object Implements ISAFObject.Tag
        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mData.Bookmark
            End Get
            Set(ByVal value As Object)
                mData.Bookmark = value
            End Set
        End Property
        Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
            Get
                Return mData.Field(pIndex)
            End Get
            Set(ByVal value As Object)
                mData.Field(pIndex) = value
            End Set
        End Property
        Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
            Get
                Return mData.Attributes(index)
            End Get
            Set(ByVal value As Object)
                mData.Attributes(index) = value
            End Set
        End Property
        Public Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
            mData.let_Field(pIndex, pValue)
        End Sub
        Public Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
            mData.let_Attributes(pIndex, pValue)
        End Sub
    End Class

End Namespace
