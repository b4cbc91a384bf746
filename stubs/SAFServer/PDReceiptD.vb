' Stands in for the store module's PDReceiptD object (store receipt, another module of the larger system): a record
' over its table whose save first has GDocument's DocUpdate give a new receipt its GDocument row (the same ID), with
' DisableLogging and EnableLogging answered.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Class PDReceiptD
        Inherits SAFRecord

        Public Sub New()
            MyBase.New("PDReceiptD")
        End Sub

        Public Overrides Function Update() As Boolean
            Dim p As ISAFParams = Connect.Server.newISAFParams()
            p.ParamsValue("DocObj") = Me
            If Not CBool(Connect.Server.NewObject("GDocument").Execute("DocUpdate", p)) Then Return False
            Return MyBase.Update()
        End Function

        Public Overrides Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
            If name = "DisableLogging" OrElse name = "EnableLogging" Then Return True
            Return MyBase.Execute(name, params, pID)
        End Function
    End Class

End Namespace
