' BPDaybookRow is a COM-visible row object exposed through ISAFObject, and it hands almost all of
' its work to an inner ISAFObject held in mData. Setting SAFConnect comes first: it asks the
' connection for the inner object, makes this wrapper that object's parent, and runs InitFields to
' build the column list and the BPDAYBOOKROW query. After that, most members simply forward to
' mData. Five members add their own logic: Execute creates missing params, the Field setter
' handles dotted paths into linked records, IsValid keeps the error text, and the Attributes
' getter answers the default index params and two fixed flags.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
''' <summary>
''' ClassInterface None together with ComDefaultInterface means COM clients that create this class
''' by its ProgId see only the ISAFObject members, not a generated class interface.
''' </summary>
<System.Runtime.InteropServices.ProgId("BPDaybookRow_NET.BPDaybookRow")> <System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class BPDaybookRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection given through the SAFConnect setter; it builds mData and creates fresh ISAFParams
    ''' in Execute and in the Attributes getter, so both fail before SAFConnect has been set.
    ''' </summary>
    Private mSAFConnect As ISAFConnect

    ''' <summary>
    ''' Inner object that holds the data, fields, cursor and query; it is Nothing until the first
    ''' SAFConnect assignment, and nearly every member dereferences it.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Parent given by the caller; the getter returns it, but it is never passed on, because
    ''' mData's own parent is this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last validation error text, copied from mData only when IsValid fails and returned by
    ''' Attributes(sdoaErrorDescription); nothing else in this class clears it, so it keeps the
    ''' previous failure until a new failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Because params is ByRef, a caller that passes Nothing gets the newly created params object
    ''' back in its own variable. pID is used only in that case: Execute("X", Nothing, 42) stores 42
    ''' under the path {"ID", "1"}, while a pID of 0, or a caller-supplied params, leaves no ID
    ''' entry.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If (pID <> 0) Then ParamsValue(params, {"ID", "1"}) = pID
        End If
        ' With only Case Else, every command name goes unchanged to mData; a command specific to
        ' this row type would need its own Case placed above Case Else.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select

    End Function
    ''' <summary>
    ''' Rebuilds mData's field list from scratch, because Clear drops whatever was there, and
    ''' finally sets the query. It runs only from the SAFConnect setter, once, right after mData is
    ''' created, so the order of Add calls below is the column order mData receives.
    ''' </summary>
    Private Sub InitFields()

        Dim pFields As ISAFFields = mData.Fields
        pFields.Clear()
        Dim field As ISAFField

        ' ID is the only field marked auto-increment and given the primary index; the Attributes
        ' getter names the same column for both "Primary" and "Clustered".
        field = pFields.newField()
        With field
            .Name = "ID"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfAutoIncrement) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .IndexType = IndexTypeEnum.itPrimary
        End With
        pFields.Add(field)

        ' SYS_FLAGS carries the primary-key attribute but no index and is not marked updatable.
        field = pFields.newField()
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.sdtEnumeration
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
        End With
        pFields.Add(field)

        ' SOURCEDOCNO is the only field marked visible, and the only one given a Size, here 127.
        field = pFields.newField()
        With field
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.sdtString
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.sdtfVisible) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfUpdatable) = True
        End With
        pFields.Add(field)

        ' QUANTITY and the data fields that follow it, up to AMOUNTREF, are updatable but not
        ' visible, so they can be written through Field without being displayed.
        field = pFields.newField()
        With field
            .Name = "QUANTITY"
            .FType = SAFDataType.sdtFloat
            .Attributes(ISAFFieldAttributeEnum.sdtfUpdatable) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "DOCNO"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfUpdatable) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "DEALDATE"
            .FType = SAFDataType.sdtDate
            .Attributes(ISAFFieldAttributeEnum.sdtfUpdatable) = True
        End With
        pFields.Add(field)

        ' AMOUNT, AMOUNTBASE and AMOUNTREF all use the money type; they are plain stored values,
        ' because nothing in this class computes one from another.
        field = pFields.newField()
        With field
            .Name = "AMOUNT"
            .FType = SAFDataType.sdtMoney
            .Attributes(ISAFFieldAttributeEnum.sdtfUpdatable) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "AMOUNTBASE"
            .FType = SAFDataType.sdtMoney
            .Attributes(ISAFFieldAttributeEnum.sdtfUpdatable) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "AMOUNTREF"
            .FType = SAFDataType.sdtMoney
            .Attributes(ISAFFieldAttributeEnum.sdtfUpdatable) = True
        End With
        pFields.Add(field)

        ' Four scalar fields get a secondary index: IDBPDAYBOOK, IDGDOCUMENT, IDD_ACCOUNT and
        ' IDC_ACCOUNT. The sdoaDefParams branch of the Attributes getter lists exactly these four
        ' as I_BPDaybookRow_* entries, so when you add or remove an index here, check that list as
        ' well.
        field = pFields.newField()
        With field
            .Name = "IDBPDAYBOOK"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
            .IndexType = IndexTypeEnum.itSecondary
        End With
        pFields.Add(field)

        ' From here on, each ID* field is an integer key flagged primary-key and visible in the
        ' list-of-values view. Each one also backs a record field further down, whose LinkProperty
        ' names it.
        field = pFields.newField()
        With field
            .Name = "IDSAFUSER"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGDOCUMENT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
            .IndexType = IndexTypeEnum.itSecondary
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGBREGISTER1"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGBREGISTER2"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGBREGISTER3"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGBREGISTER4"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGBREGISTER5"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDGRTAX"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDEREMPLOYEE"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        ' IDWORKER points at the same object type as IDEREMPLOYEE: the WORKER record field below
        ' links to EREMPLOYEE through this column.
        field = pFields.newField()
        With field
            .Name = "IDWORKER"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        ' The D_ and C_ fields come in pairs. Both members of a pair hold keys of the same linked
        ' object type, and each has its own record field below.
        field = pFields.newField()
        With field
            .Name = "IDD_GRCOMPANY"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_GRCOMPANY"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        ' The account pair is the only D_/C_ pair with secondary indexes.
        field = pFields.newField()
        With field
            .Name = "IDD_ACCOUNT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
            .IndexType = IndexTypeEnum.itSecondary
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_ACCOUNT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
            .IndexType = IndexTypeEnum.itSecondary
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDD_GAREGISTER1"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_GAREGISTER1"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDD_GAREGISTER2"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_GAREGISTER2"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDD_GAREGISTER3"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_GAREGISTER3"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDD_GAREGISTER4"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_GAREGISTER4"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDD_GAREGISTER5"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_GAREGISTER5"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDD_GRDEPARTMENT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_GRDEPARTMENT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDD_GRPROJECT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_GRPROJECT"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDD_DRSTORE"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        field = pFields.newField()
        With field
            .Name = "IDC_DRSTORE"
            .FType = SAFDataType.sdtInteger
            .Attributes(ISAFFieldAttributeEnum.sdtfPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.sdtfVisibleLovView) = True
        End With
        pFields.Add(field)

        ' Record fields start here; they store no column of their own and resolve a linked object
        ' instead. LinkObject names the type to load, and LinkQuery with LinkProperty ties that
        ' object's ID to the value of the scalar field named in .Value, which here is IDBPDAYBOOK.
        ' These record-field names are what the dotted Field setter splits on:
        ' Field("BPDAYBOOK.X") = v writes X on the linked BPDAYBOOK.
        field = pFields.newField()
        With field
            .Name = "BPDAYBOOK"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "BPDAYBOOK"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBPDAYBOOK"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "SAFUSER"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "SAFUSER"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GDOCUMENT"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDOCUMENT"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GRCURRENCY"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GBREGISTER1"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GBREGISTER2"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GBREGISTER3"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GBREGISTER4"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GBREGISTER5"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GRARTICLE"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "GRTAX"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "EREMPLOYEE"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With
        End With
        pFields.Add(field)
        ' The field name and LinkObject differ here. WORKER loads an EREMPLOYEE keyed by IDWORKER,
        ' so a dotted path must use "WORKER.", not "EREMPLOYEE.", to reach this second employee.
        field = pFields.newField()
        With field
            .Name = "WORKER"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        pFields.Add(field)
        ' Each D_/C_ pair uses one LinkObject for both halves; only the key column named in .Value
        ' tells the two apart.
        field = pFields.newField()
        With field
            .Name = "D_GRCOMPANY"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GRCOMPANY"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_GRCOMPANY"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GRCOMPANY"
            End With
        End With
        pFields.Add(field)
        ' The account records link to BRACCOUNT even though the fields are named D_ACCOUNT and
        ' C_ACCOUNT; keep the LinkObject and the field name separate when editing.
        field = pFields.newField()
        With field
            .Name = "D_ACCOUNT"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_ACCOUNT"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_ACCOUNT"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_ACCOUNT"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "D_GAREGISTER1"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER1"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_GAREGISTER1"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER1"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "D_GAREGISTER2"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER2"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_GAREGISTER2"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER2"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "D_GAREGISTER3"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER3"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_GAREGISTER3"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER3"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "D_GAREGISTER4"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER4"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_GAREGISTER4"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER4"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "D_GAREGISTER5"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GAREGISTER5"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_GAREGISTER5"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GAREGISTER5"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "D_GRDEPARTMENT"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GRDEPARTMENT"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_GRDEPARTMENT"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GRDEPARTMENT"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "D_GRPROJECT"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_GRPROJECT"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_GRPROJECT"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_GRPROJECT"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "D_DRSTORE"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDD_DRSTORE"
            End With
        End With
        pFields.Add(field)
        field = pFields.newField()
        With field
            .Name = "C_DRSTORE"
            .FType = SAFDataType.sdtRecord
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.sdtlObject
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDC_DRSTORE"
            End With
        End With
        pFields.Add(field)
        ' The query is set last, after every field has been added; a caller can replace it later
        ' through the Query property.
        mData.Query = "SELECT * FROM BPDAYBOOKROW"
    End Sub

    ''' <summary>
    ''' Answered here instead of by mData, so callers see this class's type name rather than the
    ''' inner object's.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            Return "BPDaybookRow"
        End Get
    End Property

    ''' <summary>
    ''' Fields and query are already in place from SAFConnect, so Init only asks mData to open;
    ''' calling it before SAFConnect fails because mData is Nothing.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' Only forwards; the Attributes getter reports sdoaNewByAddNew as False no matter what mData
    ''' does here.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Dim bRet As Boolean = mData.AddNew()
        Return bRet
    End Function

    ''' <summary>
    ''' Forwards the current row's changes to mData; IsValid is separate, and its error text is kept
    ''' only if a caller checks it.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim bRet As Boolean = mData.Update()
        Return bRet
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' The offset and the optional start go to mData unchanged; this class keeps no cursor state of
    ''' its own.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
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

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The three flags keep their defaults (member query on, not deep, not local) unless the caller
    ''' overrides them, and they pass through as given.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.sdfndFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Replaces mData's structure directly; the layout built by InitFields is not reapplied
    ''' afterwards by this class.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' A rows value of -1 is the default and goes to mData unchanged, along with start, fields and
    ''' the bookmark flag.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' let_Field goes through the Field property setter, so COM let-style calls and property
    ''' assignment share the same dotted-path and reference handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reading passes the name unchanged to mData; only the setter below splits dotted names.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' IsReference is True for strings too, so strings are excluded on purpose and take the
            ' value path. For example, Field("SOURCEDOCNO") = "A1" or Field("AMOUNT") = 12.5 reach
            ' let_Field, while Field("GDOCUMENT") = someObject is assigned as a reference.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' Only the first dot matters. "GDOCUMENT.DOCNO" has its dot at position 10, which
                ' gives "GDOCUMENT" and "DOCNO". "A.B.C" becomes "A" and "B.C", and the rest of
                ' the path is left to the linked object's own Field setter.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Both flags are set on this row, one call each, before the linked record is
                    ' touched, so a linked write never happens without them.
                    mData.let_Attributes(ISAFObjectAttributeEnum.sdoaLockRecord, True)
                    mData.let_Attributes(ISAFObjectAttributeEnum.sdoaEntered, True)
                    Dim pr As Integer = InStr(1, pIndex, ".")
                    ' The part before the dot must name a record field from InitFields; if it
                    ' holds no object, o is Nothing and the next line throws before any value is
                    ' written.
                    Dim o As ISAFObject = mData.Field(Left(pIndex, pr - 1))
                    o.Field(Mid(pIndex, pr + 1)) = value
                Else
                    ' A name without a dot is a plain column of this row and is written directly,
                    ' without setting the lock and entered flags.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    ''' <summary>
    ''' The filter is stored on mData and applies to its recordset; this class neither reads nor
    ''' changes it.
    ''' </summary>
    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the query that InitFields set; the change only shows up after mData re-runs the
    ''' query.
    ''' </summary>
    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' mData decides validity; this wrapper only keeps the failure text, so
    ''' Attributes(sdoaErrorDescription) can return it after IsValid has reported False.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            Dim bRet As Boolean = mData.IsValid
            If Not bRet Then
                ' The text is read from mData at the moment of failure; a later IsValid call that
                ' succeeds does not replace it.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.sdoaErrorDescription))
                Return False
            End If
            If mData.EOF Then Return True
            Return bRet
        End Get
    End Property

    ''' <summary>
    ''' Bookmarks belong to mData; saving one and assigning it back returns the cursor to that row.
    ''' </summary>
    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Like let_Field, this goes through the property setter so both call styles take the same
    ''' reference/value split.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Four indices are answered here, and every other index goes to mData. Note that the setter
    ''' forwards even these four, so a value set for sdoaAutoSupply reaches mData while this getter
    ''' still returns False.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Select Case index
                Case ISAFObjectAttributeEnum.sdoaDefParams
                    ' A new params object is built on every read, so changing the returned object
                    ' does not affect later reads. Each named index lists its one column as
                    ' Field_1, and these match the four itSecondary fields in InitFields.
                    params = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, {"Clustered"}) = "ID"
                    ParamsValue(params, {"Primary"}) = "ID"
                    ParamsValue(params, {"I_BPDaybookRow_IDBPDAYBOOK", "Field_1"}) = "IDBPDAYBOOK"
                    ParamsValue(params, {"I_BPDaybookRow_IDGDOCUMENT", "Field_1"}) = "IDGDOCUMENT"
                    ParamsValue(params, {"I_BPDaybookRow_IDD_ACCOUNT", "Field_1"}) = "IDD_ACCOUNT"
                    ParamsValue(params, {"I_BPDaybookRow_IDC_ACCOUNT", "Field_1"}) = "IDC_ACCOUNT"
                    Return params
                Case ISAFObjectAttributeEnum.sdoaErrorDescription
                    ' This is the text captured by IsValid, not mData's live error attribute.
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.sdoaAutoSupply
                    Return False
                Case ISAFObjectAttributeEnum.sdoaNewByAddNew
                    Return False
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' This uses the same rule as the Field setter: non-string objects are assigned by
            ' reference, and strings and value types go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on mData, so it stays with the inner object rather than with this wrapper.
    ''' </summary>
    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' The first assignment creates and configures mData. Later assignments only replace
    ''' mSAFConnect, so mData keeps the connection it was given first, while Execute and Attributes
    ''' use the newer one.
    ''' </summary>
    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The first value must not be Nothing, or this call throws and mData stays unset.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' InitFields runs last, after mData has this wrapper as its parent and has the
                ' connection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only in this class and not forwarded to mData, whose parent stays this wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property


End Class
