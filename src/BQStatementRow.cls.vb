' Wraps an inner ISAFObject (mData) and exposes it to COM as a BQStatementRow table object: the
' SAFConnect setter creates mData once, builds its schema with InitFields and points its Query at
' BQSTATEMENTROW, and most interface members then simply forward to mData. The class adds its own
' behaviour in a few places. Update stamps a GUID into an empty DXCode and clears one SYS_FLAGS
' bit. Init and AddNew keep rows ordered by SortNo. Attributes answers some keys itself. Execute
' routes MoveRow and UpdateTableStruc locally. Field routes dotted names into linked objects.
' SAFConnect must be set to a non-Nothing connection before anything else is used, because every
' other member dereferences mData.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.SAFDataType
Imports Mellaria.SAF.SAFTypeLibNET.ISAFFieldAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.IndexTypeEnum
Imports Mellaria.SAF.SAFTypeLibNET.LinkAttributeEnum
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' The ProgId is the name COM clients use to create the class, and ClassInterfaceType.None with
''' ComDefaultInterface means COM callers see only ISAFObject. That is why the members below can be
''' Private: they are reached only through that interface.
''' </summary>
<ProgId("BQStatementRow_NET.BQStatementRow"), ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True)>
Public Class BQStatementRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection set through SAFConnect. It is used to create ISAFParams, read database options,
    ''' run SQL and create mData.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the records, schema and cursor. It is created only in the SAFConnect
    ''' setter, and almost every member below delegates to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. Nothing else in this class reads it, and it
    ''' is not passed on to mData.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled only by IsValid when mData reports it is invalid, and returned for
    ''' ISAFO_ErrorDescription. It stays empty until IsValid has failed at least once.
    ''' </summary>
    Private mErrorDescription As String = ""

