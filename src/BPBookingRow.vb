Option Compare Text

Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' COM class that exposes only ISAFObject, with ClassInterfaceType.None and ISAFObject as the
''' default interface. Nearly every member forwards to mData, the generic object obtained from the
''' connection. This class adds the column and link list, the default index params, a few fixed
''' attributes and dotted-name field writes.
''' </summary>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)),
    System.Runtime.InteropServices.ProgId("BPBookingRow_NET.BPBookingRow"),
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
System.Runtime.InteropServices.ComVisible(True)>
Public Class BPBookingRow
    Implements ISAFObject

    ''' <summary>
    ''' Replaced on every assignment to SAFConnect, unlike mData, which keeps the connection it was
    ''' first given. Execute and the SAF_DEFAULTBROWSEPARAMS getter both create params through this
    ''' field's Parent, so they use the latest connection assigned, not necessarily the one mData
    ''' was built with.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Nothing until SAFConnect is first assigned; members that forward to it cannot be used before
    ''' then.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Returned as set by the Parent getter and Nothing until a caller first assigns it. No other
    ''' member of this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only by IsValid when a check fails; read back through SAF_ERRORDESCRIPTION.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so when the caller passes none, the params created here are handed back to
    ''' the caller. pID is written only in that case and only when nonzero. A caller's own params go
    ''' on unchanged, and pID is then ignored. SAFConnect must have been set first, since both
    ''' mSAFConnect and mData are used.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' The test is on the reference alone, so a caller who passes an existing but empty params
        ' object gets no ID entry added, even when pID is nonzero.
        If params Is Nothing Then
            ' Created through the Parent of mSAFConnect, so calling Execute before SAFConnect has
            ' been assigned raises a NullReferenceException here rather than in mData.
            params = mSAFConnect.Parent.newISAFParams()
            ' Execute("X", , 42) yields params holding 42 under "ID"/"1"; with pID 0 no ID entry
            ' is written.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        Dim funcName As String = name
        ' The name goes to mData as given, and this class does no dispatch of its own on it.
        ' Because params is ByRef in the interface and is passed on ByRef, a params object that
        ' mData replaces reaches the caller too, including one created just above.
        Return mData.Execute(name, params)
    End Function

