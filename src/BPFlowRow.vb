' A COM-visible row object for the BPFLOWROW table that hands almost every ISAFObject call to an
' inner ISAFObject taken from the connection. Assigning SAFConnect must come first: on the first
' assignment it creates the inner object, points the inner object's Parent back at this wrapper,
' and calls InitFields to build the column list and the base SELECT. Any other member used before
' then dereferences a Nothing mData. The Field and Attributes setters pick between a reference
' assignment and a let_ value call, and Field also resolves dotted paths. A few attributes are
' answered locally, including the last error text that IsValid stores.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' COM clients create the class by this ProgId and reach it only through ISAFObject, because the
''' class interface is suppressed. That is why every implementing member can be Private and still be
''' callable from COM and through an ISAFObject reference.
''' </summary>
<ProgId("BPFlowRow_NET.BPFlowRow"), _
 ClassInterface(ClassInterfaceType.None), ComVisible(True), _
 ComDefaultInterface(GetType(ISAFObject))> _
Public Class BPFlowRow
  Implements ISAFObject

  ''' <summary>
  ''' The connection supplied through SAFConnect. Execute and the SAFDefaultParams_Attribute branch
  ''' both use it to create fresh parameter objects, so both fail if it was never set.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' The inner object that does the real work: records, navigation, fields, query and most
  ''' attributes. It stays Nothing until SAFConnect is first assigned, and it is never replaced
  ''' afterwards.
  ''' </summary>
  Private mData As ISAFObject
  ''' <summary>
  ''' Stored and returned by Parent only. It is not passed to mData, whose Parent is this wrapper
  ''' itself.
  ''' </summary>
  Private mParent As ISAFObject
  ''' <summary>
  ''' Starts empty and is written only when IsValid finds the inner object invalid. No path here
  ''' clears it after a later successful check, so Attributes(SAFLastError_Attribute) keeps
  ''' returning the last failure text.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' params is ByRef, so when the caller passes Nothing, the parameter object created here is
  ''' handed back to the caller as well as to mData.Execute.
  ''' </summary>
  Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

    ' pID is used only when no params were supplied. With a caller-supplied params object, pID is
    ' ignored entirely.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      ' Integer-to-Boolean conversion, so any nonzero pID, including a negative one, is written
      ' into the new params. For example, pID = 12 stores 12 through ParamsValue under "ID"/"1",
      ' while the default 0 leaves the params empty.
      If pID Then
        SAFServFunctions.ParamsValue(params, "ID", "1") = pID
      End If
    End If
    Dim mefcName As String = name
    ' The command name and the params (either the caller's or the new ones) go straight to the
    ' inner object. Its return value becomes this method's return value unchanged.
    Execute = mData.Execute(name, params)
  End Function
  
  
  Private Sub InitFields()
    Dim myField As ISAFField
    With mData.Fields
      ' Clearing first means the list contains exactly the fields added below, whatever the inner
      ' object held before.
      .Clear()
      ' The same variable is reassigned from newField for every column, and each one only becomes
      ' part of the structure through the following Add. A field configured but not added is lost.
      myField = .newField
      With myField
        .Name = "ID"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFHidden_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        ' ID gets the default index type. The key setup for the table itself is described
        ' separately by the SAFDefaultParams_Attribute branch of Attributes, which names ID as
        ' both primary and clustered.
        .IndexType = IndexTypeEnum.SAFDefaultIndexType
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "SYS_FLAGS"
        ' A binary column that is read-only like ID but, unlike ID, is not marked hidden.
        .FType = SAFDataType.SAFBinary_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQWORKER"
        .FType = SAFDataType.SAFString_Type
        ' Every REQ* column in this block is a string with only the SAFDocument_Attribute set. Not
        ' every REQ* name has a matching ID* key or link field, for example REQQUANTITY.
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQQUANTITY"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGRTAX"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGRPROJECT"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGRDEPARTMENT"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGRCURRENCY"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGRCOMPANY"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGRARTICLE"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGBREGISTER5"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGBREGISTER4"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGBREGISTER3"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGBREGISTER2"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGBREGISTER1"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGAREGISTER5"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGAREGISTER4"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGAREGISTER3"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGAREGISTER2"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQGAREGISTER1"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQEREMPLOYEE"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "REQDRSTORE"
        .FType = SAFDataType.SAFString_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITQIB"
        .FType = SAFDataType.SAFDouble_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITQFLOW"
        .FType = SAFDataType.SAFDouble_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITQFB"
        .FType = SAFDataType.SAFDouble_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITIB"
        ' The amount columns come in IB, FLOW and FB triples, each with a plain, a BASE and a REF
        ' variant, all of type Currency. The CREDIT block below repeats the same nine names in the
        ' same order.
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITIBBASE"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITIBREF"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITFLOW"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITFLOWBASE"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITFLOWREF"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITFB"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITFBBASE"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DEBITFBREF"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        ' The CREDIT block mirrors the DEBIT block column for column: three Double quantities
        ' followed by nine Currency amounts.
        .Name = "CREDITQIB"
        .FType = SAFDataType.SAFDouble_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITQFLOW"
        .FType = SAFDataType.SAFDouble_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITQFB"
        .FType = SAFDataType.SAFDouble_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITIB"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITIBBASE"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITIBREF"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITFLOW"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITFLOWBASE"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITFLOWREF"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITFB"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITFBBASE"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "CREDITFBREF"
        .FType = SAFDataType.SAFCurrency_Type
        .Attributes(SAFFieldAttributeEnum.SAFDocument_Attribute) = True
      End With
      .Add(myField)

      ' IDBPFLOW is the only field here given SAFClusteredIndexType. It is also the field named in
      ' the I_BPFlowRow_IDBPFLOW index that the default params describe.
      myField = .newField
      With myField
        .Name = "IDBPFLOW"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        ' Each ID* key column is both read-only and marked with SAFIntegrity_Attribute, and each
        ' one is the source value for exactly one of the link fields added further down.
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
        .IndexType = IndexTypeEnum.SAFClusteredIndexType
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDSAFUSER"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGRCURRENCY"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDWORKER"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDEREMPLOYEE"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGRCOMPANY"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDBRACCOUNT"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGAREGISTER1"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGAREGISTER2"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGAREGISTER3"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGAREGISTER4"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGAREGISTER5"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGBREGISTER1"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGBREGISTER2"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGBREGISTER3"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGBREGISTER4"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGBREGISTER5"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGRARTICLE"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGRPROJECT"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGRDEPARTMENT"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDDRSTORE"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "IDGRTAX"
        .FType = SAFDataType.SAFLong_Type
        .Attributes(SAFFieldAttributeEnum.SAFReadOnly_Attribute) = True
        .Attributes(SAFFieldAttributeEnum.SAFIntegrity_Attribute) = True
      End With
      .Add(myField)

      ' Each link field names a target object in LinkObject and uses the query "ID=<?>". Its
      ' LinkProperty pairs the target's ID with the local key column named in Value, here
      ' IDBPFLOW. Renaming a key column therefore also requires changing the Value string of its
      ' link field.
      myField = .newField
      With myField
        .Name = "BPFLOW"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "BPFLOW"
        ' Every link field in this method uses only the SAFLinkKey_Attribute link attribute.
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBPFLOW"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "SAFUSER"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "SAFUSER"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDSAFUSER"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GRCURRENCY"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GRCURRENCY"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRCURRENCY"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        ' WORKER and the EREMPLOYEE field below both target the EREMPLOYEE object. They differ
        ' only in their source key: IDWORKER here and IDEREMPLOYEE there.
        .Name = "WORKER"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "EREMPLOYEE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWORKER"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "EREMPLOYEE"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "EREMPLOYEE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDEREMPLOYEE"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GRCOMPANY"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GRCOMPANY"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRCOMPANY"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "BRACCOUNT"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "BRACCOUNT"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBRACCOUNT"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GAREGISTER1"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GAREGISTER1"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER1"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GAREGISTER2"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GAREGISTER2"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER2"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GAREGISTER3"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GAREGISTER3"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER3"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GAREGISTER4"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GAREGISTER4"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER4"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GAREGISTER5"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GAREGISTER5"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER5"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GBREGISTER1"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GBREGISTER1"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER1"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GBREGISTER2"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GBREGISTER2"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER2"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GBREGISTER3"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GBREGISTER3"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER3"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GBREGISTER4"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GBREGISTER4"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER4"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GBREGISTER5"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GBREGISTER5"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER5"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GRARTICLE"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GRARTICLE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRARTICLE"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GRPROJECT"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GRPROJECT"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRPROJECT"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GRDEPARTMENT"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GRDEPARTMENT"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRDEPARTMENT"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "DRSTORE"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "DRSTORE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDDRSTORE"
        End With
      End With
      .Add(myField)

      myField = .newField
      With myField
        .Name = "GRTAX"
        .FType = SAFDataType.SAFLink_Type
        .LinkObject = "GRTAX"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.SAFLinkKey_Attribute
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRTAX"
        End With
      End With
      .Add(myField)

    End With
    ' The query is set only after the whole field list is built. It selects all columns of
    ' BPFLOWROW, and a later assignment through the Query property replaces it.
    mData.Query = "SELECT * FROM BPFLOWROW"
  End Sub
#Region "ISAFObject"

  ''' <summary>
  ''' A constant type name that does not depend on mData, so it is the one member that works before
  ''' SAFConnect is set.
  ''' </summary>
  Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
    Get
      Return "BPFlowRow"
    End Get
  End Property

  ''' <summary>
  ''' Delegates to the inner object. This and every other delegating member below needs SAFConnect
  ''' to have been assigned first.
  ''' </summary>
  Private Function Init() As Boolean Implements ISAFObject.Init
    Return mData.Init
  End Function

  ''' <summary>
  ''' The inner result is passed back unchanged, so a failed AddNew returns False here without
  ''' touching mErrorDescription.
  ''' </summary>
  Private Function AddNew() As Boolean Implements ISAFObject.AddNew
    Dim ret As Boolean = mData.AddNew
    Return ret
  End Function

  ''' <summary>
  ''' As with AddNew, a failed Update is reported only through the Boolean result. The error text is
  ''' captured only by IsValid.
  ''' </summary>
  Private Function Update() As Boolean Implements ISAFObject.Update
    Dim ret As Boolean = mData.Update()
    Return ret
  End Function

  Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate
  End Function

  Private Function Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete
  End Function

  ''' <summary>
  ''' off and start are forwarded unchanged, including a start of Nothing.
  ''' </summary>
  Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Return mData.Move(off, start)
  End Function

  Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec
  End Function

  Private Function LastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec
  End Function

  Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec
  End Function

  Private Function NextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec
  End Function

  Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property

  ''' <summary>
  ''' The defaults seen by COM callers are defined here (memberQuery True, deep False, localQuery
  ''' False) and passed through explicitly, whatever defaults the inner object declares.
  ''' </summary>
  Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, _
                              Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  ''' <summary>
  ''' The optional default False converts to the zero value of SAFFindDirectionEnum, and that value
  ''' is what reaches the inner Find.
  ''' </summary>
  Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = False) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function

  ''' <summary>
  ''' Structure changes go directly to the inner object, replacing the fields InitFields built
  ''' without rerunning InitFields.
  ''' </summary>
  Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  ''' <summary>
  ''' A rows value of -1 and start/fields of Nothing are forwarded as given.
  ''' </summary>
  Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, _
                              Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Goes through the Field setter so that value assignments take the same reference-or-value and
  ''' dotted-path routing.
  ''' </summary>
  Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
    Me.Field(pIndex) = pValue
  End Sub

  ''' <summary>
  ''' The getter passes pIndex through untouched, so a dotted name is resolved by the inner object,
  ''' not by the splitting done in the setter.
  ''' </summary>
  Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal pValue As Object)
      ' Object references other than strings are assigned with a plain property set. Strings and
      ' value types go through let_Field or the dotted-path branch.
      If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
        mData.Field(pIndex) = pValue
      Else
        ' For a name such as "GRTAX.NAME", pos is 6, Left gives "GRTAX" (a field of this row), and
        ' Mid from 7 gives "NAME", which is assigned on the object that field returns. Only the
        ' first dot is split here. The rest of a longer path, such as "B.C" in "A.B.C", goes whole
        ' to the inner object.
        If InStr(1, pIndex, ".") > 0 Then
          ' Switched on for the inner object before every dotted assignment, and not switched off
          ' again anywhere in this class.
          mData.let_Attributes(ISAFObjectAttributeEnum.SAFFieldDelimiter_Attribute, True)
          Dim pos As Integer = InStr(1, pIndex, ".")
          ' The field value must be an ISAFObject. A value of another type throws
          ' InvalidCastException on this assignment, and Nothing throws NullReferenceException on
          ' the following line.
          Dim tmp As ISAFObject = mData.Field(Left(pIndex, pos - 1))
          tmp.Field(Mid(pIndex, pos + 1)) = pValue
        Else
          ' Names without a dot are set directly on the inner object through its let_ form.
          mData.let_Field(pIndex, pValue)
        End If
      End If
    End Set
  End Property

  Private Property [Order]() As String Implements ISAFObject.Order
    Get
      Return mData.Order
    End Get
    Set(ByVal pValue As String)
      mData.Order = pValue
    End Set
  End Property

  Private Property Filter() As String Implements ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(ByVal pValue As String)
      mData.Filter = pValue
    End Set
  End Property

  Private Property Query() As String Implements ISAFObject.Query
    Get
      Return mData.Query
    End Get
    Set(ByVal pValue As String)
      mData.Query = pValue
    End Set
  End Property

  Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
    Get
      Return mData.BOF
    End Get
  End Property

  Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
    Get
      Return mData.EOF
    End Get
  End Property

  ''' <summary>
  ''' Delegates validation to the inner object. When that check fails, the inner object's last-error
  ''' attribute is copied into mErrorDescription, so Attributes(SAFLastError_Attribute) reports it
  ''' afterwards.
  ''' </summary>
  Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      Dim ret As Boolean = mData.IsValid
      If ret = False Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFLastError_Attribute)
        Return False
      End If
      If mData.EOF Then Return True
      Return ret
    End Get
  End Property

  Private Property Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal pValue As Object)
      mData.Bookmark = pValue
    End Set
  End Property

  ''' <summary>
  ''' Routed through the Attributes setter so that reference and value assignments are told apart in
  ''' one place.
  ''' </summary>
  Private Sub let_Attributes(ByVal pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
    Me.Attributes(pIndex) = pValue
  End Sub

  Private Property Attributes(ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      ' Five attributes are answered here without asking mData. Every other index falls through to
      ' the inner object.
      Select Case index
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFDefaultParams_Attribute
          Dim params As ISAFParams
          ' A new params object is built on each request, so callers can change the result without
          ' affecting later calls. It declares ID as the clustered and primary key, plus an index
          ' I_BPFlowRow_IDBPFLOW whose Field_1 is IDBPFLOW.
          params = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(params, "Primary") = "ID"
          SAFServFunctions.ParamsValue(params, "I_BPFlowRow_IDBPFLOW", "Field_1") = "IDBPFLOW"
          Return params
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFLastError_Attribute
          ' Returns this wrapper's own stored text, not the inner object's attribute. It stays
          ' empty until IsValid has failed at least once.
          Return mErrorDescription
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFReadOnly_Attribute
          ' Both read-only attributes are fixed at False for reads, whatever the inner object
          ' holds.
          Return False
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFReadOnlyObject_Attribute
          Return False
        Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFRowHeight_Attribute
          ' A fixed row height of 90 for this object type.
          Return 90
      End Select
      Return mData.Attributes(index)
    End Get
    Set(ByVal pValue As Object)
      ' The setter has no local cases. Assigning SAFLastError_Attribute, the read-only attributes
      ' or the row height goes to mData, while the getter above keeps returning the fixed local
      ' values for those indexes.
      If IsReference(pValue) AndAlso Not TypeOf pValue Is String Then
        mData.Attributes(index) = pValue
      Else
        mData.let_Attributes(index, pValue)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Tag storage lives in the inner object, so it exists only once SAFConnect has created mData.
  ''' </summary>
  Private Property Tag() As Object Implements ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(ByVal pValue As Object)
      mData.Tag = pValue
    End Set
  End Property

  Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal pValue As SAFTypeLibNET.ISAFConnect)
      ' Only the first assignment builds mData and its structure. Later assignments change
      ' mSAFConnect, which Execute and the default-params attribute use, but mData keeps the
      ' connection it was given at creation. Assigning Nothing first throws NullReferenceException
      ' on the next statement.
      mSAFConnect = pValue
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        ' The inner object's Parent is set to this wrapper, so calls it makes back to its parent
        ' reach this class. The wrapper's own Parent value in mParent is kept separately.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        ' Fields are defined only after the inner object has its parent and connection, which
        ' InitFields relies on when it works through mData.Fields.
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' A plain stored reference that this class only holds and returns. Nothing here reads it for any
  ''' other purpose.
  ''' </summary>
  Private Property Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal pValue As SAFTypeLibNET.ISAFObject)
      mParent = pValue
    End Set
  End Property


#End Region

End Class
