' Exposes a COM-visible ISAFObject whose members mostly forward to an inner ISAFObject held in
' mData, adding the behaviour of one document kind on top. Assigning SAFConnect creates that inner
' object and builds its field list and queries in InitFields, so that assignment must come before
' any other call. AddNew stamps the document name and reference type, Delete refuses certified
' records, and Update first passes the inner object through a GDocument DocUpdate step, then fills
' a missing DocGUID, then saves. Execute routes AfterUpdate to a local handler that also goes
' through GDocument, while Attributes answers several keys itself, such as the dependency table
' and the summary index. Option Compare Text makes the = string comparisons here case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' ClassInterface None together with ComDefaultInterface ISAFObject means COM clients see only the
''' ISAFObject members. Every implementation below is Private, so .NET callers must also go through
''' ISAFObject; AfterUpdate is the only Public member.
''' </summary>
<ProgId("BDBookingRep_NET.BDBookingRep"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True)> _
Public Class BDBookingRep
   Implements ISAFObject

   ''' <summary>
   ''' Connection to the hosting framework; its Parent supplies translations, new params bags, new
   ''' objects and InitObject. It is set through the SAFConnect property, and no member that uses it
   ''' works before then.
   ''' </summary>
   Private mSAFConnect As ISAFConnect
   ''' <summary>
   ''' Inner ISAFObject that holds the records, fields and queries; almost every ISAFObject member
   ''' forwards to it. It is created once, on the first SAFConnect assignment, and stays Nothing
   ''' until then, so any earlier call fails with a null reference.
   ''' </summary>
   Private mData As ISAFObject
   ''' <summary>
   ''' Written and read only by the Parent property; no other code in this class uses it.
   ''' </summary>
   Private mParent As ISAFObject

   ''' <summary>
   ''' Failure text copied from the inner object's status by IsValid and handed back by
   ''' Attributes(saAttrStatus). It starts empty and is written only when IsValid finds the inner
   ''' object invalid.
   ''' </summary>
   Private mErrorDescription As String = ""

   ''' <summary>
   ''' Guard that Delete runs before the inner delete. A certified current record raises an error
   ''' here, so mData.Delete is never reached and the record stays. Err is cleared and then filled
   ''' before Raise is called with only a number, so Raise takes its source and description from
   ''' those fields and not from an earlier error.
   ''' </summary>
   Private Sub OnDelete()
      ' The field value is converted to Boolean implicitly; a false flag lets the delete go ahead
      ' with no other check.
      If mData.Field("ISCertified") Then
         Err.Clear()
         Err.Source = "SAFServer"
         ' The message is looked up by key in the framework's translation table, passing both
         ' language values named here.
         Err.Description = mSAFConnect.Parent.Translate("Err_DeleteCertifiedDoc", SAFLanguageEnum.laMK, SAFLanguageEnum.laEN)
         ' Nothing in this class traps the raised error, so it propagates out of Delete to the
         ' caller.
         Err.Raise(-2147220892)
      End If
   End Sub

   ''' <summary>
   ''' Called by AddNew after the inner AddNew has created the blank record. The DocName written
   ''' here equals the value the base query in InitFields filters on, so new records fall within the
   ''' set that query reads. REFTYPE receives the BDBookingO type name, the same table the base
   ''' query selects from.
   ''' </summary>
   Private Sub OnAddNew()
      mData.Field("DocName") = "BDBookingRep"
      mData.Field("REFTYPE") = "BDBookingO"
   End Sub

   ''' <summary>
   ''' Saves the current record in three steps whose order matters: a GDocument DocUpdate pass over
   ''' the inner object, then the DocGUID fill-in, then the inner Update, whose result is returned.
   ''' If DocUpdate reports failure, pending edits are cancelled, the inner object is marked not
   ''' updatable and False is returned, so for that record the GUID step and the save never run.
   ''' </summary>
   Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
      With mData
         ' Only while change tracking is on, an empty Description2 is replaced by a single space,
         ' so the field is not saved as an empty string in that mode. A non-empty value is left as
         ' it is.
         If .Attributes(ISAFObjectAttributeEnum.saAttrTracking) Then
            If CStr(.Field("Description2")) = "" Then
               .let_Field("Description2", " ")
            End If
         End If
      End With

      Dim GDoc As ISAFObject
      Dim params As ISAFParams

      ' A fresh GDocument is created for each save. It receives the inner object, not this
      ' wrapper, under the DocObj key.
      GDoc = mSAFConnect.Parent.NewObject("GDocument")
      params = mSAFConnect.Parent.newISAFParams
      ServFunctions.SAFServFunctions.ParamsValue(params, "DocObj") = mData
      ' Execute returns an Object, which is converted to Boolean for this test.
      If Not GDoc.Execute("DocUpdate", params) Then
         ISAFObject_CancelUpdate()
         ' The not-updatable flag is set on mData after CancelUpdate, so it outlasts this call; no
         ' code in this class sets it back to True.
         mData.let_Attributes(ISAFObjectAttributeEnum.saAttrUpdatable, False)
         Return False
      End If

      ' A GUID is assigned only while DocGUID is still empty, so an identifier already present
      ' survives every later save. Guid.ToString produces the 36-character hyphenated form.
      If CStr(mData.Field("DocGUID")) = "" Then
         Dim g As Guid = Guid.NewGuid
         mData.let_Field("DocGUID", g.ToString)
      End If

      ' The result is whatever the inner Update returns, after DocUpdate has already run on the
      ' same record.
      ISAFObject_Update = mData.Update
   End Function

   ''' <summary>
   ''' Reached through Execute("AfterUpdate"). It needs a document object under DocObj in pParams
   ''' and builds one when that key is absent, then hands the whole bag to a GDocument's AfterUpdate
   ''' and returns that result. No return type is declared, so it returns Object.
   ''' </summary>
   Function AfterUpdate(ByRef pParams As ISAFParams)
      Dim GDoc As ISAFObject

      ' Errors from this single read are ignored, which leaves GDoc as Nothing when the read
      ' fails; normal error handling resumes on the next line.
      On Error Resume Next
      GDoc = ServFunctions.SAFServFunctions.ParamsValue(pParams, "DocObj")
      On Error GoTo 0

      If GDoc Is Nothing Then
         ' The fallback loads an object of this same type with a query built from the value stored
         ' under "ID" with the "1" argument, the slot Execute fills from pID. An ID of 42 gives
         ' the query "ID=42". The loaded object goes into the same bag the caller passed.
         ServFunctions.SAFServFunctions.ParamsValue(pParams, "DocObj") = mSAFConnect.Parent.InitObject(ISAFObject_SAFType, "", "ID=" & CStr(ServFunctions.SAFServFunctions.ParamsValue(pParams, "ID", "1")), "", SAFRecordSetType.saRSTypeDefault)
      End If

      ' GDoc is reused for a new GDocument. The DocObj value found or built above stays in
      ' pParams, and that is what reaches GDocument.
      GDoc = mSAFConnect.Parent.NewObject("GDocument")
      Return GDoc.Execute("AfterUpdate", pParams)
   End Function

   ''' <summary>
   ''' Dispatches named operations: AfterUpdate goes to the local method and every other name goes
   ''' to the inner object unchanged. With no params bag, a new one is created, and pID is stored in
   ''' it only when it is nonzero; when a bag is passed, pID is ignored. Because params is ByRef, a
   ''' caller that passes a variable holding Nothing gets the new bag back in that variable.
   ''' </summary>
   Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
      If params Is Nothing Then
         params = mSAFConnect.Parent.newISAFParams
         If pID <> 0 Then
            ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
         End If
      End If

      ' Under Option Compare Text this match ignores case, so "afterupdate" also reaches the local
      ' handler.
      If name = "AfterUpdate" Then
         Return AfterUpdate(params)
      Else
         Return mData.Execute(name, params)
      End If
   End Function

   ''' <summary>
   ''' Replaces the inner object's field list with this document's schema and sets its queries. It
   ''' runs from the SAFConnect setter, once, when the inner object is first created. Fields fall
   ''' into stored columns and object fields that link to other SAF types. In a link, LinkQuery
   ''' holds a &lt;?&gt; placeholder, LinkProperty.Name is the column matched on the target, and
   ''' LinkProperty.Value names the local field whose value fills the placeholder.
   ''' </summary>
   Private Sub InitFields()
      With mData.Fields
         ' The list is cleared first, so only the fields added below exist, whatever the inner
         ' object started with.
         .Clear()

         Dim f As ISAFField

         ' ID is marked both no-insert and no-modify. The header links and the summary index key
         ' on IDREF, not on ID; the child-collection links further down match on ID.
         f = .newField()
         With f
            .Name = "ID"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         ' FILESOURCE (512 characters) and DESCRIPTION2 are the only stored fields marked
         ' updatable without also being marked no-modify.
         f = .newField()
         With f
            .Name = "FILESOURCE"
            .FType = SAFDataType.saString
            .Size = 512
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
         End With
         .Add(f)

         f = .newField()
         With f
            ' Update may write a single space here while tracking is on, so the field does not
            ' stay empty in that mode.
            .Name = "DESCRIPTION2"
            .FType = SAFDataType.saText
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
         End With
         .Add(f)

         ' SYS_FLAGS and TS share ID's no-insert and no-modify pair. No code in this class assigns
         ' either of them.
         f = .newField()
         With f
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.saByte
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "TS"
            .FType = SAFDataType.saDateTime
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            ' Nine currency fields (TOTALAMOUNT, TAXAMOUNT and APPROXDIFFERENCE, each also in BASE
            ' and REF variants) all carry the updatable plus no-modify pair.
            .Name = "TOTALAMOUNT"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "TOTALAMOUNTBASE"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "TOTALAMOUNTREF"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "TAXAMOUNT"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "TAXAMOUNTBASE"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "TAXAMOUNTREF"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)


         f = .newField()
         With f
            ' SOURCEDOCNO is the only field here marked no-search; it is also text-indexed and
            ' sized to 127 characters.
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.saString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.saAttrNoSearch) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            ' The two REXCHANGERATE fields are no-insert and no-modify, unlike EXCHANGERATE and
            ' EXCHANGERATEREF further down, which are updatable.
            .Name = "REXCHANGERATEREF"
            .FType = SAFDataType.saDouble
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "REXCHANGERATE"
            .FType = SAFDataType.saDouble
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "REFERENCENO"
            .FType = SAFDataType.saString
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "PROMPTDATE"
            .FType = SAFDataType.saDateTime
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.saSingle
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "ISCHANGED"
            .FType = SAFDataType.saBoolean
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            ' ISCERTIFIED is the flag OnDelete reads before allowing a delete. It is also the only
            ' field marked QBE-only.
            .Name = "ISCERTIFIED"
            .Attributes(ISAFFieldAttributeEnum.saAttrQBEOnly) = True
            .FType = SAFDataType.saBoolean
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "ISAPPROXIMATED"
            .FType = SAFDataType.saBoolean
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GROSS_NET"
            .FType = SAFDataType.saBoolean
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "EXPLANATION"
            .FType = SAFDataType.saText
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "EXCHANGERATEREF"
            .FType = SAFDataType.saDouble
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "EXCHANGERATE"
            .FType = SAFDataType.saDouble
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            ' DOCSTATE and DEALSTATE hold one character each; BOOKSTATE holds two.
            .Name = "DOCSTATE"
            .FType = SAFDataType.saString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "DOCNO"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            ' DOCNAME allows 20 characters. OnAddNew writes "BDBookingRep", which is 12
            ' characters, and the base query filters on that same value.
            .Name = "DOCNAME"
            .FType = SAFDataType.saString
            .Size = 20
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            ' DOCGUID carries the no-insert and no-modify attributes. Its only writer in this
            ' class is Update, which fills it when it is empty.
            .Name = "DOCGUID"
            .FType = SAFDataType.saGUID
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "DOCDATE"
            .FType = SAFDataType.saDateTime
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "DESCRIPTION"
            .FType = SAFDataType.saText
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "DEALSTATE"
            .FType = SAFDataType.saString
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "DEALDATE"
            .FType = SAFDataType.saDateTime
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            ' BOOKSTATE is the only field given a default value, "N".
            .Name = "BOOKSTATE"
            .FType = SAFDataType.saString
            .Size = 2
            .DefaultValue = "N"
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "APPROXDIFFERENCE"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "APPROXDIFFERENCEBASE"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "APPROXDIFFERENCEREF"
            .FType = SAFDataType.saCurrency
            .Attributes(ISAFFieldAttributeEnum.saAttrUpdatable) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            ' IDSOURCEDOC and IDREF are no-insert and protected-modify but, unlike the ID foreign
            ' keys further down, not no-modify. IDSOURCEDOC feeds the SOURCEDOC link and the
            ' summary index. IDREF feeds the GDOCUMENT and BDBOOKINGROW links and is the summary's
            ' primary and clustered key.
            .Name = "IDSOURCEDOC"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            ' IDREF takes a numeric index type, while the other indexed ID columns use the text
            ' index type.
            .Name = "IDREF"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Number
         End With
         .Add(f)

         f = .newField()
         With f
            ' GDOCUMENT resolves the document whose ID equals this record's IDREF. It is loaded
            ' lazily and marked no-update both as a field and as a link.
            .Name = "GDOCUMENT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoUpdate) = True
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkLazyLoad + LinkAttributeEnum.saLinkNoUpdate
            .LinkQuery = "ID=<?>"
            .LinkObject = "GDOCUMENT"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDREF"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' BDBOOKINGROW gathers rows whose IDBDBOOKINGO equals this record's IDREF. The same
            ' type and column form the first entry of the dependency table.
            .Name = "BDBOOKINGOROW"
            .FType = SAFDataType.saObject
            .LinkObject = "BDBOOKINGOROW"
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkLinked + LinkAttributeEnum.saLinkNoUpdate
            .LinkQuery = "IDBDBOOKINGO=<?>"
            With .LinkProperty
               .Name = "IDBDBOOKINGO"
               .Value = "IDREF"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' SOURCEDOC resolves the GDOCUMENT whose ID is IDSOURCEDOC, using the automatic link
            ' kind. Every ID=<?> lookup defined below uses that same kind.
            .Name = "SOURCEDOC"
            .FType = SAFDataType.saObject
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDSOURCEDOC"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' From IDPARTNERBACC on, each ID column carries no-insert, protected-modify and
            ' no-modify together, plus a text index on a few of them.
            .Name = "IDPARTNERBACC"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGRDOCTYPE"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGAREGISTER1"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGAREGISTER2"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGAREGISTER3"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGAREGISTER4"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGAREGISTER5"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDDRSTORE"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGRDEPARTMENT"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGRTAX"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDSAFUSER"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDOWNER"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            ' IDPARTNER, IDGRCOMPANY and IDBRACCOUNT are the ID columns in this run that also get
            ' a text index.
            .Name = "IDPARTNER"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDWORKER"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)


         f = .newField()
         With f
            .Name = "IDGDCONTRACT"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDSAFFILE"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "IDBRACCOUNT"
            .FType = SAFDataType.saInt
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
         End With
         .Add(f)

         f = .newField()
         With f
            ' REFTYPE receives the 10-character "BDBookingO" from OnAddNew, within its
            ' 30-character size.
            .Name = "REFTYPE"
            .FType = SAFDataType.saString
            .Size = 30
            .Attributes(ISAFFieldAttributeEnum.saAttrNoInsert) = True
            .Attributes(ISAFFieldAttributeEnum.saAttrProtectedModify) = True
            .IndexType = IndexTypeEnum.saIdxType_Text
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
         End With
         .Add(f)

         '------------- LINKS ------------------

         'SourceDocVDVRow VDV - BN reversal
         f = .newField()
         ' SOURCEDOCVDVROW collects VDVOUCHERROW rows whose IDSOURCEDOC equals this record's ID.
         ' The dependency table lists the same type and column with its flag set to True.
         With f
            .Name = "SOURCEDOCVDVROW"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "VDVOUCHERROW"
            .LinkAttributes = LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
               .Name = "IDSOURCEDOC"
               .Value = "ID"
            End With
         End With
         .Add(f)

         'PARTNERBACC
         f = .newField()
         ' PARTNERBACC and OWNERBACC both look up GRBANKACCOUNT and differ only in the local key
         ' that fills <?>. With IDOWNERBACC = 7, OWNERBACC fills its query as ID=7.
         With f
            .Name = "PARTNERBACC"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDPARTNERBACC"
            End With
         End With
         .Add(f)

         'OWNERBACC
         f = .newField()
         With f
            .Name = "OWNERBACC"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDOWNERBACC"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRDOCSERIES"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GRDOCTYPE"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRDOCTYPE"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' GRCOMMENT collects comment rows whose IDGDOCUMENT equals this record's ID, with the
            ' time-tag and linked link kinds.
            .Name = "GRCOMMENT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
               .Name = "IDGDOCUMENT"
               .Value = "ID"
            End With
         End With
         .Add(f)

         'DOCDOCREL
         f = .newField()
         With f
            ' PREVDOCREL and NEXTDOCREL read the same GDOCREL type from its two sides, matching
            ' this ID against IDPREVDOC and IDNEXTDOC respectively. The dependency table lists
            ' both pairs.
            .Name = "PREVDOCREL"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDPREVDOC=<?>"
            With .LinkProperty
               .Name = "IDPREVDOC"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "NEXTDOCREL"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GDOCREL"
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDNEXTDOC=<?>"
            With .LinkProperty
               .Name = "IDNEXTDOC"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GDTAX"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GDTAX"
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
               .Name = "IDGDOCUMENT"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' JOURNALENTRY, like GDOCUMENT, is lazy-loaded, and it matches BBOOKING rows on IDDOC.
            ' TJOURNALENTRY further down reads BTBOOKING by the same column, without lazy loading.
            .Name = "JOURNALENTRY"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "BBOOKING"
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkLazyLoad
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
               .Name = "IDDOC"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' The five GA and five GB register lookups follow one pattern: each field and its
            ' target type share the name of its key column without the ID prefix.
            .Name = "GAREGISTER1"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGAREGISTER1"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GAREGISTER2"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGAREGISTER2"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GAREGISTER3"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGAREGISTER3"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GAREGISTER4"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGAREGISTER4"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GAREGISTER5"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGAREGISTER5"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GBREGISTER1"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGBREGISTER1"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GBREGISTER2"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGBREGISTER2"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GBREGISTER3"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGBREGISTER3"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GBREGISTER4"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGBREGISTER4"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GBREGISTER5"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGBREGISTER5"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "DRSTORE"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDDRSTORE"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GRDEPARTMENT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRDEPARTMENT"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GRPROJECT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRPROJECT"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GRTAX"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRTAX"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GRCURRENCY"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRCURRENCY"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "SAFUSER"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDSAFUSER"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' OWNER, PARTNER and GRCOMPANY all resolve GRCOMPANY records, from IDOWNER, IDPARTNER
            ' and IDGRCOMPANY respectively.
            .Name = "OWNER"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDOWNER"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "PARTNER"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDPARTNER"
            End With
         End With
         .Add(f)


         f = .newField()
         With f
            .Name = "GRCOMPANY"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGRCOMPANY"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' WORKER and EREMPLOYEE both resolve EREMPLOYEE records, one from IDWORKER and one
            ' from IDEREMPLOYEE.
            .Name = "WORKER"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDWORKER"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDEREMPLOYEE"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' BDBOOKINGORDER collects BDBOOKINGO records whose IDSOURCEDOC is this record's ID,
            ' matching dependency entry 7, whose flag is True.
            .Name = "BDBOOKINGORDER"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "BDBOOKINGO"
            .LinkAttributes = LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
               .Name = "IDSOURCEDOC"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "TJOURNALENTRY"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "BTBOOKING"
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
               .Name = "IDDOC"
               .Value = "ID"
            End With
         End With
         .Add(f)

         'LINKS FROM VD_DS_BANK_REVERSAL
         f = .newField()
         With f
            ' SOURCEDOCSAFBT and SAFBTRANSACTION both read SAFBTRANSACTION, one by IDSOURCEDOC and
            ' one by IDGDOCUMENT. Dependency entries 24 and 25 list the same two columns.
            .Name = "SOURCEDOCSAFBT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDSOURCEDOC=<?>"
            With .LinkProperty
               .Name = "IDSOURCEDOC"
               .Value = "ID"
            End With
         End With
         .Add(f)

         'LINK BETWEEN DD AND SAFBT
         f = .newField()
         With f
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
               .Name = "IDGDOCUMENT"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "GDCONTRACT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDGDCONTRACT"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' DDSTOREDROW and DOCDDSDROW both read DDSTOREDROW rows, by IDGDOCUMENT and by IDDOC.
            ' Only the first adds the time-tag and no-update link kinds.
            .Name = "DDSTOREDROW"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.saLinkTimeTag + LinkAttributeEnum.saLinkNoUpdate + LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
               .Name = "IDGDOCUMENT"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "DOCDDSDROW"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDDOC=<?>"
            With .LinkProperty
               .Name = "IDDOC"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "SAFFILE"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "SAFFILE"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDSAFFILE"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "SAFNOTEROW"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "SAFNOTEROW"
            .LinkAttributes = LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDGDOCUMENT=<?>"
            With .LinkProperty
               .Name = "IDGDOCUMENT"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            ' DOC1DRAFT and DOC2DRAFT read GDDRAFT rows through its two created-document columns.
            ' Dependency entries 32 and 33 list the same columns.
            .Name = "DOC1DRAFT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDCREATEDDOC1=<?>"
            With .LinkProperty
               .Name = "IDCREATEDDOC1"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "DOC2DRAFT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "GDDRAFT"
            .LinkAttributes = LinkAttributeEnum.saLinkLinked
            .LinkQuery = "IDCREATEDDOC2=<?>"
            With .LinkProperty
               .Name = "IDCREATEDDOC2"
               .Value = "ID"
            End With
         End With
         .Add(f)

         f = .newField()
         With f
            .Name = "BRACCOUNT"
            .FType = SAFDataType.saObject
            .Attributes(ISAFFieldAttributeEnum.saAttrNoModify) = True
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.saLinkAutomatic
            .LinkQuery = "ID=<?>"
            With .LinkProperty
               .Name = "ID"
               .Value = "IDBRACCOUNT"
            End With
         End With
         .Add(f)

         ' The base query limits reads to BDBookingO rows whose DocName is BDBookingRep, the value
         ' OnAddNew writes into new records. Query itself is set to BDBOOKINGREP, and the Query
         ' property can later replace it.
         mData.Attributes(ISAFObjectAttributeEnum.saAttrBaseQuery) = "SELECT * FROM BDBookingO WHERE DocName='BDBookingRep'"
         mData.Query = "SELECT * FROM BDBOOKINGREP"
      End With

   End Sub

   ''' <summary>
   ''' Fixed type name. AfterUpdate passes it to InitObject to load a document of this same kind.
   ''' </summary>
   Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
      Get
         Return "BDBookingRep"
      End Get
   End Property

   ''' <summary>
   ''' Forwards to the inner Init, which needs SAFConnect to have been set first so that mData
   ''' exists.
   ''' </summary>
   Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
      Return mData.Init
   End Function

   ''' <summary>
   ''' The inner AddNew runs first so that OnAddNew writes into the new blank record. OnAddNew runs
   ''' even when the inner call returns False, and that inner result is what is returned.
   ''' </summary>
   Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
      ISAFObject_AddNew = mData.AddNew()
      OnAddNew()
   End Function

   ''' <summary>
   ''' Called by outside callers and by Update after a failed DocUpdate.
   ''' </summary>
   Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
      Return mData.CancelUpdate()
   End Function

   ''' <summary>
   ''' OnDelete runs first and raises for a certified record, so the inner Delete runs only for
   ''' records that are not certified.
   ''' </summary>
   Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
      OnDelete()
      ISAFObject_Delete = mData.Delete()
   End Function

   ''' <summary>
   ''' This and the navigation members below forward unchanged, so the current record is the one
   ''' that Field, Update and Delete act on.
   ''' </summary>
   Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
      Return mData.Move(off, start)
   End Function

   Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
      Return mData.FirstRec()
   End Function

   Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
      Return mData.LastRec()
   End Function

   Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
      Return mData.PrevRec()
   End Function

   Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
      Return mData.NextRec()
   End Function

   Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
      Get
         Return mData.Count
      End Get
   End Property

   ''' <summary>
   ''' All three flags pass through with the same defaults callers see.
   ''' </summary>
   Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
      Return mData.Requery(memberQuery, deep, localQuery)
   End Function

   Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.FindUp) As Boolean Implements ISAFObject.Find
      Return mData.Find(vFind, direction)
   End Function

   ''' <summary>
   ''' Forwarded as is. InitFields does not run again, so the new structure replaces the one it
   ''' built.
   ''' </summary>
   Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
      Return mData.ChangeStructure(newFields)
   End Function

   Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
      Get
         Return mData.LinkProperty
      End Get
   End Property

   Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
      Return mData.GetRows(rows, start, fields, includeBookmarks)
   End Function

   ''' <summary>
   ''' Returns the inner field collection that InitFields filled, so changes made through it alter
   ''' this object's schema.
   ''' </summary>
   Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
      Get
         Return mData.Fields
      End Get
   End Property

   ''' <summary>
   ''' Sends the COM let-style assignment through the Field setter, so both paths follow one set of
   ''' rules.
   ''' </summary>
   Private Sub ISAFObject_Let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
      ISAFObject_Field(pIndex) = pValue
   End Sub

   ''' <summary>
   ''' The setter picks one of three routes. An object, meaning any reference except a String, is
   ''' assigned as an object. A name containing a dot is split at its first dot and the rest is set
   ''' on the linked object. Anything else is a plain value write through let_Field.
   ''' </summary>
   Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
      Get
         Return mData.Field(pIndex)
      End Get
      Set(ByVal value As Object)
         If IsReference(value) AndAlso Not (TypeOf value Is String) Then
            mData.Field(pIndex) = value
         ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
            ' Lazy loading is switched on for the inner object before the linked field is read,
            ' and it stays on afterwards.
            mData.let_Attributes(ISAFObjectAttributeEnum.saAttrLazyLoad, True)
            ' Example: "PARTNER.NAME" has its dot at position 8, so Left(…, 7) gives "PARTNER" and
            ' Mid(…, 9) gives "NAME". A path such as "A.B.C" sends "B.C" unchanged to the object
            ' held in A.
            Dim p As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
            ' The part before the dot must name a field that holds an object, because the value is
            ' assigned to an ISAFObject variable.
            Dim objData As ISAFObject = mData.Field(Left(pIndex, p - 1))
            objData.Field(Mid(pIndex, p + 1)) = value
         Else
            mData.let_Field(pIndex, value)
         End If
      End Set
   End Property

   Private Property ISAFObject_Order() As String Implements ISAFObject.Order
      Get
         Return mData.Order
      End Get
      Set(ByVal Value As String)
         mData.Order = Value
      End Set
   End Property

   Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
      Get
         Return mData.Filter
      End Get
      Set(ByVal Value As String)
         mData.Filter = Value
      End Set
   End Property

   ''' <summary>
   ''' Setting Query replaces the BDBOOKINGREP query from InitFields. The base query is a separate
   ''' attribute and is not touched here.
   ''' </summary>
   Private Property ISAFObject_Query() As String Implements ISAFObject.Query
      Get
         Return mData.Query
      End Get
      Set(ByVal Value As String)
         mData.Query = Value
      End Set
   End Property

   Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
      Get
         Return mData.BOF
      End Get
   End Property

   Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
      Get
         Return mData.EOF
      End Get
   End Property

   ''' <summary>
   ''' Returns the inner object's verdict. On failure it copies the inner status text into
   ''' mErrorDescription for Attributes(saAttrStatus) and returns False. On success it returns True
   ''' whether or not the cursor is at EOF.
   ''' </summary>
   Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
      Get
         Dim result As Boolean
         result = mData.IsValid
         If Not (result) Then
            mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.saAttrStatus)
            Return False
         ElseIf mData.EOF Then
            Return True
         End If
         Return result
      End Get
   End Property

   Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
      Get
         Return mData.Bookmark
      End Get
      Set(ByVal Value As Object)
         mData.Bookmark = Value
      End Set
   End Property

   Private Sub ISAFObject_Let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
      ISAFObject_Attributes(pIndex) = pValue
   End Sub

   ''' <summary>
   ''' The getter answers six keys itself and forwards every other key to the inner object; the
   ''' setter forwards every key.
   ''' </summary>
   Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
      Get
         Dim params As ISAFParams
         Select Case index
            ' Summary describes an index named I_BDBookingRep_IDSOURCEDOC over IDSOURCEDOC, with
            ' IDREF as both the clustered and the primary key. A new bag is built on each read.
            Case ISAFObjectAttributeEnum.saAttrSummary
               params = mSAFConnect.Parent.newISAFParams
               ServFunctions.SAFServFunctions.ParamsValue(params, "I_BDBookingRep_IDSOURCEDOC", "Field_1") = "IDSOURCEDOC"
               ServFunctions.SAFServFunctions.ParamsValue(params, "Clustered") = "IDREF"
               ServFunctions.SAFServFunctions.ParamsValue(params, "Primary") = "IDREF"
               Return params
            Case ISAFObjectAttributeEnum.saAttrDependencies
               ' Bounds (35, 2) give 36 rows of three columns: a dependent type name, the column
               ' in it that holds this record's key, and a Boolean flag. Only rows 1, 7, 27 and 31
               ' have the flag set to True. Several types appear twice with different columns.
               ' Adding a row means raising the first bound.
               Dim refs(,) As Object = New Object(35, 2) {}

               'Izvadeni rekordi od zavisni tabeli koi zavisat od osnovniot zapis BDBOOKINGREP.ID
               refs(0, 0) = "BDBookingORow" : refs(0, 1) = "IDBDBOOKINGO" : refs(0, 2) = False  '10.04.
               refs(1, 0) = "VDVoucherRow" : refs(1, 1) = "IDSOURCEDOC" : refs(1, 2) = True     '20.09
               refs(2, 0) = "GRComment" : refs(2, 1) = "IDGDOCUMENT" : refs(2, 2) = False
               refs(3, 0) = "GDocRel" : refs(3, 1) = "IDPREVDOC" : refs(3, 2) = False           'Predhodni i sledni tabeli 01.07.2015
               refs(4, 0) = "GDocRel" : refs(4, 1) = "IDNEXTDOC" : refs(4, 2) = False
               refs(5, 0) = "GDTax" : refs(5, 1) = "IDGDOCUMENT" : refs(5, 2) = False
               refs(6, 0) = "BBooking" : refs(6, 1) = "IDDOC" : refs(6, 2) = False
               refs(7, 0) = "BDBookingO" : refs(7, 1) = "IDSOURCEDOC" : refs(7, 2) = True
               refs(8, 0) = "BTBooking" : refs(8, 1) = "IDDOC" : refs(8, 2) = False
               refs(9, 0) = "BPBookingRow" : refs(9, 1) = "IDDOC" : refs(9, 2) = False
               refs(10, 0) = "BPDaybookRow" : refs(10, 1) = "IDGDOCUMENT" : refs(10, 2) = False
               refs(11, 0) = "VPBalanceVoucher" : refs(11, 1) = "IDGDOCUMENT" : refs(11, 2) = False
               refs(12, 0) = "VPBalanceDoc" : refs(12, 1) = "IDGDOCUMENT" : refs(12, 2) = False
               refs(13, 0) = "VPIBalanceRow" : refs(13, 1) = "IDGDOCUMENT" : refs(13, 2) = False
               refs(14, 0) = "VPIBalanceDoc" : refs(14, 1) = "IDGDOCUMENT" : refs(14, 2) = False
               refs(15, 0) = "VPIBalanceDoc" : refs(15, 1) = "IDSOURCEDOC" : refs(15, 2) = False
               refs(16, 0) = "VPIBalanceDoc" : refs(16, 1) = "IDSDINVOICE" : refs(16, 2) = False
               refs(17, 0) = "VPIMadeOutVoucher" : refs(17, 1) = "IDGDOCUMENT" : refs(17, 2) = False
               refs(18, 0) = "VPIMadeOutDoc" : refs(18, 1) = "IDGDOCUMENT" : refs(18, 2) = False
               refs(19, 0) = "VPIMadeOutPenalty" : refs(19, 1) = "IDGDOCUMENT" : refs(19, 2) = False
               refs(20, 0) = "VPFlowRow" : refs(20, 1) = "IDGDOCUMENT" : refs(20, 2) = False
               refs(21, 0) = "VPFlowDoc" : refs(21, 1) = "IDGDOCUMENT" : refs(21, 2) = False
               refs(22, 0) = "VPSettlVoucher" : refs(22, 1) = "IDGDOCUMENT" : refs(22, 2) = False
               refs(23, 0) = "VPSettlDoc" : refs(23, 1) = "IDGDOCUMENT" : refs(23, 2) = False
               refs(24, 0) = "SAFBTransaction" : refs(24, 1) = "IDSOURCEDOC" : refs(24, 2) = False
               refs(25, 0) = "SAFBTransaction" : refs(25, 1) = "IDGDOCUMENT" : refs(25, 2) = False
               refs(26, 0) = "VPTelebankRow" : refs(26, 1) = "IDGDOCUMENT" : refs(26, 2) = False
               refs(27, 0) = "DOPosition" : refs(27, 1) = "IDGDOCUMENT" : refs(27, 2) = True
               refs(28, 0) = "DDStoreDRow" : refs(28, 1) = "IDGDOCUMENT" : refs(28, 2) = False
               refs(29, 0) = "DDStoreDRow" : refs(29, 1) = "IDDOC" : refs(29, 2) = False
               refs(30, 0) = "SAFNoteRow" : refs(30, 1) = "IDGDOCUMENT" : refs(30, 2) = False
               refs(31, 0) = "SAFNote" : refs(31, 1) = "IDGDOCUMENT" : refs(31, 2) = True
               refs(32, 0) = "GDDraft" : refs(32, 1) = "IDCREATEDDOC1" : refs(32, 2) = False
               refs(33, 0) = "GDDraft" : refs(33, 1) = "IDCREATEDDOC2" : refs(33, 2) = False
               refs(34, 0) = "BPGLedgerRow" : refs(34, 1) = "IDGDOCUMENT" : refs(34, 2) = False
               refs(35, 0) = "VPIKMDInf" : refs(35, 1) = "IDGDOCUMENT" : refs(35, 2) = False

               Return refs
            Case ISAFObjectAttributeEnum.saAttrStatus
               ' Returns the text IsValid stored on its last failure, or the initial empty string
               ' if it never failed.
               Return mErrorDescription
            Case ISAFObjectAttributeEnum.saAttrDistinct
               ' Distinct and ShowDeleted are always False for this type, whatever the inner
               ' object holds.
               Return False
            Case ISAFObjectAttributeEnum.saAttrShowDeleted
               Return False
            Case ISAFObjectAttributeEnum.saAttrProfileID
               ' A fixed profile number, returned without asking the inner object.
               Return 1021
            Case Else
               Return mData.Attributes(index)
         End Select
      End Get
      Set(ByVal value As Object)
         ' Same split as the Field setter: objects other than strings go through the object
         ' setter, and every other value goes through let_Attributes.
         If IsReference(value) AndAlso Not TypeOf value Is String Then
            mData.Attributes(index) = value
         Else
            mData.let_Attributes(index, value)
         End If
      End Set
   End Property

   Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
      Get
         Return mData.Tag
      End Get
      Set(ByVal Value As Object)
         mData.Tag = Value
      End Set
   End Property

   ''' <summary>
   ''' Setting the connection is the required first step. On the first set it obtains the inner
   ''' object, points that object's Parent at this wrapper, gives it the connection and then builds
   ''' the schema. Later sets only replace mSAFConnect; the inner object keeps the connection it was
   ''' first given, and InitFields does not run again.
   ''' </summary>
   Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
      Get
         Return mSAFConnect
      End Get
      Set(ByVal Value As ISAFConnect)
         mSAFConnect = Value
         If mData Is Nothing Then
            mData = mSAFConnect.GetISAFObjectImpl
            ' The inner object's Parent is this wrapper, which is separate from mParent, the outer
            ' parent kept by the Parent property.
            mData.Parent = Me
            mData.SAFConnect = mSAFConnect
            InitFields()
         End If
      End Set
   End Property

   ''' <summary>
   ''' Holds whatever parent the caller assigns. Nothing in this class reads it except this getter.
   ''' </summary>
   Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
      Get
         Return mParent
      End Get
      Set(ByVal Value As ISAFObject)
         mParent = Value
      End Set
   End Property


End Class
