' Stands in for the script engine (WinWrap.Basic.BasicNoUIObj): runs just the Basic that the statement, budget and
' statement-report classes build. The key that callers pass in Secret is kept as given.
Namespace WinWrap.Basic

    Public Class BasicError
        Public Property Line As Integer
        Public Property Offset As Integer
        Public Property Text As String = ""
    End Class

    Public Class BasicNoUIObj
        Public Event DoEvents()

        Public Property Secret As Guid
        Public Property EventMode As Boolean
        Public Property Code As String = ""
        Public Property Run As Boolean
        Public ReadOnly Property [Error] As BasicError

        Public Sub Initialize()
        End Sub

        Public Sub Shutdown()
        End Sub

        Public Sub Disconnect()
        End Sub

        Public Sub AddExtension(ByVal name As String, Optional ByVal obj As Object = Nothing)
            Throw New NotImplementedException()
        End Sub

        Public Function SyntaxCheck() As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function Evaluate(ByVal expression As String) As Object
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
