' Provides a COM-visible business object for the BPSTATMAMOUNT table by wrapping a generic
' ISAFObject implementation taken from the connection and forwarding nearly every ISAFObject
' member to it. Assigning SAFConnect must come first: it creates the inner object, points the
' inner object's Parent back at this wrapper, and builds the field layout and base query. The
' wrapper adds its own behaviour in only a few places: a schema-update hook, dotted-path field
' assignment, caching of the validation error text, and a fixed set of attribute answers. All
' record state lives in the inner object; the wrapper keeps only the connection, its parent and
' the last error description. Option Compare Text makes the plain string comparisons and Select
' Case matches below case-insensitive.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None, COM clients see only ISAFObject, so the public UpdateTableStruc is
''' reachable from COM only through Execute("UpdateTableStruc").
''' </summary>
<ComVisible(True)> _
<ProgId("BPStatmAmount_NET.BPStatmAmount")> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class BPStatmAmount
  Implements ISAFObject

  ''' <summary>
  ''' Filled only by the SAFConnect setter. UpdateTableStruc, Execute and the ClusteredView
  ''' attribute dereference it, so calling them before SAFConnect is assigned raises a
  ''' NullReferenceException.
  ''' </summary>
  Dim mSAFConnect As ISAFConnect
  ''' <summary>
  ''' The inner object that holds the records, fields, query and navigation state. It is created
  ''' once, on the first SAFConnect assignment, and never replaced afterwards.
  ''' </summary>
  Dim mData As ISAFObject
  ''' <summary>
  ''' Only stored and returned. The inner object's Parent is this wrapper, not this value.
  ''' </summary>
  Dim mParent As ISAFObject

  ''' <summary>
  ''' Written only when IsValid fails and read back through Attributes(ErrorDescription). A later
  ''' successful validation does not clear it, so it keeps the text from the most recent failure.
  ''' </summary>
  Dim mErrorDescription As String = ""

  ''' <summary>
  ''' Runs a one-off data correction before handing the structure update to the inner object. When
  ''' Action is "Update_View" and the stored LastStrucChange option is below 39233, every
  ''' BQStatementRow row gets AmountMultiplier=1. For example, a stored 39000 triggers the UPDATE,
  ''' while 39233 or above skips it. The params object is passed on by reference, so changes the
  ''' inner object makes to it are visible to the caller.
  ''' </summary>
  Public Function UpdateTableStruc(ByRef pParams As SAFParamsTypeLib.ISAFParams) As Object

    ' Because of Option Compare Text, "update_view" in any letter case also matches.
    If CStr(SAFServFunctions.ParamsValue(pParams, "Action")) = "Update_View" Then
      ' The option value goes through CInt, so a stored value that cannot be converted to an
      ' integer raises an exception here and the inner update never runs.
      If CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)) < 39233 Then
        ' The statement has no WHERE clause and touches every row. It runs before the inner
        ' Execute call, so it sees the table as it was before that call.
        mSAFConnect.ExecuteSQL("UPDATE BQStatementRow SET AmountMultiplier=1")
      End If
    End If

    ' The SQL call's result is discarded; the method returns only the inner object's result.
    UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams)
  End Function

  ''' <summary>
  ''' Routes named commands. Only UpdateTableStruc is handled here, and everything else goes to the
  ''' inner object unchanged.
  ''' </summary>
  Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    ' A fresh params object is created only when none was given. Because params is ByRef, the
    ' caller receives the new object.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      ' pID is used only when params was Nothing, so it is ignored whenever the caller supplies
      ' params. Example: Execute("X", Nothing, 42) sends a new params object carrying ID 42, while
      ' pID 0 sends one with no ID entry.
      If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
    End If

    ' With Option Compare Text, "updatetablestruc" also selects the local handler.
    Select Case name
      Case "UpdateTableStruc"
        Return UpdateTableStruc(params)

      Case Else
        Return mData.Execute(name, params)
    End Select
  End Function

  ''' <summary>
  ''' Rebuilds the inner object's field list from scratch and sets the base query. It is called only
  ''' from the SAFConnect setter, after the inner object exists. Fields are added in the order
  ''' shown, which is the order the collection holds them. Every field is flagged Calculated except
  ''' ID, SYS_FLAGS, the four ID* reference columns and the link fields.
  ''' </summary>
  Private Sub InitFields()
    With mData.Fields
      ' Clearing first means the list contains exactly the fields added below.
      .Clear()

      Dim field As ISAFField

      ' The only Key field. It also has a default and an ascending no-nulls index, and the
      ' clustered and primary definitions in Attributes(ClusteredView) use it.
      field = .newField
      With field
        .Name = "ID"
        .FType = SAFDataType.SAFLong
        .Attributes(ISAFFieldAttributeEnum.Key) = True
        .Attributes(ISAFFieldAttributeEnum.HasDefault) = True
        .IndexType = IndexTypeEnum.AscendingxNoNulls
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SYS_FLAGS"
        .FType = SAFDataType.SAFInteger
        .Attributes(ISAFFieldAttributeEnum.HasDefault) = True
      End With
      .Add(field)

      ' Numbered fields are added in descending text order: 9 down to 2, then 12, 11, 10, and then
      ' the unnumbered or 1 form. The same order repeats for ENDDATE, BEGINDATE and AMOUNT, while
      ' LEVEL runs simply from 6 to 1. Code that walks fields by position sees them in this order.
      field = .newField
      With field
        .Name = "SQLQUERY9"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY8"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY7"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY6"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY5"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY4"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY3"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY2"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY12"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY11"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY10"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SQLQUERY"
        .FType = SAFDataType.SAFMemo
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      ' A Calculated long with no default flag, unlike ID and SYS_FLAGS.
      field = .newField
      With field
        .Name = "SORTNO"
        .FType = SAFDataType.SAFLong
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      ' NAME and DESCRIPTION use the same pattern as this field: a 127-character string flagged
      ' both AutoDefault and Calculated.
      field = .newField
      With field
        .Name = "REPORTDATA"
        .FType = SAFDataType.SAFString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.AutoDefault) = True
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "NAME"
        .FType = SAFDataType.SAFString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.AutoDefault) = True
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "LEVEL6"
        .FType = SAFDataType.SAFInteger
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "LEVEL5"
        .FType = SAFDataType.SAFInteger
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "LEVEL4"
        .FType = SAFDataType.SAFInteger
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "LEVEL3"
        .FType = SAFDataType.SAFInteger
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "LEVEL2"
        .FType = SAFDataType.SAFInteger
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "LEVEL1"
        .FType = SAFDataType.SAFInteger
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE9"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE8"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE7"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE6"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE5"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE4"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE3"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE2"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE12"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE11"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE10"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "ENDDATE1"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "DESCRIPTION"
        .FType = SAFDataType.SAFString
        .Size = 127
        .Attributes(ISAFFieldAttributeEnum.AutoDefault) = True
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE9"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE8"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE7"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE6"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE5"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE4"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE3"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE2"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE12"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE11"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE10"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BEGINDATE1"
        .FType = SAFDataType.SAFDateTime
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      ' The only field given an explicit DefaultValue, and "1" is the same value UpdateTableStruc
      ' writes into BQStatementRow.AmountMultiplier.
      field = .newField
      With field
        .Name = "AMOUNTMULTIPLIER"
        .FType = SAFDataType.SAFReal
        .DefaultValue = "1"
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      ' Each amount slot is a triple of currency fields: the plain value, then BASE, then REF. The
      ' unnumbered triple comes last.
      field = .newField
      With field
        .Name = "AMOUNT9"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT9BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT9REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT8"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT8BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT8REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT7"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT7BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT7REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT6"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT6BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT6REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT5"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT5BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT5REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT4"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT4BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT4REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT3"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT3BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT3REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT2"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT2BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT2REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT12"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT12BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT12REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT11"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT11BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT11REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT10"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT10BASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT10REF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNT"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNTBASE"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "AMOUNTREF"
        .FType = SAFDataType.SAFCurrency
        .Attributes(ISAFFieldAttributeEnum.Calculated) = True
      End With
      .Add(field)

      ' IDBQSTATEMENT, IDBQSTATEMENTROW, IDSAFUSER and IDBPSTATEMENT are long MemberKey fields
      ' with defaults. Each one supplies the Value of the matching link field's LinkProperty
      ' below.
      field = .newField
      With field
        .Name = "IDBQSTATEMENT"
        .FType = SAFDataType.SAFLong
        .Attributes(ISAFFieldAttributeEnum.HasDefault) = True
        .Attributes(ISAFFieldAttributeEnum.MemberKey) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "IDBQSTATEMENTROW"
        .FType = SAFDataType.SAFLong
        .Attributes(ISAFFieldAttributeEnum.HasDefault) = True
        .Attributes(ISAFFieldAttributeEnum.MemberKey) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "IDSAFUSER"
        .FType = SAFDataType.SAFLong
        .Attributes(ISAFFieldAttributeEnum.HasDefault) = True
        .Attributes(ISAFFieldAttributeEnum.MemberKey) = True
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "IDBPSTATEMENT"
        .FType = SAFDataType.SAFLong
        .Attributes(ISAFFieldAttributeEnum.HasDefault) = True
        .Attributes(ISAFFieldAttributeEnum.MemberKey) = True
        ' This ascending index matches the I_BPStatmAmount_IDBPSTATEMENT index that
        ' Attributes(ClusteredView) reports on the same column.
        .IndexType = IndexTypeEnum.Ascending
      End With
      .Add(field)

      ' BQSTATEMENT, BQSTATEMENTROW, SAFUSER and BPSTATEMENT share one pattern: AutoHandle, the
      ' query "ID=<?>", and a LinkProperty pairing the linked object's ID with this object's ID*
      ' column.
      field = .newField
      With field
        .Name = "BQSTATEMENT"
        .FType = SAFDataType.SAFLink
        .LinkObject = "BQSTATEMENT"
        .LinkAttributes = LinkAttributeEnum.AutoHandle
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBQSTATEMENT"
        End With
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BQSTATEMENTROW"
        .FType = SAFDataType.SAFLink
        .LinkObject = "BQSTATEMENTROW"
        .LinkAttributes = LinkAttributeEnum.AutoHandle
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBQSTATEMENTROW"
        End With
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "SAFUSER"
        .FType = SAFDataType.SAFLink
        .LinkObject = "SAFUSER"
        .LinkAttributes = LinkAttributeEnum.AutoHandle
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDSAFUSER"
        End With
      End With
      .Add(field)

      field = .newField
      With field
        .Name = "BPSTATEMENT"
        .FType = SAFDataType.SAFLink
        .LinkObject = "BPSTATEMENT"
        .LinkAttributes = LinkAttributeEnum.AutoHandle
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDBPSTATEMENT"
        End With
      End With
      .Add(field)

      ' This link runs the other way: the linked rows are selected on their IDBPSTATMAMOUNT
      ' column, and the value comes from this object's ID. It uses Dependent Or ModifyOwner
      ' instead of AutoHandle, and the same table and column pair appears in
      ' Attributes(NKIFields).
      field = .newField
      With field
        .Name = "BPSTATEMENTROW"
        .FType = SAFDataType.SAFLink
        .LinkObject = "BPSTATEMENTROW"
        .LinkAttributes = LinkAttributeEnum.Dependent Or LinkAttributeEnum.ModifyOwner
        .LinkQuery = "IDBPSTATMAMOUNT=<?>"
        With .LinkProperty
          .Name = "IDBPSTATMAMOUNT"
          .Value = "ID"
        End With
      End With
      .Add(field)

    End With
    ' Set after the fields are defined. Filter, Order and a later Query assignment are all held by
    ' the inner object.
    mData.Query = "SELECT * FROM BPSTATMAMOUNT"
  End Sub

  ''' <summary>
  ''' A fixed type name, independent of the inner object.
  ''' </summary>
  ReadOnly Property SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
    Get
      Return "BPStatmAmount"
    End Get
  End Property

  ''' <summary>
  ''' Init and the editing and navigation members that follow forward directly to the inner object
  ''' and return its result unchanged.
  ''' </summary>
  Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
    Return mData.Init
  End Function

  Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
    AddNew = mData.AddNew
  End Function

  Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
    Update = mData.Update
  End Function

  Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
    Return mData.CancelUpdate
  End Function

  Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
    Return mData.Delete
  End Function

  ''' <summary>
  ''' The start argument is passed through as given, including Nothing.
  ''' </summary>
  Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
    Return mData.Move(off, start)
  End Function

  Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
    Return mData.FirstRec
  End Function

  Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
    Return mData.LastRec
  End Function

  Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
    Return mData.PrevRec
  End Function

  Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
    Return mData.NextRec
  End Function

  ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property

  ''' <summary>
  ''' These default values are the ones COM callers get when they omit arguments; all three are
  ''' passed straight to the inner object.
  ''' </summary>
  Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.FindNext) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function

  ''' <summary>
  ''' Only the inner object's structure changes; InitFields is not run again.
  ''' </summary>
  Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function

  ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  ''' <summary>
  ''' The default of -1 rows and the other defaults are passed through unchanged to the inner
  ''' object.
  ''' </summary>
  Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
    Return mData.GetRows(rows, start, fields, includeBookmarks)
  End Function

  ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Routes through the Field setter so the same dispatch rules apply as for a direct property
  ''' assignment.
  ''' </summary>
  Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Field
    Me.Field(pIndex) = pValue
  End Sub

  ''' <summary>
  ''' The getter reads through the inner object, including dotted names. The setter adds its own
  ''' handling for object values and dotted paths.
  ''' </summary>
  Property Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(ByVal pValue As Object)
      ' Non-string references such as linked objects are assigned with reference semantics and
      ' skip the path handling. Strings are excluded because IsReference is True for them, and
      ' they must take the value path below.
      If IsReference(pValue) Then
        If Not TypeOf pValue Is String Then
          mData.Field(pIndex) = pValue
          Exit Property
        End If
      End If

      ' Only the first dot splits the name. "BQSTATEMENT.NAME" gives p1 = 12, so Left(…, 11) =
      ' "BQSTATEMENT" is read from the inner object and "NAME" is assigned on that linked object.
      ' A name like "A.B.C" hands "B.C" on to the linked object. If the field does not hold an
      ' ISAFObject, the cast or the call raises an exception.
      If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
        Dim p1 As Integer
        ' JustAssign is set on the inner object before the nested assignment and is not reset in
        ' this method.
        mData.let_Attributes(ISAFObjectAttributeEnum.JustAssign, True)
        p1 = InStr(1, pIndex, ".", CompareMethod.Binary)
        With CType(mData.Field(Left(pIndex, p1 - 1)), ISAFObject)
          .Field(Mid(pIndex, p1 + 1)) = pValue
        End With
      Else
        ' Names without a dot go to the inner object's value-assignment path.
        mData.let_Field(pIndex, pValue)
      End If
    End Set
  End Property

  Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
    Get
      Return mData.Order
    End Get
    Set(Value As String)
      mData.Order = Value
    End Set
  End Property

  Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
    Get
      Return mData.Filter
    End Get
    Set(ByVal Value As String)
      mData.Filter = Value
    End Set
  End Property

  Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
    Get
      Query = mData.Query
    End Get
    Set(ByVal Value As String)
      mData.Query = Value
    End Set
  End Property

  ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
    Get
      Return mData.BOF()
    End Get
  End Property

  ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
    Get
      Return mData.EOF()
    End Get
  End Property

  ''' <summary>
  ''' The inner object's validation decides the result. On failure its ErrorDescription is copied
  ''' into mErrorDescription first, so the text stays available through
  ''' Attributes(ErrorDescription). EOF is read only after validation has passed.
  ''' </summary>
  ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
    Get
      Dim fValid As Boolean
      fValid = mData.IsValid()
      If Not fValid Then
        mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.ErrorDescription))
        Return False
      ElseIf mData.EOF Then
        Return True
      Else
        Return fValid
      End If
    End Get
  End Property

  Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
    Get
      Return mData.Bookmark
    End Get
    Set(ByVal Value As Object)
      mData.Bookmark = Value
    End Set
  End Property

  Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
    Me.Attributes(pIndex) = pValue
  End Sub

  ''' <summary>
  ''' The getter answers several attributes locally and forwards the rest. The setter always
  ''' forwards, so setting AppendOnly, Amendable or SortLevel does not change what the getter
  ''' returns for them.
  ''' </summary>
  Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
    Get
      Select Case index
        Case ISAFObjectAttributeEnum.ClusteredView
          ' A new params object is built on every read, naming ID as both clustered and primary
          ' key and one index on IDBPSTATEMENT. This branch needs mSAFConnect to be set.
          Dim params As SAFParamsTypeLib.ISAFParams
          params = mSAFConnect.Parent.newISAFParams
          SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
          SAFServFunctions.ParamsValue(params, "Primary") = "ID"
          SAFServFunctions.ParamsValue(params, "I_BPStatmAmount_IDBPSTATEMENT", _
                       "Field_1") = _
                       "IDBPSTATEMENT"
          Return params

        Case ISAFObjectAttributeEnum.NKIFields
          Dim nokeys(,) As Object
          ' ReDim (0, 2) gives one row with three columns: a table name, a column name and a
          ' Boolean. The table and column match the BPSTATEMENTROW link field.
          ReDim nokeys(0, 2)
          nokeys(0, 0) = "BPStatementRow"
          nokeys(0, 1) = "IDBPSTATMAMOUNT"
          nokeys(0, 2) = False
          Return nokeys

        Case ISAFObjectAttributeEnum.ErrorDescription
          ' Returns the wrapper's cached text, which starts as "" and changes only when IsValid
          ' fails. It does not read the inner object's current value.
          Return mErrorDescription

        ' AppendOnly, Amendable and SortLevel return fixed values and never consult the inner
        ' object. SortLevel is always 82.
        Case ISAFObjectAttributeEnum.AppendOnly
          Return False

        Case ISAFObjectAttributeEnum.Amendable
          Return False

        Case ISAFObjectAttributeEnum.SortLevel
          Return 82

        Case Else
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal Value As Object)
      ' Object values follow the same split as the Field setter: non-string references go through
      ' the reference-semantics property, while strings and value types use let_Attributes.
      If IsReference(Value) Then
        If Not TypeOf Value Is String Then
          mData.Attributes(index) = Value
          Exit Property
        End If
      End If
      mData.let_Attributes(index, Value)
    End Set
  End Property

  Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
    Get
      Return mData.Tag
    End Get
    Set(ByVal Value As Object)
      mData.Tag = Value
    End Set
  End Property

  ''' <summary>
  ''' Assign this before any other member is used. Only the first assignment creates the inner
  ''' object, sets its Parent to this wrapper so it sees the wrapper rather than itself, passes it
  ''' the connection, and then builds the fields.
  ''' </summary>
  Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
      ' A later assignment replaces only the wrapper's connection. The inner object keeps the
      ' connection it received on the first assignment.
      mSAFConnect = Value
      ' This guard makes field setup happen once, so reassigning the connection never clears or
      ' rebuilds the field list.
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Parent is plain storage and is not forwarded, because the inner object's Parent must stay this
  ''' wrapper.
  ''' </summary>
  Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(ByVal Value As SAFTypeLibNET.ISAFObject)
      mParent = Value
    End Set
  End Property
End Class
