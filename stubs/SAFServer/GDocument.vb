' Stands in for the documents module's GDocument object (another module of the larger system): a record over its
' table, with the commands the accounting classes call doing the least real work they need.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Class GDocument
        Inherits SAFRecord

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
                        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"RefType", If(doc.Field("RefType"), If(doc.Parent, doc).SAFType)}}
                        For Each c As String In cols : row(c) = doc.Field(c) : Next
                        Dim id As Object = Connect.SaveRow("GDocument", row, True, New SAFFields)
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

End Namespace
