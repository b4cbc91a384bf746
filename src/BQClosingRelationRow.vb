' Exposes one table of rows to COM clients as an ISAFObject by wrapping an inner ISAFObject from
' the connection and forwarding nearly every call to it. Assigning SAFConnect must come first. On
' the first assignment it obtains the inner object, makes this wrapper that object's Parent, and
' builds the field layout and base query in InitFields. Until then every forwarding member would
' act on a null inner object. The wrapper adds its own behaviour in a few places: Execute fills in
' default parameters, the Field setter walks dotted names into linked objects, IsValid keeps the
' inner error text, and the Attributes getter answers four attribute kinds itself, including an
' index description that must stay in step with the IndexType values set in InitFields.
Option Compare Text
Option Explicit On 
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' The class is registered for COM with no generated class interface, so COM clients see ISAFObject
''' as the default interface. Every member below is Private, so it can be reached only through that
''' interface, whether from COM or from .NET code holding an ISAFObject reference.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("BQClosingRelationRow_NET.BQClosingRelationRow")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject))>
Public Class BQClosingRelationRow
Implements ISAFObject
    
    ''' <summary>
    ''' Connection given through the SAFConnect setter. On first assignment it supplies the inner
    ''' object. Its Parent also creates the parameter sets used by Execute and by the SAFNameObject
    ''' attribute, so both need this field set.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    
    ''' <summary>
    ''' Inner object that holds the rows, fields, cursor and query. It is created on the first
    ''' SAFConnect assignment and never replaced, so every forwarding member depends on that
    ''' assignment having happened.
    ''' </summary>
    Private mData As ISAFObject
    
    ''' <summary>
    ''' Parent reported through the Parent property. It is kept here, apart from the inner object's
    ''' Parent, which the SAFConnect setter makes this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    
    ''' <summary>
    ''' Last validation error text, copied from the inner object by IsValid and returned for
    ''' SAFErrorInfo. It starts empty and changes only when a later check fails; a successful check
    ''' leaves it as it was.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region "Metodi"
    ''' <summary>
    ''' Runs a named command on the inner object. When the caller passes no parameters, a new set is
    ''' built from the connection and, because params is ByRef, handed back to the caller. A nonzero
    ''' pID is stored under the path ID/1 in that new set. Example: Execute("X", Nothing, 42)
    ''' creates a set, stores 42 under ID/1 and forwards both. When the caller supplies params, pID
    ''' is ignored; a zero pID leaves the new set without an ID entry.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Execute
        If (params Is Nothing) Then
            params = mSAFConnect.Parent.newISAFParams()
            If (pID <> 0) Then
                set_ParamsValue(params, New String() {"ID", "1"}, pID)
            End If
        End If
        ' Error trapping starts only here. A failure while building the default parameters still
        ' raises. Any error from the inner Execute is dropped, and the function then returns
        ' Nothing, the default of its Object result.
        On Error Resume Next
        Execute = mData.Execute(name, params)
        ' Resets Err so that this call leaves no trapped error number behind in it.
        Err.Clear()
    End Function

    ''' <summary>
    ''' Builds the field layout from scratch. It adds the stored columns first, then one
    ''' linked-object field per key column, and finally sets the base query. It is called once, from
    ''' the SAFConnect setter, right after the inner object is created. Each linked field names its
    ''' key column by string, so renaming a key column means changing the matching LinkProperty
    ''' value too. The columns given IndexType 1 must also match the index list in the SAFNameObject
    ''' attribute.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields()
          dim wField AS ISAFField
          '----------------------------------------------------------------
            .Clear()
            ' ID is the only field with the KO attribute and the only one with IndexType 2. It is
            ' also the column given for both the Clustered and the Primary entries in the
            ' SAFNameObject index description.
            wField = .newField()
            With wField
                .Name() = "ID"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldKOAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .IndexType = 2
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                ' A required one-byte column that, unlike the key columns below, is not marked
                ' read-only.
                .Name() = "SYS_FLAGS"
                .FType = SAFDataType.SAFByte
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                ' One-character text column. TYPE and FORMULA are the only fields flagged
                ' NotAllowed.
                .Name() = "TYPE"
                .FType = SAFDataType.SAFString
                .Size = 1
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldNotAllowedAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                ' Text column of up to 127 characters. Besides being required, it is the only
                ' field with the HardValidation attribute.
                .Name() = "SAFINDEX"
                .FType = SAFDataType.SAFString
                .Size = 127
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldHardValidationAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "FORMULA"
                ' Uses the big-string type and so sets no Size, unlike the two sized text columns
                ' above.
                .FType = SAFDataType.SAFBigString
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldNotAllowedAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                ' First of the key columns. From here through IDBQLIST, every column is a
                ' required, read-only long, and a linked-object field further down refers to it by
                ' name.
                .Name() = "IDBQCLOSINGRELATION"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
                ' IndexType 1 is set on eight key columns: this one, IDGRARTICLE, IDGRCOMPANY,
                ' IDBRACCOUNT, IDPRODUCTIONPERIOD, IDBRPERIOD, IDPRODUCTIONLIST and IDBQLIST.
                ' These are exactly the columns named in the SAFNameObject index list, so adding
                ' or removing one here needs the same change there.
                .IndexType = 1
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                ' The five GAREGISTER and five GBREGISTER key columns share one pattern and carry
                ' no IndexType, so none of them appears in the index description.
                .Name() = "IDGAREGISTER1"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGAREGISTER2"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGAREGISTER3"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGAREGISTER4"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGAREGISTER5"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGBREGISTER1"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGBREGISTER2"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGBREGISTER3"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGBREGISTER4"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGBREGISTER5"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                ' Like IDGRPROJECT, IDGRDEPARTMENT, IDDRSTORE and IDGRTAX, this key column has no
                ' IndexType and no index entry.
                .Name() = "IDEREMPLOYEE"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGRARTICLE"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
                .IndexType = 1
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGRCOMPANY"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
                .IndexType = 1
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDBRACCOUNT"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
                .IndexType = 1
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGRPROJECT"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGRDEPARTMENT"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDDRSTORE"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDGRTAX"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                ' IDPRODUCTIONPERIOD and IDBRPERIOD are separate key columns. Both are tied to
                ' BRPERIOD objects, through the linked fields PRODUCTIONPERIOD and BRPERIOD below.
                .Name() = "IDPRODUCTIONPERIOD"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
                .IndexType = 1
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDBRPERIOD"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
                .IndexType = 1
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                ' Likewise, IDPRODUCTIONLIST and IDBQLIST both tie into BQLIST objects, through
                ' the linked fields PRODUCTIONLIST and BQLIST.
                .Name() = "IDPRODUCTIONLIST"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
                .IndexType = 1
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "IDBQLIST"
                .FType = SAFDataType.SAFLong
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldRequiredAttribute, True)
                .set_Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnlyAttribute, True)
                .IndexType = 1
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            ' Linked fields start here, one per key column above. Each pairs a LinkObject type
            ' with the query ID=<?> and a LinkProperty whose Name is ID and whose Value is the
            ' name of its key column. The link therefore depends on that column name as a plain
            ' string, and every link is marked read-only.
            With wField
                .Name() = "BQCLOSINGRELATION"
                .FType = SAFDataType.SAFLinkedObject
                ' LinkObject matches the field name for every linked field except PRODUCTIONPERIOD
                ' and PRODUCTIONLIST.
                .LinkObject = "BQCLOSINGRELATION"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                ' This string must equal the Name given to the key column earlier. A mismatch is
                ' not caught when the code compiles.
                .Value = "IDBQCLOSINGRELATION"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GAREGISTER1"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGAREGISTER1"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GAREGISTER2"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGAREGISTER2"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GAREGISTER3"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGAREGISTER3"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GAREGISTER4"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGAREGISTER4"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GAREGISTER5"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGAREGISTER5"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GBREGISTER1"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGBREGISTER1"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GBREGISTER2"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGBREGISTER2"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GBREGISTER3"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGBREGISTER3"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GBREGISTER4"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGBREGISTER4"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GBREGISTER5"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGBREGISTER5"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "EREMPLOYEE"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GRARTICLE"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGRARTICLE"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GRCOMPANY"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGRCOMPANY"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "BRACCOUNT"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDBRACCOUNT"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GRPROJECT"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGRPROJECT"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GRDEPARTMENT"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "DRSTORE"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDDRSTORE"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "GRTAX"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDGRTAX"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "PRODUCTIONPERIOD"
                .FType = SAFDataType.SAFLinkedObject
                ' Points at BRPERIOD even though the field is PRODUCTIONPERIOD, so this field and
                ' BRPERIOD load the same object type through different key columns.
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDPRODUCTIONPERIOD"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "BRPERIOD"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "BRPERIOD"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDBRPERIOD"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "PRODUCTIONLIST"
                .FType = SAFDataType.SAFLinkedObject
                ' Points at BQLIST, so PRODUCTIONLIST and BQLIST load the same object type through
                ' IDPRODUCTIONLIST and IDBQLIST respectively.
                .LinkObject = "BQLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDPRODUCTIONLIST"
                End With
            End With
            Call .Add(wField)
            '----------------------------------------------------------------
            wField = .newField()
            With wField
                .Name() = "BQLIST"
                .FType = SAFDataType.SAFLinkedObject
                .LinkObject = "BQLIST"
                .LinkAttributes = LinkAttributeEnum.SAFLinkReadOnly
                .LinkQuery = "ID=<?>"
                With .LinkProperty()
                .Name = "ID"
                .Value = "IDBQLIST"
                End With
            End With
            Call .Add(wField)

            ' The query is assigned only after all fields are in place. It reads every column of
            ' the BQCLOSINGRELATIONROW table, and the Query, Filter and Order properties below
            ' later read and change it on the inner object.
            mData.Query() = "SELECT * FROM BQCLOSINGRELATIONROW"
        End With
    End Sub


    ''' <summary>
    ''' Fixed type name, the same as the class name used in the ProgId.
    ''' </summary>
    Private ReadOnly Property SAFType As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFType
        Get
            Return "BQClosingRelationRow"
        End Get
    End Property

    ''' <summary>
    ''' Init and most members that follow pass their arguments and results straight through to the
    ''' inner object, so cursor position, edits and filtering all live there.
    ''' </summary>
    Private Function Init() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Init
        Init = mData.Init()
    End Function

    ''' <summary>
    ''' The inner AddNew result and any exception it raises reach the caller unchanged.
    ''' </summary>
    Private Function AddNew() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.AddNew
        Try
            Return mData.AddNew()
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The inner Update result and any exception it raises reach the caller unchanged.
    ''' </summary>
    Private Function Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        Try
            Return mData.Update()
        Finally
        End Try
    End Function

    Private Function CancelUpdate() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' The offset and optional start bookmark go unchanged to the inner cursor; a start of Nothing
    ''' is passed on as is.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    ''' <summary>
    ''' Implements ISAFObject.Count under a different private name, returning the inner object's
    ''' Count.
    ''' </summary>
    Private ReadOnly Property RecCount() As Integer Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    ''' <summary>
    ''' All three flags are passed explicitly to the inner Requery, so the inner object sees
    ''' whatever values arrive here.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindFirst) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Replaces the inner field layout with newFields. InitFields is not run again, so the layout
    ''' it built no longer applies afterwards.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Arguments, including the default of -1 rows and a start of Nothing, go to the inner GetRows
    ''' unchanged.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns what the inner Fields property returns, the same property that InitFields filled.
    ''' </summary>
    Private ReadOnly Property Fields() As ISAFFields Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field setter, so the reference and dotted-name handling there also
    ''' applies to let-style assignments.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Field
        MyField(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Reading passes the name straight to the inner object. Writing takes one of three paths
    ''' depending on the value and the name.
    ''' </summary>
    Private Property MyField(ByVal pIndex As String) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Field
        Get
            MyField = mData.Field(pIndex)
        End Get
        Set(value As Object)
             ' An object reference other than a string is assigned with property-set semantics,
             ' and its name is passed through unchanged. A dotted name is therefore never split
             ' when the value is an object.
             If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dot marks a path into a linked field. The part before the first dot names a
                ' field of this object that holds an ISAFObject, and the rest is assigned on that
                ' object. Example: in "BQLIST.X" the dot is at position 7, so Left$ takes "BQLIST"
                ' and Mid$ from 8 gives "X". With "A.B.C" only the first dot splits, and "B.C"
                ' goes to the object in field A.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' Turns on SAFExplicitAttributes on the inner object before the nested write.
                    ' Nothing in this class turns it off again.
                    mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFExplicitAttributes) = True
                    Dim wMyPoint As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' A named field that holds no ISAFObject ends in an exception: from the cast
                    ' for another type, or from the member call when the field holds Nothing.
                    With CType(mData.Field(Left$(pIndex, wMyPoint - 1)), ISAFObject)
                        .Field(Mid$(pIndex, wMyPoint + 1)) = value
                    End With
                Else
                    ' Plain values whose name has no dot go through the inner let_Field.
                    Call mData.let_Field(pIndex, value)
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Order, Filter and Query are kept only on the inner object. Query starts as the SELECT set in
    ''' InitFields.
    ''' </summary>
    Private Property Order() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order()
        End Get
        Set(value As String)
            mData.Order() = value
        End Set
    End Property

    Private Property Filter() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter()
        End Get
        Set(value As String)
            mData.Filter() = value
        End Set
    End Property

    Private Property Query() As String Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query()
        End Get
        Set(value As String)
            mData.Query() = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF()
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF()
        End Get
    End Property

    ''' <summary>
    ''' Asks the inner object first. On failure, its SAFErrorInfo text is copied into
    ''' mErrorDescription, where the Attributes getter returns it. On success the result is True
    ''' whether or not the cursor is at EOF, since both branches return True.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim wResult As Boolean
            wResult = mData.IsValid()

            If wResult = False Then
                ' Reads from the inner object directly rather than through MyAttributes, whose
                ' SAFErrorInfo case returns only the cached copy.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorInfo)
                IsValid = False
            Else
                If Me.EOF Then
                    IsValid = True
                    Exit Property
                End If
                IsValid = wResult
            End If
        End Get
    End Property

    ''' <summary>
    ''' Bookmark get and set go straight to the inner cursor.
    ''' </summary>
    Private Property Bookmark() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Routes through the Attributes setter, so let-style writes follow the same reference test as
    ''' property-set writes.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.let_Attributes
        MyAttributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Four attribute kinds are answered here; all other reads, and every write, go to the inner
    ''' object. Writing SAFNameObject, SAFErrorInfo, SAFIdentityAttribute or
    ''' SAFMandatoryParentAttributes therefore does not change what this getter later returns for
    ''' them.
    ''' </summary>
    Private Property MyAttributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAFNameObject
                    ' Builds a fresh parameter set on every read. Clustered and Primary both hold
                    ' ID, and each I_BQClosingRelationRow_ entry holds its column under the
                    ' sub-key Field_1; for example, the path
                    ' I_BQClosingRelationRow_IDBQLIST/Field_1 holds IDBQLIST. Some index names are
                    ' shorter than their column, such as _IDBQCLOSINGREL for IDBQCLOSINGRELATION,
                    ' so the value, not the key, gives the column.
                    Dim wParams As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ' New String(0) is a one-element array, so Clustered and Primary are
                    ' single-level keys, while the index entries below use two-level paths.
                    set_ParamsValue(wParams, New String(0) {"Clustered"}, "ID")
                    set_ParamsValue(wParams, New String(0) {"Primary"}, "ID")

                    set_ParamsValue(wParams, New String() {"I_BQClosingRelationRow_IDBQCLOSINGREL", "Field_1"}, "IDBQCLOSINGRELATION")
                    set_ParamsValue(wParams, New String() {"I_BQClosingRelationRow_IDGRARTICLE", "Field_1"}, "IDGRARTICLE")
                    set_ParamsValue(wParams, New String() {"I_BQClosingRelationRow_IDGRCOMPANY", "Field_1"}, "IDGRCOMPANY")
                    set_ParamsValue(wParams, New String() {"I_BQClosingRelationRow_IDBRACCOUNT", "Field_1"}, "IDBRACCOUNT")
                    set_ParamsValue(wParams, New String() {"I_BQClosingRelationRow_IDPRODUCTIONPE", "Field_1"}, "IDPRODUCTIONPERIOD")
                    set_ParamsValue(wParams, New String() {"I_BQClosingRelationRow_IDBRPERIOD", "Field_1"}, "IDBRPERIOD")
                    set_ParamsValue(wParams, New String() {"I_BQClosingRelationRow_IDPRODUCTIONLI", "Field_1"}, "IDPRODUCTIONLIST")
                    set_ParamsValue(wParams, New String() {"I_BQClosingRelationRow_IDBQLIST", "Field_1"}, "IDBQLIST")
                    Return wParams
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorInfo
                    ' Returns the copy kept by IsValid, which stays empty until a check has
                    ' failed.
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFIdentityAttribute
                    ' Reported as False regardless of any value the inner object holds for it.
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFMandatoryParentAttributes
                    ' Also fixed at False, independent of the inner object.
                    Return False
            End Select
            ' Every other attribute kind is read from the inner object.
            Return mData.Attributes(index)
        End Get
        Set(value As Object)
            ' Same split as the Field setter: object references other than strings are assigned
            ' with property-set semantics, and other values go through the inner let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                Call mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object, not on this wrapper.
    ''' </summary>
    Private Property Tag() As Object Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag()
        End Get
        Set(value As Object)
            mData.Tag() = value
        End Set
    End Property


    Private Property SAFConnect() As ISAFConnect Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ' Returns Nothing until the first assignment.
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            mSAFConnect = value
            ' Only the first assignment creates and sets up the inner object. A later assignment
            ' replaces mSAFConnect, which Execute and the SAFNameObject attribute use, while the
            ' inner object keeps the connection it was given first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object's Parent is this wrapper, which differs from the Parent this
                ' wrapper reports from mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs only after the inner object has its Parent and connection, and
                ' only on this first assignment, so the fields are defined once per instance.
                Me.InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored here only; assigning it leaves the inner object's Parent pointing at this wrapper.
    ''' </summary>
    Private Property MyParent() As ISAFObject Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property

#End Region

End Class
