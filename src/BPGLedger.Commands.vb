' Adds named commands to the ledger object and routes them through one dispatcher. Execute sends
' three known names to local handlers and passes any other name on to mData. When the caller gives
' no parameter set, Execute builds one and puts the ID into it. AfterUpdate reloads the record by
' that ID, fills its codes and, if that succeeds, writes the record's ID back as "ReturnID".
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Partial Public Class BPGLedger
    Implements ISAFObject

    ''' <summary>
    ''' The err_ block runs after success too: it releases the objects and re-raises only a captured
    ''' error.
    ''' </summary>
    Public Function AfterUpdate(ByRef Params As ISAFParams)
        On Error GoTo err_
        Dim sdata As ISAFObject
1:      Dim ss As ISAFServer = mSAFConnect.Parent
        Dim lID As Long = CLng(SAFServFunctions.ParamsValue(Params, "ID", "1"))
        Dim data As ISAFObject = ss.InitObject(Me.SAFType, "", "ID=" & lID, "", SAFRecordSetType.SAFRecordSet)
2:      If SAFServFunctions.FillCodes(data) Then
3:          SAFServFunctions.ParamsValue(Params, "ReturnID") = data.Field("ID")
4:      End If
err_:
        ' The error is saved first because the next On Error statement clears Err.
        Dim errNum As Integer = Err.Number
        Dim errSrc As String = Err.Source
        Dim errDesc As String = Err.Description
        On Error Resume Next
5:      data = Nothing
6:      sdata = Nothing
        On Error GoTo 0
        If errNum <> 0 Then Err.Raise(errNum, errSrc, errDesc)
    End Function

    ''' <summary>
    ''' Switches fields on the BPGLedgerRow records whose IDBPGLedger equals the ID in the params.
    ''' </summary>
    Function SwitchBaseRefFields(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        ' Every error is ignored, so a failure here returns nothing instead of raising.
        On Error Resume Next
        Dim lID As Integer
1:      lID = SAFServFunctions.ParamsValue(pParams, "ID", "1")
2:      SAFServFunctions.SwitchCurFields(mSAFConnect, "BPGLedgerRow", pParams, "IDBPGLedger=" & lID)
    End Function

    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A pID of zero leaves ID unset, and any other value is stored.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                ISAFObject_Execute = AfterUpdate(params)
            Case "MakeReport"
                ISAFObject_Execute = MakeReport(params)
            Case "SwitchBaseRefFields"
                ISAFObject_Execute = SwitchBaseRefFields(params)
            Case Else
                ' Any other name goes to mData with the same params.
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function
End Class
