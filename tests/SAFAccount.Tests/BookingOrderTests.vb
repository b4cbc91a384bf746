Imports Mellaria.SAF.SAFAccount

''' <summary>Booking orders (BDBookingO), their rows (BDBookingORow) and booking documents (BDBookingRep).</summary>
Public Class BookingOrderTests

    ''' <summary>A row added to the open rows of its order, as a document form adds it.</summary>
    Friend Shared Function AddRow(h As TestHost, order As Integer, ParamArray fieldValues() As Object) As ISAFObject
        ' Opens the order's rows by filter, so the new row joins the same record set that a
        ' document form would hold. The foreign key is set explicitly, then fieldValues is read as
        ' name/value pairs: ("Amount", 5, "IDD_DRStore", 7) sets Amount=5, then IDD_DRStore=7. An
        ' odd count makes fieldValues(i + 1) go out of range.
        Dim rows As ISAFObject = h.Server.InitObject("BDBookingORow", "", "IDBDBookingO=" & order, "")
        rows.AddNew()
        rows.Field("IDBDBookingO") = order
        For i As Integer = 0 To fieldValues.Length - 1 Step 2
            rows.Field(CStr(fieldValues(i))) = fieldValues(i + 1)
        Next
        ' The update must succeed, and the object is returned still on the new row, so callers can
        ' read Field("ID") straight from it.
        Assert.True(rows.Update())
        Return rows
    End Function

    Private Shared Function Sorted(h As TestHost, order As Integer) As String
        ' Reads the stored order directly with SQL. The result is a comma-joined ID list such as
        ' "1,3,2", or an empty string when the order has no rows.
        Dim rs As ISAFObject = h.Server.InitObject("SELECT ID FROM BDBookingORow WHERE IDBDBookingO=" & order & " ORDER BY SortNo")
        Dim ids As New List(Of String)
        ' Walks the record set until EOF; each NextRec advances one row.
        Do While Not rs.EOF : ids.Add(CStr(rs.Field("ID"))) : rs.NextRec() : Loop
        Return String.Join(",", ids)
    End Function

    <Fact>
    Public Sub SaveOrderWithRowsAndAfterUpdate()
        Using h As New TestHost
            ' h.Add takes the same name/value pairs as AddRow, and the asserts below check what
            ' saving fills in on its own: REFTYPE, a single-space Description2 and a 36-character
            ' DocGUID.
            Dim o As ISAFObject = h.Add("BDBookingO", "DocNo", 1, "DocDate", #5/15/2024#, "Description", "First")
            Dim id As Integer = CInt(o.Field("ID"))
            Assert.Equal("BDBookingO", CStr(o.Field("REFTYPE")))
            Assert.Equal(" ", CStr(o.Field("Description2")))
            Dim guid As String = CStr(o.Field("DocGUID"))
            Assert.Equal(36, guid.Length)
            ' the document row is GDocument's: ID = IDREF = GDocument.ID
            Assert.Equal(id, CInt(o.Field("IDREF")))
            ' The Description given to the order is readable from GDocument under the same ID, so
            ' saving writes through to that table.
            Assert.Equal("First", CStr(h.Scalar("SELECT Description FROM GDocument WHERE ID=" & id)))
            ' a re-save keeps the GUID and a given Description2
            o.Field("Description2") = "x"
            Assert.True(o.Update())
            Assert.Equal(guid, CStr(h.Scalar("SELECT DocGUID FROM BDBookingO WHERE ID=" & id)))
            Assert.Equal("x", CStr(h.Scalar("SELECT Description2 FROM BDBookingO WHERE ID=" & id)))

            ' Rows get SortNo 1 and 2 in the order they are added. The amount 10.005 is read back
            ' as 10.01, so the stored Amount is rounded to two decimals.
            AddRow(h, id, "Amount", 10.005D)
            AddRow(h, id, "Amount", 2.5D)
            Assert.Equal("1,2", CStr(h.Scalar("SELECT group_concat(SortNo) FROM BDBookingORow")))
            Assert.Equal(10.01, CDbl(h.Scalar("SELECT Amount FROM BDBookingORow WHERE SortNo=1")))
            ' AfterUpdate is run through h.Exec with the order ID, and its outcome comes back in
            ' the "Result" parameter.
            Assert.True(CBool(h.Exec("BDBookingO", "AfterUpdate", id).ParamsValue("Result")))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteCertifiedOrderIsRefused()
        Using h As New TestHost
            Dim id As Integer = CInt(h.Add("BDBookingO", "DocNo", 1).Field("ID"))
            h.Add("BDBookingO", "DocNo", 2)
            ' Certification is set with raw SQL, so the object's own save logic is not involved.
            h.Server.Connect.ExecuteSQL("UPDATE BDBookingO SET IsCertified=1 WHERE ID=" & id)
            Dim o As ISAFObject = h.Server.InitObject("BDBookingO", "", "ID=" & id, "")
            ' The refusal is an exception whose message is the resource key; the count below shows
            ' nothing was removed.
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() o.Delete())
            Assert.Equal("Err_DeleteCertifiedDoc", ex.Message)
            Assert.Equal(2, CInt(h.Scalar("SELECT COUNT(*) FROM BDBookingO")))
            ' The filter ID<> selects only the uncertified second order, which deletes normally.
            o = h.Server.InitObject("BDBookingO", "", "ID<>" & id, "")
            Assert.True(o.Delete())
            Assert.Equal(1, CInt(h.Scalar("SELECT COUNT(*) FROM BDBookingO")))
        End Using
    End Sub

    <Fact>
    Public Sub MoveRowUpAndDown()
        Using h As New TestHost
            Dim r1 As Integer = CInt(AddRow(h, 1, "Amount", 1).Field("ID"))
            Dim r2 As Integer = CInt(AddRow(h, 1, "Amount", 2).Field("ID"))
            Dim r3 As Integer = CInt(AddRow(h, 1, "Amount", 3).Field("ID"))
            ' A row on order 2 is added so the checks can show that moves only reorder rows within
            ' order 1.
            AddRow(h, 2, "Amount", 9)
            Dim ob As ISAFObject = h.Server.InitObject("BDBookingORow", "", "ID=" & r3, "")
            ' MoveRow takes the row object as "OB". Moving r3 up swaps it with r2, giving
            ' r1,r3,r2.
            Assert.True(CBool(h.Exec("BDBookingORow", "MoveRow", 0, "OB", ob, "Direction", "Up").ParamsValue("Result")))
            Assert.Equal(r1 & "," & r3 & "," & r2, Sorted(h, 1))
            ' the move attributes of the order's open rows: MoveLast moves the current row down
            Dim rows As ISAFObject = h.Server.InitObject("BDBookingORow", "", "IDBDBookingO=1", "")
            ' Reading this attribute performs the move. The freshly opened set is on r1, which
            ' swaps with the next row r3, giving r3,r1,r2.
            Assert.True(CBool(rows.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeMoveLast)))
            Assert.Equal(r3 & "," & r1 & "," & r2, Sorted(h, 1))
            ' the first row cannot move up; without OB nothing moves
            rows.FirstRec()
            ' After FirstRec the current row is r3, already first. The attribute reports False,
            ' and the order below is unchanged.
            Assert.False(CBool(rows.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeMoveFirst)))
            ' Without an "OB" parameter MoveRow returns False, even with a direction given.
            Assert.False(CBool(h.Exec("BDBookingORow", "MoveRow", 0, "Direction", "Down").ParamsValue("Result")))
            Assert.Equal(r3 & "," & r1 & "," & r2, Sorted(h, 1))
        End Using
    End Sub

    <Fact>
    Public Sub BookingDocumentSavesDeletesAndAfterUpdates()
        Using h As New TestHost
            h.Add("BDBookingO", "DocNo", 1)
            Dim d As ISAFObject = h.Add("BDBookingRep", "DocNo", 2, "Description", "Rep")
            Dim id As Integer = CInt(d.Field("ID"))
            h.Add("BDBookingRep", "DocNo", 3)
            ' DocName marks the row as a booking document. REFTYPE stays BDBookingO, and IDREF is
            ' the row's own ID, as for orders.
            Assert.Equal("BDBookingRep", CStr(d.Field("DocName")))
            Assert.Equal("BDBookingO", CStr(d.Field("REFTYPE")))
            Assert.Equal(id, CInt(d.Field("IDREF")))
            Assert.Equal(36, CStr(d.Field("DocGUID")).Length)
            ' the documents are rows of BDBookingO that only BDBookingRep lists
            Assert.Equal(2, h.Server.InitObject("BDBookingRep").Count)
            ' The count of 3 includes the plain order from above, so BDBookingO lists documents
            ' and orders alike.
            Assert.Equal(3, h.Server.InitObject("BDBookingO").Count)
            Assert.True(CBool(h.Exec("BDBookingRep", "AfterUpdate", id).ParamsValue("Result")))
            ' The certified-delete rule for orders also applies when deleting through
            ' BDBookingRep.
            h.Server.Connect.ExecuteSQL("UPDATE BDBookingO SET IsCertified=1 WHERE ID=" & id)
            d = h.Server.InitObject("BDBookingRep", "", "ID=" & id, "")
            Assert.Equal("Err_DeleteCertifiedDoc", Assert.ThrowsAny(Of Exception)(Sub() d.Delete()).Message)
            d = h.Server.InitObject("BDBookingRep", "", "ID<>" & id, "")
            Assert.True(d.Delete())
            Assert.Equal(1, h.Server.InitObject("BDBookingRep").Count)
        End Using
    End Sub

    <Fact>
    Public Sub CreateReceiptDLinksDocumentsAndCopiesRows()
        Using h As New TestHost
            ' SourceDocNo "A1" is given so that copying it to the receipt can be checked.
            Dim id As Integer = CInt(h.Add("BDBookingO", "DocDate", #5/15/2024#, "SourceDocNo", "A1").Field("ID"))
            h.Server.Connect.ExecuteSQL("INSERT INTO GRArticle (ArticleType, Name) VALUES ('A', 'Nut')")
            ' Each row names a store in IDD_DRStore (7 and 8); the receipt takes these over as
            ' receiver stores.
            AddRow(h, id, "IDGRArticle", 1, "Amount", 5, "IDD_DRStore", 7)
            AddRow(h, id, "IDGRArticle", 1, "Amount", 6, "IDD_DRStore", 8)
            Dim cb As New TestCallback
            ' without the receipt's document type nothing is made; then the licence check stops it
            h.Exec("BDBookingO", "CreateReceiptD", id, "CallBack", cb)
            h.Server.Connect.ExecuteSQL("INSERT INTO GRDocType (SAFIndex) VALUES ('SAFLSMK')")
            h.Server.Connect.ExecuteSQL("INSERT INTO GRDocSeries (SAFIndex) VALUES ('SAFLSMK')")
            h.Exec("BDBookingO", "CreateReceiptD", id, "CallBack", cb)
            Assert.Equal({"PDReceiptD - Err_DocTypeMissing", "Mes_NotEnabled"}, cb.Messages)
            ' Neither refused call leaves a GDocRel link behind.
            Assert.Equal(0, CInt(h.Scalar("SELECT COUNT(*) FROM GDocRel")))

            h.Server.SetLicence(SAFServerAttributeEnum.safSrvTradeAgency, True)
            cb.Messages.Clear()
            Dim p As ISAFParams = h.Exec("BDBookingO", "CreateReceiptD", id, "CallBack", cb)
            ' TargetID holds the new receipt's ID, while ReturnID below gives back the source
            ' order's ID.
            Dim rid As Integer = CInt(p.ParamsValue("TargetID", "1"))
            Assert.Empty(cb.Messages)
            Assert.Equal(id, CInt(p.ParamsValue("ReturnID")))
            Assert.Equal("A1", CStr(h.Scalar("SELECT SourceDocNo FROM PDReceiptD WHERE ID=" & rid)))
            Assert.Equal("PDReceiptD", CStr(h.Scalar("SELECT RefType FROM GDocument WHERE ID=" & rid)))
            ' The link row records the order as the previous document and the receipt as the next,
            ' under SessionID 0.
            Assert.Equal(id & ">" & rid, CStr(h.Scalar("SELECT IDPrevDoc || '>' || IDNextDoc FROM GDocRel WHERE SessionID=0")))
            ' Rows are read in ID order and filtered by article name: "7:5.0,8:6.0" shows each
            ' order row's store and amount carried over as one receipt row.
            Assert.Equal("7:5.0,8:6.0", CStr(h.Scalar("SELECT group_concat(IDReceiverStore || ':' || Amount) FROM (SELECT * FROM DDStoreDRow WHERE IDDoc=" & rid & " AND Name='Nut' ORDER BY ID)")))
            ' one receipt per order
            h.Exec("BDBookingO", "CreateReceiptD", id, "CallBack", cb)
            ' A second call with an existing linked receipt is refused with one message, and no
            ' new receipt is made.
            Assert.Equal({"Err_ExistsLinkedDoc"}, cb.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub CreateReceiptDDropsReceiptWhenARowHasNoStore()
        Using h As New TestHost
            Dim id As Integer = CInt(h.Add("BDBookingO", "DocDate", #5/15/2024#).Field("ID"))
            h.Server.Connect.ExecuteSQL("INSERT INTO GRArticle (ArticleType, Name) VALUES ('A', 'Nut')")
            h.Server.Connect.ExecuteSQL("INSERT INTO GRDocType (SAFIndex) VALUES ('SAFLSMK')")
            h.Server.Connect.ExecuteSQL("INSERT INTO GRDocSeries (SAFIndex) VALUES ('SAFLSMK')")
            ' This row has no IDD_DRStore, unlike the rows in the previous test.
            AddRow(h, id, "IDGRArticle", 1, "Amount", 5)
            h.Server.SetLicence(SAFServerAttributeEnum.safSrvTradeAgency, True)
            Dim cb As New TestCallback
            Dim p As ISAFParams = h.Exec("BDBookingO", "CreateReceiptD", id, "CallBack", cb)
            ' The message pairs the shipment error with the missing store.
            Assert.Equal({"Mes_ShipmentError - Err_StoreIDMissing"}, cb.Messages)
            ' No GDocument row of type PDReceiptD remains, so no receipt is kept when any row
            ' lacks a store.
            Assert.Equal(0, CInt(h.Scalar("SELECT COUNT(*) FROM GDocument WHERE RefType='PDReceiptD'")))
        End Using
    End Sub

End Class