#Region "Table initialization"

    ''' <summary>
    ''' Declares every column and every object link of the BPBOOKINGROW row on mData. The list is
    ''' cleared first, so a repeated run replaces entries instead of appending them. Order: plain
    ''' columns, then the ID columns, then the object links, each link naming an ID column declared
    ''' before it; the table query is set last.
    ''' </summary>
    Private Sub InitFields()

        ' Every column below is added to this collection, read once from mData.Fields. mData must
        ' already exist, which holds because the SAFConnect setter creates it before calling this
        ' method.
        Dim fds As ISAFFields = mData.Fields
        fds.Clear()

        ' One variable serves every column: newField yields a fresh field, the With block fills
        ' it, Add puts it in the list, and the next newField call points fld at a new object. Each
        ' block therefore has to end with its own Add, or its settings are lost.
        Dim fld As ISAFField

        ' The field comes from the collection's own factory but is not part of the list until the
        ' Add call that follows its With block.
        fld = fds.newField()

        With fld
            .Name = "ID"
            ' FType takes an integer, so each SAFDataType value is converted with CInt. The
            ' columns below use integer, byte, string, BCD, boolean, date, memo and currency
            ' types, and the object type for links.
            .FType = CInt(SAFDataType.SAF_INTEGER)
            ' ID is the only primary-key column and the key of both the clustered and the primary
            ' index in the default browse params.
            .Attributes(ISAFFieldAttributeEnum.SAF_PRIMARYKEY) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            ' ID is the one column with SelfIndexType. Six ID columns further down use
            ' PrimaryIndexType, and every other column sets no IndexType at all.
            .IndexType = IndexTypeEnum.SelfIndexType
        End With
        ' ID is added first, so it leads the field list ahead of SYS_FLAGS, the data columns, the
        ' ID columns and the links.
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' SYS_FLAGS is must-enter like ID, but has no key or index setting.
            .Name = "SYS_FLAGS"
            ' SYS_FLAGS is the only SAF_BYTE column in the list.
            .FType = CInt(SAFDataType.SAF_BYTE)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "SOURCEDOCNO"
            .FType = CInt(SAFDataType.SAF_STRING)
            ' SOURCEDOCNO and BOOKTYPE are the only text columns, both size 127, and the only ones
            ' marked nullable.
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAF_NULLABLE) = True
            ' SOURCEDOCNO begins the run of eleven data columns, through AMOUNTREF, that carry
            ' SAF_LINKTABLE. ID, SYS_FLAGS, the ID columns and the object links do not set that
            ' attribute.
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "QUANTITY"
            ' QUANTITY is the only SAF_BCD column. The three amount columns further down use
            ' SAF_CURRENCY instead.
            .FType = CInt(SAFDataType.SAF_BCD)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "ISCERTIFIED"
            ' ISCERTIFIED is the only SAF_BOOLEAN column, and like the other data columns it is
            ' neither must-enter nor unique.
            .FType = CInt(SAFDataType.SAF_BOOLEAN)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "DOCNO"
            ' DOCNO is an integer like the ID columns but stays a plain data column: it has no
            ' must-enter, unique or index setting, and no link names it as its key column.
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "DOCDATE"
            ' DOCDATE and DEALDATE are the two SAF_DATE columns; both carry SAF_LINKTABLE and no
            ' other attribute.
            .FType = CInt(SAFDataType.SAF_DATE)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "DESCRIPTION"
            ' DESCRIPTION is the only SAF_MEMO column and sets no Size, unlike the two SAF_STRING
            ' columns.
            .FType = CInt(SAFDataType.SAF_MEMO)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "DEALDATE"
            .FType = CInt(SAFDataType.SAF_DATE)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "BOOKTYPE"
            .FType = CInt(SAFDataType.SAF_STRING)
            ' The two text columns share size 127 and the nullable flag, each set on its own;
            ' changing the size of one leaves the other at 127.
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAF_NULLABLE) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "AMOUNT"
            ' AMOUNT, AMOUNTBASE and AMOUNTREF are the three SAF_CURRENCY columns, declared back
            ' to back with identical settings.
            .FType = CInt(SAFDataType.SAF_CURRENCY)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "AMOUNTBASE"
            .FType = CInt(SAFDataType.SAF_CURRENCY)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "AMOUNTREF"
            .FType = CInt(SAFDataType.SAF_CURRENCY)
            .Attributes(ISAFFieldAttributeEnum.SAF_LINKTABLE) = True
        End With
        ' AMOUNTREF is the last data column. Every field added after it is either an ID column or
        ' an object link.
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' IDBPBOOKING is the first of the 36 ID columns. Each of them, through IDBQLIST, is
            ' SAF_INTEGER, must-enter and unique, and each is named as the key column of exactly
            ' one object link below, with the links declared in the same order as these columns.
            .Name = "IDBPBOOKING"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
            ' IDBPBOOKING is one of the six ID columns with PrimaryIndexType; the others are
            ' IDDOC, IDBBOOKING, IDD_ACCOUNT, IDC_ACCOUNT and IDBQLIST. Exactly these six get an
            ' index in SAF_DEFAULTBROWSEPARAMS, so the two lists must be kept in step.
            .IndexType = IndexTypeEnum.PrimaryIndexType
        End With
        ' Adding the first ID column here puts all ID columns after the data columns, so every
        ' link added later names a column that is already in the list.
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' IDDOC holds the key that the DOC link uses to read GDOCUMENT.
            .Name = "IDDOC"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
            .IndexType = IndexTypeEnum.PrimaryIndexType
        End With
        ' IDDOC is the second indexed ID column, matched by I_BPBookingRow_IDDOC in the default
        ' browse params.
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' IDGRDOCTYPE sets no IndexType, so no I_BPBookingRow_ entry is built for it in the
            ' default browse params.
            .Name = "IDGRDOCTYPE"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDBBOOKING"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
            .IndexType = IndexTypeEnum.PrimaryIndexType
        End With
        ' IDBBOOKING is the third of the six indexed columns.
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' The GAREGISTER1 to GAREGISTER5 columns come as IDD_/IDC_ pairs, all integer,
            ' must-enter and unique, and none of them sets an IndexType.
            .Name = "IDD_GAREGISTER1"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_GAREGISTER1"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDD_GAREGISTER2"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_GAREGISTER2"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' IDGBREGISTER1 sits between the GAREGISTER2 and GAREGISTER5 pairs, and the
            ' GBREGISTER1 link takes the same position in the link list.
            .Name = "IDGBREGISTER1"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' For GAREGISTER5 the IDC_ column comes before IDD_, the reverse of the other pairs,
            ' and the links C_GAREGISTER5 and D_GAREGISTER5 keep that reversed order.
            .Name = "IDC_GAREGISTER5"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDD_GAREGISTER5"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDD_GAREGISTER3"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_GAREGISTER3"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDD_GAREGISTER4"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_GAREGISTER4"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' The GBREGISTER2 to GBREGISTER5 columns are single columns without a D_/C_ partner;
            ' none of them is indexed.
            .Name = "IDGBREGISTER2"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDGBREGISTER3"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDGBREGISTER4"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDGBREGISTER5"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' IDGRCURRENCY is the key column of the GRCURRENCY link and is not indexed.
            .Name = "IDGRCURRENCY"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDD_GRCOMPANY"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_GRCOMPANY"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' IDD_ACCOUNT and IDC_ACCOUNT form the only D_/C_ pair in which both columns are
            ' indexed; both are keys of links into BRACCOUNT.
            .Name = "IDD_ACCOUNT"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
            .IndexType = IndexTypeEnum.PrimaryIndexType
        End With
        ' Declaring IndexType here is only half the work: the matching I_BPBookingRow_IDD_ACCOUNT
        ' entry lives in the Attributes getter.
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_ACCOUNT"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
            .IndexType = IndexTypeEnum.PrimaryIndexType
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' The project, department and store pairs follow the same pattern as the register
            ' pairs: must-enter, unique, no index.
            .Name = "IDD_GRPROJECT"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_GRPROJECT"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDD_GRDEPARTMENT"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_GRDEPARTMENT"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDD_DRSTORE"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDC_DRSTORE"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' IDGRTAX, IDGRARTICLE, IDWORKER, IDEREMPLOYEE and IDSAFUSER are single columns
            ' without a D_/C_ partner and without an index.
            .Name = "IDGRTAX"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDGRARTICLE"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDWORKER"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDEREMPLOYEE"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "IDSAFUSER"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' IDBQLIST is the last ID column and the last of the six with PrimaryIndexType; its
            ' index is also the last one listed in the default browse params.
            .Name = "IDBQLIST"
            .FType = CInt(SAFDataType.SAF_INTEGER)
            .Attributes(ISAFFieldAttributeEnum.SAF_MUSTENTER) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_UNIQUE) = True
            .IndexType = IndexTypeEnum.PrimaryIndexType
        End With
        ' After this Add every key column a link names is in the list, so the link fields that
        ' follow can refer to any of them.
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' BPBOOKING starts the object links. Each link field has SAF_OBJECT type and a
            ' LinkObject naming the object it reads, and sets no Size or Attributes of its own.
            .Name = "BPBOOKING"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "BPBOOKING"
            ' All 36 links are RELATIVE; none of them uses another LinkAttributeEnum value.
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            ' Every link uses this same query form. LinkProperty pairs the linked object's ID with
            ' a column of this row, and its Value string must match a column name declared above
            ' exactly, here "IDBPBOOKING".
            .LinkQuery = "ID=<?>"

            ' LinkProperty is cast to ISAFProperty so its Name and Value can be set in this nested
            ' With while the outer With still refers to fld.
            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDBPBOOKING"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' DOC reads GDOCUMENT, another link whose field name differs from its object. A dotted
            ' Field write such as "DOC.DOCNO" reaches its child object through this field.
            .Name = "DOC"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDDOC"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "GRDOCTYPE"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRDOCTYPE"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGRDOCTYPE"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "BBOOKING"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "BBOOKING"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDBBOOKING"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' D_ and C_ fields come in pairs that link the same object type through two separate
            ' ID columns whose names differ only in that prefix.
            .Name = "D_GAREGISTER1"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_GAREGISTER1"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' Second half of the GAREGISTER1 pair, differing from D_GAREGISTER1 only in its name
            ' and key column.
            .Name = "C_GAREGISTER1"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_GAREGISTER1"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "D_GAREGISTER2"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_GAREGISTER2"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "C_GAREGISTER2"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_GAREGISTER2"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' GBREGISTER1 is a single link whose field name equals its LinkObject, as with the
            ' other GBREGISTER links.
            .Name = "GBREGISTER1"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' C_ comes before D_ for GAREGISTER5, following the order of IDC_GAREGISTER5 and
            ' IDD_GAREGISTER5 above.
            .Name = "C_GAREGISTER5"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_GAREGISTER5"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "D_GAREGISTER5"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_GAREGISTER5"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "D_GAREGISTER3"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_GAREGISTER3"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "C_GAREGISTER3"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_GAREGISTER3"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "D_GAREGISTER4"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_GAREGISTER4"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "C_GAREGISTER4"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_GAREGISTER4"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "GBREGISTER2"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "GBREGISTER3"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "GBREGISTER4"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "GBREGISTER5"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' GRCURRENCY reads through IDGRCURRENCY; here field name and LinkObject match.
            .Name = "GRCURRENCY"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "D_GRCOMPANY"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_GRCOMPANY"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "C_GRCOMPANY"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_GRCOMPANY"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' The field name D_ACCOUNT and the link object BRACCOUNT differ, so the object a link
            ' reads cannot be derived from the field name.
            .Name = "D_ACCOUNT"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_ACCOUNT"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' C_ACCOUNT also reads BRACCOUNT, through IDC_ACCOUNT, so a dotted write must use the
            ' D_ or C_ prefix to choose which account row is changed.
            .Name = "C_ACCOUNT"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_ACCOUNT"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "D_GRPROJECT"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_GRPROJECT"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "C_GRPROJECT"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_GRPROJECT"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "D_GRDEPARTMENT"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_GRDEPARTMENT"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "C_GRDEPARTMENT"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_GRDEPARTMENT"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "D_DRSTORE"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDD_DRSTORE"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "C_DRSTORE"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDC_DRSTORE"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "GRTAX"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "GRARTICLE"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' WORKER and EREMPLOYEE both link to EREMPLOYEE, each through its own column (IDWORKER
            ' and IDEREMPLOYEE), so the two can point at different rows.
            .Name = "WORKER"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' EREMPLOYEE has the same LinkObject as WORKER, so both fields yield EREMPLOYEE
            ' objects even though only this one carries the object's name.
            .Name = "EREMPLOYEE"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            .Name = "SAFUSER"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        fds.Add(fld)

        fld = fds.newField()

        With fld
            ' BQLIST is the last link and the last field added; the list then holds 36 ID columns,
            ' 36 links and 13 other columns.
            .Name = "BQLIST"
            .FType = CInt(SAFDataType.SAF_OBJECT)
            .LinkObject = "BQLIST"
            .LinkAttributes = LinkAttributeEnum.RELATIVE
            .LinkQuery = "ID=<?>"

            With CType(.LinkProperty, ISAFProperty)
                .Name = "ID"
                .Value = "IDBQLIST"
            End With
        End With
        ' The final Add comes before the Query assignment, so the query is set on an object whose
        ' field list is already complete.
        fds.Add(fld)

        ' Set last, once the field list is complete. Callers can still replace it through the
        ' Query property.
        mData.Query = "SELECT * FROM BPBOOKINGROW"

    End Sub

