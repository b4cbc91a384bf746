' Stands in for the host's params library (Mellaria.SAF.SAFParamsTypeLib): ISAFParams, a tree of named entries
' with values, and the class that implements it. Keys compare without regard to case, and 1 and "1" are one key.
Namespace Mellaria.SAF.SAFParamsTypeLib

    Public Interface ISAFParams
        Inherits IEnumerable
        ReadOnly Property Name As String
        Property Value As Object
        ReadOnly Property Count As Integer
        Function Exists(ByVal key As Object) As Boolean
        Default Property Item(ByVal key As Object, ByVal ParamArray subKeys() As Object) As Object
        Property ParamsValue(ByVal ParamArray keys() As Object) As Object
        Function ParamsCount(ByVal ParamArray keys() As Object) As Integer
        Function Child(ByVal create As Boolean, ByVal ParamArray keys() As Object) As ISAFParams
        Sub Clear()
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mName As String
        Private mValue As Object
        Private ReadOnly mChildren As New List(Of SAFParams)

        Public Sub New(Optional ByVal name As String = "")
            mName = name
        End Sub

        Public ReadOnly Property Name As String Implements ISAFParams.Name
            Get
                Return mName
            End Get
        End Property

        Public Property Value As Object Implements ISAFParams.Value
            Get
                Return mValue
            End Get
            Set(ByVal v As Object)
                mValue = v
            End Set
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFParams.Count
            Get
                Return mChildren.Count
            End Get
        End Property

        ' Flattens the keys (a String() stands for its parts) into their text form.
        Private Shared Function Path(ByVal keys() As Object) As List(Of String)
            Dim res As New List(Of String)
            If keys Is Nothing Then Return res
            For Each k As Object In keys
                If TypeOf k Is Array AndAlso Not TypeOf k Is String Then
                    For Each k2 As Object In CType(k, Array)
                        res.Add(CStr(k2))
                    Next
                Else
                    res.Add(If(k Is Nothing, "", CStr(k)))
                End If
            Next
            res.RemoveAll(Function(s) s = "")
            Return res
        End Function

        Private Function Find(ByVal key As String) As SAFParams
            For Each c As SAFParams In mChildren
                If String.Equals(c.mName, key, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Public Function Child(ByVal create As Boolean, ByVal ParamArray keys() As Object) As ISAFParams Implements ISAFParams.Child
            Dim node As SAFParams = Me
            For Each k As String In Path(keys)
                Dim nxt As SAFParams = node.Find(k)
                If nxt Is Nothing Then
                    If Not create Then Return Nothing
                    nxt = New SAFParams(k)
                    node.mChildren.Add(nxt)
                End If
                node = nxt
            Next
            Return node
        End Function

        Public Function Exists(ByVal key As Object) As Boolean Implements ISAFParams.Exists
            Return Child(False, key) IsNot Nothing
        End Function

        Default Public Property Item(ByVal key As Object, ByVal ParamArray subKeys() As Object) As Object Implements ISAFParams.Item
            Get
                Return ParamsValue(key, subKeys)
            End Get
            Set(ByVal v As Object)
                ParamsValue(key, subKeys) = v
            End Set
        End Property

        Public Property ParamsValue(ByVal ParamArray keys() As Object) As Object Implements ISAFParams.ParamsValue
            Get
                Dim node As ISAFParams = Child(False, keys)
                Return If(node Is Nothing, Nothing, node.Value)
            End Get
            Set(ByVal v As Object)
                Child(True, keys).Value = v
            End Set
        End Property

        Public Function ParamsCount(ByVal ParamArray keys() As Object) As Integer Implements ISAFParams.ParamsCount
            Dim node As ISAFParams = Child(False, keys)
            Return If(node Is Nothing, 0, node.Count)
        End Function

        Public Sub Clear() Implements ISAFParams.Clear
            mChildren.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mChildren.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
