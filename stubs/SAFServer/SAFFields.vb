' Stands in for the host's field objects (ISAFField, ISAFFields, ISAFProperty) that a class declares in InitFields.
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Class SAFProperty
        Implements ISAFProperty
        Public Property Name As String = "" Implements ISAFProperty.Name
        Public Property Value As Object Implements ISAFProperty.Value
    End Class

    Public Class SAFField
        Implements ISAFField

        Private ReadOnly mAttributes As New Dictionary(Of Integer, Boolean)
        Private ReadOnly mLinkProperty As New SAFProperty

        Public Property Name As String = "" Implements ISAFField.Name
        Public Property FType As Integer Implements ISAFField.FType
        Public Property Size As Integer Implements ISAFField.Size
        Public Property IndexType As Integer Implements ISAFField.IndexType
        Public Property DefaultValue As Object Implements ISAFField.DefaultValue
        Public Property LinkObject As String = "" Implements ISAFField.LinkObject
        Public Property LinkAttributes As Integer Implements ISAFField.LinkAttributes
        Public Property LinkQuery As String = "" Implements ISAFField.LinkQuery
        Public Property LinkOrder As String = "" Implements ISAFField.LinkOrder

        Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFField.LinkProperty
            Get
                Return mLinkProperty
            End Get
        End Property

        Public Property Attributes(ByVal index As Integer) As Boolean Implements ISAFField.Attributes
            Get
                Dim v As Boolean
                mAttributes.TryGetValue(index, v)
                Return v
            End Get
            Set(ByVal value As Boolean)
                mAttributes(index) = value
            End Set
        End Property

        Public Sub SetAttribute(ByVal index As Integer, ByVal value As Boolean) Implements ISAFFieldAttributeSetter.set_Attributes
            mAttributes(index) = value
        End Sub

        ''' <summary>A link field holds a linked object and has no column of its own.</summary>
        Public ReadOnly Property IsLink As Boolean
            Get
                Return FType = 1000 OrElse Not String.IsNullOrEmpty(LinkObject)
            End Get
        End Property
    End Class

    Public Class SAFFields
        Implements ISAFFields

        Private ReadOnly mList As New List(Of SAFField)
        Private ReadOnly mAttributes As New Dictionary(Of Integer, Boolean)

        Private mPending As SAFField

        ''' <summary>A new field; the same one until it is added, so that `With .newField ... End With : .Add(.newField)` adds the field set up.</summary>
        Public Function newField() As ISAFField Implements ISAFFields.newField
            If mPending Is Nothing Then mPending = New SAFField
            Return mPending
        End Function

        Public Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
            mList.Add(CType(field, SAFField))
            If field Is mPending Then mPending = Nothing
        End Sub

        Public Sub Clear() Implements ISAFFields.Clear
            mList.Clear()
        End Sub

        Public ReadOnly Property Count As Integer Implements ISAFFields.Count
            Get
                Return mList.Count
            End Get
        End Property

        ''' <summary>A field by name (Nothing for an unknown name) or by 0-based position.</summary>
        Default Public ReadOnly Property Item(ByVal name As Object) As ISAFField Implements ISAFFields.Item
            Get
                If TypeOf name Is Integer OrElse TypeOf name Is Short OrElse TypeOf name Is Long Then Return mList(CInt(name))
                Return mList.Find(Function(f) String.Equals(f.Name, CStr(name), StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Property Attributes(ByVal index As Integer) As Boolean Implements ISAFFields.Attributes
            Get
                Dim v As Boolean
                mAttributes.TryGetValue(index, v)
                Return v
            End Get
            Set(ByVal value As Boolean)
                mAttributes(index) = value
            End Set
        End Property

        Public ReadOnly Property List As List(Of SAFField)
            Get
                Return mList
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
