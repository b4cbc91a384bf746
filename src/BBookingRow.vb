' Wraps a generic ISAFObject obtained from the connection and exposes it to COM as the BBookingRow
' object, forwarding most interface members to that inner object unchanged. Setting SAFConnect is
' the entry point: the first assignment creates the inner object, makes this wrapper its parent
' and calls InitFields, which declares the scalar columns, the link fields that pair ID columns
' with objects of other types, and the SELECT query. After that, navigation, editing, querying and
' Execute all pass straight through. The Field and Attributes setters route object references and
' plain values differently, and Field also sends a dotted name into a linked object. The
' Attributes getter answers custom params, dependencies, error text and three fixed values itself,
' reporting the error text that IsValid stored earlier.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None stops .NET from generating a class interface, so COM clients reach this
''' class only through ISAFObject, its default interface, under the given ProgID.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject)), ProgID("BBookingRow_NET.BBookingRow"), ComVisible(True), ClassInterface(ClassInterfaceType.None)> _
Public Class BBookingRow
    Implements ISAFObject
    ''' <summary>
    ''' The constructor leaves both fields empty, so every delegating member fails until SAFConnect
    ''' has been assigned.
    ''' </summary>
    Public Sub New()

        MyBase.New()

    End Sub

    ''' <summary>
    ''' Set only through the SAFConnect setter; Execute and the Attributes getter call its
    ''' Parent.newISAFParams, so both need it set first.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that holds the records, fields and cursor; it stays Nothing until the first
    ''' SAFConnect assignment creates it.
    ''' </summary>
    Private mData As ISAFObject


    ''' <summary>
    ''' Private with Implements, so callers reach it only through ISAFObject. params is ByRef, so a
    ''' collection built here is handed back to the caller.
    ''' </summary>
    Private Overloads Function Execute(ByVal name As String, _
     Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, _
     Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' If called without parameters
        ' build the ISAFParams collection internally
        If ((params Is Nothing)) Then
            ' A params collection is built only when the caller passed none; a supplied collection
            ' is forwarded untouched and pID is then ignored.
            params = mSAFConnect.Parent.newISAFParams()
            ' The Integer converts to Boolean, so any nonzero ID counts: pID = 42 stores 42 under
            ' "ID" and "1", while pID = 0 leaves the new collection empty.
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If
        
        ' Only a Case Else branch exists, so every command name is forwarded; a command handled
        ' here would need its own Case above Case Else to run before forwarding.
        Select Case name
            
            Case Else
                ' The third argument is always 0, so an ID given as pID reaches the inner object
                ' only inside params.
                Execute = mData.Execute(name, params, 0)
        End Select
    End Function

    ''' <summary>
    ''' Called only from the SAFConnect setter, once per instance, after the inner object exists.
    ''' The names declared here are the ones used by Field, by the link properties below and by the
    ''' RowCustomParams attribute, so renaming a column means changing all of them together.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField
        Dim lF As ISAFFields
        ' Fields are added to the inner object's own collection, so the layout lives in mData
        ' rather than in this class.
        lF = mData.Fields
        ' Clearing first means the layout is rebuilt from scratch and never gains duplicates,
        ' whatever the collection held before.
        lF.Clear()

        ' ID
        lField = lF.newField
        ' ID is the only field given Attributes(2) and IndexType 2, and it is the column the
        ' RowCustomParams attribute names as "Primary".
        With lField
            .Name = "ID"
            .FType = 4
            .Attributes(2) = True
            .Attributes(3) = True
            .IndexType = 2
        End With
        lF.Add(lField)
       
        ' SYS_FLAGS
        lField = lF.newField
        ' SYS_FLAGS uses FType 3 and sets only Attributes(3), unlike the ID columns, which also
        ' set Attributes(4).
        With lField
            .Name = "SYS_FLAGS"
            .FType = 3
            .Attributes(3) = True
        End With
        lF.Add(lField)
       
        ' QUANTITY
        lField = lF.newField
        ' QUANTITY (FType 20) and the three amount columns (FType 5) set only Attributes(5) and no
        ' index.
        With lField
            .Name = "QUANTITY"
            .FType = 20
            .Attributes(5) = True
        End With
        lF.Add(lField)
       
        ' AMOUNT
        lField = lF.newField
        With lField
            .Name = "AMOUNT"
            .FType = 5
            .Attributes(5) = True
        End With
        lF.Add(lField)
       
        ' AMOUNTBASE
        lField = lF.newField
        With lField
            .Name = "AMOUNTBASE"
            .FType = 5
            .Attributes(5) = True
        End With
        lF.Add(lField)
       
        ' AMOUNTREF
        lField = lF.newField
        With lField
            .Name = "AMOUNTREF"
            .FType = 5
            .Attributes(5) = True
        End With
        lF.Add(lField)
       
        ' IDBBOOKING
        lField = lF.newField
        ' From here to IDGRTAX every column uses FType 4 with Attributes(3) and (4), and each one
        ' is named in the Value of exactly one FType 1000 link field further down; D and C
        ' variants of the same target come in pairs.
        With lField
            .Name = "IDBBOOKING"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDD_GAREGISTER1
        lField = lF.newField
        With lField
            .Name = "IDD_GAREGISTER1"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDC_GAREGISTER1
        lField = lF.newField
        With lField
            .Name = "IDC_GAREGISTER1"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDD_GAREGISTER2
        lField = lF.newField
        With lField
            .Name = "IDD_GAREGISTER2"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDC_GAREGISTER2
        lField = lF.newField
        With lField
            .Name = "IDC_GAREGISTER2"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDD_GAREGISTER3
        lField = lF.newField
        With lField
            .Name = "IDD_GAREGISTER3"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDC_GAREGISTER3
        lField = lF.newField
        With lField
            .Name = "IDC_GAREGISTER3"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDD_GAREGISTER4
        lField = lF.newField
        With lField
            .Name = "IDD_GAREGISTER4"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDC_GAREGISTER4
        lField = lF.newField
        With lField
            .Name = "IDC_GAREGISTER4"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDD_GAREGISTER5
        lField = lF.newField
        With lField
            .Name = "IDD_GAREGISTER5"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDC_GAREGISTER5
        lField = lF.newField
        With lField
            .Name = "IDC_GAREGISTER5"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDGBREGISTER1
        lField = lF.newField
        With lField
            .Name = "IDGBREGISTER1"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDGBREGISTER2
        lField = lF.newField
        With lField
            .Name = "IDGBREGISTER2"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDGBREGISTER3
        lField = lF.newField
        With lField
            .Name = "IDGBREGISTER3"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDGBREGISTER4
        lField = lF.newField
        With lField
            .Name = "IDGBREGISTER4"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDGBREGISTER5
        lField = lF.newField
        With lField
            .Name = "IDGBREGISTER5"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDWORKER
        lField = lF.newField
        With lField
            .Name = "IDWORKER"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDGRARTICLE
        lField = lF.newField
        ' IndexType 1 is set on exactly five columns: IDGRARTICLE, IDD_GRCOMPANY, IDC_GRCOMPANY,
        ' IDD_ACCOUNT and IDC_ACCOUNT. These are the same five listed as I_BBookingRow_ entries in
        ' the RowCustomParams attribute, so the two lists must stay in step.
        With lField
            .Name = "IDGRARTICLE"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With
        lF.Add(lField)
       
        ' IDD_GRCOMPANY
        lField = lF.newField
        With lField
            .Name = "IDD_GRCOMPANY"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With
        lF.Add(lField)
       
        ' IDC_GRCOMPANY
        lField = lF.newField
        With lField
            .Name = "IDC_GRCOMPANY"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With
        lF.Add(lField)
       
        ' IDD_ACCOUNT
        lField = lF.newField
        With lField
            .Name = "IDD_ACCOUNT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With
        lF.Add(lField)
       
        ' IDC_ACCOUNT
        lField = lF.newField
        With lField
            .Name = "IDC_ACCOUNT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
            .IndexType = 1
        End With
        lF.Add(lField)
       
        ' IDD_GRPROJECT
        lField = lF.newField
        ' The project, department, store and tax ID columns below carry no IndexType, so they also
        ' have no entry in RowCustomParams.
        With lField
            .Name = "IDD_GRPROJECT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDC_GRPROJECT
        lField = lF.newField
        With lField
            .Name = "IDC_GRPROJECT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDD_GRDEPARTMENT
        lField = lF.newField
        With lField
            .Name = "IDD_GRDEPARTMENT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDC_GRDEPARTMENT
        lField = lF.newField
        With lField
            .Name = "IDC_GRDEPARTMENT"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDD_DRSTORE
        lField = lF.newField
        With lField
            .Name = "IDD_DRSTORE"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDC_DRSTORE
        lField = lF.newField
        With lField
            .Name = "IDC_DRSTORE"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' IDGRTAX
        lField = lF.newField
        With lField
            .Name = "IDGRTAX"
            .FType = 4
            .Attributes(3) = True
            .Attributes(4) = True
        End With
        lF.Add(lField)
       
        ' BBOOKING
        lField = lF.newField
        ' First of the FType 1000 link fields. Each one names the object type to load in
        ' LinkObject, uses LinkAttributes 16384 and the query text "ID=<?>", and sets its
        ' LinkProperty to Name "ID" with Value set to the local column holding the ID, here
        ' IDBBOOKING.
        With lField
            .Name = "BBOOKING"
            .FType = 1000
            .LinkObject = "BBOOKING"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            ' A Dim inside a With block is scoped to that block, which is why every link field can
            ' declare its own lProperty.
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            ' The Value is a column name, not an ID; it must match a field declared above exactly,
            ' so a renamed ID column breaks the link unless this string changes too.
            lProperty.Value = "IDBBOOKING"
        End With
        lF.Add(lField)
       
        ' D_GAREGISTER1
        lField = lF.newField
        ' The link field's name is its column name without the leading "ID", so D_GAREGISTER1
        ' reads IDD_GAREGISTER1.
        With lField
            .Name = "D_GAREGISTER1"
            .FType = 1000
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_GAREGISTER1"
        End With
        lF.Add(lField)
       
        ' C_GAREGISTER1
        lField = lF.newField
        ' C_GAREGISTER1 links the same GAREGISTER1 type as D_GAREGISTER1 but through the other
        ' column, so a row can point at two different records of one type.
        With lField
            .Name = "C_GAREGISTER1"
            .FType = 1000
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_GAREGISTER1"
        End With
        lF.Add(lField)
       
        ' D_GAREGISTER2
        lField = lF.newField
        With lField
            .Name = "D_GAREGISTER2"
            .FType = 1000
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_GAREGISTER2"
        End With
        lF.Add(lField)
       
        ' C_GAREGISTER2
        lField = lF.newField
        With lField
            .Name = "C_GAREGISTER2"
            .FType = 1000
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_GAREGISTER2"
        End With
        lF.Add(lField)
       
        ' D_GAREGISTER3
        lField = lF.newField
        With lField
            .Name = "D_GAREGISTER3"
            .FType = 1000
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_GAREGISTER3"
        End With
        lF.Add(lField)
       
        ' C_GAREGISTER3
        lField = lF.newField
        With lField
            .Name = "C_GAREGISTER3"
            .FType = 1000
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_GAREGISTER3"
        End With
        lF.Add(lField)
       
        ' D_GAREGISTER4
        lField = lF.newField
        With lField
            .Name = "D_GAREGISTER4"
            .FType = 1000
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_GAREGISTER4"
        End With
        lF.Add(lField)
       
        ' C_GAREGISTER4
        lField = lF.newField
        With lField
            .Name = "C_GAREGISTER4"
            .FType = 1000
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_GAREGISTER4"
        End With
        lF.Add(lField)
       
        ' D_GAREGISTER5
        lField = lF.newField
        With lField
            .Name = "D_GAREGISTER5"
            .FType = 1000
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_GAREGISTER5"
        End With
        lF.Add(lField)
       
        ' C_GAREGISTER5
        lField = lF.newField
        With lField
            .Name = "C_GAREGISTER5"
            .FType = 1000
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_GAREGISTER5"
        End With
        lF.Add(lField)
       
        ' GBREGISTER1
        lField = lF.newField
        ' The GBREGISTER links have no D/C pairs, so each of the five register types is reached
        ' through a single column.
        With lField
            .Name = "GBREGISTER1"
            .FType = 1000
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDGBREGISTER1"
        End With
        lF.Add(lField)
       
        ' GBREGISTER2
        lField = lF.newField
        With lField
            .Name = "GBREGISTER2"
            .FType = 1000
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDGBREGISTER2"
        End With
        lF.Add(lField)
       
        ' GBREGISTER3
        lField = lF.newField
        With lField
            .Name = "GBREGISTER3"
            .FType = 1000
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDGBREGISTER3"
        End With
        lF.Add(lField)
       
        ' GBREGISTER4
        lField = lF.newField
        With lField
            .Name = "GBREGISTER4"
            .FType = 1000
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDGBREGISTER4"
        End With
        lF.Add(lField)
       
        ' GBREGISTER5
        lField = lF.newField
        With lField
            .Name = "GBREGISTER5"
            .FType = 1000
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDGBREGISTER5"
        End With
        lF.Add(lField)
       
        ' WORKER
        lField = lF.newField
        ' Here the field name and LinkObject differ: WORKER loads EREMPLOYEE objects. LinkObject,
        ' not the field name, picks the type, as D_ACCOUNT and C_ACCOUNT below do with BRACCOUNT.
        With lField
            .Name = "WORKER"
            .FType = 1000
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDWORKER"
        End With
        lF.Add(lField)
       
        ' GRARTICLE
        lField = lF.newField
        With lField
            .Name = "GRARTICLE"
            .FType = 1000
            .LinkObject = "GRARTICLE"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDGRARTICLE"
        End With
        lF.Add(lField)
       
        ' D_GRCOMPANY
        lField = lF.newField
        With lField
            .Name = "D_GRCOMPANY"
            .FType = 1000
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_GRCOMPANY"
        End With
        lF.Add(lField)
       
        ' C_GRCOMPANY
        lField = lF.newField
        With lField
            .Name = "C_GRCOMPANY"
            .FType = 1000
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_GRCOMPANY"
        End With
        lF.Add(lField)
       
        ' D_ACCOUNT
        lField = lF.newField
        With lField
            .Name = "D_ACCOUNT"
            .FType = 1000
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_ACCOUNT"
        End With
        lF.Add(lField)
       
        ' C_ACCOUNT
        lField = lF.newField
        With lField
            .Name = "C_ACCOUNT"
            .FType = 1000
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_ACCOUNT"
        End With
        lF.Add(lField)
       
        ' D_GRPROJECT
        lField = lF.newField
        With lField
            .Name = "D_GRPROJECT"
            .FType = 1000
            .LinkObject = "GRPROJECT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_GRPROJECT"
        End With
        lF.Add(lField)
       
        ' C_GRPROJECT
        lField = lF.newField
        With lField
            .Name = "C_GRPROJECT"
            .FType = 1000
            .LinkObject = "GRPROJECT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_GRPROJECT"
        End With
        lF.Add(lField)
       
        ' D_GRDEPARTMENT
        lField = lF.newField
        With lField
            .Name = "D_GRDEPARTMENT"
            .FType = 1000
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_GRDEPARTMENT"
        End With
        lF.Add(lField)
       
        ' C_GRDEPARTMENT
        lField = lF.newField
        With lField
            .Name = "C_GRDEPARTMENT"
            .FType = 1000
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_GRDEPARTMENT"
        End With
        lF.Add(lField)
       
        ' D_DRSTORE
        lField = lF.newField
        With lField
            .Name = "D_DRSTORE"
            .FType = 1000
            .LinkObject = "DRSTORE"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDD_DRSTORE"
        End With
        lF.Add(lField)
       
        ' C_DRSTORE
        lField = lF.newField
        With lField
            .Name = "C_DRSTORE"
            .FType = 1000
            .LinkObject = "DRSTORE"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDC_DRSTORE"
        End With
        lF.Add(lField)
       
        ' GRTAX
        lField = lF.newField
        With lField
            .Name = "GRTAX"
            .FType = 1000
            .LinkObject = "GRTAX"
            .LinkAttributes = 16384
            .LinkQuery = "ID=<?>"
            Dim lProperty As ISAFProperty
            lProperty = .LinkProperty
            lProperty.Name = "ID"
            lProperty.Value = "IDGRTAX"
        End With
        lF.Add(lField)
       
        ' The query is set only after every field is in place; callers can replace it later
        ' through the Query setter, which writes to the same inner property.
        mData.Query = "SELECT * FROM BBOOKINGROW"
    End Sub

    ''' <summary>
    ''' The only member here that returns a fixed value and never touches mData, so it works even
    ''' before SAFConnect is set.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "BBookingRow"
        End Get
    End Property
    ''' <summary>
    ''' Init through LastRec, PrevRec and NextRec return exactly what the inner object returns; each
    ''' fails while mData is still Nothing.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function

    ''' <summary>
    ''' New rows get the field layout from InitFields because the inner object owns both the records
    ''' and the fields.
    ''' </summary>
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    ''' <summary>
    ''' Removal runs entirely in the inner object; the dependency list from the RowDependency
    ''' attribute is only reported by this class, and nothing here acts on it.
    ''' </summary>
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function

    ''' <summary>
    ''' The offset and the optional start position are passed on unchanged, including a start of
    ''' Nothing.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function

    ''' <summary>
    ''' Count is whatever the inner object reports for its loaded records; nothing here caches it.
    ''' </summary>
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property
    ''' <summary>
    ''' Because these parameters are Optional, an omitted argument is sent explicitly as True, False
    ''' and False, not left to the inner object's own defaults.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, _
     Optional ByVal deep As Boolean = False, _
     Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' The direction defaults to 0 cast to SAFFindDirectionEnum and is forwarded with the search
    ''' text unchanged.
    ''' </summary>
    Private Function Find(ByVal vFind As String, _
     Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' A new layout passed here replaces the structure in the inner object; the field list that
    ''' InitFields built is not reapplied afterwards.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property
    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True; all four arguments are forwarded as given.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns the inner object's collection, the one InitFields filled, rather than a list kept by
    ''' this class.
    ''' </summary>
    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property
    
    ''' <summary>
    ''' COM callers that use let_Field go through the Field setter, so they get the same
    ''' reference-versus-value and dotted-name handling.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Me.Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter passes the name unchanged, dotted or not; only the setter splits on a dot.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types, so the TypeOf test keeps them on the value path; other
            ' object references, arrays included, are assigned with property-Set semantics. VB's
            ' And evaluates both sides.
            If IsReference(Value) And Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            Else
                Dim p As Integer
                ' InStr is 1-based and returns 0 when there is no dot. For "BBOOKING.ID" it
                ' returns 9, so Left gives "BBOOKING" and Mid from 10 gives "ID".
                p = InStr(1, pIndex, ".")
                If p > 0 Then
                    ' MultiBinding is switched on in the inner object before the write reaches the
                    ' linked object, and nothing in this class switches it off again.
                    mData.let_Attributes(ISAFObjectAttributeEnum.ISAFObjAtt_MultiBinding, True)
                    Dim oField As ISAFObject
                    ' The part before the dot must name a field whose value is an ISAFObject, such
                    ' as a link field; any other value makes this conversion throw, and Nothing
                    ' makes the next line throw.
                    oField = mData.Field(Left(pIndex, p - 1))
                    ' Only the first dot is used, so "A.B.C" hands "B.C" on for the linked object
                    ' to resolve.
                    oField.Field(Mid(pIndex, p + 1)) = Value
                Else
                    ' Plain values without a dot take the inner object's let_Field path.
                    mData.let_Field(pIndex, Value)
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' Returns True whenever the inner object reports valid; the EOF branch and the final line both
    ''' return True in that case. The extra work happens only when the inner object reports invalid.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim v As Boolean
            v = mData.IsValid
            If v = False Then
                ' The text is kept here because the Attributes getter answers ErrorDescription
                ' from this field instead of asking the inner object.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.ISAFObjAtt_ErrorDescription)
                IsValid = False
                Exit Property
            End If
            If mData.EOF Then
                IsValid = True
                Exit Property
            End If
            IsValid = v
        End Get
    End Property

    ''' <summary>
    ''' Bookmarks are opaque values from the inner object and are only meaningful when handed back
    ''' to the same object.
    ''' </summary>
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Routes COM let_Attributes calls through the setter, so references and plain values are split
    ''' the same way as in Field.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Me.Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The setter always writes to mData, but the getter answers six indices itself, so for those
    ''' six a value set here is never read back.
    ''' </summary>
    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Set(ByVal Value As Object)
            ' Same split as the Field setter: non-string references use Set semantics and
            ' everything else goes through let_Attributes. No dotted names are handled here.
            If IsReference(Value) And Not TypeOf (Value) Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
        Get
            ' Six indices are answered locally and each ends with Exit Property; any other index
            ' falls through to the inner object at the end.
            Select Case index
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAtt_RowCustomParams
                    Dim params As SAFParamsTypeLib.ISAFParams
                    ' A new params collection is built on every read, so callers never share or
                    ' change one instance; this needs SAFConnect to be set.
                    params = mSAFConnect.Parent.newISAFParams()
                    ' "Clustered" names IDBBooking and "Primary" names ID, the field InitFields
                    ' gives IndexType 2.
                    SAFServFunctions.ParamsValue(params, "Clustered") = "IDBBooking"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    ' Each I_BBookingRow_<column> entry stores its column under "Field_1"; the
                    ' five columns are the ones given IndexType 1 in InitFields.
                    SAFServFunctions.ParamsValue(params, "I_BBookingRow_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(params, "I_BBookingRow_IDD_GRCOMPANY", "Field_1") = "IDD_GRCOMPANY"
                    SAFServFunctions.ParamsValue(params, "I_BBookingRow_IDC_GRCOMPANY", "Field_1") = "IDC_GRCOMPANY"
                    SAFServFunctions.ParamsValue(params, "I_BBookingRow_IDD_ACCOUNT", "Field_1") = "IDD_ACCOUNT"
                    SAFServFunctions.ParamsValue(params, "I_BBookingRow_IDC_ACCOUNT", "Field_1") = "IDC_ACCOUNT"
                    Attributes = params
                    Exit Property
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAtt_RowDependency
                    ' Upper bounds of 1 and 2 give two rows of three cells; each row holds an
                    ' object type name, the column in that type that refers to this row, and
                    ' False.
                    Dim vRes(1, 2) As Object
                    vRes(0, 0) = "BPStatementRow"
                    vRes(0, 1) = "IDBBOOKINGROW"
                    vRes(0, 2) = False
                    vRes(1, 0) = "BPGLedgerRow"
                    vRes(1, 1) = "IDBBOOKINGROW"
                    vRes(1, 2) = False
                    ' Both dependent types name IDBBOOKINGROW as their referring column, and both
                    ' carry the same False in the third cell.
                    Attributes = vRes
                    Exit Property
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAtt_ErrorDescription
                    ' This returns "" until IsValid has seen an invalid state, and after that the
                    ' last failure's text, because a later successful IsValid does not clear it.
                    Attributes = mErrorDescription
                    Exit Property
                ' The answer is fixed, so setting IsReadOnly through the setter changes only the
                ' inner object and does not change what this getter returns.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAtt_IsReadOnly
                    Attributes = False
                    Exit Property
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAtt_IgnoreMaxRec
                    Attributes = True
                    Exit Property
                ' 54 is returned as a fixed value and never read from the inner object.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ISAFObjAtt_SYS_LINK_ATTRIBUTES
                    Attributes = 54
                    Exit Property
            End Select
            ' All other indices, such as the MultiBinding flag set by the Field setter, come from
            ' the inner object.
            Attributes = mData.Attributes(index)
        End Get
    End Property

    ''' <summary>
    ''' Tag is kept by the inner object, not in a field of this class.
    ''' </summary>
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property
    ''' <summary>
    ''' Written only in IsValid and read only by the Attributes getter; it starts as "" so the
    ''' attribute never returns Nothing.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Must be the first member a caller sets: every delegating member needs mData, which only this
    ''' setter creates.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment builds mData. Later assignments replace mSAFConnect, which
            ' Execute and the Attributes getter use, while the inner object keeps the connection
            ' it was first given.
            If IsNothing(mData) Then
                ' The inner object gets its parent and connection before InitFields runs, and
                ' InitFields runs last.
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's Parent always points back to this wrapper; the Parent exposed
                ' by this class is the separate mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored locally and not forwarded, so callers setting Parent never replace the inner object's
    ''' link back to this wrapper.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until a caller assigns Parent; nothing in this class reads it except the Parent
    ''' getter.
    ''' </summary>
    Private mParent As ISAFObject
End Class
