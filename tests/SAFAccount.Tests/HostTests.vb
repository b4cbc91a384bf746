''' <summary>The module's classes as the host joins them: validation errors reach the caller, links read back.</summary>
Public Class HostTests

    <Fact>
    Public Sub RecordRefusedByIsValidKeepsItsErrorText()
        Using h As New TestHost
            Dim acc As ISAFObject = h.Server.NewObject("BRAccount")
            acc.AddNew()
            acc.Field("Name") = "No code"
            ' A record without a Code is refused by Update. The validation text stays readable as
            ' the object's last error description, and nothing is written to the table.
            Assert.False(acc.Update())
            Assert.Equal("CodeErr_MustHaveAValue", CStr(acc.Attributes(ISAFObjectAttributeEnum.SAFLastErrorDescription)))
            Assert.Null(h.Scalar("SELECT ID FROM BRAccount"))
        End Using
    End Sub

    <Fact>
    Public Sub SavedRecordReadsBackThroughLinkFields()
        Using h As New TestHost
            Dim acc As ISAFObject = h.Add("BRAccount", "Code", "1000", "Name", "Cash", "Type", "A")
            Dim cat As ISAFObject = h.Add("BRAccountCat", "Code", "C1", "Name", "Current")
            Dim rel As ISAFObject = h.Add("BRAccountCatRel", "IDBRAccount", acc.Field("ID"), "IDBRAccountCat", cat.Field("ID"))
            ' The record is reopened from the database by ID, and the link field BRACCOUNT.Code
            ' reads through to the account's code.
            Dim opened As ISAFObject = h.Server.InitObject("BRAccountCatRel", "", "ID=" & CStr(rel.Field("ID")), "")
            Assert.Equal("1000", CStr(opened.Field("BRACCOUNT.Code")))
            ' On the reopened account, the BRACCOUNTCATREL field yields its relation records as an
            ' object, holding just the one added above.
            Dim rels As ISAFObject = CType(h.Server.InitObject("BRAccount", "", "ID=" & CStr(acc.Field("ID")), "").Field("BRACCOUNTCATREL"), ISAFObject)
            Assert.Equal(1, rels.Count)
        End Using
    End Sub

End Class
