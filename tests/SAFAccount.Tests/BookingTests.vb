' The journal (BBooking, BBookingRow), its staging and posting (BTBooking, BTBookingRow), the booking rules (BRAccInf).
Public Class BookingTests

    ''' <summary>
    ''' Inserts a GDocument with fixed dates, RefType BDBookingO and the given IsCertified value (0
    ''' or 1), then returns the largest ID. The result is only the new row's ID while nothing else
    ''' inserts between the two statements.
    ''' </summary>
    Private Shared Function NewDoc(ByVal h As TestHost, ByVal certified As Integer) As Integer
        h.Server.Connect.Run("INSERT INTO GDocument (DocDate, DealDate, RefType, SourceDocNo, IsCertified) VALUES ('2024-05-15','2024-05-15','BDBookingO','A',@c)",
                             New Dictionary(Of String, Object) From {{"@c", certified}})
        Return CInt(h.Scalar("SELECT MAX(ID) FROM GDocument"))
    End Function

    ''' <summary>
    ''' CInt fails if the object's ID field is null. The tests only pass it objects that Add
    ''' returned or the server loaded.
    ''' </summary>
    Private Shared Function Id(ByVal o As ISAFObject) As Integer
        Return CInt(o.Field("ID"))
    End Function

    <Fact>
    Public Sub JournalEntryIsRecordedAndReadBackThroughItsRowsLink()
        Using h As New TestHost
            Dim d = h.Add("BRAccount", "Code", "100", "Name", "Cash")
            Dim c = h.Add("BRAccount", "Code", "200", "Name", "Bank")
            Dim b = h.Add("BBooking", "DealDate", #5/15/2024#, "DocNo", 1)
            h.Add("BBookingRow", "IDBBooking", Id(b), "IDD_Account", Id(d), "IDC_Account", Id(c), "Amount", 100.5D)
            h.Add("BBookingRow", "IDBBooking", Id(b), "IDD_Account", Id(c), "IDC_Account", Id(d), "Amount", 20D)
            ' Loads the header by ID and follows its BBOOKINGROW link. The result is a row set:
            ' Count is 2, and the current row is the first one inserted (100.5). D_ACCOUNT.Code
            ' follows IDD_Account to the account, giving Code "100".
            Dim rows As ISAFObject = h.Server.InitObject("BBooking", "", "ID=" & Id(b), "").Field("BBOOKINGROW")
            Assert.Equal(2, rows.Count)
            Assert.Equal(100.5, CDbl(rows.Field("Amount")))
            Assert.Equal("100", CStr(rows.Field("D_ACCOUNT.Code")))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteIsRefusedOnlyWhileTheLinkedDocumentExists()
        Using h As New TestHost
            Dim doc As Integer = NewDoc(h, 0)
            Dim linked = h.Add("BBooking", "DocNo", 1, "IDDoc", doc)
            ' NewDoc has just returned the largest document ID, so doc + 1 names no GDocument row.
            ' Only the header pointing at an existing document is guarded.
            Dim gone = h.Add("BBooking", "DocNo", 2, "IDDoc", doc + 1)
            Dim plain = h.Add("BBooking", "DocNo", 3)
            ' The refusal is a thrown exception, not a False result. Its message joins the abort
            ' text and the reason with " - ".
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() h.Server.InitObject("BBooking", "", "ID=" & Id(linked), "").Delete())
            Assert.Equal("Err_DeletionAborted - Err_ExistsLinkedDoc", ex.Message)
            Assert.True(h.Server.InitObject("BBooking", "", "ID=" & Id(gone), "").Delete())
            Assert.True(h.Server.InitObject("BBooking", "", "ID=" & Id(plain), "").Delete())
            ' The single header left is the one whose document still exists.
            Assert.Equal(1L, CLng(h.Scalar("SELECT COUNT(*) FROM BBooking")))
        End Using
    End Sub

    <Fact>
    Public Sub CertifyBookingCertifiesDocumentsThenBookings()
        Using h As New TestHost
            ' b1's document goes from 0 to certified. b2's document is already certified.
            Dim b1 = h.Add("BBooking", "DocNo", 1, "IDDoc", NewDoc(h, 0))
            Dim b2 = h.Add("BBooking", "DocNo", 2, "IDDoc", NewDoc(h, 1))
            Dim d3 As Integer = NewDoc(h, 0)
            Dim b3 = h.Add("BBooking", "DocNo", 3, "IDDoc", d3, "IsCertified", True) ' already certified: skipped
            ' d3 + 100 is beyond every inserted document, so b4 links to nothing.
            Dim b4 = h.Add("BBooking", "DocNo", 4, "IDDoc", d3 + 100)                 ' no document: untouched
            Dim cb As New TestCallback
            ' Extra IDs are passed as "ID/2", "ID/3" and so on after the first ID argument. The
            ' callback collects a kind code for each progress step.
            Dim p = h.Exec("BBooking", "CertifyBooking", Id(b1), "ID/2", Id(b2), "ID/3", Id(b3), "ID/4", Id(b4), "CallBack", cb)
            Assert.Equal(True, p.ParamsValue("Result"))
            Assert.Equal(Id(b1), CInt(p.ParamsValue("ReturnID")))
            ' Two documents are certified: b1's document, now certified, and b2's, which already
            ' was. d3 stays 0 because its only booking, b3, was already certified and is skipped.
            Assert.Equal(2L, CLng(h.Scalar("SELECT COUNT(*) FROM GDocument WHERE IsCertified=1")))
            Assert.Equal(0L, CLng(h.Scalar("SELECT IsCertified FROM GDocument WHERE ID=" & d3)))
            ' Bookings b1, b2 and b3 end up certified, while b4 keeps 0. So a booking without a
            ' document is not certified here.
            Assert.Equal(3L, CLng(h.Scalar("SELECT COUNT(*) FROM BBooking WHERE IsCertified=1")))
            Assert.Equal(0L, CLng(h.Scalar("SELECT IsCertified FROM BBooking WHERE ID=" & Id(b4))))
            ' start block, one step per record (fewer than 10), the closing step and the end block
            Assert.Equal({2, 3, 3, 3, 3, 3, 0}, cb.Kinds.ToArray())
            ' With ID 0 and no further IDs, nothing is certified and Result stays unset (Nothing).
            Assert.Null(h.Exec("BBooking", "CertifyBooking", 0).ParamsValue("Result"))
        End Using
    End Sub

    <Fact>
    Public Sub StructureUpdateResetsSessionsOnlyOnTheViewStep()
        Using h As New TestHost
            h.Add("BBooking", "DocNo", 1, "SessionID", 7)
            h.Add("BBooking", "DocNo", 2, "SessionID", 8)
            ' Update_Table alone leaves both SessionID values (7 and 8) in place, as the next
            ' count of 2 shows.
            h.Exec("BBooking", "UpdateTableStruc", 0, "Action", "Update_Table")
            Assert.Equal(2L, CLng(h.Scalar("SELECT COUNT(*) FROM BBooking WHERE SessionID<>0")))
            ' Update_View returns True and clears every SessionID to 0.
            Assert.Equal(True, h.Exec("BBooking", "UpdateTableStruc", 0, "Action", "Update_View").ParamsValue("Result"))
            Assert.Equal(0L, CLng(h.Scalar("SELECT COUNT(*) FROM BBooking WHERE SessionID<>0")))
            h.Server.Connect.Run("DROP TABLE BBooking")
            ' After the table is dropped, Update_Table creates it again. ColumnsOf reports
            ' upper-case names, so DEALDATE is looked for.
            h.Exec("BBooking", "UpdateTableStruc", 0, "Action", "Update_Table")
            Assert.Contains("DEALDATE", h.Server.Connect.ColumnsOf("BBooking"))
        End Using
    End Sub

    ''' <summary>Two accounts (the credit one demands a project), two documents and three staged headers of session 5:
    ''' 1 complete (with an all-zero line), 2 without the project, 3 without a credit account; 4 has no lines.</summary>
    Private Shared Function Stage(ByVal h As TestHost) As Integer()
        Dim d As Integer = Id(h.Add("BRAccount", "Code", "100", "Name", "Cash"))
        ' Only the credit account demands a project and a tax. Line checks therefore report these
        ' on the credit side.
        Dim c As Integer = Id(h.Add("BRAccount", "Code", "200", "Name", "Sales", "REQGRPROJECT", "Y", "REQGRTAX", "Y"))
        Dim doc1 As Integer = NewDoc(h, 0), doc2 As Integer = NewDoc(h, 0)
        ' In VB the bound 3 gives four elements, hd(0) to hd(3).
        Dim hd(3) As Integer
        For i As Integer = 0 To 3
            ' Only hd(0) uses doc1; hd(1), hd(2) and hd(3) share doc2. DocNo runs 1 to 4.
            hd(i) = Id(h.Add("BTBooking", "SessionID", 5, "IDDoc", If(i = 0, doc1, doc2), "DocNo", i + 1, "DealDate", #5/15/2024#))
        Next
        ' The 0 line has Amount, AmountBase, AmountRef and Quantity all 0, which makes it the
        ' all-zero line removed by the check.
        For Each a As Decimal In {100D, 50D, 0D}
            h.Add("BTBookingRow", "IDBTBooking", hd(0), "IDD_Account", d, "IDC_Account", c, "IDC_GRProject", 1, "IDGRTax", 1, "Amount", a, "AmountBase", a, "AmountRef", 0D, "Quantity", 0D)
        Next
        h.Add("BTBookingRow", "IDBTBooking", hd(1), "IDD_Account", d, "IDC_Account", c, "Amount", 30D, "AmountBase", 30D, "AmountRef", 0D, "Quantity", 0D)
        ' This line has no IDC_Account, so it lacks a credit account.
        h.Add("BTBookingRow", "IDBTBooking", hd(2), "IDD_Account", d, "Amount", 30D, "AmountBase", 30D, "AmountRef", 0D, "Quantity", 0D)
        ' The options are set after the lines are staged. The accounts' demands count only while
        ' these register options are on.
        h.Server.Connect.SetOption(0, "AccRegister", "GRPROJECT", True)
        h.Server.Connect.SetOption(0, "AccRegister", "GRTAX", True)
        Return hd
    End Function

    <Fact>
    Public Sub CheckBTBookingMarksCompleteHeadersAndTellsWhatTheOthersLack()
        Using h As New TestHost
            Dim hd = Stage(h)
            Assert.Equal(True, h.Exec("BTBooking", "CheckBTBooking", 0, "SessionID", 5).ParamsValue("Result"))
            ' The expected result is "1,0,0,0". hd(3) has no lines, so it fails as well, even
            ' though nothing is wrong with any line.
            Assert.Equal("1,0,0,0", String.Join(",", hd.Select(Function(x) h.Scalar("SELECT IsOK FROM BTBooking WHERE ID=" & x))))
            Assert.Equal(2L, CLng(h.Scalar("SELECT COUNT(*) FROM BTBookingRow WHERE IDBTBooking=" & hd(0)))) ' the all-zero line is gone
            ' Trailing blanks are trimmed before comparing. The tax error comes first, then the
            ' project error with the C_ prefix of the credit side, separated by three spaces.
            Assert.Equal("GRTAXErr_MustBeAssign   C_GRPROJECTErr_MustBeAssign", CStr(h.Scalar("SELECT BookingError FROM BTBookingRow WHERE IDBTBooking=" & hd(1))).TrimEnd())
            Assert.Equal("Err_DebitCreditMissing", CStr(h.Scalar("SELECT BookingError FROM BTBookingRow WHERE IDBTBooking=" & hd(2))).TrimEnd())
            ' with the registers' options off, the accounts' demands are not checked
            h.Server.Connect.SetOption(0, "AccRegister", "GRPROJECT", False)
            h.Server.Connect.SetOption(0, "AccRegister", "GRTAX", False)
            h.Exec("BTBooking", "CheckBTBooking", 0, "SessionID", 5)
            ' With both options off, hd(1)'s line lacks nothing, so hd(1) becomes OK.
            Assert.Equal(1L, CLng(h.Scalar("SELECT IsOK FROM BTBooking WHERE ID=" & hd(1))))
            ' a header that passed before is checked again: with the project demanded once more it is no longer OK
            h.Server.Connect.SetOption(0, "AccRegister", "GRPROJECT", True)
            h.Exec("BTBooking", "CheckBTBooking", 0, "SessionID", 5)
            ' The recheck sets IsOK again from the current rules rather than keeping an earlier 1.
            Assert.Equal(0L, CLng(h.Scalar("SELECT IsOK FROM BTBooking WHERE ID=" & hd(1))))
        End Using
    End Sub

    <Fact>
    Public Sub SaveRecordsPostsTheOkHeadersGroupedAndMarksTheirDocuments()
        Using h As New TestHost
            Dim hd = Stage(h)
            h.Server.Connect.SetOption(0, "General", "EnterDocLog", True)
            ' Only hd(0) is marked as a closing entry. The check below leaves hd(0) as the only OK
            ' header.
            h.Server.Connect.Run("UPDATE BTBooking SET ClosingEntry=1 WHERE ID=" & hd(0))
            h.Exec("BTBooking", "CheckBTBooking", 0, "SessionID", 5)
            Assert.Equal(True, h.Exec("BTBooking", "SaveRecords", 0, "SessionID", 5).ParamsValue("Result"))
            ' At this point there is exactly one BBooking, so its IDDoc is Stage's doc1.
            Dim doc1 As Integer = CInt(h.Scalar("SELECT IDDoc FROM BBooking"))
            ' The posted header is taken out of the session (SessionID 0). It keeps ClosingEntry
            ' and records the staged header in BTBookingID.
            Assert.Equal(1L, CLng(h.Scalar("SELECT COUNT(*) FROM BBooking WHERE SessionID=0 AND ClosingEntry=1 AND BTBookingID=" & hd(0))))
            Assert.Equal("1|1", CStr(h.Scalar("SELECT COUNT(*) || '|' || SUM(Amount=150 AND AmountBase=150) FROM BBookingRow")))
            ' hd(0) is removed from staging, and the three headers that were not OK remain.
            Assert.Equal("0|3", CStr(h.Scalar("SELECT SUM(ID=" & hd(0) & ") || '|' || COUNT(*) FROM BTBooking")))
            Assert.Equal(1L, CLng(h.Scalar("SELECT COUNT(*) FROM BTBookingRow WHERE IDBTBooking=" & hd(1))))
            ' Posting marks the document as unchanged (IsChanged 0) with BookState OK.
            Assert.Equal("0|OK", CStr(h.Scalar("SELECT IsChanged || '|' || BookState FROM GDocument WHERE ID=" & doc1)))
            ' EnterDocLog is on, so one SAFLog entry is written for doc1.
            Assert.Equal("Account entry", CStr(h.Scalar("SELECT Description FROM SAFLog WHERE RecID=" & doc1)))
            ' a new posting of the same document replaces its uncertified entry; without EnterDocLog nothing is logged
            h.Server.Connect.SetOption(0, "General", "EnterDocLog", False)
            ' IsOK is set directly, so SaveRecords posts this header without CheckBTBooking.
            ' Accounts 1 and 2 are Stage's Cash and Sales.
            Dim again As Integer = Id(h.Add("BTBooking", "SessionID", 6, "IDDoc", doc1, "IsOK", True))
            h.Add("BTBookingRow", "IDBTBooking", again, "IDD_Account", 1, "IDC_Account", 2, "Amount", 70D, "AmountBase", 70D, "AmountRef", 0D, "Quantity", 0D)
            h.Exec("BTBooking", "SaveRecords", 0, "SessionID", 6)
            ' One BBooking remains, now from the new header and without the closing flag. The
            ' uncertified entry of doc1 was deleted, not added to.
            Assert.Equal(again & "|0", CStr(h.Scalar("SELECT BTBookingID || '|' || ClosingEntry FROM BBooking")))
            ' The count stays at the single entry written while EnterDocLog was on.
            Assert.Equal(1L, CLng(h.Scalar("SELECT COUNT(*) FROM SAFLog")))
            ' a certified entry stays beside the new one
            h.Server.Connect.Run("UPDATE BBooking SET IsCertified=1")
            h.Add("BTBookingRow", "IDBTBooking", Id(h.Add("BTBooking", "SessionID", 7, "IDDoc", doc1, "IsOK", True)), "IDD_Account", 1, "IDC_Account", 2, "Amount", 5D, "AmountBase", 5D, "AmountRef", 0D, "Quantity", 0D)
            h.Exec("BTBooking", "SaveRecords", 0, "SessionID", 7)
            ' The certified entry is kept and the new one is added, so doc1 has two entries.
            Assert.Equal(2L, CLng(h.Scalar("SELECT COUNT(*) FROM BBooking WHERE IDDoc=" & doc1)))
        End Using
    End Sub

    Private Shared Function ErrorOf(ByVal o As ISAFObject) As String
        ' Reads the error description the object keeps after a failed Update.
        Return CStr(o.Attributes(ISAFObjectAttributeEnum.SAFAttributeErrorDescription))
    End Function

    <Fact>
    Public Sub BookingRuleSaveChecksItsExtraConditionAndRefusesSystemRules()
        Using h As New TestHost
            h.Server.Connect.Run("INSERT INTO GRDocType (SAFIndex, SAFType) VALUES ('BO', 'BDBookingO')")
            ' A row rule names the row link (BDBOOKINGOROW), while a body rule names the document
            ' type itself (BDBookingO).
            Dim r1 = h.Add("BRAccInf", "Name", "Rows", "IDGRDocType", 1, "BookingObject", "BDBOOKINGOROW", "SAFIndex", "USR1")
            Dim r2 = h.Add("BRAccInf", "Name", "Body", "IDGRDocType", 1, "BookingObject", "BDBookingO", "SAFIndex", "USR2")
            Assert.NotNull(r1) : Assert.NotNull(r2)
            ' the condition is tried on the row link's object, or on the body itself
            Dim o As ISAFObject = h.Server.InitObject("BRAccInf", "", "ID=" & Id(r1), "")
            o.Field("ExtraCondition") = "Amount>0"
            Assert.True(o.Update())
            ' An empty string from CheckExtraCondition means the stored condition parsed and ran
            ' on that object.
            Assert.Equal("", CStr(h.Server.InitObject("BRAccInf", "", "ID=" & Id(r1), "").Execute("CheckExtraCondition", Nothing, Id(r1))))
            o = h.Server.InitObject("BRAccInf", "", "ID=" & Id(r2), "")
            o.Field("ExtraCondition") = "DocNo>0"
            Assert.True(o.Update())
            o.Field("BookingObject") = "NOSUCHLINK"
            ' A BookingObject that is neither the type nor one of its links makes Update fail with
            ' Err_AccInf.
            Assert.False(o.Update())
            Assert.Equal("Err_AccInf", ErrorOf(o))
            ' a new rule's condition is checked on its values, saved or not, also through a link path; a bad one is not stored
            Assert.NotNull(h.Add("BRAccInf", "Name", "Positive", "IDGRDocType", 1, "BookingObject", "BDBOOKINGOROW", "ExtraCondition", "Amount > 0"))
            ' The condition can reach through the link path D_ACCOUNT to the account's Code.
            Dim cash As ISAFObject = h.Add("BRAccInf", "Name", "Cash", "IDGRDocType", 1, "BookingObject", "BDBOOKINGOROW", "ExtraCondition", "D_ACCOUNT.Code='1000'")
            Assert.Equal("", CStr(cash.Execute("CheckExtraCondition", Nothing, Id(cash))))
            o = h.Server.NewObject("BRAccInf")
            o.AddNew() : o.Field("Name") = "New" : o.Field("IDGRDocType") = 1 : o.Field("BookingObject") = "BDBOOKINGOROW" : o.Field("ExtraCondition") = "Amount > 0"
            ' On an unsaved new object, CheckExtraCondition takes no ID and tests the current
            ' field values.
            Assert.Equal("", CStr(o.Execute("CheckExtraCondition")))
            o.Field("ExtraCondition") = "Amountt > 0" : o.Field("Name") = "Typo"
            Assert.False(o.Update())
            Assert.Equal("Err_ExtraCondition", ErrorOf(o))
            ' The failed Update stored nothing, so no row named Typo exists.
            Assert.Equal(0, CInt(h.Scalar("SELECT COUNT(*) FROM BRAccInf WHERE Name='Typo'")))
            ' a system rule is not deleted unless the server says so; an ordinary one is
            h.Server.Connect.Run("INSERT INTO BRAccInf (ID, Name, SAFIndex, IDGRDocType, BookingObject) VALUES (9,'SystemRule','SAF_BOOK1',1,'BDBookingO')")
            Assert.Equal("Err_SysRecordDelete", Assert.ThrowsAny(Of Exception)(Function() h.Server.InitObject("BRAccInf", "", "ID=9", "").Delete()).Message)
            Assert.True(h.Server.InitObject("BRAccInf", "", "ID=" & Id(cash), "").Delete())
            ' Of IDs 9 and cash's ID, only SystemRule is left, so the ordinary rule's delete went
            ' through.
            Assert.Equal("SystemRule", CStr(h.Scalar("SELECT Name FROM BRAccInf WHERE ID=9 OR ID=" & Id(cash))))
            ' a system rule (SAFINDEX "SAF...") is saved only when the server says so
            o = h.Server.NewObject("BRAccInf")
            o.AddNew() : o.Field("Name") = "Sys" : o.Field("SAFIndex") = "SAFX"
            Assert.False(o.Update())
            Assert.Equal("Err_SysRecordChange", ErrorOf(o))
            h.Server.SetLicence(SAFServerAttributeEnum.SAFAttributeSAFSystem, True)
            ' Once the server has the SAF system licence, the same object's Update succeeds.
            Assert.True(o.Update())
        End Using
    End Sub

    <Fact>
    Public Sub ParseBookingQueriesStoresRunnableSqlForRowAndBodyRules()
        Using h As New TestHost
            Dim c = h.Server.Connect
            c.Run("INSERT INTO GRDocType (SAFIndex, SAFType) VALUES ('BO', 'BDBookingO')")
            c.Run("INSERT INTO SAFOptionList (Category, Name) VALUES ('GRProject', 'Default')")
            c.SetOption(0, "AccRegister", "GRPROJECT", True)
            ' R_Quantity maps to the header's DocNo through the BDBOOKINGO link. IDD_GRPROJECT 1
            ' sets a fixed debit project on the rule.
            Dim rows As Integer = Id(h.Add("BRAccInf", "Name", "Rows", "IDGRDocType", 1, "BookingObject", "BDBOOKINGOROW", "SAFIndex", "U1", "R_Amount", "Amount",
                                           "R_Quantity", "BDBOOKINGO.DocNo", "R_D_ACCOUNT", "D_ACCOUNT.ID", "R_C_ACCOUNT", "C_ACCOUNT.ID", "R_D_GRPROJECT", "D_GRPROJECT.ID", "IDD_GRPROJECT", 1))
            ' ReverseAmounts makes the body rule book TotalAmount with its sign turned.
            ' A_D_ACCOUNT takes the debit account from the document's BRACCOUNT link.
            Dim body As Integer = Id(h.Add("BRAccInf", "Name", "Body", "IDGRDocType", 1, "BookingObject", "BDBookingO", "SAFIndex", "U2", "R_Amount", "TotalAmount", "A_D_ACCOUNT", "BRACCOUNT.ID", "ReverseAmounts", True))
            ' Set by SQL, so the condition is not checked on save.
            c.Run("UPDATE BRAccInf SET ExtraCondition='Amount>0' WHERE ID=" & rows)
            ' exactly one ID is taken
            h.Exec("BRAccInf", "ParseBookingQueries", rows, "ID/2", body)
            ' With two IDs given, no queries are built and SQL_insert stays null.
            Assert.Null(h.Scalar("SELECT SQL_insert FROM BRAccInf WHERE ID=" & rows))
            h.Exec("BRAccInf", "ParseBookingQueries", rows)
            ' AfterUpdate on the body rule also stores its SQL, since that SQL is run below.
            h.Exec("BRAccInf", "AfterUpdate", body)
            ' a document with a line to book and a zero line, staged under session 0
            c.Run("INSERT INTO BDBookingO (ID, IDREF, DocNo, TotalAmount, IDBRAccount) VALUES (1, 1, 11, 99, 3)")
            c.Run("INSERT INTO BDBookingORow (IDBDBookingO, Amount, IDD_Account, IDC_Account, IDD_GRProject) VALUES (1, 40, 1, 2, NULL), (1, 0, 1, 2, NULL)")
            c.Run("INSERT INTO BTBooking (SessionID, IDGRDocType, IDDoc) VALUES (0, 1, 1)")
            For Each r As Integer In {rows, body}
                ' Each rule's SQL_insert creates its booking lines under the staged header of
                ' session 0.
                c.ExecuteSQL(CStr(h.Scalar("SELECT SQL_insert FROM BRAccInf WHERE ID=" & r)))
            Next
            ' The update statements run in one batch with a table variable @tmpDefaultAccounts
            ' holding 5. The project 5 expected below for a line with a null project shows the
            ' value comes from it.
            c.ExecuteSQL("DECLARE @tmpDefaultAccounts TABLE (OL1 int); INSERT INTO @tmpDefaultAccounts (OL1) VALUES (5); " &
                         CStr(h.Scalar("SELECT SQL_update FROM BRAccInf WHERE ID=" & rows)) & "; " & CStr(h.Scalar("SELECT SQL_update FROM BRAccInf WHERE ID=" & body)))
            ' BookType is the rule's name. Quantity is the header's DocNo 11, Amount is 40 and the
            ' accounts are 1 and 2. The project 5 comes from the defaults table.
            Assert.Equal("Rows|11|40|1|2|5", CStr(h.Scalar("SELECT BookType || '|' || CAST(Quantity AS INT) || '|' || CAST(Amount AS INT) || '|' || IDD_Account || '|' || IDC_Account || '|' || IDD_GRProject FROM BTBookingRow WHERE IDBRAccInf=" & rows)))
            ' 99 reversed gives -99, and debit account 3 is the document's IDBRAccount.
            Assert.Equal("Body|-99|3", CStr(h.Scalar("SELECT BookType || '|' || CAST(Amount AS INT) || '|' || IDD_Account FROM BTBookingRow WHERE IDBRAccInf=" & body)))
            ' One row per rule; the zero line produced no row.
            Assert.Equal(2L, CLng(h.Scalar("SELECT COUNT(*) FROM BTBookingRow")))
            ' with the register's option off its value is not booked
            c.SetOption(0, "AccRegister", "GRPROJECT", False)
            h.Exec("BRAccInf", "ParseBookingQueries", rows)
            ' Rebuilt with the GRPROJECT option off, the insert no longer writes the project
            ' column.
            Assert.DoesNotContain("IDD_GRPROJECT", CStr(h.Scalar("SELECT SQL_insert FROM BRAccInf WHERE ID=" & rows)))
        End Using
    End Sub

End Class
