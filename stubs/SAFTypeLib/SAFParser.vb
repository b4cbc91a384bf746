' Stands in for the host's parser library (Mellaria.SAF.SAFParser): Expression, an arithmetic evaluator that hands
' each function call to its ISAFParserCallback, and DateExpr, which moves a date by a stretch such as "+1M-1D".
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFParser

    Public Interface ISAFParserCallback
        Function ComputeFunction(ByVal name As String, ByVal ParamArray paramValues() As String) As Object
    End Interface

    Public Class Expression
        Private ReadOnly mCallback As ISAFParserCallback
        Private mErrMsg As String = ""

        Public Sub New(ByVal callback As ISAFParserCallback)
            mCallback = callback
        End Sub

        Public ReadOnly Property IsError As Boolean
            Get
                Return mErrMsg <> ""
            End Get
        End Property

        Public ReadOnly Property ErrMsg As String
            Get
                Return mErrMsg
            End Get
        End Property

        Public Function Evaluate(ByVal text As String) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class DateExpr
        Public Property SAFServer As ISAFServer

        Public Function ComputeDate(ByVal refDate As Date, ByVal stretch As String) As Date
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
