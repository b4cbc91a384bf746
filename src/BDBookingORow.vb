' Presents one row table as a COM object by wrapping an inner ISAFObject that the connection
' supplies. The field list, links and query are declared here, and almost all data work is handed
' to that inner object. Setting SAFConnect must come first: it creates the inner object, makes
' this instance its parent and builds the fields, and every other member dereferences that object.
' Init, AddNew, Update, Execute, Field, IsValid and Attributes add their own behaviour: a default
' sort order, running sort numbers, rounding of AMOUNT, a MoveRow command, dotted field paths,
' stored validation text and fixed attribute answers. The rest pass straight through. Option
' Compare Text makes the string comparisons in this file ignore case unless a call asks for binary
' comparison.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None and ComDefaultInterface, COM clients reach this object only through
''' ISAFObject, and the ProgId is the name they create it by. The ISAFObject members are Private, so
''' .NET callers must also go through the interface; MoveRow is the only public member.
''' </summary>
<ProgId("BDBookingORow_NET.BDBookingORow")>
<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
Public Class BDBookingORow 
Implements ISAFObject

    ''' <summary>
    ''' The connection given through SAFConnect; it supplies the inner object and every ISAFParams
    ''' created in Execute and Attributes, so those calls fail until it is set.
    ''' </summary>
    Private mSAFConnect as ISAFConnect
    ''' <summary>
    ''' The inner object that does the real data work; it stays Nothing until SAFConnect is first
    ''' set, and after that it is never replaced.
    ''' </summary>
    Private mData as ISAFObject 
	''' <summary>
	''' Only stored and returned by the Parent property; it is not passed to the inner object, whose
	''' parent is this instance itself.
	''' </summary>
	Private mParent as ISAFObject

	''' <summary>
	''' Written only when IsValid finds the inner object invalid, and read back by the
	''' ValidationResults attribute; it starts empty and is not cleared by a later successful
	''' validation, so it keeps the last failure text.
	''' </summary>
	Private mErrorDescription As String = ""

    ''' <summary>
    ''' Prepares the inner object for reading and leaves its cursor on the first record in the
    ''' chosen order.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ' Only an empty Order is replaced, so an order set by the caller before Init is kept; the
        ' default sorts by SortNo and then ID, which is what AddNew relies on to find the highest
        ' sort number.
        If mData.Order = "" Then
            mData.Order = "SortNo, ID"
        End If
        ' The result reported is that of the inner Init alone; the LastRec and FirstRec calls that
        ' follow run even if Init returned False, and their own results are discarded.
        ISAFObject_Init = mData.Init()
        mData.LastRec()
        mData.FirstRec()
    End Function

    ''' <summary>
    ''' Appends a row whose SortNo is one more than that of the current last record, so new rows
    ''' sort after the existing ones.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        With mData
            ' With the default order "SortNo, ID", the last record holds the largest SortNo; for
            ' rows numbered 1, 2 and 7 the new row gets 8. If Order was changed to something else,
            ' the last record need not hold the largest number, and a number can repeat.
            .LastRec()
            ' The number must be read before AddNew, because AddNew moves the cursor to the new
            ' blank record and this field would then be read from it.
            Dim SortNo As Integer = CInt(.Field("SortNo")) + 1
            ISAFObject_AddNew = .AddNew()
            ' Written to the new record after AddNew; the assignment runs whatever AddNew
            ' returned, and the value is only kept once the row is saved through Update.
            .Field("SortNo") = SortNo
        End With
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

        ' AMOUNT is rounded to two decimal places before the save, so 10.456 is stored as 10.46;
        ' AMOUNTBASE and AMOUNTREF go to the inner Update unrounded.
        mData.Field("Amount") = SAFServFunctions.Round(mData.Field("Amount"), 2)
        ISAFObject_Update = mData.Update()
    End Function
    ''' <summary>
    ''' Reached from Execute with the name "MoveRow" and from the MoveFirst and MoveLast attributes.
    ''' Those attribute reads put the inner object under "OB" and the attribute value under
    ''' "Direction"; which keys other callers must supply is decided by MoveRecord.
    ''' </summary>
    Public Function MoveRow(ByRef pParams As Mellaria.SAF.SAFParamsTypeLib.ISAFParams) As Object
        MoveRow = SAFServFunctions.MoveRecord(pParams)
    End Function

    ''' <summary>
    ''' Runs a named command: "MoveRow" is handled here, and every other name is forwarded to the
    ''' inner object with the same parameter set.
    ''' </summary>
    Private Function ISAFObject_Execute(name As String,
                                        Optional ByRef params As ISAFParams = Nothing,
                                        Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' Params is ByRef, so a parameter set created here is handed back to the caller after the
        ' call.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is only looked at when no parameters were given, and 0 means no ID is stored;
            ' for example, pID 15 with params Nothing yields a new set whose "ID" entry under "1"
            ' is 15.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        ' Because of Option Compare Text, "moverow" or "MOVEROW" also selects the MoveRow branch.
        Select Case name
            Case "MoveRow"
                ISAFObject_Execute = MoveRow(params)
            Case Else
                ' pID is not passed on separately; it reaches the inner object only through the
                ' params entry set above.
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the inner object's field list from scratch and is called once, from the SAFConnect
    ''' setter. It first adds the stored columns and ID columns, then the object fields that link
    ''' through them, and sets the query last. Each link field's LinkProperty.Value names one of the
    ''' integer fields added earlier in this method, so renaming either side requires renaming the
    ''' other.
    ''' </summary>
    Private Sub InitFields()
        Dim vField As ISAFField
        With mData.Fields
            .Clear()
            'ID
            vField = .newField()
            ' the key field used for updating the table
            With vField
                ' Read-only and private, with the server-only index type; Attributes names this
                ' same field as "Primary".
                .Name = "ID"
                ' type of the field
                .FType = SAFDataType.SAFInteger

                ' the data in this field cannot be changed
                .Attributes(ISAFFieldAttributeEnum.SAFFieldReadOnly) = True
                ' the field is linked to the primary key in the database
                ' the physical ID field cannot be read or changed via SAF
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .IndexType = IndexTypeEnum.SAFIndexOnlyForServer_1
            End With
            'after the field has been initialized, add it to the object
            .Add(vField)
            'SYS_FLAGS
            vField = .newField()
            With vField
                ' Private but neither updatable nor mandatory, unlike the ID columns further down.
                .Name = "SYS_FLAGS"
                ' type of the field
                .FType = SAFDataType.SAFShort

                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
            End With
            'after the field has been initialized, add it to the object
            .Add(vField)
            'SORTNO
            vField = .newField() 
            With vField
                ' Filled automatically by AddNew and used by Init's default order, yet still
                ' updatable, so callers can renumber rows.
                .Name = "SORTNO"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True 
            End With 
            .Add(vField) 
            'QUANTITY
            vField = .newField() 
            With vField
                .Name = "QUANTITY"
                ' Typed SAFCurrency, while the three amount fields below are typed SAFMoney.
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True 
            End With 
            .Add(vField) 
            'EXPLANATION
            vField = .newField() 
            With vField
                .Name = "EXPLANATION"
                .FType = SAFDataType.SAFString
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True 
            End With 
            .Add(vField) 
            'AMOUNT
            vField = .newField() 
            With vField
                ' The only amount field that Update rounds before saving.
                .Name = "AMOUNT"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True 
            End With 
            .Add(vField) 
            'AMOUNTBASE
            vField = .newField() 
            With vField
                .Name = "AMOUNTBASE"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True 
            End With 
            .Add(vField) 
            'AMOUNTREF
            vField = .newField() 
            With vField
                .Name = "AMOUNTREF"
                .FType = SAFDataType.SAFMoney
                .Attributes(ISAFFieldAttributeEnum.SAFFieldUpdatable) = True 
            End With 
            .Add(vField) 
            'IDBDBOOKINGO
            vField = .newField()
            With vField
                ' Private and mandatory; it is the key that the BDBOOKINGO link field uses, and it
                ' is named "Clustered" in the Value attribute.
                .Name = "IDBDBOOKINGO"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDD_GAREGISTER1
            vField = .newField()
            With vField
                ' This and each ID field after it is private and mandatory but not flagged
                ' updatable; each one backs an object field of matching name further down.
                .Name = "IDD_GAREGISTER1"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDC_GAREGISTER1
            vField = .newField()
            With vField
                .Name = "IDC_GAREGISTER1"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDD_GAREGISTER2
            vField = .newField()
            With vField
                .Name = "IDD_GAREGISTER2"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDC_GAREGISTER2
            vField = .newField()
            With vField
                .Name = "IDC_GAREGISTER2"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDD_GAREGISTER3
            vField = .newField()
            With vField
                .Name = "IDD_GAREGISTER3"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDC_GAREGISTER3
            vField = .newField()
            With vField
                .Name = "IDC_GAREGISTER3"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDD_GAREGISTER4
            vField = .newField()
            With vField
                .Name = "IDD_GAREGISTER4"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDC_GAREGISTER4
            vField = .newField()
            With vField
                .Name = "IDC_GAREGISTER4"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDD_GAREGISTER5
            vField = .newField()
            With vField
                .Name = "IDD_GAREGISTER5"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDGBREGISTER1
            vField = .newField()
            With vField
                .Name = "IDGBREGISTER1"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDC_GAREGISTER5
            vField = .newField()
            With vField
                .Name = "IDC_GAREGISTER5"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDGBREGISTER2
            vField = .newField()
            With vField
                .Name = "IDGBREGISTER2"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDGBREGISTER3
            vField = .newField()
            With vField
                .Name = "IDGBREGISTER3"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDGBREGISTER4
            vField = .newField()
            With vField
                .Name = "IDGBREGISTER4"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDGBREGISTER5
            vField = .newField()
            With vField
                .Name = "IDGBREGISTER5"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDWORKER
            vField = .newField()
            With vField
                .Name = "IDWORKER"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDGRARTICLE
            vField = .newField()
            With vField
                ' IDGRARTICLE and the company and account fields after it are the only ones given
                ' SAFIndexObligatory_2. The same five are listed as named indexes in the Value
                ' attribute, so a change to one list needs the same change to the other.
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
                .indexType = IndexTypeEnum.SAFIndexObligatory_2
            End With
            .Add(vField)
            'IDD_GRCOMPANY
            vField = .newField()
            With vField
                .Name = "IDD_GRCOMPANY"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
                .indexType = IndexTypeEnum.SAFIndexObligatory_2
            End With
            .Add(vField)
            'IDC_GRCOMPANY
            vField = .newField()
            With vField
                .Name = "IDC_GRCOMPANY"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
                .indexType = IndexTypeEnum.SAFIndexObligatory_2
            End With
            .Add(vField)
            'IDD_ACCOUNT
            vField = .newField()
            With vField
                .Name = "IDD_ACCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
                .indexType = IndexTypeEnum.SAFIndexObligatory_2
            End With
            .Add(vField)
            'IDC_ACCOUNT
            vField = .newField()
            With vField
                .Name = "IDC_ACCOUNT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
                .indexType = IndexTypeEnum.SAFIndexObligatory_2
            End With
            .Add(vField)
            'IDD_GRPROJECT
            vField = .newField()
            With vField
                .Name = "IDD_GRPROJECT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDC_GRPROJECT
            vField = .newField()
            With vField
                .Name = "IDC_GRPROJECT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDD_GRDEPARTMENT
            vField = .newField()
            With vField
                .Name = "IDD_GRDEPARTMENT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDC_GRDEPARTMENT
            vField = .newField()
            With vField
                .Name = "IDC_GRDEPARTMENT"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDD_DRSTORE
            vField = .newField()
            With vField
                .Name = "IDD_DRSTORE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDC_DRSTORE
            vField = .newField()
            With vField
                .Name = "IDC_DRSTORE"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'IDGRTAX
            vField = .newField()
            With vField
                .Name = "IDGRTAX"
                .FType = SAFDataType.SAFInteger
                .Attributes(ISAFFieldAttributeEnum.SAFFieldPrivate) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldMandatory) = True
            End With
            .Add(vField)
            'BDBOOKINGO
            vField = .newField()
            With vField
                ' Unlike the other links, this one queries IDREF=<?> and pairs the name IDREF with
                ' the local field IDBDBOOKINGO; every other link pairs ID with its own ID field.
                .Name = "BDBOOKINGO"
                .FType = SAFDataType.SAFObject
                .LinkObject = "BDBOOKINGO"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "IDREF=<?>"
                With .LinkProperty
                    .Name = "IDREF"
                    .Value = "IDBDBOOKINGO"
                End With
            End With
            .Add(vField)
            'D_GAREGISTER1
            vField = .newField()
            With vField
                ' D_GAREGISTER1 and C_GAREGISTER1 both link to GAREGISTER1 and differ only in the
                ' local ID field they read; the same holds for each D_/C_ pair below.
                .Name = "D_GAREGISTER1"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER1"
                End With
            End With
            .Add(vField)
            'C_GAREGISTER1
            vField = .newField()
            With vField
                .Name = "C_GAREGISTER1"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER1"
                End With
            End With
            .Add(vField)
            'D_GAREGISTER2
            vField = .newField()
            With vField
                .Name = "D_GAREGISTER2"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER2"
                End With
            End With
            .Add(vField)
            'C_GAREGISTER2
            vField = .newField()
            With vField
                .Name = "C_GAREGISTER2"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER2"
                End With
            End With
            .Add(vField)
            'D_GAREGISTER3
            vField = .newField()
            With vField
                .Name = "D_GAREGISTER3"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER3"
                End With
            End With
            .Add(vField)
            'C_GAREGISTER3
            vField = .newField()
            With vField
                .Name = "C_GAREGISTER3"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER3"
                End With
            End With
            .Add(vField)
            'D_GAREGISTER4
            vField = .newField()
            With vField
                .Name = "D_GAREGISTER4"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER4"
                End With
            End With
            .Add(vField)
            'C_GAREGISTER4
            vField = .newField()
            With vField
                .Name = "C_GAREGISTER4"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER4"
                End With
            End With
            .Add(vField)
            'D_GAREGISTER5
            vField = .newField()
            With vField
                .Name = "D_GAREGISTER5"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GAREGISTER5"
                End With
            End With
            .Add(vField)
            'GBREGISTER1
            vField = .newField()
            With vField
                ' Each GBREGISTER field links to the object of the same name through its matching
                ' IDGBREGISTER field.
                .Name = "GBREGISTER1"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GBREGISTER1"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER1"
                End With
            End With
            .Add(vField)
            'C_GAREGISTER5
            vField = .newField()
            With vField
                .Name = "C_GAREGISTER5"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GAREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GAREGISTER5"
                End With
            End With
            .Add(vField)
            'GBREGISTER2
            vField = .newField()
            With vField
                .Name = "GBREGISTER2"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GBREGISTER2"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER2"
                End With
            End With
            .Add(vField)
            'GBREGISTER3
            vField = .newField()
            With vField
                .Name = "GBREGISTER3"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GBREGISTER3"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER3"
                End With
            End With
            .Add(vField)
            'GBREGISTER4
            vField = .newField()
            With vField
                .Name = "GBREGISTER4"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GBREGISTER4"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER4"
                End With
            End With
            .Add(vField)
            'GBREGISTER5
            vField = .newField()
            With vField
                .Name = "GBREGISTER5"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GBREGISTER5"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGBREGISTER5"
                End With
            End With
            .Add(vField)
            'WORKER
            vField = .newField()
            With vField
                ' The field name differs from its linked object: WORKER opens EREMPLOYEE through
                ' IDWORKER.
                .Name = "WORKER"
                .FType = SAFDataType.SAFObject
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(vField)
            'GRARTICLE
            vField = .newField()
            With vField
                .Name = "GRARTICLE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRARTICLE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRARTICLE"
                End With
            End With
            .Add(vField)
            'D_GRCOMPANY
            vField = .newField()
            With vField
                .Name = "D_GRCOMPANY"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GRCOMPANY"
                End With
            End With
            .Add(vField)
            'C_GRCOMPANY
            vField = .newField()
            With vField
                .Name = "C_GRCOMPANY"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GRCOMPANY"
                End With
            End With
            .Add(vField)
            'D_ACCOUNT
            vField = .newField()
            With vField
                ' D_ACCOUNT and C_ACCOUNT both open BRACCOUNT, through IDD_ACCOUNT and IDC_ACCOUNT
                ' respectively.
                .Name = "D_ACCOUNT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_ACCOUNT"
                End With
            End With
            .Add(vField)
            'C_ACCOUNT
            vField = .newField()
            With vField
                .Name = "C_ACCOUNT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_ACCOUNT"
                End With
            End With
            .Add(vField)
            'D_GRPROJECT
            vField = .newField()
            With vField
                .Name = "D_GRPROJECT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GRPROJECT"
                End With
            End With
            .Add(vField)
            'C_GRPROJECT
            vField = .newField()
            With vField
                .Name = "C_GRPROJECT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRPROJECT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GRPROJECT"
                End With
            End With
            .Add(vField)
            'D_GRDEPARTMENT
            vField = .newField()
            With vField
                .Name = "D_GRDEPARTMENT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_GRDEPARTMENT"
                End With
            End With
            .Add(vField)
            'C_GRDEPARTMENT
            vField = .newField()
            With vField
                .Name = "C_GRDEPARTMENT"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_GRDEPARTMENT"
                End With
            End With
            .Add(vField)
            'D_DRSTORE
            vField = .newField()
            With vField
                .Name = "D_DRSTORE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDD_DRSTORE"
                End With
            End With
            .Add(vField)
            'C_DRSTORE
            vField = .newField()
            With vField
                .Name = "C_DRSTORE"
                .FType = SAFDataType.SAFObject
                .LinkObject = "DRSTORE"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDC_DRSTORE"
                End With
            End With
            .Add(vField)
            'GRTAX
            vField = .newField()
            With vField
                .Name = "GRTAX"
                .FType = SAFDataType.SAFObject
                .LinkObject = "GRTAX"
                .LinkAttributes = LinkAttributeEnum.SAFLinkDestinationFields
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTAX"
                End With
            End With
            .Add(vField)
            ' Set after the fields exist and written on the inner object directly; it selects
            ' every column of the table, and the inner object applies Order and Filter on top of
            ' it.
            mData.Query = "SELECT * FROM BDBOOKINGOROW"
        End With
    End Sub

