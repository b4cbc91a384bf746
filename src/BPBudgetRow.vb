' Budget-row record object exposed to COM that hands almost all of its work to an inner ISAFObject
' obtained from the connection. The first assignment of SAFConnect creates that inner object,
' points it back at this wrapper, and runs InitFields to define the column layout and base query.
' Every other member dereferences the inner object, so SAFConnect must be set first. Navigation,
' editing and query members pass straight through. The Field and Attributes setters split object
' values from plain values, and dotted field names write into a linked object. The Attributes
' getter answers index parameters, error text and two flags locally, and IsValid stores the inner
' error text for the ErrorDetails attribute.
Option Compare Text
Option Explicit On

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.SAFFindDirectionEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SortTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.SelectTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
''' <summary>
''' ClassInterfaceType.None means no class interface is generated, so COM clients reach this class
''' only through ISAFObject. The ProgId is the name used to create it by late binding.
''' </summary>
<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("BPBudgetRow_NET.BPBudgetRow")> _
Public Class BPBudgetRow
    Implements ISAFObject

    'Data Members
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real work. It stays Nothing until SAFConnect is first set, and
    ''' every forwarding member throws a NullReferenceException before then.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Held only for the Parent property. It is not passed on to mData, whose own Parent is this
    ''' wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Error text that IsValid copies from the inner object and that Attributes(ErrorDetails)
    ''' returns. It starts empty and is only overwritten on a later failure, so a success that
    ''' follows leaves the old text in place.
    ''' </summary>
    Private mErrorDescription As String

    ''' <summary>
    ''' Only clears the error text. The inner object is created later, in the SAFConnect setter.
    ''' </summary>
    Public Sub New()
        mErrorDescription = ""

    End Sub
    ''' <summary>
    ''' pID is an Integer, so its Nothing default is 0, and CBool(0) is False. An ID entry is
    ''' therefore written only for a nonzero pID; for example, pID = 42 stores 42 under the path
    ''' {"ID","1"}. When the caller supplies params, pID is ignored.
    ''' </summary>
    Private Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = Nothing) As Object Implements ISAFObject.Execute
        'Parse Parameters
        If params Is Nothing Then
            ' params is ByRef, so a caller that passed Nothing gets this newly built params object
            ' back. Building it needs mSAFConnect.
            params = mSAFConnect.Parent.newISAFParams
            If CBool(pID) Then
                ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If

        Dim nameU As String = name
        ' The command name and params go to the inner object unchanged, and its result is returned
        ' as is.
        Execute = mData.Execute(name, params)

    End Function
    ''' <summary>
    ''' Clear empties the collection first, so repeated runs do not duplicate columns. Each field is
    ''' then made with NewField, configured and added, so the collection's order follows this
    ''' sequence.
    ''' </summary>
    Private Sub InitFields()
        Dim vField As ISAFField
        Dim vFields As ISAFFields
        vFields = mData.Fields
        vFields.Clear()
        vField = vFields.NewField()
        ' Integer primary key. It is marked NoUpdateField, so it is excluded from updates while
        ' still flagged Accessible.
        With vField
            .Name = "ID"
            .FType = SAFDTInteger
            .Attributes(Accessible) = True
            .Attributes(NoUpdateField) = True
            .IndexType = Primary
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Long-integer column marked NoUpdateField. Unlike the columns after it, it is not
            ' given UpdateField.
            .Name = "SYS_FLAGS"
            .FType = SAFDTLongInteger
            .Attributes(NoUpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Updatable integer column.
            .Name = "SORTNO"
            .FType = SAFDTInteger
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' LEVEL6 through LEVEL1 are updatable long integers, added in descending order.
            .Name = "LEVEL6"
            .FType = SAFDTLongInteger
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "LEVEL5"
            .FType = SAFDTLongInteger
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "LEVEL4"
            .FType = SAFDTLongInteger
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "LEVEL3"
            .FType = SAFDTLongInteger
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "LEVEL2"
            .FType = SAFDTLongInteger
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "LEVEL1"
            .FType = SAFDTLongInteger
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Each B-number group adds four updatable floats in the order FAMOUNTREF, FAMOUNT,
            ' AMOUNTREF, AMOUNT. The twelve groups make 48 float columns.
            .Name = "B9FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B9FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B9AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B9AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B8FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B8FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B8AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B8AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B7FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B7FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B7AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B7AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B6FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B6FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B6AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B6AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B5FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B5FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B5AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B5AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B4FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B4FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B4AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B4AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B3FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B3FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B3AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B3AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B2FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B2FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B2AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B2AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B1FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B1FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B1AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B1AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' After B1 the sequence continues with B12, B11 and B10, so field positions do not
            ' follow numeric order.
            .Name = "B12FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B12FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B12AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B12AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B11FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B11FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B11AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B11AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B10FAMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B10FAMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B10AMOUNTREF"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            .Name = "B10AMOUNT"
            .FType = SAFDTFloat
            .Attributes(UpdateField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Integer key column that is neither updated nor selected. It is the only field so far
            ' marked Secondary, and the LinkObjectParams index I_BPBudgetRow_IDBPBUDGET names it.
            .Name = "IDBPBUDGET"
            .FType = SAFDTInteger
            .Attributes(NoUpdateField) = True
            .Attributes(NoSelectField) = True
            .IndexType = Secondary
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Same non-updated, non-selected integer column as the one above, but it has no
            ' IndexType and no entry in LinkObjectParams.
            .Name = "IDSAFUSER"
            .FType = SAFDTInteger
            .Attributes(NoUpdateField) = True
            .Attributes(NoSelectField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Marked Secondary, matching the I_BPBudgetRow_IDBQSTATEMENTROW index in
            ' LinkObjectParams.
            .Name = "IDBQSTATEMENTROW"
            .FType = SAFDTInteger
            .Attributes(NoUpdateField) = True
            .Attributes(NoSelectField) = True
            .IndexType = Secondary
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Not indexed, like IDSAFUSER.
            .Name = "IDBQBUDGETROW"
            .FType = SAFDTInteger
            .Attributes(NoUpdateField) = True
            .Attributes(NoSelectField) = True
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Link field to the BPBUDGET object using JOIN_OUT. LinkProperty pairs the name ID
            ' with the local column IDBPBUDGET, which fits the ID=<?> query form. A dotted write
            ' such as "BPBUDGET.X" reads this field as an ISAFObject.
            .Name = "BPBUDGET"
            .FType = SAFDTLink
            .LinkObject = "BPBUDGET"
            .LinkAttributes = JOIN_OUT
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBPBUDGET"
            End With
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Same link pattern, pairing ID with IDSAFUSER.
            .Name = "SAFUSER"
            .FType = SAFDTLink
            .LinkObject = "SAFUSER"
            .LinkAttributes = JOIN_OUT
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDSAFUSER"
            End With
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Same link pattern, pairing ID with IDBQSTATEMENTROW.
            .Name = "BQSTATEMENTROW"
            .FType = SAFDTLink
            .LinkObject = "BQSTATEMENTROW"
            .LinkAttributes = JOIN_OUT
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQSTATEMENTROW"
            End With
        End With
        vFields.Add(vField)
        vField = vFields.NewField()
        With vField
            ' Same link pattern, pairing ID with IDBQBUDGETROW.
            .Name = "BQBUDGETROW"
            .FType = SAFDTLink
            .LinkObject = "BQBUDGETROW"
            .LinkAttributes = JOIN_OUT
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQBUDGETROW"
            End With
        End With
        vFields.Add(vField)
        ' Base query, set after the fields are defined. A later Query assignment replaces it.
        mData.Query = "SELECT * FROM BPBUDGETROW"
    End Sub

    ''' <summary>
    ''' Fixed type name, independent of the connection.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "BPBudgetRow"
        End Get
    End Property

    ''' <summary>
    ''' Init and the editing and navigation functions below forward to the inner object and return
    ''' its Boolean unchanged. Success and failure are therefore decided there, not here.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew()
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        Update = mData.Update()
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete()
    End Function

    ''' <summary>
    ''' When start is omitted, Nothing is forwarded with the offset.
    ''' </summary>
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec()
    End Function

    ''' <summary>
    ''' Row count comes from the inner object.
    ''' </summary>
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    ''' <summary>
    ''' The defaults (memberQuery True, deep False, localQuery False) are forwarded as given.
    ''' Callers that omit arguments get exactly these values.
    ''' </summary>
    Private Function Requery(Optional ByVal memberQuery As Boolean = True, _
                             Optional ByVal deep As Boolean = False, _
                             Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery

        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' Searches forward by default, because direction defaults to SAFNext.
    ''' </summary>
    Private Function Find(ByVal vFind As String, _
                          Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFNext) As Boolean Implements ISAFObject.Find

        Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' The new field set goes to the inner object. The layout from InitFields is not reapplied
    ''' here.
    ''' </summary>
    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure

        ChangeStructure = mData.ChangeStructure(newFields)

    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty()
        End Get

    End Property

    ''' <summary>
    ''' rows defaults to -1 and includeBookmarks to True. Both are forwarded untouched, so their
    ''' meaning is set by the inner object.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, _
                             Optional ByVal start As Object = Nothing, _
                             Optional ByVal fields As Object = Nothing, _
                             Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows

        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    ''' <summary>
    ''' Returns what the inner object's Fields property gives, the same property InitFields fills
    ''' through.
    ''' </summary>
    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routes through the Field property setter, so the object-versus-value split and dotted names
    ''' apply to let-style calls as well.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' Routes through the Attributes setter for the same object-versus-value split.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    ''' <summary>
    ''' The getter reads the inner field directly. Dotted names are handled only by the setter.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Strings are reference types, so they are excluded here to be treated as plain
            ' values. Object values go through the Field property even when pIndex contains a dot.
            If IsReference(value) And Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' InStr returns the first dot's position, and a nonzero result counts as True. For
                ' "BPBUDGET.NAME", i is 9, so the link field is "BPBUDGET" (Left, 8 chars) and
                ' "NAME" (from position 10) is written on the linked object. Only the first dot
                ' splits the name, so "A.B.C" sends "B.C" onward.
                If InStr(1, pIndex, ".") Then
                    ' FollowStructure is switched on before the link field is read and is not
                    ' switched back off here.
                    mData.let_Attributes(ISAFObjectAttributeEnum.FollowStructure, True)
                    Dim i As Integer = InStr(1, pIndex, ".")
                    ' The prefix must name a field whose value converts to ISAFObject. A value
                    ' that cannot be converted throws here, and a Nothing value throws on the next
                    ' line.
                    Dim vObj As ISAFObject = mData.Field(Left(pIndex, i - 1))
                    vObj.Field(Mid(pIndex, i + 1)) = value
                Else
                    ' Plain values without a dot are written with let_Field.
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sort order is stored and read entirely by the inner object.
    ''' </summary>
    Private Property Order() As String Implements ISAFObject.Order
        Get
            Order = mData.Order()
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set

    End Property

    ''' <summary>
    ''' Filter text passes through unchanged.
    ''' </summary>
    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Filter = mData.Filter()
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this replaces the SELECT installed by InitFields.
    ''' </summary>
    Private Property Query() As String Implements ISAFObject.Query
        Get
            Query = mData.Query()
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set

    End Property

    ''' <summary>
    ''' Beginning-of-file state comes from the inner object.
    ''' </summary>
    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF

        End Get

    End Property

    ''' <summary>
    ''' End-of-file state comes from the inner object.
    ''' </summary>
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF()
        End Get

    End Property

    ''' <summary>
    ''' A failed check stores the inner error details and returns False. Past that check, result is
    ''' True, so both remaining returns give True, with or without EOF.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim result As Boolean = mData.IsValid

            If Not result Then
                ' CStr turns the attribute into text so that the ErrorDetails getter can return it
                ' later.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.ErrorDetails))
                Return False
            End If

            If mData.EOF Then Return True

            Return result

        End Get

    End Property

    ''' <summary>
    ''' The bookmark value is stored and interpreted by the inner object.
    ''' </summary>
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' Four attributes are answered here; every other attribute is read from the inner object.
    ''' </summary>
    Private Property Attributes(ByVal pIndex As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim vParams As ISAFParams
            Select Case pIndex

                ' A new params object is built on each read. Clustered and Primary both name ID,
                ' and each named index lists its single column under Field_1. The two named
                ' indexes match the columns marked Secondary in InitFields.
                Case ISAFObjectAttributeEnum.LinkObjectParams
                    vParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(vParams, New String() {"Clustered"}) = "ID"
                    ParamsValue(vParams, New String() {"Primary"}) = "ID"

                    ParamsValue(vParams, New String() {"I_BPBudgetRow_IDBPBUDGET", _
                                                       "Field_1"}) = _
                    "IDBPBUDGET"

                    ParamsValue(vParams, New String() {"I_BPBudgetRow_IDBQSTATEMENTROW", _
                                                       "Field_1"}) = _
                    "IDBQSTATEMENTROW"

                    Attributes = vParams

                ' Returns the text saved by IsValid, not the inner object's own ErrorDetails.
                Case ISAFObjectAttributeEnum.ErrorDetails
                    Attributes = mErrorDescription

                ' Always reports False. A LockObject value set through the setter still reaches
                ' the inner object but is never read back here.
                Case ISAFObjectAttributeEnum.LockObject
                    Attributes = False

                ' Always reports False, like LockObject.
                Case ISAFObjectAttributeEnum.LookupLevel
                    Attributes = False

                Case Else
                    Attributes = mData.Attributes(pIndex)

            End Select


        End Get
        Set(ByVal value As Object)
            ' Same object-versus-value split as the Field setter, with strings counted as values.
            If IsReference(value) And Not TypeOf value Is String Then
                mData.Attributes(pIndex) = value
            Else
                mData.let_Attributes(pIndex, value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Tag is stored on the inner object, not on this wrapper.
    ''' </summary>
    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment builds the inner object. Later assignments change mSAFConnect
    ''' alone, while the inner object keeps the connection it was given first and its fields are not
    ''' rebuilt.
    ''' </summary>
    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal pValue As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = pValue
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object's Parent is this wrapper, while this wrapper's own parent stays
                ' in mParent.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields runs last because it needs mData to exist.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Independent of the inner object's Parent, which the SAFConnect setter fixes to this wrapper.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
