' Stands in for the scripting runtime's Scripting.Dictionary: the members BQStatement calls, over a .NET dictionary.
Namespace Scripting

    Public Class Dictionary
        Private ReadOnly mItems As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(ByVal key As Object) As Object
            Get
                Dim v As Object = Nothing
                mItems.TryGetValue(CStr(key), v)
                Return v
            End Get
            Set(ByVal value As Object)
                mItems(CStr(key)) = value
            End Set
        End Property

        Public Function Exists(ByVal key As Object) As Boolean
            Return mItems.ContainsKey(CStr(key))
        End Function

        Public Sub RemoveAll()
            mItems.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Public ReadOnly Property Keys As Object()
            Get
                Return mItems.Keys.Cast(Of Object).ToArray()
            End Get
        End Property
    End Class

End Namespace
