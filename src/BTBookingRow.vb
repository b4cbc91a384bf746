' Exposes a booking-row record to COM clients as an ISAFObject by wrapping a second ISAFObject,
' mData, which the connection supplies and which does the real data work. Assigning SAFConnect
' creates that inner object once, makes this wrapper its Parent and builds its field list and base
' query through InitFields. Nearly every other member just forwards to mData, so SAFConnect must
' be assigned first, or those members dereference Nothing. The wrapper adds its own behaviour in
' only a few places: parameter setup in Execute, the three-way dispatch in the Field setter, the
' error capture in IsValid and a few attribute values that Attributes answers itself.
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterface None means COM builds no class interface, so clients reach this object only
''' through ISAFObject, which is also the default interface; the ProgId is the name COM clients use
''' to create it.
''' </summary>
<System.Runtime.InteropServices.ProgId("BTBookingRow_NET.BTBookingRow")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class BTBookingRow
	Implements SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Connection given through the SAFConnect property; Execute and Attributes call its Parent to
	''' create parameter objects.
	''' </summary>
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Inner generic object that holds the fields, records and cursor; it is created in the
	''' SAFConnect setter and never replaced afterward.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Kept only for the Parent property; it is not passed to mData, whose own Parent is this
	''' wrapper.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject
	
	''' <summary>
	''' When params is omitted or Nothing, a new parameter set is created from the connection's
	''' parent, and a nonzero pID is written into it under "ID". For example, Execute("X", Nothing,
	''' 42) forwards a params object holding ID = 42. Because params is ByRef, a caller whose
	''' variable held Nothing gets the created object back. When the caller supplies params, pID is
	''' ignored.
	''' </summary>
	Public Function Execute(ByVal name As String,
		Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
		
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			
			If pID <> 0 Then
				SAFServFunctions.ParamsValue(params, "ID", "1") = pID
			End If
		End If
		
		Select Case name
			
		End Select
		
		' No name is handled locally, so every call reaches mData.Execute; pID is passed as 0
		' because any ID has already been put into params.
		Return mData.Execute(name, params, 0)
	End Function
	
	''' <summary>
	''' Rebuilds the inner object's schema from scratch: Clear runs first, so the list holds only
	''' what follows. Scalar columns come first, then the integer key fields, then one datSAFObject
	''' link field for each key, and the base query comes last. Every key field from IDBTBOOKING
	''' onward has a matching link field whose LinkProperty Value names that key field.
	''' </summary>
	Private Sub InitFields()
		
		Dim f As SAFTypeLibNET.ISAFField
		
		With mData.Fields
			.Clear()
			
			' ID is the read-only, hidden primary key; the attrClusteredPrimary attribute below
			' also names it as the clustered and primary key.
			f = .newField
			With f
				.Name = "ID"
				.FType = datInteger
				.Attributes(attrReadOnly) = True
				.Attributes(attrHidden) = True
				.IndexType = itPrimary
			End With
			.Add(f)
			
			' A hidden byte column; this class never reads or writes it.
			f = .newField
			With f
				.Name = "SYS_FLAGS"
				.FType = datByte
				.Attributes(attrHidden) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "QUANTITY"
				.FType = datDecimal
				.Attributes(attrRestricted) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "NULLAMOUNTS"
				.FType = datBoolean
				.Attributes(attrRestricted) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "DOCROWID"
				.FType = datInteger
				.Attributes(attrRestricted) = True
			End With
			.Add(f)
			
			' BOOKTYPE is the only character column; it is limited to 127 characters and flagged
			' as indexed.
			f = .newField
			With f
				.Name = "BOOKTYPE"
				.FType = datChar
				.Size = 127
				.Attributes(attrIndex) = True
				.Attributes(attrRestricted) = True
			End With
			.Add(f)
			
			' A memo column, unlike the fixed-size BOOKTYPE.
			f = .newField
			With f
				.Name = "BOOKINGERROR"
				.FType = datMEMO
				.Attributes(attrRestricted) = True
			End With
			.Add(f)
			
			' AMOUNT, AMOUNTBASE and AMOUNTREF share the currency type and the restricted flag.
			f = .newField
			With f
				.Name = "AMOUNT"
				.FType = datCurrency
				.Attributes(attrRestricted) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "AMOUNTBASE"
				.FType = datCurrency
				.Attributes(attrRestricted) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "AMOUNTREF"
				.FType = datCurrency
				.Attributes(attrRestricted) = True
			End With
			.Add(f)
			
			' The secondary index on IDBTBOOKING matches the I_BTBookingRow_IDBTBOOKING index that
			' Attributes reports for attrClusteredPrimary, so renaming this field means changing
			' both places.
			f = .newField
			With f
				.Name = "IDBTBOOKING"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
				.IndexType = itSecundary
			End With
			.Add(f)
			
			' D and C fields come in pairs for each target (register 1 to 5, company, account,
			' department, project, store), and each half has its own link field further down.
			f = .newField
			With f
				.Name = "IDD_GAREGISTER1"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_GAREGISTER1"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_GAREGISTER2"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_GAREGISTER2"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_GAREGISTER3"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_GAREGISTER3"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_GAREGISTER4"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_GAREGISTER4"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_GAREGISTER5"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_GAREGISTER5"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDGBREGISTER1"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDGBREGISTER2"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDGBREGISTER3"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDGBREGISTER4"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDGBREGISTER5"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDGRTAX"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDGRARTICLE"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDWORKER"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_GRCOMPANY"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_GRCOMPANY"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_ACCOUNT"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_ACCOUNT"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_GRDEPARTMENT"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_GRDEPARTMENT"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_GRPROJECT"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_GRPROJECT"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDD_DRSTORE"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDC_DRSTORE"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDSAFUSER"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDBBOOKING"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDBQLIST"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "IDBRACCINF"
				.FType = datInteger
				.Attributes(attrHidden) = True
				.Attributes(attrMemberQuery) = True
			End With
			.Add(f)
			
			' Each link field loads a related object through LinkQuery "ID=<?>". The LinkProperty
			' pairs that object's ID with the local field named in Value, here IDBTBOOKING, so the
			' key field must exist under exactly that name.
			f = .newField
			With f
				.Name = "BTBOOKING"
				.FType = datSAFObject
				.LinkObject = "BTBOOKING"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDBTBOOKING"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_GAREGISTER1"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER1"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_GAREGISTER1"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_GAREGISTER1"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER1"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_GAREGISTER1"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_GAREGISTER2"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER2"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_GAREGISTER2"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_GAREGISTER2"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER2"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_GAREGISTER2"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_GAREGISTER3"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER3"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_GAREGISTER3"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_GAREGISTER3"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER3"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_GAREGISTER3"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_GAREGISTER4"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER4"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_GAREGISTER4"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_GAREGISTER4"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER4"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_GAREGISTER4"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_GAREGISTER5"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER5"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_GAREGISTER5"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_GAREGISTER5"
				.FType = datSAFObject
				.LinkObject = "GAREGISTER5"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_GAREGISTER5"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "GBREGISTER1"
				.FType = datSAFObject
				.LinkObject = "GBREGISTER1"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGBREGISTER1"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "GBREGISTER2"
				.FType = datSAFObject
				.LinkObject = "GBREGISTER2"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGBREGISTER2"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "GBREGISTER3"
				.FType = datSAFObject
				.LinkObject = "GBREGISTER3"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGBREGISTER3"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "GBREGISTER4"
				.FType = datSAFObject
				.LinkObject = "GBREGISTER4"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGBREGISTER4"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "GBREGISTER5"
				.FType = datSAFObject
				.LinkObject = "GBREGISTER5"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGBREGISTER5"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "GRTAX"
				.FType = datSAFObject
				.LinkObject = "GRTAX"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGRTAX"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "GRARTICLE"
				.FType = datSAFObject
				.LinkObject = "GRARTICLE"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDGRARTICLE"
				End With
			End With
			.Add(f)
			
			' The link field's name need not match its target object: WORKER loads EREMPLOYEE
			' using IDWORKER.
			f = .newField
			With f
				.Name = "WORKER"
				.FType = datSAFObject
				.LinkObject = "EREMPLOYEE"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDWORKER"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_GRCOMPANY"
				.FType = datSAFObject
				.LinkObject = "GRCOMPANY"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_GRCOMPANY"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_GRCOMPANY"
				.FType = datSAFObject
				.LinkObject = "GRCOMPANY"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_GRCOMPANY"
				End With
			End With
			.Add(f)
			
			' D_ACCOUNT and C_ACCOUNT both load BRACCOUNT, each through its own key field.
			f = .newField
			With f
				.Name = "D_ACCOUNT"
				.FType = datSAFObject
				.LinkObject = "BRACCOUNT"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_ACCOUNT"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_ACCOUNT"
				.FType = datSAFObject
				.LinkObject = "BRACCOUNT"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_ACCOUNT"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_GRDEPARTMENT"
				.FType = datSAFObject
				.LinkObject = "GRDEPARTMENT"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_GRDEPARTMENT"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_GRDEPARTMENT"
				.FType = datSAFObject
				.LinkObject = "GRDEPARTMENT"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_GRDEPARTMENT"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_GRPROJECT"
				.FType = datSAFObject
				.LinkObject = "GRPROJECT"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_GRPROJECT"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_GRPROJECT"
				.FType = datSAFObject
				.LinkObject = "GRPROJECT"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_GRPROJECT"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "D_DRSTORE"
				.FType = datSAFObject
				.LinkObject = "DRSTORE"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDD_DRSTORE"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "C_DRSTORE"
				.FType = datSAFObject
				.LinkObject = "DRSTORE"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDC_DRSTORE"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "SAFUSER"
				.FType = datSAFObject
				.LinkObject = "SAFUSER"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDSAFUSER"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "BBOOKING"
				.FType = datSAFObject
				.LinkObject = "BBOOKING"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDBBOOKING"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "BQLIST"
				.FType = datSAFObject
				.LinkObject = "BQLIST"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDBQLIST"
				End With
			End With
			.Add(f)
			
			f = .newField
			With f
				.Name = "BRACCINF"
				.FType = datSAFObject
				.LinkObject = "BRACCINF"
				.LinkAttributes = linkHidden
				.LinkQuery = "ID=<?>"
				With .LinkProperty
					.Name = "ID"
					.Value = "IDBRACCINF"
				End With
			End With
			.Add(f)
			
		End With
		
		' Base query over the whole table; Filter, Order and Requery all act on mData on top of
		' it.
		mData.Query = "SELECT * FROM BTBOOKINGROW"
	End Sub
	
	''' <summary>
	''' Constant type name, independent of mData, so it can be read before SAFConnect is set.
	''' </summary>
	ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
		Get
			SAFType = "BTBookingRow"
		End Get
	End Property
	
	''' <summary>
	''' Forwards to mData. Like every forwarding member below, it fails if called before SAFConnect
	''' has created mData.
	''' </summary>
	Function Init() As Boolean Implements ISAFObject.Init
		Init = mData.Init()
	End Function
	
	
	Function AddNew() As Boolean Implements ISAFObject.AddNew
		AddNew = mData.AddNew()
	End Function
	
	Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		Update = mData.Update()
	End Function
	
	Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		CancelUpdate = mData.CancelUpdate()
	End Function
	
	Function Delete() As Boolean Implements ISAFObject.Delete
		Delete = mData.Delete()
	End Function
	
	''' <summary>
	''' off and start pass straight through; their meaning belongs to the inner object.
	''' </summary>
	Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
		Move = mData.Move(off, start)
	End Function
	
	
	Function FirstRec() As Boolean Implements ISAFObject.FirstRec
		FirstRec = mData.FirstRec()
	End Function
	
	Function LastRec() As Boolean Implements ISAFObject.LastRec
		LastRec = mData.LastRec()
	End Function
	
	Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		PrevRec = mData.PrevRec()
	End Function
	
	Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		NextRec = mData.NextRec()
	End Function
	
	ReadOnly Property Count() As Integer Implements ISAFObject.Count
		Get
			Count = mData.Count
		End Get
	End Property
	
	''' <summary>
	''' The defaults (member query on, deep and local off) are applied here, so callers that omit
	''' arguments get this combination whatever mData's defaults are.
	''' </summary>
	Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
		Find = mData.Find(vFind, direction)
	End Function
	
	Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
		ChangeStructure = mData.ChangeStructure(newFields)
	End Function
	
	ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			LinkProperty = mData.LinkProperty
		End Get
	End Property
	
	''' <summary>
	''' rows = -1 and includeBookmarks = True are passed on as defaults; the meaning of -1 is the
	''' inner object's.
	''' </summary>
	Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
		GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
		Get
			Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Goes through the default property instead of straight to mData, so values set by name get
	''' the same object, dotted-path and plain dispatch as Me(name) = value.
	''' </summary>
	Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
		Me(pIndex) = pValue
	End Sub
	
	''' <summary>
	''' Reads go straight to mData. Writes take one of three paths, tried in order, depending on the
	''' value's kind and on a dot in the name.
	''' </summary>
	Default Public Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
		End Get
		Set(ByVal Value As Object)
			' Any non-string reference value is assigned with property-set semantics. This wins
			' over the dotted-path case, so an object value with a name like "A.B" is handed whole
			' to mData under that full name.
			If IsReference(Value) AndAlso TypeOf Value IsNot String Then
				mData.Field(pIndex) = Value
			ElseIf InStr(1, pIndex, ".") > 0 Then
				'  set complex attribute
				mData.let_Attributes(attrAttributeAsField, True)
				Dim p As Integer
				p = InStr(1, pIndex, ".")
				Dim so As SAFTypeLibNET.ISAFObject
				' The link field must hold an ISAFObject; if it is empty, the assignment on the
				' next line fails.
				so = mData.Field(Left(pIndex, p - 1))
				so.Field(Mid(pIndex, p + 1)) = Value
			Else
				' Scalar and string values use the value-assignment call.
				mData.let_Field(pIndex, Value)
			End If
		End Set
	End Property
	
	''' <summary>
	''' Order, Filter and Query read and write mData directly; a Query set here replaces the base
	''' query from InitFields.
	''' </summary>
	Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
		Get
			Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
	Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
		Get
			Filter = mData.Filter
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
			BOF = mData.BOF
		End Get
	End Property
	
	
	ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
		Get
			EOF = mData.EOF
		End Get
	End Property
	
	''' <summary>
	''' The result is False only when mData reports the row invalid; in that case the inner error
	''' text is copied into mErrorDescription first. Both other branches return True, whether or not
	''' the cursor is at EOF.
	''' </summary>
	ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
		Get
			Dim v As Boolean
			v = mData.IsValid
			
			If Not v Then
				' Copied here so that Attributes(attrErrorDescription) can answer from the local
				' field. A later successful check does not clear it, so it keeps the last
				' failure's text.
				mErrorDescription = mData.Attributes(attrErrorDescription)
				Return False
			ElseIf mData.EOF Then
				Return True
			Else
				Return v
			End If
		End Get
	End Property
	
	Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
		Get
			Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
	''' <summary>
	''' Goes through the Attributes property so the reference-versus-value choice in its setter
	''' applies.
	''' </summary>
	Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements SAFTypeLibNET.ISAFObject.let_Attributes
		Attributes(pIndex) = pValue
	End Sub
	
	''' <summary>
	''' A handful of attributes are answered locally; every other index is read from mData.
	''' </summary>
	Public Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Select Case index
				Case attrClusteredPrimary
					' A fresh parameter set is built on every read, describing the clustered and
					' primary key ID and a named index whose Field_1 is IDBTBOOKING. These must
					' match the ID and IDBTBOOKING fields defined in InitFields.
					Dim params As SAFParamsTypeLib.ISAFParams
					params = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(params, "Primary") = "ID"
					SAFServFunctions.ParamsValue(params, "I_BTBookingRow_IDBTBOOKING", "Field_1") = "IDBTBOOKING"
					Attributes = params
				' Returns text saved by IsValid, not mData's current error description.
				Case attrErrorDescription
					Attributes = mErrorDescription
				' The next four attributes are fixed values, whatever mData holds for them.
				Case attrIsOrphant
					Attributes = False
				Case attrIsSynchronized
					Attributes = False
				Case attrBlockSize
					Attributes = 100
				Case Else
					Attributes = mData.Attributes(index)
			End Select
			
		End Get
		Set(ByVal Value As Object)
			' Every write goes to mData, including the indexes the getter overrides. Setting
			' attrBlockSize, for example, still reads back as 100.
			If IsReference(Value) AndAlso TypeOf Value IsNot String Then
				mData.Attributes(index) = Value
			Else
				mData.let_Attributes(index, Value)
			End If
		End Set
	End Property
	
	Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
		Get
			Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	''' <summary>
	''' Starts empty and is written only by IsValid.
	''' </summary>
	Dim mErrorDescription As String = ""
	
	''' <summary>
	''' The first assignment creates mData from the connection, makes this wrapper its Parent and
	''' passes it the connection before InitFields builds its fields. Later assignments update only
	''' mSAFConnect and leave mData, and mData's connection, as they were.
	''' </summary>
	Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Get
			SAFConnect = mSAFConnect
		End Get
		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields()
			End If
		End Set
	End Property
	
	''' <summary>
	''' Stored only; mData's Parent stays this wrapper whatever is set here.
	''' </summary>
	Property Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Get
			Parent = mParent
		End Get
		Set(ByVal value As SAFTypeLibNET.ISAFObject)
			mParent = value
		End Set
	End Property
End Class