#Region " Fields "

    '-----------------------------------------------------------------------------------------------------
    '   Funzione    : Update()
    '   Descrizione : Inserisce o modifica il record corrente
    '-----------------------------------------------------------------------------------------------------
    Private Function Update() As Boolean Implements ISAFObject.Update
        'Inserisce/modifica un record aggiornando l'oggetto contenuto
        If CStr(mData("DXCode")) = "" Then
            ' Gives every saved row a unique code. A row whose DXCode is empty gets a new GUID
            ' string, which is 36 characters and fits the 127-character DXCODE field. A row that
            ' already has a code keeps it, so repeated updates never change it. UpdateTableStruc
            ' fills the same gap for rows already in the table.
            mData.let_Field("DXCode", System.Guid.NewGuid.ToString)
        End If

        'Metto a False il SysFlags.borsino
        mData.let_Field("SYS_FLAGS", (CInt(mData("SYS_FLAGS")) And (CInt(mData("SYS_FLAGS")) Xor 256)))

        ' Both field writes above happen before the inner save, so they go out in the same update.
        ' The method returns whatever mData.Update reports. Worked example for the SYS_FLAGS step:
        ' X And (X Xor 256) clears only bit 256. For X = 257, 257 Xor 256 = 1 and 257 And 1 = 1.
        ' For X = 5, 5 Xor 256 = 261 and 5 And 261 = 5, so the value is unchanged.
        Update = mData.Update()

    End Function


    '-----------------------------------------------------------------------------------------------------
    '   Funzione    : Init()
    '   Descrizione : Inizializza l'oggetto
    '-----------------------------------------------------------------------------------------------------
    Private Function Init() As Boolean Implements ISAFObject.Init

        ' The order must be set before mData.Init so that the first load comes back sorted by
        ' SortNo. AddNew depends on that sorting to find the highest SortNo.
        mData.Order = "SortNo"
        ' The result of the inner Init is what the caller receives. The two cursor moves below do
        ' not change it.
        Init = mData.Init()

        ' The cursor goes to the last record first and then back to the first, so Init always ends
        ' with the first row current.
        mData.LastRec()
        mData.FirstRec()

    End Function


    '-----------------------------------------------------------------------------------------------------
    '   Funzione    : AddNew()
    '   Descrizione : Inserisce un record
    '-----------------------------------------------------------------------------------------------------
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew

        ' Holds the next sort number, read before the inner AddNew moves the cursor to the new
        ' blank record.
        Dim I As Integer

        ' The +1 only gives the highest SortNo while Order is still "SortNo", as Init sets it. If
        ' a caller changes Order or Filter, the last record may not hold the largest SortNo and
        ' the new row can get a duplicate. Example: last row has SortNo 7, so the new row gets 8.
        With mData
            'Vado sull'ultimo record
            .LastRec()

            'Gestione del sort no
            I = CInt(.Field("SortNo")) + 1

            'Aggiungo il record
            AddNew = .AddNew()

            ' The value must be written after .AddNew, because it belongs to the new record.
            ' Writing it before would overwrite the SortNo of the last existing row.
            .Field("SortNo") = I
        End With

    End Function


    '-----------------------------------------------------------------------------------------------------
    '   Funzione    : attributes
    '   Descrizione : Ritorna o setta un'attributo dell'oggetto
    '-----------------------------------------------------------------------------------------------------
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Only the keys listed here are answered by this class. Every other key falls through
            ' to mData. The setter below does not intercept any key, so writing one of these
            ' overridden keys stores it on mData while the getter keeps returning the value built
            ' here.
            Select Case index
                ' Builds a parameter tree that names ID as both the clustered key and the primary
                ' key. It also names two indexes on IDBQSTATEMENT and IDBQLIST, the same two
                ' fields that InitFields declares with ISAFI_Index. A new indexed field would need
                ' an entry in both places.
                Case ISAFObjectAttributeEnum.ISAFO_LinkClusteredProperty
                    Dim Params As ISAFParams
                    Params = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(Params, New String() {"Clustered"}) = "ID"
                    ParamsValue(Params, New String() {"Primary"}) = "ID"
                    ParamsValue(Params, New String() {"I_BQStatementRow_IDBQSTATEMENT", "Field_1"}) = "IDBQSTATEMENT"
                    ParamsValue(Params, New String() {"I_BQStatementRow_IDBQLIST", "Field_1"}) = "IDBQLIST"
                    Return Params

                ' Each row of the table is (object name, field name, flag). Rows 0 to 3 reference
                ' IDBQSTATEMENTROW with False, and rows 4 to 25 reference the IDCOL1FORMULA to
                ' IDCOL11FORMULA fields of FQDescRow and FQDescCustomRow with True.
                Case ISAFObjectAttributeEnum.ISAFO_Adaptations
                    Dim aAdaptations(,) As Object

                    ' VB bounds are inclusive, so (25, 2) gives 26 rows by 3 columns, indexed 0 to
                    ' 25. Adding an entry means raising the first bound as well, or the assignment
                    ' runs past the array.
                    ReDim aAdaptations(25, 2)

                    aAdaptations(0, 0) = "BQBudgetRow"
                    aAdaptations(0, 1) = "IDBQSTATEMENTROW"
                    aAdaptations(0, 2) = False

                    aAdaptations(1, 0) = "BPBudgetRow"
                    aAdaptations(1, 1) = "IDBQSTATEMENTROW"
                    aAdaptations(1, 2) = False

                    aAdaptations(2, 0) = "BQStatmCondition"
                    aAdaptations(2, 1) = "IDBQSTATEMENTROW"
                    aAdaptations(2, 2) = False

                    aAdaptations(3, 0) = "BPStatmAmount"
                    aAdaptations(3, 1) = "IDBQSTATEMENTROW"
                    aAdaptations(3, 2) = False

                    aAdaptations(4, 0) = "FQDescRow"
                    aAdaptations(4, 1) = "IDCOL1FORMULA"
                    aAdaptations(4, 2) = True

                    aAdaptations(5, 0) = "FQDescRow"
                    aAdaptations(5, 1) = "IDCOL2FORMULA"
                    aAdaptations(5, 2) = True

                    aAdaptations(6, 0) = "FQDescRow"
                    aAdaptations(6, 1) = "IDCOL3FORMULA"
                    aAdaptations(6, 2) = True

                    aAdaptations(7, 0) = "FQDescRow"
                    aAdaptations(7, 1) = "IDCOL4FORMULA"
                    aAdaptations(7, 2) = True

                    aAdaptations(8, 0) = "FQDescRow"
                    aAdaptations(8, 1) = "IDCOL5FORMULA"
                    aAdaptations(8, 2) = True

                    aAdaptations(9, 0) = "FQDescRow"
                    aAdaptations(9, 1) = "IDCOL6FORMULA"
                    aAdaptations(9, 2) = True

                    aAdaptations(10, 0) = "FQDescRow"
                    aAdaptations(10, 1) = "IDCOL7FORMULA"
                    aAdaptations(10, 2) = True

                    aAdaptations(11, 0) = "FQDescRow"
                    aAdaptations(11, 1) = "IDCOL8FORMULA"
                    aAdaptations(11, 2) = True

                    aAdaptations(12, 0) = "FQDescRow"
                    aAdaptations(12, 1) = "IDCOL9FORMULA"
                    aAdaptations(12, 2) = True

                    aAdaptations(13, 0) = "FQDescRow"
                    aAdaptations(13, 1) = "IDCOL10FORMULA"
                    aAdaptations(13, 2) = True

                    aAdaptations(14, 0) = "FQDescRow"
                    aAdaptations(14, 1) = "IDCOL11FORMULA"
                    aAdaptations(14, 2) = True

                    aAdaptations(15, 0) = "FQDescCustomRow"
                    aAdaptations(15, 1) = "IDCOL1FORMULA"
                    aAdaptations(15, 2) = True

                    aAdaptations(16, 0) = "FQDescCustomRow"
                    aAdaptations(16, 1) = "IDCOL2FORMULA"
                    aAdaptations(16, 2) = True

                    aAdaptations(17, 0) = "FQDescCustomRow"
                    aAdaptations(17, 1) = "IDCOL3FORMULA"
                    aAdaptations(17, 2) = True

                    aAdaptations(18, 0) = "FQDescCustomRow"
                    aAdaptations(18, 1) = "IDCOL4FORMULA"
                    aAdaptations(18, 2) = True

                    aAdaptations(19, 0) = "FQDescCustomRow"
                    aAdaptations(19, 1) = "IDCOL5FORMULA"
                    aAdaptations(19, 2) = True

                    aAdaptations(20, 0) = "FQDescCustomRow"
                    aAdaptations(20, 1) = "IDCOL6FORMULA"
                    aAdaptations(20, 2) = True

                    aAdaptations(21, 0) = "FQDescCustomRow"
                    aAdaptations(21, 1) = "IDCOL7FORMULA"
                    aAdaptations(21, 2) = True

                    aAdaptations(22, 0) = "FQDescCustomRow"
                    aAdaptations(22, 1) = "IDCOL8FORMULA"
                    aAdaptations(22, 2) = True

                    aAdaptations(23, 0) = "FQDescCustomRow"
                    aAdaptations(23, 1) = "IDCOL9FORMULA"
                    aAdaptations(23, 2) = True

                    aAdaptations(24, 0) = "FQDescCustomRow"
                    aAdaptations(24, 1) = "IDCOL10FORMULA"
                    aAdaptations(24, 2) = True

                    aAdaptations(25, 0) = "FQDescCustomRow"
                    aAdaptations(25, 1) = "IDCOL11FORMULA"
                    aAdaptations(25, 2) = True

                    Return aAdaptations

                ' Returns the text IsValid last copied from mData, rather than asking mData now.
                Case ISAFObjectAttributeEnum.ISAFO_ErrorDescription
                    Return mErrorDescription

                ' Both child-by-name keys take the same path. A params tree carries the inner
                ' object under "OB" and the requested enum value under "Direction", and it is
                ' handed to MoveRow. The enum value tells MoveRecord which of the two keys was
                ' asked for.
                Case ISAFObjectAttributeEnum.ISAFO_ChildByNameRef, ISAFObjectAttributeEnum.ISAFO_ChildByNamePos
                    Dim Params As ISAFParams
                    Params = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(Params, New String() {"OB"}) = mData
                    ParamsValue(Params, New String() {"Direction"}) = index
                    Return MoveRow(Params)

                ' The fixed answers below ignore whatever was stored on mData for these keys.
                Case ISAFObjectAttributeEnum.ISAFO_AutoRequery
                    Return True

                Case ISAFObjectAttributeEnum.ISAFO_ChildByNameCheckFilter
                    Return False

                Case ISAFObjectAttributeEnum.ISAFO_IsView
                    'Non mi serve verificare il booleano perchè è impostato su XT_TABLEVIEW
                    Return False

                ' Any other key, including ones this class sets through the setter, is answered by
                ' the inner object.
                Case Else
                    Return mData.Attributes(index)

            End Select
        End Get
        Set(ByVal Value As Object)
            ' Strings are reference types too, so they are excluded explicitly. Object instances
            ' are assigned through the property setter. Strings and value types go through
            ' let_Attributes.
            If IsReference(Value) And Not TypeOf Value Is String Then
                If IsReference(Value) Then
                    mData.Attributes(index) = Value
                Else
                    mData.let_Attributes(index, Value)
                End If
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

