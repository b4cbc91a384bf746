' Wraps a COM-visible ISAFObject around an inner ISAFObject, mData, and forwards almost every
' member to it. The first assignment of SAFConnect creates mData from the connection, makes this
' wrapper its parent, and runs InitFields. InitFields defines the BPGLEDGERROW schema: a key,
' flags, category booleans, debit and credit figures, reference IDs, and pointer fields that link
' those IDs to other objects. It then sets the base SELECT. Only a few members add logic of their
' own: Execute builds default params, the Field setter sends dotted names to linked objects, and
' Attributes answers some indexes itself. SAFConnect must be set before any member that touches
' mData.
Option Strict On
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None stops .NET from generating a class interface, and ComDefaultInterface
''' makes ISAFObject the default. COM clients that create this class through the ProgId therefore
''' see only the ISAFObject members. That is why every member below is Private and reachable only
''' through its Implements clause.
''' </summary>
<ProgId("BPGLedgerRow_NET.BPGLedgerRow"), _
 ClassInterface(ClassInterfaceType.None), _
 ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), _
 ComVisible(True)> _
Public Class BPGLedgerRow
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' The connection given through the SAFConnect property. It is the source of the inner mData
    ''' object, and through its Parent it supplies the fresh params objects that Execute and the
    ''' Params attribute build. It is Nothing until SAFConnect is set, so those paths fail before
    ''' then.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that holds the field definitions, the query and the record set. It is
    ''' Nothing until SAFConnect is first assigned. Every delegating member, including Init, Count
    ''' and Field, therefore throws NullReferenceException if it is called earlier.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Stored and returned only by the Parent property. It is not handed to mData, whose own Parent
    ''' is set to this wrapper in the SAFConnect setter.
    ''' </summary>
    Dim mParent As ISAFObject

    ''' <summary>
    ''' The text returned when the Errors attribute is read. It starts as an empty string, and the
    ''' Errors index is answered from this field rather than from mData.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Returns True without consulting mData, so the object reports itself valid even before
    ''' SAFConnect has been set and no fields exist.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Forwards a named command to mData. When the caller passes no params, it first creates a
    ''' params object and, if pID is given, stores it under "ID". Because params is ByRef, a caller
    ''' that passed a variable holding Nothing gets the newly created params object back in that
    ''' variable.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            ' Needs mSAFConnect and its Parent to be set. Calling Execute without params before
            ' SAFConnect is assigned throws here.
            params = mSAFConnect.Parent.newISAFParams
            ' pID is an Integer, so its Nothing default is 0, and this test is the same as pID <>
            ' 0. An explicit ID of 0 is therefore treated like an omitted one and is not written.
            ' Execute("X", , 42) produces new params holding ID = 42.
            If pID <> Nothing Then
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
        ' The Select has no Case branches, so no command name is handled locally. Every name,
        ' known or not, reaches mData.Execute unchanged.
        Select Case name
        End Select
        ' Passes either the caller's params or the ones built above. The result of mData is
        ' returned as is.
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the complete field list of mData in one pass. It is called only from the SAFConnect
    ''' setter, once, right after mData is created. Each block calls fs.newField, sets name, type
    ''' and attributes inside a With block, and then calls fs.Add. Keeping that order matters
    ''' because PId is reused for every field. The columns come first, the pointer fields follow,
    ''' and the base query is set last.
    ''' </summary>
    Private Sub InitFields()
        Dim fs As SAFTypeLibNET.ISAFFields

        fs = mData.Fields
        ' Empties whatever field set mData already had, so after this method the set holds exactly
        ' the definitions added below.
        fs.Clear()
        Dim PId As SAFTypeLibNET.ISAFField

        'ID
        PId = fs.newField
        ' Each pointer field further down uses LinkQuery "ID=<?>" with a LinkProperty named ID, so
        ' linked objects are matched on their own ID column in the same way.
        With PId
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.ReadOnly) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.Sorted

        End With
        fs.Add(PId)

        ' SYS_FLAGS
        PId = fs.newField
        ' A mandatory integer, and unlike most of the following columns it is not marked
        ' IsFICategory. It is also the only non-key column flagged Mandatory without being a
        ' reference.
        With PId
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.dtInteger
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
        End With
        fs.Add(PId)


        'TYPE
        PId = fs.newField
        ' A one-character string (Size = 1) marked IsFICategory.
        With PId
            .Name = "TYPE"
            .FType = SAFTypeLibNET.SAFDataType.dtString
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        'SOURCEDOCNO
        PId = fs.newField
        ' A string limited to 127 characters. It is both Deferred and IsFICategory, and it is the
        ' only field in this method flagged Deferred.
        With PId
            .Name = "SOURCEDOCNO"
            .FType = SAFTypeLibNET.SAFDataType.dtString
            .Size = 127
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Deferred) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' This block starts a run of 20 boolean flags, from REQWORKER through REQDRSTORE, each
        ' marked IsFICategory and with no other attributes. The register flags are added in
        ' descending order, 5 down to 1, for both the GB and GA groups. The matching ID and
        ' pointer fields later in the method ascend from 1 to 5.
        PId = fs.newField
        With PId
            .Name = "REQWORKER"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQQUANTITY"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGRTAX"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQEREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        PId = fs.newField
        With PId
            .Name = "REQDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.dtBoolean
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        'DOCNO
        PId = fs.newField
        ' A long marked IsFICategory, with no Mandatory or index settings. It is separate from
        ' IDGDOCUMENT, which is the mandatory reference column defined later.
        With PId
            .Name = "DOCNO"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITQIB
        PId = fs.newField
        ' The debit figures start here. DEBITQIB, DEBITQFLOW and DEBITQFB are dtCurrency, while
        ' the IB, FLOW and FB amounts that follow are dtFloat, each with BASE and REF variants.
        ' The credit group mirrors this layout exactly, and DEALDATE sits between the two groups.
        With PId
            .Name = "DEBITQIB"
            .FType = SAFTypeLibNET.SAFDataType.dtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITQFLOW
        PId = fs.newField
        With PId
            .Name = "DEBITQFLOW"
            .FType = SAFTypeLibNET.SAFDataType.dtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITQFB
        PId = fs.newField
        With PId
            .Name = "DEBITQFB"
            .FType = SAFTypeLibNET.SAFDataType.dtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITIB
        PId = fs.newField
        ' The dtFloat debit amounts come in three groups of three: plain, BASE and REF, for each
        ' of IB, FLOW and FB. That gives nine float columns, paired with the nine CREDIT columns
        ' defined after DEALDATE.
        With PId
            .Name = "DEBITIB"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITIBBASE
        PId = fs.newField
        With PId
            .Name = "DEBITIBBASE"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITIBREF
        PId = fs.newField
        With PId
            .Name = "DEBITIBREF"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITFLOW
        PId = fs.newField
        With PId
            .Name = "DEBITFLOW"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITFLOWBASE
        PId = fs.newField
        With PId
            .Name = "DEBITFLOWBASE"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITFLOWREF
        PId = fs.newField
        With PId
            .Name = "DEBITFLOWREF"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITFB
        PId = fs.newField
        With PId
            .Name = "DEBITFB"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITFBBASE
        PId = fs.newField
        With PId
            .Name = "DEBITFBBASE"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEBITFBREF
        PId = fs.newField
        With PId
            .Name = "DEBITFBREF"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' DEALDATE
        PId = fs.newField
        ' The only dtDate column, marked IsFICategory like the debit and credit figures around it.
        With PId
            .Name = "DEALDATE"
            .FType = SAFTypeLibNET.SAFDataType.dtDate
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITQIB
        PId = fs.newField
        ' The credit side mirrors the debit side: three dtCurrency quantities, then nine dtFloat
        ' amounts in the IB, FLOW and FB groups with BASE and REF variants. Every one is marked
        ' IsFICategory.
        With PId
            .Name = "CREDITQIB"
            .FType = SAFTypeLibNET.SAFDataType.dtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITQFLOW
        PId = fs.newField
        With PId
            .Name = "CREDITQFLOW"
            .FType = SAFTypeLibNET.SAFDataType.dtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITQFB
        PId = fs.newField
        With PId
            .Name = "CREDITQFB"
            .FType = SAFTypeLibNET.SAFDataType.dtCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITIB
        PId = fs.newField
        With PId
            .Name = "CREDITIB"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITIBBASE
        PId = fs.newField
        With PId
            .Name = "CREDITIBBASE"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITIBREF
        PId = fs.newField
        With PId
            .Name = "CREDITIBREF"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITFLOW
        PId = fs.newField
        With PId
            .Name = "CREDITFLOW"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITFLOWBASE
        PId = fs.newField
        With PId
            .Name = "CREDITFLOWBASE"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITFLOWREF
        PId = fs.newField
        With PId
            .Name = "CREDITFLOWREF"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITFB
        PId = fs.newField
        With PId
            .Name = "CREDITFB"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITFBBASE
        PId = fs.newField
        With PId
            .Name = "CREDITFBBASE"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' CREDITFBREF
        PId = fs.newField
        With PId
            .Name = "CREDITFBREF"
            .FType = SAFTypeLibNET.SAFDataType.dtFloat
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.IsFICategory) = True

        End With
        fs.Add(PId)
        ' IDBPGLEDGER
        PId = fs.newField
        ' The first reference column. It is mandatory, flagged Reference and kept in a NonUnique
        ' index, so many rows may carry the same value. The Params attribute declares the index
        ' I_BPGLedgerRow_IDBPGLEDGER on this column. The BPGLEDGER pointer field takes its value
        ' from here.
        With PId
            .Name = "IDBPGLEDGER"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.NonUnique
        End With
        fs.Add(PId)
        ' IDGAREGISTER1
        PId = fs.newField
        ' From here on, each ID... column is a mandatory long flagged Reference. Apart from
        ' IDBPGLEDGER and IDBRACCOUNT, none of them sets an IndexType. Each has a same-named
        ' pointer field without the ID prefix further down.
        With PId
            .Name = "IDGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGAREGISTER2
        PId = fs.newField
        With PId
            .Name = "IDGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGAREGISTER3
        PId = fs.newField
        With PId
            .Name = "IDGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGAREGISTER4
        PId = fs.newField
        With PId
            .Name = "IDGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGAREGISTER5
        PId = fs.newField
        With PId
            .Name = "IDGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGBREGISTER1
        PId = fs.newField
        With PId
            .Name = "IDGBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGBREGISTER2
        PId = fs.newField
        With PId
            .Name = "IDGBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGBREGISTER3
        PId = fs.newField
        With PId
            .Name = "IDGBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGBREGISTER4
        PId = fs.newField
        With PId
            .Name = "IDGBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGBREGISTER5
        PId = fs.newField
        With PId
            .Name = "IDGBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGAREGISTER1
        PId = fs.newField
        ' The IDCORRESP... columns pair with the plain ID columns: five GA registers, five GB
        ' registers, and later project, article, department, store, tax, account, company, worker
        ' and employee. The pointer fields built from them link to the same object types as their
        ' non-CORRESP partners.
        With PId
            .Name = "IDCORRESPGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGAREGISTER2
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGAREGISTER3
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGAREGISTER4
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGAREGISTER5
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGBREGISTER1
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGBREGISTER2
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGBREGISTER3
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGBREGISTER4
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGBREGISTER5
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGRCURRENCY
        PId = fs.newField
        ' The currency reference has no CORRESP counterpart in this method. GRCURRENCY is the only
        ' linked object without such a pair.
        With PId
            .Name = "IDGRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGRPROJECT
        PId = fs.newField
        With PId
            .Name = "IDGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGRPROJECT
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGRARTICLE
        PId = fs.newField
        With PId
            .Name = "IDGRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGRARTICLE
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGRDEPARTMENT
        PId = fs.newField
        With PId
            .Name = "IDGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGRDEPARTMENT
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDDRSTORE
        PId = fs.newField
        With PId
            .Name = "IDDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPDRSTORE
        PId = fs.newField
        With PId
            .Name = "IDCORRESPDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGRTAX
        PId = fs.newField
        With PId
            .Name = "IDGRTAX"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGRTAX
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGRTAX"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDSAFUSER
        PId = fs.newField
        With PId
            .Name = "IDSAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDBRACCOUNT
        PId = fs.newField
        ' Mandatory reference kept in a NonUnique index. This matches the
        ' I_BPGLedgerRow_IDBRACCOUNT index that the Params attribute declares on this column.
        With PId
            .Name = "IDBRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.NonUnique
        End With
        fs.Add(PId)
        ' IDCORRESPBRACCOUNT
        PId = fs.newField
        With PId
            .Name = "IDCORRESPBRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPGRCOMPANY
        PId = fs.newField
        With PId
            .Name = "IDCORRESPGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGRCOMPANY
        PId = fs.newField
        With PId
            .Name = "IDGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPWORKER
        PId = fs.newField
        ' IDCORRESPWORKER and IDWORKER are referenced through the CORRESPWORKER and WORKER pointer
        ' fields. Those fields link to EREMPLOYEE objects, not to an object named WORKER.
        With PId
            .Name = "IDCORRESPWORKER"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDWORKER
        PId = fs.newField
        With PId
            .Name = "IDWORKER"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDCORRESPEREMPLOYEE
        PId = fs.newField
        With PId
            .Name = "IDCORRESPEREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDEREMPLOYEE
        PId = fs.newField
        With PId
            .Name = "IDEREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDGDOCUMENT
        PId = fs.newField
        ' IDGDOCUMENT and IDBBOOKINGROW are mandatory references without CORRESP partners. They
        ' back the GDOCUMENT and BBOOKINGROW pointer fields at the end of the method.
        With PId
            .Name = "IDGDOCUMENT"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' IDBBOOKINGROW
        PId = fs.newField
        With PId
            .Name = "IDBBOOKINGROW"
            .FType = SAFTypeLibNET.SAFDataType.dtLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Mandatory) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.Reference) = True
        End With
        fs.Add(PId)
        ' BPGLEDGER
        PId = fs.newField
        ' The first pointer field. dtPointer, with LinkObject naming the object type to resolve
        ' and LinkQuery "ID=<?>". LinkProperty pairs the linked side's ID with this row's
        ' IDBPGLEDGER column. The Field setter reads such a field's value as an ISAFObject when it
        ' handles a dotted name such as "BPGLEDGER.X".
        With PId
            .Name = "BPGLEDGER"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "BPGLEDGER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBPGLEDGER"
            End With

        End With
        fs.Add(PId)
        ' GAREGISTER1
        PId = fs.newField
        ' The five GA and five GB register pointers each link to their own object type
        ' (GAREGISTER1 to GAREGISTER5, GBREGISTER1 to GBREGISTER5). Each reads its ID from the
        ' matching IDGA... or IDGB... column.
        With PId
            .Name = "GAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER1"
            End With

        End With
        fs.Add(PId)
        ' GAREGISTER2
        PId = fs.newField
        With PId
            .Name = "GAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER2"
            End With

        End With
        fs.Add(PId)
        ' GAREGISTER3
        PId = fs.newField
        With PId
            .Name = "GAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER3"
            End With

        End With
        fs.Add(PId)
        ' GAREGISTER4
        PId = fs.newField
        With PId
            .Name = "GAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER4"
            End With

        End With
        fs.Add(PId)
        ' GAREGISTER5
        PId = fs.newField
        With PId
            .Name = "GAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGAREGISTER5"
            End With

        End With
        fs.Add(PId)
        ' GBREGISTER1
        PId = fs.newField
        With PId
            .Name = "GBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER1"
            End With

        End With
        fs.Add(PId)
        ' GBREGISTER2
        PId = fs.newField
        With PId
            .Name = "GBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER2"
            End With

        End With
        fs.Add(PId)
        ' GBREGISTER3
        PId = fs.newField
        With PId
            .Name = "GBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER3"
            End With

        End With
        fs.Add(PId)
        ' GBREGISTER4
        PId = fs.newField
        With PId
            .Name = "GBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER4"
            End With

        End With
        fs.Add(PId)
        ' GBREGISTER5
        PId = fs.newField
        With PId
            .Name = "GBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGBREGISTER5"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGAREGISTER1
        PId = fs.newField
        ' The CORRESP register pointers reuse the same LinkObject as their non-CORRESP partners.
        ' For example, CORRESPGAREGISTER1 also resolves against GAREGISTER1, but its LinkProperty
        ' reads IDCORRESPGAREGISTER1. Two pointer fields can therefore reach two different records
        ' of the same type.
        With PId
            .Name = "CORRESPGAREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGAREGISTER1"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGAREGISTER2
        PId = fs.newField
        With PId
            .Name = "CORRESPGAREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGAREGISTER2"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGAREGISTER3
        PId = fs.newField
        With PId
            .Name = "CORRESPGAREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGAREGISTER3"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGAREGISTER4
        PId = fs.newField
        With PId
            .Name = "CORRESPGAREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGAREGISTER4"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGAREGISTER5
        PId = fs.newField
        With PId
            .Name = "CORRESPGAREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GAREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGAREGISTER5"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGBREGISTER1
        PId = fs.newField
        With PId
            .Name = "CORRESPGBREGISTER1"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER1"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGBREGISTER1"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGBREGISTER2
        PId = fs.newField
        With PId
            .Name = "CORRESPGBREGISTER2"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER2"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGBREGISTER2"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGBREGISTER3
        PId = fs.newField
        With PId
            .Name = "CORRESPGBREGISTER3"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER3"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGBREGISTER3"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGBREGISTER4
        PId = fs.newField
        With PId
            .Name = "CORRESPGBREGISTER4"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER4"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGBREGISTER4"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGBREGISTER5
        PId = fs.newField
        With PId
            .Name = "CORRESPGBREGISTER5"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GBREGISTER5"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGBREGISTER5"
            End With

        End With
        fs.Add(PId)
        ' GRCURRENCY
        PId = fs.newField
        ' Only GRCURRENCY has no CORRESP companion, matching the single IDGRCURRENCY column.
        With PId
            .Name = "GRCURRENCY"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"
            End With

        End With
        fs.Add(PId)
        ' GRPROJECT
        PId = fs.newField
        With PId
            .Name = "GRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRPROJECT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGRPROJECT
        PId = fs.newField
        ' The same pairing pattern repeats for project, article, department, store, tax, account
        ' and company. The plain and CORRESP pointers share one LinkObject, and their LinkProperty
        ' values name different ID columns.
        With PId
            .Name = "CORRESPGRPROJECT"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRPROJECT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGRPROJECT"
            End With

        End With
        fs.Add(PId)
        ' GRARTICLE
        PId = fs.newField
        With PId
            .Name = "GRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRARTICLE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGRARTICLE
        PId = fs.newField
        With PId
            .Name = "CORRESPGRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRARTICLE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGRARTICLE"
            End With

        End With
        fs.Add(PId)
        ' GRDEPARTMENT
        PId = fs.newField
        With PId
            .Name = "GRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDEPARTMENT"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGRDEPARTMENT
        PId = fs.newField
        With PId
            .Name = "CORRESPGRDEPARTMENT"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRDEPARTMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGRDEPARTMENT"
            End With

        End With
        fs.Add(PId)
        ' DRSTORE
        PId = fs.newField
        With PId
            .Name = "DRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With

        End With
        fs.Add(PId)
        ' CORRESPDRSTORE
        PId = fs.newField
        With PId
            .Name = "CORRESPDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPDRSTORE"
            End With

        End With
        fs.Add(PId)
        ' GRTAX
        PId = fs.newField
        With PId
            .Name = "GRTAX"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGRTAX
        PId = fs.newField
        With PId
            .Name = "CORRESPGRTAX"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRTAX"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGRTAX"
            End With

        End With
        fs.Add(PId)
        ' SAFUSER
        PId = fs.newField
        With PId
            .Name = "SAFUSER"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "SAFUSER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With

        End With
        fs.Add(PId)
        ' BRACCOUNT
        PId = fs.newField
        With PId
            .Name = "BRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNT"
            End With

        End With
        fs.Add(PId)
        ' CORRESPBRACCOUNT
        PId = fs.newField
        With PId
            .Name = "CORRESPBRACCOUNT"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPBRACCOUNT"
            End With

        End With
        fs.Add(PId)
        ' CORRESPGRCOMPANY
        PId = fs.newField
        With PId
            .Name = "CORRESPGRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPGRCOMPANY"
            End With

        End With
        fs.Add(PId)
        ' GRCOMPANY
        PId = fs.newField
        With PId
            .Name = "GRCOMPANY"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With

        End With
        fs.Add(PId)
        ' CORRESPWORKER
        PId = fs.newField
        ' CORRESPWORKER, WORKER, CORRESPEREMPLOYEE and EREMPLOYEE all resolve against the
        ' EREMPLOYEE object type. They differ only in which ID column supplies the lookup value.
        With PId
            .Name = "CORRESPWORKER"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPWORKER"
            End With

        End With
        fs.Add(PId)
        ' WORKER
        PId = fs.newField
        With PId
            .Name = "WORKER"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With

        End With
        fs.Add(PId)
        ' CORRESPEREMPLOYEE
        PId = fs.newField
        With PId
            .Name = "CORRESPEREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDCORRESPEREMPLOYEE"
            End With

        End With
        fs.Add(PId)
        ' EREMPLOYEE
        PId = fs.newField
        With PId
            .Name = "EREMPLOYEE"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDEREMPLOYEE"
            End With

        End With
        fs.Add(PId)
        ' GDOCUMENT
        PId = fs.newField
        With PId
            .Name = "GDOCUMENT"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGDOCUMENT"
            End With

        End With
        fs.Add(PId)
        ' BBOOKINGROW
        PId = fs.newField
        ' The last pointer field, after which the field list is complete.
        With PId
            .Name = "BBOOKINGROW"
            .FType = SAFTypeLibNET.SAFDataType.dtPointer
            .LinkObject = "BBOOKINGROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.omsoInternalParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBBOOKINGROW"
            End With

        End With
        fs.Add(PId)
        ' Sets the base query after all fields are defined. The Query property can later replace
        ' it, because its setter writes straight to mData.Query.
        mData.Query = "SELECT * FROM BPGLEDGERROW"
    End Sub

    ''' <summary>
    ''' A fixed type name that does not depend on mData, so it can be read before SAFConnect is set.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "BPGLedgerRow"
        End Get
    End Property

    ''' <summary>
    ''' Delegates to mData. It requires SAFConnect to have been set, because mData and its fields
    ''' exist only after that.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    ''' <summary>
    ''' AddNew, Update, CancelUpdate and Delete pass straight to mData and return its Boolean
    ''' unchanged. No checks of mandatory or read-only fields happen in this wrapper.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function

    ''' <summary>
    ''' Forwards the offset and optional start position unchanged. When start is omitted, Nothing is
    ''' passed on as is.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    ''' <summary>
    ''' FirstRec, LastRec, PrevRec and NextRec are plain pass-throughs. Position state lives only in
    ''' mData, so BOF, EOF and Bookmark below report the effect of these calls.
    ''' </summary>
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec

    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec

    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec

    End Function

    ''' <summary>
    ''' The record count as reported by mData.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count

        End Get
    End Property

    ''' <summary>
    ''' Forwards all three switches with their defaults: memberQuery True, deep False, localQuery
    ''' False. An omitted argument therefore reaches mData with these values.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' Passes the search text and the direction, which defaults to 0, straight to mData.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Hands the new field set to mData. Afterwards the structure no longer has to match what
    ''' InitFields defined.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    ''' <summary>
    ''' Returns mData's link property. The wrapper keeps none of its own.
    ''' </summary>
    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Forwards all GetRows arguments; rows defaults to -1 and includeBookmarks to True.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    ''' <summary>
    ''' Returns the field collection mData exposes, which is the one InitFields filled.
    ''' </summary>
    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes the let-style entry point through the Field property setter, so both ways of
    ''' assigning a field share the same dotted-name and reference handling.
    ''' </summary>
    Private Sub ISAFObject_let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        ISAFObject_Field(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' Reads come straight from mData. Writes take one of three paths: object values other than
    ''' strings, names containing a dot, or everything else.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Reference types other than String are checked first. An object value is therefore
            ' assigned to mData under the full pIndex, even when the name contains a dot.
            ' IsReference treats String as a reference type, so strings are excluded explicitly
            ' and go to let_Field or the dotted path.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Field(pIndex) = value
            ElseIf (InStr(1, pIndex, ".") > 0) Then
                ' Switches UpdateOnDemand on for mData before the linked object is changed.
                ' Nothing in this property switches it back off.
                mData.let_Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.UpdateOnDemand, True)
                Dim idot As Integer, r As SAFTypeLibNET.ISAFObject
                ' Splits at the first dot only. For "GRTAX.NAME", idot is 6, Left gives "GRTAX"
                ' and Mid(pIndex, 7) gives "NAME". For "A.B.C", the linked object A receives the
                ' name "B.C".
                idot = InStr(1, pIndex, ".")
                ' The value of the pointer field before the dot is cast to ISAFObject. A
                ' non-object value throws InvalidCastException. A value of Nothing leaves r as
                ' Nothing, and the next line then throws NullReferenceException.
                r = CType(mData.Field(Left(pIndex, idot - 1)), SAFTypeLibNET.ISAFObject)
                r.Field(Mid(pIndex, idot + 1)) = value
            Else
                ' Plain values and strings on undotted names go through let_Field.
                mData.let_Field(pIndex, value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Order, Filter and Query are pure pass-throughs. Setting Query replaces the SELECT that
    ''' InitFields set.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
    ''' <summary>
    ''' BOF and EOF reflect mData's cursor after the navigation calls above.
    ''' </summary>
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' Reading and writing Bookmark both go to mData. A value read here can be assigned back to
    ''' return to that record.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Routes the let-style entry point through the Attributes property setter, so both ways of
    ''' assigning share the reference/value split.
    ''' </summary>
    Private Sub ISAFObject_let_Attributes(ByVal pIndex As SAFTypeLibNET.ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        ISAFObject_Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' The getter answers five indexes itself and sends every other index to mData. The setter
    ''' always writes to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Builds a new params object on every read. ID is named as both Clustered and
                ' Primary, and two indexes are declared, each with its single Field_1 column.
                ' These match the Sorted index on ID and the NonUnique indexes on IDBPGLEDGER and
                ' IDBRACCOUNT set in InitFields.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.Params
                    Dim par As SAFParamsTypeLib.ISAFParams
                    ' Depends on mSAFConnect, so reading Params before SAFConnect is set throws.
                    par = mSAFConnect.Parent.newISAFParams
                    ParamsValue(par, "Clustered") = "ID"
                    ParamsValue(par, "Primary") = "ID"
                    ParamsValue(par, "I_BPGLedgerRow_IDBPGLEDGER", "Field_1") = "IDBPGLEDGER"
                    ParamsValue(par, "I_BPGLedgerRow_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    Return par
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.Errors
                    ' Returns this wrapper's own error text, not anything held by mData.
                    Return mErrorDescription
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.Embedded
                    Return False 'This is not supported
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.ReadOnly
                    ' Always False from this getter, whatever has been written to mData for this
                    ' index.
                    Return False
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.IntrCacheUse
                    ' A fixed value returned without consulting mData.
                    Return 78
            End Select
            ' Every index not matched above is read from mData.
            Return mData.Attributes(index)
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: non-string objects use property assignment,
            ' and other values use let_Attributes. A write to Params, Errors, Embedded, ReadOnly
            ' or IntrCacheUse reaches mData, but reading that index back still returns the local
            ' answer from the getter.
            If (IsReference(value) AndAlso Not TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Tag is stored on mData, not in this wrapper.
    ''' </summary>
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored connection. The setter also creates and prepares mData on
    ''' first use.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect

        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates mData. Later assignments replace mSAFConnect but
            ' leave mData, its field set and its own SAFConnect as they were.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' mData's parent is this wrapper, not mParent. The wrapper-level Parent property
                ' is kept separately.
                mData.Parent = CType(Me, SAFTypeLibNET.ISAFObject)
                mData.SAFConnect = mSAFConnect
                ' Runs after mData has its parent and connection. Because of the guard above, it
                ' runs once per instance, so the field list is built a single time.
                InitFields()

            End If


        End Set
    End Property

    ''' <summary>
    ''' Stores and returns a parent supplied by the caller. The value is not passed to mData, and no
    ''' other member of this class reads it.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            mParent = Value
        End Set
    End Property
End Class