#End Region

#Region "ISAFObject Implementations"

    ''' <summary>
    ''' The type name is fixed here rather than asked of mData, and matches the I_BPBookingRow_
    ''' prefix used for index names in SAF_DEFAULTBROWSEPARAMS.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "BPBookingRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Forwarded unchanged. By the time Init can succeed, the SAFConnect setter has created
        ' mData and filled its fields, since both happen in the same step.
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ' AddNew sets no column defaults in this class; values must be written afterwards through
        ' Field.
        Dim ret As Boolean = mData.AddNew()
        Return ret
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' Update goes straight to mData without calling IsValid here, so a caller that wants the
        ' error text from SAF_ERRORDESCRIPTION has to read IsValid itself.
        Dim ret As Boolean = mData.Update()
        Return ret
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' Delete is forwarded with no confirmation or check in this class.
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' off and start reach mData as given; start is Nothing when the caller omits it.
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ' FirstRec, LastRec, PrevRec and NextRec all forward to mData, so BOF, EOF, Field and
        ' IsValid see mData's current row after each move.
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
            ' Count is mData's count; this class keeps no rows of its own.
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' All three flags are passed on explicitly, so an omitted argument reaches mData as this
        ' signature's default: True, False, False.
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ' direction is 0 when omitted and is passed on as that enum value.
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ' mData decides what newFields does to its structure. Nothing in this class runs
        ' InitFields again afterwards.
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ' This is mData's own link property, not the LinkProperty of any field declared in
            ' InitFields.
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' When the caller omits them, -1 rows and includeBookmarks True are passed to mData
        ' explicitly, together with Nothing for start and fields.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' Returns mData's collection, the same one InitFields cleared and filled.
            Return mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ' Routed through the Field property so that a COM let call gets the same dotted-name and
        ' reference handling as an assignment.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reads are not split on dots: Field("DOC.DOCNO") goes to mData whole, while the
            ' setter below routes a dotted name to the child object.
            Return mData.Field(pIndex)
        End Get

        Set(ByVal value As Object)
            ' Non-string references are assigned through the property Set, so mData is given the
            ' reference itself. Strings and plain values go through let_Field. This branch is
            ' tested first, so an object value with a dotted name goes to mData whole and is never
            ' split.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' The confirm-local-change attribute is set on this object before the child is
                ' written. Nothing here clears it afterwards, and an undotted write never sets it.
                mData.let_Attributes(ISAFObjectAttributeEnum.SAF_CONFIRMLOCALCHANGE, True) 'Conferma cambiamnti
                ' For "DOC.DOCNO" i is 4, so Left$ takes 3 characters ("DOC") and Mid$ starts at 5
                ' ("DOCNO").
                Dim i As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The result is cast to ISAFObject, so the part before the dot must name an object
                ' field declared in InitFields (such as DOC or D_ACCOUNT), not a scalar column.
                Dim Child As ISAFObject = mData.Field(Left$(pIndex, i - 1))
                ' Only the first dot splits the name, so "DOC.A.B" sends "A.B" to the child, which
                ' handles that name itself. If the link field returns Nothing, this call raises a
                ' NullReferenceException.
                Child.Field(Mid$(pIndex, i + 1)) = value
            Else
                ' A plain value with an undotted name is handed to mData's let_Field, and no
                ' attribute is set on the way.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            ' Order is kept in mData only; this class never sets it itself.
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            ' Filter, like Order, is kept in mData and is never set by this class.
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            ' This setter replaces the SELECT assigned at the end of InitFields and does not touch
            ' the field list declared there.
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ' EOF is also read by IsValid to choose its last branch.
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' mData is validated first. On failure its error text is copied and False returned;
            ' otherwise the checks below run.
            Dim ret As Boolean = mData.IsValid
            If Not ret Then
                ' The error text is copied from mData so that this object's SAF_ERRORDESCRIPTION
                ' attribute returns it. It is only overwritten by the next failing check, so after
                ' a later check passes the attribute still holds the old text.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAF_ERRORDESCRIPTION)
                Return False
            End If

            ' Reached only when mData reported valid: at EOF True is returned at once, and
            ' otherwise ret, which is True here, so every path past the failure branch yields
            ' True.
            If mData.EOF Then Return True
            Return ret
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ' Routed through the Attributes property so that a let call is split between reference and
        ' value the same way as an assignment.
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' These attributes are answered here and never read from mData. Setting one of them
            ' still passes the value on to mData, but reading it back returns the local answer.
            Select Case index
                ' Reading this attribute needs a connection, since the params are created through
                ' mSAFConnect.Parent.
                Case ISAFObjectAttributeEnum.SAF_DEFAULTBROWSEPARAMS

                    ' Built anew on every read, so changes to the returned params do not carry
                    ' over to the next read. Each secondary index below names one of the columns
                    ' declared with PrimaryIndexType in InitFields. Adding or removing such a
                    ' column means changing both places.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ' Clustered and primary index are both on ID, the column declared as primary
                    ' key with SelfIndexType.
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ' Index names are "I_BPBookingRow_" plus the column name, each with its single
                    ' key column under "Field_1".
                    ParamsValue(params, "I_BPBookingRow_IDBPBOOKING",
                                "Field_1") = "IDBPBOOKING"
                    ParamsValue(params, "I_BPBookingRow_IDDOC",
                                "Field_1") = "IDDOC"
                    ParamsValue(params, "I_BPBookingRow_IDBBOOKING",
                                "Field_1") = "IDBBOOKING"
                    ParamsValue(params, "I_BPBookingRow_IDD_ACCOUNT",
                                "Field_1") = "IDD_ACCOUNT"
                    ParamsValue(params, "I_BPBookingRow_IDC_ACCOUNT",
                                "Field_1") = "IDC_ACCOUNT"
                    ParamsValue(params, "I_BPBookingRow_IDBQLIST",
                                "Field_1") = "IDBQLIST"
                    Return params
                ' Returns the text saved by the last failing IsValid, or the initial empty text if
                ' no check has failed yet.
                Case ISAFObjectAttributeEnum.SAF_ERRORDESCRIPTION
                    Return mErrorDescription
                ' SAF_MULTISELECT and SAF_AUTOADDNEW both read False here, whatever value has been
                ' set for them.
                Case ISAFObjectAttributeEnum.SAF_MULTISELECT
                    Return False
                Case ISAFObjectAttributeEnum.SAF_AUTOADDNEW
                    Return False
                Case ISAFObjectAttributeEnum.SAF_MASK
                    ' SAF_MASK always reads 85 from this object; a value set for it goes to mData
                    ' but is not read back.
                    Return 85

            End Select
            ' Every attribute index not listed above is read from mData.
            Return mData.Attributes(index)

        End Get
        Set(ByVal value As Object)
            ' Same split as the Field setter: non-string references are assigned by reference,
            ' everything else goes through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                ' Object values such as an ISAFParams take this branch, since they are references
                ' and not strings.
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If

        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on mData, not on this wrapper.
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ' Returns the latest connection assigned, which after a reassignment may differ from
            ' the one mData holds.
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' Only the first assignment creates mData and builds its fields. Later assignments
            ' replace mSAFConnect alone, so mData keeps the connection it was first given and
            ' InitFields never runs twice on one instance. The first value must not be Nothing,
            ' since it is dereferenced at once.
            mSAFConnect = value
            ' Testing mData rather than the new value is what limits the setup to the first
            ' assignment.
            If mData Is Nothing Then
                ' mData is the generic object supplied by the connection; every forwarding member
                ' above depends on it from here on.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' mData's parent is this wrapper, not mParent. Whatever mData reports as its
                ' parent is therefore this COM-visible object, and mParent is never passed down.
                mData.Parent = Me
                ' mData gets the same connection, so at this moment mSAFConnect and mData share
                ' it; a later reassignment changes only mSAFConnect.
                mData.SAFConnect = mSAFConnect
                ' mData already has its parent and connection when InitFields fills its field
                ' list.
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Held only for callers reading Parent back; mData is not told about it.
            mParent = value
        End Set
    End Property
#End Region

End Class