#End Region

#Region " Method "

    ''' <summary>
    ''' A Function with no access modifier is Public, and with no As clause it returns Object. It
    ''' can be reached from the child-by-name attributes and from Execute("MoveRow"), and both pass
    ''' a params tree that MoveRecord consumes.
    ''' </summary>
    Function MoveRow(ByRef Params As ISAFParams)
        'DO NOT REMOVE

        MoveRow = MoveRecord(Params)

    End Function

    '-----------------------------------------------------------------------------------------------------
    '   Funzione    : UpdateTableStruc()
    '   Descrizione : Aggiornamenti al volo del database che richiedono spostamenti di field tra tabelle diverse
    '-----------------------------------------------------------------------------------------------------
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)

        ' The With block has no member access inside it. Every read of pParams goes through
        ' ParamsValue.
        With pParams
            ' Only the "Update_View" action runs the data fixes. Because of Option Compare Text
            ' the match ignores case. Any other action skips straight to the inner
            ' UpdateTableStruc call.
            If CStr(ParamsValue(pParams, New String() {"Action"})) = "Update_View" Then

                ' The option is read with a default of 0, so a database that has never stored
                ' LastStrucChange runs every fix. Each block compares the stored value with its
                ' own threshold and runs independently, so one call can run both.
                If CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)) < 38603 Then

                    'DXCode
                    With mSAFConnect.Parent.InitObject("SELECT ID FROM BQStatementRow WHERE DXCode=N'' OR DXCode IS NULL", "", "", "", SAFRecordSetType.ISAFR_SQLRecordSet)
                        ' The loop updates one row per statement so that each row gets its own
                        ' GUID. A single UPDATE with one literal would give every empty row the
                        ' same DXCode.
                        While Not .EOF
                            ' ID comes from a numeric field, and CStr turns it into the literal in
                            ' the WHERE clause.
                            mSAFConnect.ExecuteSQL("UPDATE BQStatementRow SET DXCode=N'" & System.Guid.NewGuid.ToString & "' WHERE ID=" & CStr(.Field("ID")))
                            .NextRec()
                        End While
                    End With

                End If

                ' This fix runs the read again, with the same default of 0, rather than reusing
                ' the earlier result.
                If CInt(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)) < 39233 Then

                    'AmountMultiplier
                    mSAFConnect.ExecuteSQL("UPDATE BQStatementRow SET AmountMultiplier=1")

                End If

            End If

        End With

        ' Runs whatever the action was, after any fixes, so the inner object always does its own
        ' structure update with the same params tree.
        UpdateTableStruc = mData.Execute("UpdateTableStruc", pParams, 0)

    End Function

    '-----------------------------------------------------------------------------------------------------
    '   Funzione    : Execute
    '   Descrizione : Usa la funzione del db padre preceduta da UpdateTableStruc
    '-----------------------------------------------------------------------------------------------------
    Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute

        ' If the caller passes no params, an empty tree is created. A non-zero pID is stored under
        ' the path ID/1; pID = 0 means no ID. Example: Execute("X", , 42) forwards a tree holding
        ' 42 at ID/1. If the caller passes its own params, pID is ignored.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, New String() {"ID", "1"}) = pID
            End If
        End If

        ' Only these two names are handled here, compared without regard to case. Both return
        ' before the forwarding line below. UpdateTableStruc then calls mData.Execute itself,
        ' while MoveRow never reaches mData.Execute.
        Select Case name
            Case "MoveRow"
                Return MoveRow(params)
            Case "UpdateTableStruc"
                Return UpdateTableStruc(params)
        End Select

        ' The forwarded call passes 0, because any pID has already been written into params above.
        Execute = mData.Execute(name, params, 0)

    End Function

    '-----------------------------------------------------------------------------------------------------
    '   Funzione    : InitFields
    '   Descrizione : Inizializza i field
    '-----------------------------------------------------------------------------------------------------
    Private Sub InitFields()

        ' Each field is built the same way: newField, then set its properties, then Add. The order
        ' of the Add calls is the order in which the fields are added to the collection.
        Dim F As ISAFField
        Dim Fields As ISAFFields

        'Prendo la collection dei fields
        Fields = mData.Fields

        'Cancello tutte le chiavi
        Fields.Clear()

        ' ID is the primary key and the unique index. Attributes reports it as both the clustered
        ' key and the primary key.
        F = Fields.newField
        With F
            .Name = "ID"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_PrimaryKey) = True
            .Attributes(ISAFF_Readonly) = True
            .IndexType = ISAFI_UniqueIndex
        End With
        Fields.Add(F)

        ' Update changes this field on every save by clearing bit 256, even though the field is
        ' marked read-only here.
        F = Fields.newField
        With F
            .Name = "SYS_FLAGS"
            .FType = ISAFD_Integer
            .Attributes(ISAFF_Readonly) = True
        End With
        Fields.Add(F)

        ' Free-text string fields like this one are nullable with a size of 127.
        F = Fields.newField
        With F
            .Name = "XMLFIELDNAME"
            .FType = ISAFD_String
            .Size = 127
            .Attributes(ISAFF_Nullable) = True
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        ' Single-character field, not nullable.
        F = Fields.newField
        With F
            .Name = "TYPE"
            .FType = ISAFD_String
            .Size = 1
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        ' Two-character field whose default is "H". AMOUNTPLACEMENT below has the same size and
        ' default.
        F = Fields.newField
        With F
            .Name = "TEXTPLACEMENT"
            .FType = ISAFD_String
            .Size = 2
            .DefaultValue = "H"
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        ' AddNew and Init read and write this field as "SortNo". It drives the row order and the
        ' numbering of new rows.
        F = Fields.newField
        With F
            .Name = "SORTNO"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "SAFINDEX"
            .FType = ISAFD_String
            .Size = 127
            .Attributes(ISAFF_Nullable) = True
            .Attributes(ISAFF_Readonly) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "REPORTVAR"
            .FType = ISAFD_String
            .Size = 127
            .Attributes(ISAFF_Nullable) = True
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "REPORTDATA"
            .FType = ISAFD_String
            .Size = 127
            .Attributes(ISAFF_Nullable) = True
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        ' Nullable field with a default of "AmountBase".
        F = Fields.newField
        With F
            .Name = "QUANTFIELD"
            .FType = ISAFD_String
            .Size = 127
            .Attributes(ISAFF_Nullable) = True
            .DefaultValue = "AmountBase"
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        ' The twelve PFORMULA memo fields are added in the order 9 down to 2, then 12, 11, 10, and
        ' last the unnumbered PFORMULA.
        F = Fields.newField
        With F
            .Name = "PFORMULA9"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA8"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA7"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA6"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA5"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA4"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA3"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA2"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA12"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA11"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA10"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PFORMULA"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "LEVEL"
            .FType = ISAFD_Integer
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "FORMULA"
            .FType = ISAFD_String
            .Size = 255
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)


        ' Filled with a 36-character GUID string by Update and by UpdateTableStruc. The
        ' 127-character size leaves room for it.
        F = Fields.newField
        With F
            .Name = "DXCODE"
            .FType = ISAFD_String
            .Size = 127
            .Attributes(ISAFF_Nullable) = True
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "DESCRIPTION_ENG"
            .FType = ISAFD_String
            .Size = 127
            .Attributes(ISAFF_Nullable) = True
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "DESCRIPTION"
            .FType = ISAFD_String
            .Size = 127
            .Attributes(ISAFF_Nullable) = True
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        ' The only field declared with type ISAFD_Char.
        F = Fields.newField
        With F
            .Name = "COUNTPERIODBEGIN"
            .FType = ISAFD_Char
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "BRACCOUNTIDS"
            .FType = ISAFD_Memo
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "BOOKINGTYPE"
            .FType = ISAFD_String
            .Size = 2
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "AMOUNTPLACEMENT"
            .FType = ISAFD_String
            .Size = 2
            .DefaultValue = "H"
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        ' The default is given as the string "1" on a SmallInt field. UpdateTableStruc sets the
        ' same value 1 on every existing row.
        F = Fields.newField
        With F
            .Name = "AMOUNTMULTIPLIER"
            .FType = ISAFD_SmallInt
            .DefaultValue = "1"
            .Attributes(ISAFF_PropertyFix) = True
        End With
        Fields.Add(F)

        ' This field and IDBQLIST below are the only ones indexed apart from ID. Attributes names
        ' the same two indexes.
        F = Fields.newField
        With F
            .Name = "IDBQSTATEMENT"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
            .IndexType = ISAFI_Index
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDBQLIST"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
            .IndexType = ISAFI_Index
        End With
        Fields.Add(F)

        ' IDPERIOD2 to IDPERIOD12 are key columns, each paired with a PERIODn object field below
        ' that links to BRPERIOD through it.
        F = Fields.newField
        With F
            .Name = "IDPERIOD2"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD3"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD4"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD5"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD6"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD7"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD8"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD9"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD10"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD11"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "IDPERIOD12"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        ' Key column read by the BRACCOUNTCAT link below.
        F = Fields.newField
        With F
            .Name = "IDBRACCOUNTCAT"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        ' Key column read by the BRPERIOD link below.
        F = Fields.newField
        With F
            .Name = "IDBRPERIOD"
            .FType = ISAFD_Numeric
            .Attributes(ISAFF_Readonly) = True
            .Attributes(ISAFF_OnDeleteSetNull) = True
        End With
        Fields.Add(F)

        ' Object fields link to another object through LinkQuery. LinkProperty.Name is the field
        ' on the linked side, and LinkProperty.Value is the field here whose value supplies the
        ' query. So this one looks up BQSTATEMENT rows whose ID equals this row's IDBQSTATEMENT.
        ' These names are also the prefixes that dotted Field assignments address.
        F = Fields.newField
        With F
            .Name = "BQSTATEMENT"
            .FType = ISAFD_Object
            .LinkObject = "BQSTATEMENT"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQSTATEMENT"
            End With
        End With
        Fields.Add(F)

        ' This link runs the other way. It finds every BQBUDGETROW whose IDBQSTATEMENTROW equals
        ' this row's ID, and so returns a collection of rows rather than a single one.
        F = Fields.newField
        With F
            .Name = "BQBUDGETROW"
            .FType = ISAFD_Object
            .LinkObject = "BQBUDGETROW"
            .LinkAttributes = ISAFL_Collection Or ISAFL_Linked
            .LinkQuery = "IDBQSTATEMENTROW=<?>"
            With .LinkProperty
                .Name = "IDBQSTATEMENTROW"
                .Value = "ID"
            End With
        End With
        Fields.Add(F)

        ' Looks up the BQLIST row whose ID matches IDBQLIST, with the same flags as the
        ' BQSTATEMENT link.
        F = Fields.newField
        With F
            .Name = "BQLIST"
            .FType = ISAFD_Object
            .LinkObject = "BQLIST"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBQLIST"
            End With
        End With
        Fields.Add(F)

        ' Also a collection keyed by this row's ID, but with a different set of link flags from
        ' the other collections: LookupLink, ToUpdate and Collection.
        F = Fields.newField
        With F
            .Name = "BQSTATMCONDITION"
            .FType = ISAFD_Object
            .LinkObject = "BQSTATMCONDITION"
            .LinkAttributes = ISAFL_LookupLink Or ISAFL_ToUpdate Or ISAFL_Collection
            .LinkQuery = "IDBQSTATEMENTROW=<?>"
            With .LinkProperty
                .Name = "IDBQSTATEMENTROW"
                .Value = "ID"
            End With
        End With
        Fields.Add(F)

        ' Collection of BPSTATMAMOUNT rows keyed by this row's ID. Its flags combine Collection
        ' with WhenJoined.
        F = Fields.newField
        With F
            .Name = "BPSTATMAMOUNT"
            .FType = ISAFD_Object
            .LinkObject = "BPSTATMAMOUNT"
            .LinkAttributes = ISAFL_Collection Or ISAFL_WhenJoined
            .LinkQuery = "IDBQSTATEMENTROW=<?>"
            With .LinkProperty
                .Name = "IDBQSTATEMENTROW"
                .Value = "ID"
            End With
        End With
        Fields.Add(F)

        ' PERIOD2 to PERIOD12 all point at the same BRPERIOD object, and each one is keyed by its
        ' own IDPERIODn column.
        F = Fields.newField
        With F
            .Name = "PERIOD2"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD2"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD3"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD3"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD4"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD4"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD5"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD5"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD6"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD6"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD7"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD7"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD8"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD8"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD9"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD9"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD10"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD10"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD11"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD11"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "PERIOD12"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDPERIOD12"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "BRACCOUNTCAT"
            .FType = ISAFD_Object
            .LinkObject = "BRACCOUNTCAT"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRACCOUNTCAT"
            End With
        End With
        Fields.Add(F)

        F = Fields.newField
        With F
            .Name = "BRPERIOD"
            .FType = ISAFD_Object
            .LinkObject = "BRPERIOD"
            .LinkAttributes = ISAFL_WritablePrimaryKey Or ISAFL_WhenJoined
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDBRPERIOD"
            End With
        End With
        Fields.Add(F)

        ' The query is set after the schema is built and selects the whole table. Init then
        ' applies the SortNo order on top of it.
        mData.Query = "SELECT * FROM BQSTATEMENTROW"

    End Sub

#End Region

#Region " ISAFObject Interface "

    '-----------------------------------------------------------------------------------------------------
    '   Funzione    : SAFType
    '   Descrizione : Tipo di oggetto SAF
    '-----------------------------------------------------------------------------------------------------
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name, the same string the ISAFO_Adaptations entries refer to on the other
            ' side.
            SAFType = "BQStatementRow"
        End Get
    End Property

    ''' <summary>
    ''' This and the members that follow forward to mData unchanged. They work only after SAFConnect
    ''' has created mData.
    ''' </summary>
    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        CancelUpdate = mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function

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

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields()
        End Get
    End Property

    ''' <summary>
    ''' The write is routed through the Field setter, so dotted names are resolved the same way
    ''' whichever entry point the caller uses.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub

    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reading does not split dotted names. Whatever name is given goes to mData unchanged.
            Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' An object value is assigned directly, even when the name contains a dot, so only
            ' string and value-type values are routed into linked objects.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' All links must be readable before the linked object is fetched by name. These
                ' flags are set one call each and never reset here, so they stay on mData after
                ' the first dotted assignment.
                mData.let_Attributes(ISAFO_AllAttributes, True)
                mData.let_Attributes(ISAFO_LookIntoAllLinks, True)

                Dim I As Integer
                Dim Obj As ISAFObject
                ' The name is split at the first dot. For "BQSTATEMENT.Description" the dot is at
                ' position 12, so Left gives "BQSTATEMENT" and Mid from 13 gives "Description".
                ' Any further dots stay in the remainder and are left for the linked object to
                ' resolve.
                I = InStr(1, pIndex, ".")
                ' CType throws if the prefix field does not hold an ISAFObject, so the prefix must
                ' name one of the ISAFD_Object fields.
                Obj = CType(mData.Field(Left(pIndex, I - 1)), ISAFObject)
                Obj.Field(Mid(pIndex, I + 1)) = Value

            Else
                ' Plain names and plain values go straight to the inner object.
                mData.let_Field(pIndex, Value)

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

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            IsValid = mData.IsValid

            ' When mData is invalid, its error text is copied so that
            ' Attributes(ISAFO_ErrorDescription) can return it later. A valid result leaves the
            ' earlier text in place.
            If Not IsValid Then
                mErrorDescription = mData.Attributes(ISAFO_ErrorDescription)
                Exit Property
            End If
            If mData.EOF Then
                Exit Property
            End If

        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Routed through the Attributes setter, so the object-versus-value choice made there applies
    ''' here as well.
    ''' </summary>
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property SAFConnect() As Mellaria.SAF.SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFConnect)

            ' The new connection is always stored, but mData is built only once. Later sets do not
            ' rebuild mData or pass it the new connection.
            mSAFConnect = Value

            'Se non ho passato una connessione allora non devo creare l'oggetto base.
            'Lo crerà in un secondo momento il padre
            If mData Is Nothing AndAlso mSAFConnect IsNot Nothing Then 'Se devo agganciare un oggetto steso a manina non devo inizializzare mData >> vedi SAFREF po
                ' Created only when there is no inner object yet and the connection is real. If
                ' the connection is Nothing, mData stays Nothing and every delegating member fails
                ' until a connection is set.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The inner object gets this wrapper as its parent, so it refers back to this
                ' class rather than to itself.
                mData.Parent = Me
                ' The connection must be given to mData before InitFields runs, because InitFields
                ' works on mData.Fields and then sets mData.Query.
                mData.SAFConnect = mSAFConnect
                'Init tutti i fields
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As Mellaria.SAF.SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As Mellaria.SAF.SAFTypeLibNET.ISAFObject)
            ' Only stored here. The inner object's parent stays this wrapper whatever value is
            ' set.
            mParent = Value
        End Set
    End Property

#End Region

End Class
