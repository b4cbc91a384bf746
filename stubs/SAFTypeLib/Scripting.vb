' Stands in for the scripting runtime's Scripting.Dictionary: the members BQStatement calls, and the Add that the
' Basic it builds calls (SV.Add "name", value), over a .NET dictionary. Keys are compared as text, ignoring case.
Namespace Scripting

    Public Class Dictionary
        Private ReadOnly mItems As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The value under key; Nothing (Empty) for a key that is not there.</summary>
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

        ''' <summary>Adds a new key; a key that is already there is an error, as in the scripting runtime.</summary>
        Public Sub Add(ByVal key As Object, ByVal item As Object)
            If mItems.ContainsKey(CStr(key)) Then Throw New ArgumentException("This key is already associated with an element of this collection: " & CStr(key))
            mItems.Add(CStr(key), item)
        End Sub

        Public Function Exists(ByVal key As Object) As Boolean
            Return mItems.ContainsKey(CStr(key))
        End Function

        Public Sub Remove(ByVal key As Object)
            mItems.Remove(CStr(key))
        End Sub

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

        Public ReadOnly Property Items As Object()
            Get
                Return mItems.Values.ToArray()
            End Get
        End Property
    End Class

End Namespace
