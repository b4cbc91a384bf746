' Stands in for the record engine's own commands that classes pass on to it (ParseFields, LastLinkID,
' LinkedFieldType) and the connection's ParseSQL.
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Module EngineCommands

        Public Function Execute(ByVal rec As SAFRecord, ByVal name As String, ByVal params As ISAFParams) As Object
            Return Nothing
        End Function

        Public Function ConnectExecute(ByVal conn As SAFConnect, ByVal name As String, ByVal params As ISAFParams) As Object
            Return Nothing
        End Function

    End Module

End Namespace
