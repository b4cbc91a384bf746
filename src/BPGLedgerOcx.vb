' Builds the complete field schema of the BPGLEDGER record in its shared data object, mData, and
' then sets the query that loads it. InitFields first empties mData.Fields and then adds each
' field in turn: an auto-increment key, a system flag, a long run of visible filter settings,
' hidden integer foreign keys, two uniquely indexed integers, a currency mode, two child
' collections keyed back to this record's ID, and reference entities that resolve each foreign
' key. Each reference entity names its integer key field by string, so key fields and the entities
' that read them must be renamed together. The query string is set only after the last field is
' added. Option Strict Off lets the library's property calls bind without explicit conversions.
Option Strict Off
Option Explicit On

Partial Public Class BPGLedger
	Implements SAFTypeLibNET.ISAFObject
	
	
	''' <summary>
	''' Rebuilds the schema from scratch on every call. Every field follows the same three steps:
	''' request a blank field from the collection, set its name, type, attributes and links inside a
	''' With block, then add it. Fields are added in the order written. Entity fields later in the
	''' list refer to integer fields added earlier by name, so the integer field must exist under
	''' exactly that name.
	''' </summary>
	Private Sub InitFields()
		
		' A single scratch variable is reused for every field; each newField call gives it a fresh
		' object before the previous one is reconfigured.
		Dim f As SAFTypeLibNET.ISAFField
		' A local alias for mData.Fields that keeps the many Add calls short.
		Dim fds As SAFTypeLibNET.ISAFFields
		
		
		' Because fds holds the collection taken from mData, every Add below lands in mData's own
		' field list.
		fds = mData.Fields
		
		' Clearing first means a second call to InitFields replaces the schema rather than
		' appending duplicate field names after the existing ones.
		fds.Clear()
		
		' newField only builds the field; it is not part of the schema until the fds.Add call that
		' ends each block.
		f = fds.newField
		With f
			.Name = "ID"
			' The key is auto-incremented, marked read-only and no-modify, and given an ascending
			' index. User input therefore never supplies or changes it. The child collections
			' further down copy it into their IDBPGLEDGER column.
			.FType = SAFTypeLibNET.SAFDataType.ftAutoIncrement
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafReadOnly) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.IndexType = SAFTypeLibNET.IndexTypeEnum.isafAscendingIndex
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' An integer flag that is locked against modification but is not marked visible,
			' unlike the filter settings that follow.
			.Name = "SYS_FLAGS"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' A visible text field. Like the other ...IDS fields it holds a list of identifiers as
			' a single VarChar value.
			.Name = "WORKERIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The ...CUSE Boolean and the ...CODES VarChar that follows it form a pair, which is
			' repeated below for taxes, stores, projects, employees, departments, companies,
			' articles, accounts and each A and B register. Keep both members of a pair when
			' adding or removing one.
			.Name = "WORKERCUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "WORKERCODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "TAXCUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "TAXCODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "STORECUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "STORECODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' A standalone visible Boolean with no CODES partner.
			.Name = "SHOWNULLAMOUNTS"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "PROJECTCUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "PROJECTCODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The GR...IDS group covers taxes, projects, departments, companies and articles, and
			' each is stored as VarChar. The IDs themselves are stored in these fields. The
			' matching GR...CAT entities further down resolve separate integer columns, not these
			' strings.
			.Name = "GRTAXIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GRPROJECTIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GRDEPARTMENTIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GRCOMPANYIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GRARTICLEIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The B-register ID lists are declared from 5 down to 1. Only the names differ between
			' them, so any new register level needs its own block here and matching CUSE/CODES and
			' CAT blocks below.
			.Name = "GBREGISTER5IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GBREGISTER4IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GBREGISTER3IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GBREGISTER2IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GBREGISTER1IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The A-register ID lists mirror the B-register ones, also from 5 down to 1.
			.Name = "GAREGISTER5IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GAREGISTER4IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GAREGISTER3IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GAREGISTER2IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GAREGISTER1IDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "EREMPLOYEEIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' ENDDATE is a visible DateTime. BEGINDATE is declared separately further down.
			' Nothing in this schema ties the two dates together or orders them.
			.Name = "ENDDATE"
			.FType = SAFTypeLibNET.SAFDataType.ftDateTime
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "EMPLOYEECUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "EMPLOYEECODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "DRSTOREIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' A visible Boolean setting with no paired CODES field.
			.Name = "DISABLECLOSINGENTRY"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' Unlike its sibling ...CUSE fields, this one is declared ftVarChar and so holds text.
			' Any code reading it should use the string type given here.
			.Name = "DESCRIPTIONCUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' A free-text description that is visible to the user, set up like the other VarChar
			' fields.
			.Name = "DESCRIPTION"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "DEPARTMENTCUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "DEPARTMENTCODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "COMPANYCUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "COMPANYCODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' B-register CUSE/CODES pairs follow from level 5 down to 1, each a visible Boolean
			' followed by a visible VarChar.
			.Name = "BREGISTER5CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER5CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER4CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER4CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER3CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER3CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER2CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER2CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER1CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BREGISTER1CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The start of the date range, typed like ENDDATE as a visible DateTime.
			.Name = "BEGINDATE"
			.FType = SAFTypeLibNET.SAFDataType.ftDateTime
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "ARTICLECUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "ARTICLECODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The A-register CUSE/CODES pairs repeat the B-register layout, also from 5 down to 1.
			.Name = "AREGISTER5CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER5CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER4CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER4CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER3CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER3CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER2CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER2CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER1CUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "AREGISTER1CODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' Accounts are the only group here with an IDS list, a CUSE flag and a CODES list, in
			' that order.
			.Name = "ACCOUNTIDS"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "ACCOUNTCUSE"
			.FType = SAFTypeLibNET.SAFDataType.ftBoolean
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "ACCOUNTCODES"
			.FType = SAFTypeLibNET.SAFDataType.ftVarChar
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' This starts the hidden integer foreign keys. Each is marked NoModify and NoInsert
			' and none is marked visible. Each one is read by the entity field of the same name
			' without the ID prefix, for example IDGAREGISTER1CAT by GAREGISTER1CAT.
			.Name = "IDGAREGISTER1CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGAREGISTER2CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGAREGISTER3CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGAREGISTER4CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGAREGISTER5CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The B-register category keys follow the same NoModify/NoInsert pattern as the
			' A-register ones above.
			.Name = "IDGBREGISTER1CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGBREGISTER2CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGBREGISTER3CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGBREGISTER4CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGBREGISTER5CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' An integer key read by the SAFUSER entity further down.
			.Name = "IDSAFUSER"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDEREMPLOYEECAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' An integer key that the WORKERCAT entity reads, even though that entity points at
			' the EREMPLOYEECAT object.
			.Name = "IDWORKERCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGRDEPARTMENTCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGRARTICLECAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGRCOMPANYCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDGRPROJECTCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDDRSTORECAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' Two account keys come next, one for the category and one for the type. Each has its
			' own reference entity at the end of the list.
			.Name = "IDBRACCOUNTCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "IDBRACCOUNTTYPE"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' Unlike the other integer keys, this one carries a unique index, so no two records
			' may share a value.
			.Name = "IDSAFShortCut"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
			.IndexType = SAFTypeLibNET.IndexTypeEnum.isafUnique
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' Also uniquely indexed, with the same NoModify/NoInsert attributes as IDSAFShortCut.
			.Name = "IDSAFForms"
			.FType = SAFTypeLibNET.SAFDataType.ftInteger
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoModify) = True
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafNoInsert) = True
			.IndexType = SAFTypeLibNET.IndexTypeEnum.isafUnique
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "CurrencyMode"
			' This is the only fixed-length Char field, and the only field given an explicit Size,
			' of 10 characters.
			.FType = SAFTypeLibNET.SAFDataType.ftChar
			.Size = 10
			.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.isafVisible) = True
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' An entity field, not a stored column. It exposes the BPGLEDGERROW records that
			' belong to this ledger.
			.Name = "BPGLEDGERROW"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "BPGLEDGERROW"
			' The two link flags are combined with a bitwise Or, so the link carries both the
			' foreign-multi-child and the weak-child attributes.
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFForeignMultiChild Or SAFTypeLibNET.LinkAttributeEnum.SAFWeakChild
			' The <?> marker stands for the value from LinkProperty. Here that is this record's
			' ID, matched against the child column IDBPGLEDGER.
			.LinkQuery = "IDBPGLEDGER=<?>"
			' Child rows are ordered by the account code expression given here. BPGLEDGERVIEW
			' below sets no order.
			.LinkOrder = "BRAccount.Code"
			' LinkProperty pairs the child column named by Name with this record's field named by
			' Value. A ledger with ID 7 would match child rows whose IDBPGLEDGER is 7.
			With .LinkProperty
				.Name = "IDBPGLEDGER"
				.Value = "ID"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' A second child collection linked by the same IDBPGLEDGER=ID pairing and flags as
			' BPGLEDGERROW, but with no sort order.
			.Name = "BPGLEDGERVIEW"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "BPGLEDGERVIEW"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFForeignMultiChild Or SAFTypeLibNET.LinkAttributeEnum.SAFWeakChild
			.LinkQuery = "IDBPGLEDGER=<?>"
			With .LinkProperty
				.Name = "IDBPGLEDGER"
				.Value = "ID"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' This starts the local-reference entities. Each resolves one hidden integer key into
			' the record it points at.
			.Name = "GAREGISTER1CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GAREGISTER1CAT"
			' SAFLocalReference is set alone here, unlike the combined child flags above, so this
			' field names a single related record rather than a child collection.
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			' For example, if IDGAREGISTER1CAT holds 42, the query ID=<?> is filled from the
			' LinkProperty Value and selects the GAREGISTER1CAT record whose ID is 42.
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				' Value must spell the integer field exactly as it was added above. A mismatch
				' here breaks the link without changing anything else in the schema.
				.Value = "IDGAREGISTER1CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GAREGISTER2CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GAREGISTER2CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER2CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GAREGISTER3CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GAREGISTER3CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER3CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GAREGISTER4CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GAREGISTER4CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER4CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GAREGISTER5CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GAREGISTER5CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGAREGISTER5CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The B-register category references repeat the A-register pattern, each reading its
			' own IDGB...CAT key.
			.Name = "GBREGISTER1CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GBREGISTER1CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER1CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GBREGISTER2CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GBREGISTER2CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER2CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GBREGISTER3CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GBREGISTER3CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER3CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GBREGISTER4CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GBREGISTER4CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER4CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GBREGISTER5CAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GBREGISTER5CAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGBREGISTER5CAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' Resolves IDSAFUSER into the SAFUSER record.
			.Name = "SAFUSER"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "SAFUSER"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDSAFUSER"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' Resolves IDEREMPLOYEECAT into an EREMPLOYEECAT record.
			.Name = "EREMPLOYEECAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "EREMPLOYEECAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDEREMPLOYEECAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The field is named WORKERCAT, but LinkObject below is EREMPLOYEECAT. Two entity
			' fields therefore reach the same object type through different keys, IDEREMPLOYEECAT
			' and IDWORKERCAT.
			.Name = "WORKERCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "EREMPLOYEECAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDWORKERCAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The GR...CAT references for department, article, company and project each resolve
			' the IDGR...CAT integer, not the matching GR...IDS text list.
			.Name = "GRDEPARTMENTCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GRDEPARTMENTCAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRDEPARTMENTCAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GRARTICLECAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GRARTICLECAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRARTICLECAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GRCOMPANYCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GRCOMPANYCAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRCOMPANYCAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "GRPROJECTCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "GRPROJECTCAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDGRPROJECTCAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' Resolves IDDRSTORECAT, declared among the hidden keys, into a DRSTORECAT record.
			.Name = "DRSTORECAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "DRSTORECAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDDRSTORECAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			' The account category and account type references close the list, reading
			' IDBRACCOUNTCAT and IDBRACCOUNTTYPE respectively.
			.Name = "BRACCOUNTCAT"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "BRACCOUNTCAT"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDBRACCOUNTCAT"
			End With
			
		End With
		fds.Add(f)
		
		f = fds.newField
		With f
			.Name = "BRACCOUNTTYPE"
			.FType = SAFTypeLibNET.SAFDataType.ftEntity
			.LinkObject = "BRACCOUNTTYPE"
			.LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFLocalReference
			.LinkQuery = "ID=<?>"
			With .LinkProperty
				.Name = "ID"
				.Value = "IDBRACCOUNTTYPE"
			End With
			
		End With
		fds.Add(f)
		
		' The query is set only after all fields are defined. It selects every column of the
		' BPGLEDGER table, so the stored columns must match the non-entity field names declared
		' above.
		mData.Query = "SELECT * FROM BPGLEDGER"
		
	End Sub
End Class
