''' <summary>
''' Defines a COM-visible business object for balance rows. It implements ISAFObject by handing
''' almost every call to an inner ISAFObject (mData), which the connection supplies. The first
''' assignment to SAFConnect creates that inner object, links it back to this wrapper and runs
''' InitFields. InitFields defines the schema: an ID, a flags string, hidden real REQ columns, debit
''' and credit quantities and amounts, integer foreign keys, and object link fields that resolve
''' those keys with "ID=&lt;?&gt;". On top of plain forwarding, Attributes answers some indices
''' locally, the Field setter sends dotted names to a linked object, and IsValid records the inner
''' error text. SAFConnect must be set before any other member, because mData is Nothing until then.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ProgId("BPBalanceRow_NET.BPBalanceRow")> _
<System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class [BPBalanceRow]
  Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

  ''' <summary>
  ''' Connection set through SAFConnect. Besides seeding mData, Execute and the
  ''' qsOANavigationOptions branch of Attributes use it to create fresh parameter sets through
  ''' Parent.newISAFParams.
  ''' </summary>
  Private mSAFConnect As Mellaria.SAF.SAFTypeLibNET.ISAFConnect
  ''' <summary>
  ''' Inner implementation that nearly every member forwards to. It stays Nothing until SAFConnect
  ''' is first assigned, so calling any forwarding member before that fails with a null reference.
  ''' </summary>
  Private mData As Mellaria.SAF.SAFTypeLibNET.ISAFObject
  ''' <summary>
  ''' Parent object given by the caller; this class only stores and returns it and never reads it
  ''' otherwise.
  ''' </summary>
  Private mParent As Mellaria.SAF.SAFTypeLibNET.ISAFObject

  ''' <summary>
  ''' Error text copied from mData when IsValid finds the data invalid, and returned by Attributes
  ''' for qsOAErrorDescription. It starts empty and is not cleared when a later check passes, so it
  ''' keeps the most recent failure message.
  ''' </summary>
  Private mErrorDescription As String = ""

  ''' <summary>
  ''' Runs a named command. No name is handled locally: the only branch is Case Else, so every call
  ''' reaches mData after the parameters are prepared. A local command would go in its own Case
  ''' above Case Else.
  ''' </summary>
  Private Function Execute(ByVal name As String,
                           Optional ByRef params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams = Nothing,
                           Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
    ' When the caller passes no parameter set, a new one is created. Because params is ByRef, the
    ' caller's variable receives this new set and can read any values mData writes into it.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      ' pID is stored under "ID" with the extra argument "1" only when it is nonzero, and only
      ' when a new set was just created. If the caller supplied params, pID is ignored entirely.
      If pID <> 0 Then Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
    End If
    Select Case name
      Case Else
        ' The ID, if any, already travels inside params, so 0 is passed as the third argument
        ' instead of pID.
        Execute = mData.Execute(name, params, 0)
    End Select

  End Function

  ''' <summary>
  ''' Builds the field schema on mData and sets its query. It is called once, from the SAFConnect
  ''' setter, right after mData is created. Every definition follows the same two steps: set
  ''' properties inside a With on .newField, then pass .newField to .Add. New fields should keep
  ''' that pattern and order. The resulting columns form three groups: scalar data, integer foreign
  ''' keys, and qsDTObject link fields built on those keys.
  ''' </summary>
  Private Sub [InitFields]()
    With mData.Fields
      ' Clear first so the collection holds exactly the fields defined below, in the order they
      ' are added.
      .Clear()
      ' Primary key: generated by the store, unchangeable and simply indexed. The
      ' qsOANavigationOptions attribute names it as both the Clustered and the Primary key.
      With .newField
        .Name = "ID"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAAutoGenerate) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.qsSimpleIndex
      End With
      .Add(.newField)
      ' String flags column. It is unchangeable but, unlike the REQ and amount columns, it is not
      ' hidden in the frame.
      With .newField
        .Name = "SYS_FLAGS"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTString
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
      End With
      .Add(.newField)
      ' Start of the 20 real-valued REQ columns, all hidden in the frame. Most share a suffix with
      ' an ID column further down (REQWORKER with IDWORKER, REQGRTAX with IDGRTAX, and so on).
      ' REQQUANTITY has no such partner.
      With .newField
        .Name = "REQWORKER"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQQUANTITY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGRTAX"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGRPROJECT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGRDEPARTMENT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGRCURRENCY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGRCOMPANY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGRARTICLE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      ' The GB and GA register REQ columns are added from 5 down to 1. The ID and link fields for
      ' the same registers are added from 1 up to 5.
      With .newField
        .Name = "REQGBREGISTER5"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGBREGISTER4"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGBREGISTER3"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGBREGISTER2"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGBREGISTER1"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGAREGISTER5"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGAREGISTER4"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGAREGISTER3"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGAREGISTER2"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQGAREGISTER1"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQEREMPLOYEE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "REQDRSTORE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTReal
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      ' Debit and credit groups mirror each other: a quantity of type qsDTIDouble followed by
      ' three qsDTCurrency amounts (plain, BASE and REF). A change to one side usually needs the
      ' same change on the other.
      With .newField
        .Name = "DEBITQUANTITY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTIDouble
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "DEBITAMOUNT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTCurrency
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "DEBITAMOUNTBASE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTCurrency
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "DEBITAMOUNTREF"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTCurrency
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "CREDITQUANTITY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTIDouble
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "CREDITAMOUNT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTCurrency
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "CREDITAMOUNTBASE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTCurrency
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "CREDITAMOUNTREF"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTCurrency
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAHiddenFrame) = True
      End With
      .Add(.newField)
      ' Key of the owning balance. It is unchangeable, hidden from browsing and carries a
      ' clustered index. The navigation options list it as index I_BPBalanceRow_IDBPBALANCE, and
      ' the BPBALANCE link field resolves through it.
      With .newField
        .Name = "IDBPBALANCE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
        .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.qsClusteredIndex
      End With
      .Add(.newField)
      ' From here on, every integer foreign key is unchangeable and non-browseable. Each is the
      ' local column named in the LinkProperty of one object field below: IDGRCURRENCY feeds
      ' GRCURRENCY, and so on.
      With .newField
        .Name = "IDGRCURRENCY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDEREMPLOYEE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      ' Second employee key. It is resolved by the WORKER link field, which targets EREMPLOYEE
      ' just as the EREMPLOYEE link does through IDEREMPLOYEE.
      With .newField
        .Name = "IDWORKER"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGRCOMPANY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      ' Second clustered index besides IDBPBALANCE. The navigation options expose it as
      ' I_BPBalanceRow_IDBRACCOUNT.
      With .newField
        .Name = "IDBRACCOUNT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
        .IndexType = Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum.qsClusteredIndex
      End With
      .Add(.newField)
      With .newField
        .Name = "IDSAFUSER"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGAREGISTER1"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGAREGISTER2"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGAREGISTER3"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGAREGISTER4"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGAREGISTER5"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGBREGISTER1"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGBREGISTER2"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGBREGISTER3"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGBREGISTER4"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGBREGISTER5"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGRARTICLE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGRDEPARTMENT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGRPROJECT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDDRSTORE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      With .newField
        .Name = "IDGRTAX"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTInteger
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTAUnchangeable) = True
        .Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum.qsFTANonBrowseable) = True
      End With
      .Add(.newField)
      ' First object link field. It has no stored value of its own: LinkObject names the target
      ' type, LinkQuery "ID=<?>" selects by the target's ID, and LinkProperty pairs that target ID
      ' with the local column IDBPBALANCE. The Field setter relies on these object fields when it
      ' splits dotted names.
      With .newField
        .Name = "BPBALANCE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "BPBALANCE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBPBALANCE"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GRCURRENCY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GRCURRENCY"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRCURRENCY"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "EREMPLOYEE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "EREMPLOYEE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDEREMPLOYEE"
        End With
      End With
      .Add(.newField)
      ' WORKER and EREMPLOYEE both link to EREMPLOYEE. They differ only in the local key column
      ' named by LinkProperty.Value, so the same employee type can be reached through two
      ' different keys.
      With .newField
        .Name = "WORKER"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "EREMPLOYEE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWORKER"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GRCOMPANY"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GRCOMPANY"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRCOMPANY"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "BRACCOUNT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "BRACCOUNT"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBRACCOUNT"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "SAFUSER"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "SAFUSER"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDSAFUSER"
        End With
      End With
      .Add(.newField)
      ' The five GA and five GB register links each target their own object type, fed by the
      ' matching IDGAREGISTERn or IDGBREGISTERn column.
      With .newField
        .Name = "GAREGISTER1"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GAREGISTER1"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER1"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GAREGISTER2"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GAREGISTER2"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER2"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GAREGISTER3"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GAREGISTER3"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER3"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GAREGISTER4"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GAREGISTER4"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER4"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GAREGISTER5"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GAREGISTER5"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGAREGISTER5"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GBREGISTER1"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GBREGISTER1"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER1"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GBREGISTER2"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GBREGISTER2"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER2"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GBREGISTER3"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GBREGISTER3"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER3"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GBREGISTER4"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GBREGISTER4"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER4"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GBREGISTER5"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GBREGISTER5"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGBREGISTER5"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GRARTICLE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GRARTICLE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRARTICLE"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GRDEPARTMENT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GRDEPARTMENT"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRDEPARTMENT"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GRPROJECT"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GRPROJECT"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRPROJECT"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "DRSTORE"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "DRSTORE"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDDRSTORE"
        End With
      End With
      .Add(.newField)
      With .newField
        .Name = "GRTAX"
        .FType = Mellaria.SAF.SAFTypeLibNET.SAFDataType.qsDTObject
        .LinkObject = "GRTAX"
        .LinkAttributes = Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum.qsLAPrimary
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDGRTAX"
        End With
      End With
      .Add(.newField)
    End With
    ' Set after the fields are defined. The SELECT loads every column of BPBALANCEROW into the
    ' fields declared above. The Query property setter can later replace it.
    mData.Query = "SELECT * FROM BPBALANCEROW"
  End Sub

  ''' <summary>
  ''' Fixed type name. It matches the class part of the ProgId and the I_BPBalanceRow_ prefix used
  ''' in the navigation index names.
  ''' </summary>
  Private ReadOnly Property [SAFType]() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
    Get
      SAFType = "BPBalanceRow"
    End Get
  End Property
  ''' <summary>
  ''' Forwards to mData and returns its result unchanged. Like every forwarding member, it needs
  ''' SAFConnect to have been set first.
  ''' </summary>
  Private Function [Init]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
    Init = mData.Init
  End Function
  ''' <summary>
  ''' AddNew, Update, CancelUpdate and Delete form the edit cycle. Each returns mData's Boolean
  ''' without any local checks or side effects.
  ''' </summary>
  Private Function [AddNew]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
    AddNew = mData.AddNew
  End Function
  Private Function [Update]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
    Update = mData.Update
  End Function
  Private Function [CancelUpdate]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
    CancelUpdate = mData.CancelUpdate
  End Function
  Private Function [Delete]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
    Delete = mData.Delete
  End Function
  ''' <summary>
  ''' Both the offset and the optional start position go to mData as given. start stays Nothing when
  ''' omitted.
  ''' </summary>
  Private Function [Move](ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
    Move = mData.Move(off, start)
  End Function
  ''' <summary>
  ''' FirstRec, LastRec, PrevRec and NextRec move mData's cursor. BOF and EOF below report its
  ''' position.
  ''' </summary>
  Private Function [FirstRec]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
    FirstRec = mData.FirstRec
  End Function
  Private Function [LastRec]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
    LastRec = mData.LastRec
  End Function
  Private Function [PrevRec]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
    PrevRec = mData.PrevRec
  End Function
  Private Function [NextRec]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
    NextRec = mData.NextRec
  End Function
  ''' <summary>
  ''' Record count of the inner object, read on every access.
  ''' </summary>
  Private ReadOnly Property [Count]() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
    Get
      Count = mData.Count
    End Get
  End Property
  ''' <summary>
  ''' The defaults (memberQuery True, deep False, localQuery False) are applied here and then passed
  ''' through, so omitting an argument has the same effect as passing these values explicitly.
  ''' </summary>
  Private Function [Requery](Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
    Requery = mData.Requery(memberQuery, deep, localQuery)
  End Function
  ''' <summary>
  ''' direction defaults to 0 of SAFFindDirectionEnum. The search text is passed to mData unchanged.
  ''' </summary>
  Private Function [Find](ByVal vFind As String, Optional ByVal direction As Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
    Find = mData.Find(vFind, direction)
  End Function
  ''' <summary>
  ''' Replaces mData's field definitions at run time. The schema built by InitFields is not rebuilt
  ''' afterwards.
  ''' </summary>
  Private Function [ChangeStructure](ByVal newFields As Mellaria.SAF.SAFTypeLibNET.ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
    ChangeStructure = mData.ChangeStructure(newFields)
  End Function
  Private ReadOnly Property [LinkProperty]() As Mellaria.SAF.SAFTypeLibNET.ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
    Get
      LinkProperty = mData.LinkProperty
    End Get
  End Property
  ''' <summary>
  ''' rows defaults to -1 and includeBookmarks to True. All four arguments go to mData unchanged.
  ''' </summary>
  Private Function [GetRows](Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing,
                             Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
    GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
  End Function
  ''' <summary>
  ''' Returns the collection that InitFields filled, so callers see and can change the same field
  ''' definitions mData uses.
  ''' </summary>
  Private ReadOnly Property [Fields]() As Mellaria.SAF.SAFTypeLibNET.ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
    Get
      Fields = mData.Fields
    End Get
  End Property
  ''' <summary>
  ''' COM-style setter. It goes through the Field property so that both assignment paths share the
  ''' same dispatch.
  ''' </summary>
  Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
    Field(pIndex) = pValue
  End Sub
  Private Property [Field](ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
    Get
      ' Reads pass pIndex to mData unchanged, dotted names included. Only the setter splits a
      ' dotted name itself.
      Field = mData.Field(pIndex)
    End Get
    Set(ByVal value As Object)
      Dim pos As Integer
      ' IsReference is True for objects and strings alike, so strings are excluded explicitly.
      ' Object values are then assigned through mData.Field, while strings and other values take
      ' the let path below. A dotted name carrying an object value is not split.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
      Else
        ' A dotted name writes into a linked object instead of this row. For "GRTAX.ABC", InStr
        ' finds the dot at position 6, Left(pIndex, 5) gives "GRTAX" and Mid(pIndex, 7) gives
        ' "ABC". Only the first dot is split here; the rest is handed on as one name.
        If InStr(1, pIndex, ".") > 0 Then
          ' Marks mData with the deep-group attribute before the nested write. The attribute is
          ' not reset afterwards, so it stays set on mData.
          mData.let_Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.qsOADeepGroup, True)
          pos = InStr(1, pIndex, ".")
          Dim obj As Mellaria.SAF.SAFTypeLibNET.ISAFObject
          ' The prefix must name one of the qsDTObject link fields from InitFields. The value of a
          ' scalar field cannot be held as an ISAFObject.
          obj = mData.Field(Left(pIndex, pos - 1))
          obj.Field(Mid(pIndex, pos + 1)) = value
        Else
          ' A plain name with a value that is not an object is written through let_Field on mData.
          mData.let_Field(pIndex, value)
        End If
      End If
    End Set
  End Property
  ''' <summary>
  ''' Order, Filter and Query are straight pass-throughs to mData. Assigning Query replaces the
  ''' SELECT that InitFields set.
  ''' </summary>
  Private Property [Order]() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
    Get
      Order = mData.Order
    End Get
    Set(ByVal Value As String)
      mData.Order = Value
    End Set
  End Property
  Private Property [Filter]() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
    Get
      Filter = mData.Filter
    End Get
    Set(ByVal Value As String)
      mData.Filter = Value
    End Set
  End Property
  Private Property [Query]() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
    Get
      Query = mData.Query
    End Get
    Set(ByVal Value As String)
      mData.Query = Value
    End Set
  End Property
  ''' <summary>
  ''' BOF and EOF are read live from mData on every access.
  ''' </summary>
  Private ReadOnly Property [BOF]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
    Get
      BOF = mData.BOF
    End Get
  End Property
  Private ReadOnly Property [EOF]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
    Get
      EOF = mData.EOF
    End Get
  End Property
  ''' <summary>
  ''' Asks mData once and reuses that answer. On failure, the inner error description is copied into
  ''' mErrorDescription so that Attributes can return it later. When mData reports valid, the result
  ''' is True both at EOF and on a record.
  ''' </summary>
  Private ReadOnly Property [IsValid]() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
    Get
      Dim bIsValid As Boolean = mData.IsValid
      If Not bIsValid Then
        ' The copy happens only on the invalid path, so a later successful check leaves the
        ' previous message in place.
        mErrorDescription = mData.Attributes(Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.qsOAErrorDescription)
        IsValid = False
      Else
        If mData.EOF Then
          IsValid = True
        Else
          IsValid = bIsValid
        End If
      End If
    End Get
  End Property
  ''' <summary>
  ''' Bookmark values are opaque to this class and are only passed between the caller and mData.
  ''' </summary>
  Private Property [Bookmark]() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
    Get
      Bookmark = mData.Bookmark
    End Get
    Set(ByVal Value As Object)
      mData.Bookmark = Value
    End Set
  End Property
  ''' <summary>
  ''' COM-style setter that routes through the Attributes property, sharing its reference/value
  ''' split.
  ''' </summary>
  Private Sub let_Attributes(ByVal pIndex As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
    Attributes(pIndex) = pValue
  End Sub
  Private Property [Attributes](ByVal index As Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
    Get
      Dim params As Mellaria.SAF.SAFParamsTypeLib.ISAFParams
      Select Case index
        ' A new parameter set is built on every read. Clustered and Primary both name ID, and two
        ' named indexes each list one column under Field_1: IDBPBALANCE and IDBRACCOUNT, the two
        ' fields given clustered indexes in InitFields.
        Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.qsOANavigationOptions
          params = mSAFConnect.Parent.newISAFParams
          Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
          Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "Primary") = "ID"
          Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "I_BPBalanceRow_IDBPBALANCE", "Field_1") = "IDBPBALANCE"
          Mellaria.SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "I_BPBalanceRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
          Return params
        Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.qsOAErrorDescription
          ' Returns the text stored locally by IsValid, not mData's own error attribute.
          Return mErrorDescription
        ' Browseable and MasterGroup always read as False here. A value written to them through
        ' the setter reaches mData but is never seen on reading back.
        Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.qsOABrowseable
          Return False
        Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.qsOAMasterGroup
          Return False
        Case Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum.qsOANavigationAttributes
          ' Fixed value 92, returned without asking mData. A value set for this index through the
          ' setter is likewise not returned.
          Return 92
        Case Else
          ' Any index not listed above is answered by mData.
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal value As Object)
      ' Same split as the Field setter: objects other than strings are assigned through the
      ' property, and everything else goes through let_Attributes.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Attributes(index) = value
      Else
        mData.let_Attributes(index, value)
      End If
    End Set
  End Property
  ''' <summary>
  ''' Tag is stored and read on mData, not in this class.
  ''' </summary>
  Private Property [Tag]() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
    Get
      Tag = mData.Tag
    End Get
    Set(ByVal Value As Object)
      mData.Tag = Value
    End Set
  End Property
  Private Property [SAFConnect]() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
    Get
      SAFConnect = mSAFConnect
    End Get
    Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)
      ' The new connection is kept even after mData exists, so later calls to Execute and
      ' Attributes create their parameter sets from the latest connection.
      mSAFConnect = Value
      ' mData is created only on the first assignment. Later assignments do not pass the new
      ' connection to mData or rebuild the schema.
      If mData Is Nothing Then
        ' Order matters here. mData must exist before its Parent and SAFConnect are set, and
        ' InitFields needs both mData and its connection before it reads mData.Fields. Setting
        ' Parent to Me links the inner object back to this wrapper.
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property
  ''' <summary>
  ''' The parent is only stored and returned. Unlike SAFConnect, setting it triggers nothing else.
  ''' </summary>
  Private Property [Parent]() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
    Get
      Parent = mParent
    End Get
    Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
      mParent = Value
    End Set
  End Property
End Class