#Region "thisMStdBaseClass_Interface"

    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            ' A fixed type name, independent of the table or query.
            ISAFObject_SAFType = "BDBookingORow"
        End Get
    End Property

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ' This and the navigation, count, requery, find and structure members below forward to the
        ' inner object unchanged and add no logic of their own.
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' The offset and the optional start position are passed on as given, with Nothing when no
        ' start is supplied.
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ' The defaults (member query on, not deep, not local) are this interface's defaults and
        ' reach the inner object explicitly.
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        ' The direction default of 0 is passed on unchanged.
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The default rows value of -1 reaches the inner object unchanged; CInt has no effect
        ' because rows is already an Integer.
        ISAFObject_GetRows = mData.GetRows(CInt(rows), start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            ' Returns the inner collection itself, the one InitFields builds, so changes made
            ' through it act on the inner object directly.
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Sub ISAFObject_let_Field(pIndex As String, pValue As Object) Implements ISAFObject.let_Field
        ' Routes through the Field setter, so let_Field and property assignment follow the same
        ' dispatch.
        ISAFObject_Field(pIndex) = pValue
    End Sub

    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reading does not split dotted names; the whole index, dots included, is handed to
            ' the inner object.
            ISAFObject_Field = mData.Field(pIndex)
        End Get

        Set(value As Object)
            ' Object references other than strings are stored through the inner Field property,
            ' while strings and other values go through let_Field or the dotted path.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' The comparison is explicitly binary, and only the first dot splits the name; for
                ' "WORKER.ID" the dot is at position 7, the part before it is "WORKER" and the
                ' part after it is "ID".
                Dim dotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                If dotPos > 0 Then
                    ' ChangeLink is switched on for the inner object before the write goes through
                    ' the linked object, and it is not switched off again afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeChangeLink, True)
                    ' The part before the dot must name an object field such as WORKER, whose
                    ' value is the linked object; the rest of the name, including any further
                    ' dots, goes to that object's own Field setter.
                    Dim fPart As ISAFObject = mData.Field(Left(pIndex, dotPos - 1))
                    fPart.Field(Mid(pIndex, dotPos + 1)) = value
                Else
                    ' Plain names with no dot are written by value through the inner let_Field.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            ' Order, Filter and Query pass through to the inner object; a changed Order also
            ' changes which record AddNew treats as last.
            ISAFObject_Order = mData.Order
        End Get

        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get

        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get

        Set(value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            ' BOF and EOF report the inner cursor's position.
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid As Boolean Implements ISAFObject.IsValid
        Get
            ' Validates the current row through the inner object and keeps its error text, so that
            ' the ValidationResults attribute can report it later.
            Dim isValid As Boolean = mData.IsValid
            If Not isValid Then
                ' The inner object's validation text is copied into mErrorDescription, because the
                ' ValidationResults branch in Attributes answers from this field and not from the
                ' inner object.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectAttributeValidationResults))
                ISAFObject_IsValid = False
                Exit Property
            End If
            ' Both remaining branches return True, since the inner object has already reported
            ' valid.
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If
            ISAFObject_IsValid = isValid
        End Get
    End Property

    Private Property ISAFObject_Bookmark As Object Implements ISAFObject.Bookmark
        Get
            ' The bookmark is the inner object's own, so it can be used only with this object's
            ' inner data.
            ISAFObject_Bookmark = mData.Bookmark
        End Get

        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Sub ISAFObject_let_Attributes(pIndex As ISAFObjectAttributeEnum, pValue As Object) Implements ISAFObject.let_Attributes
        ' Routes through the Attributes setter, so let_Attributes and property assignment follow
        ' the same dispatch.
        ISAFObject_Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Answers several attributes here without asking the inner object; all others are forwarded.
    ''' </summary>
    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim params As ISAFParams
            Select Case index
                ' Builds a new parameter set on every read, naming IDBDBookingO as "Clustered" and
                ' ID as "Primary", plus one named index per SAFIndexObligatory_2 field, each with
                ' its column under "Field_1".
                Case ISAFObjectAttributeEnum.SAFObjectAttributeValue
                    params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "Clustered") = "IDBDBookingO"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_BDBookingORow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(params, "I_BDBookingORow_IDD_GRCOMPANY", "Field_1") = "IDD_GRCOMPANY"
                    SAFServFunctions.ParamsValue(params, "I_BDBookingORow_IDC_GRCOMPANY", "Field_1") = "IDC_GRCOMPANY"
                    SAFServFunctions.ParamsValue(params, "I_BDBookingORow_IDD_ACCOUNT", "Field_1") = "IDD_ACCOUNT"
                    SAFServFunctions.ParamsValue(params, "I_BDBookingORow_IDC_ACCOUNT", "Field_1") = "IDC_ACCOUNT"
                    ISAFObject_Attributes = params
                ' Returns the text stored by this object's IsValid, so it only changes after
                ' IsValid is called on this wrapper and finds the row invalid.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeValidationResults
                    ISAFObject_Attributes = mErrorDescription
                ' Both this attribute and attribute value 6 always answer False and are never
                ' forwarded to the inner object.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeOnSaveData
                    ISAFObject_Attributes = False
                Case CType(6, ISAFObjectAttributeEnum)
                    ISAFObject_Attributes = False
                ' A fixed numeric answer from this class and not from the inner object.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeObjectType
                    ISAFObject_Attributes = 96
                ' Reading either attribute moves a row rather than just reporting a value: the
                ' inner object is passed as "OB" and the requested attribute itself as
                ' "Direction", and the result of MoveRow is returned.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeMoveFirst,
                     ISAFObjectAttributeEnum.SAFObjectAttributeMoveLast
                    params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "OB") = mData
                    SAFServFunctions.ParamsValue(params, "Direction") = index
                    ISAFObject_Attributes = MoveRow(params)
                ' Always answers True without forwarding.
                Case ISAFObjectAttributeEnum.SAFObjectAttributeMoveIntoView
                    ISAFObject_Attributes = True
                    Exit Property
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get

        Set(value As Object)
            ' Uses the same rule as the Field setter: non-string object references go through the
            ' Attributes property, and all other values go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on the inner object, not on this wrapper.
            ISAFObject_Tag = mData.Tag
        End Get

        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before any other member is used, because the first assignment is what creates
    ''' the inner object that every other member relies on.
    ''' </summary>
    Private Property ISAFObject_SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get

        Set(value As ISAFConnect)
            mSAFConnect = value
            ' Only the first assignment creates the inner object and builds its fields; later
            ' assignments replace mSAFConnect but leave the inner object, its connection and its
            ' fields as they were.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The parent link and the connection are given to the inner object before
                ' InitFields fills its field collection.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent As ISAFObject Implements ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get

        Set(value As ISAFObject)
            ' Kept only here; the inner object's parent stays this instance.
            mParent = value
        End Set
    End Property

#End Region
End Class
