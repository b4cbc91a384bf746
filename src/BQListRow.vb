' Defines a list-row business object exposed over COM that wraps an inner generic object obtained
' from the connection and forwards most calls to it. The wrapper adds its own field layout,
' ordering by SortNo, validation of Field/Argument/Condition, automatic sort numbers and computed
' Codes on save. It also adds move-up/down commands and a structure-upgrade step. SAFConnect must
' be assigned before any other member is used, because that setter creates the inner object and
' its fields. Option Compare Text makes every plain string comparison below case-insensitive, so
' "or" matches "Or".
Option Compare Text

Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None with ComDefaultInterface means COM clients reach this object only
''' through ISAFObject, under the given ProgId.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ProgId("BQListRow_NET.BQListRow"), System.Runtime.InteropServices.ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), System.Runtime.InteropServices.ComVisible(True)>
Public Class BQListRow
  Implements ISAFObject

#Region "Dependent Functions and Methods"

  ''' <summary>
  ''' Hands the parameters straight to the shared MoveRecord routine; the Attributes getter supplies
  ''' "OB" (the inner object) and "Direction".
  ''' </summary>
  Public Function MoveRow(ByRef Params As ISAFParams) As Object
    MoveRow = Mellaria.SAF.ServFunctions.SAFServFunctions.MoveRecord(Params)
  End Function

  ''' <summary>
  ''' Runs data migrations tied to the stored LastStrucChange version before delegating to the inner
  ''' object's own UpdateTableStruc, which runs last in every case. A version of 0 skips both
  ''' migrations.
  ''' </summary>
  Function UpdateTableStruc(ByRef pParams As ISAFParams) As Object
    Dim lStrucVer As Integer
    Dim lRs1, lRs2 As ISAFObject
    Dim lCodes As String

    UpdateTableStruc = Nothing

    lStrucVer = mSAFConnect.GetOption(OPT_DB, "Database", "LastStrucChange", 0)

    ' "Update_Table" copies each ID and Sort into tmpBQListRow, clearing the table if it exists
    ' and creating it otherwise, but only when selecting the Sort column succeeds. "Update_View"
    ' later writes those values back into SortNo and drops the temporary table.
    If lStrucVer <> 0 And lStrucVer < 37719 Then
      'Caso de sort=Null
      If pParams.Item("Action") = "Update_Table" Then
        If SAFServFunctions.RunQuery(mSAFConnect, "SELECT Sort FROM BQListRow") Then
          If SAFServFunctions.ExistsTable(mSAFConnect, "tmpBQListRow") Then
            mSAFConnect.ExecuteSQL("DELETE FROM tmpBQListRow")
          Else
            mSAFConnect.ExecuteSQL("CREATE TABLE tmpBQListRow (ID int, SortNo int)")
          End If
          mSAFConnect.ExecuteSQL("INSERT INTO tmpBQListRow (ID, SortNo) SELECT ID, Sort FROM BQListRow")
        End If
      Else
        If pParams.Item("Action") = "Update_View" Then
          If SAFServFunctions.ExistsTable(mSAFConnect, "tmpBQListRow") Then
            mSAFConnect.ExecuteSQL("UPDATE R SET SortNo=T.SortNo FROM BQListRow R, tmpBQListRow T WHERE R.ID=T.ID")
            mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'tmpBQListRow', N'U') IS NOT NULL DROP TABLE tmpBQListRow")
          End If
        End If
      End If
    End If

    If lStrucVer <> 0 And lStrucVer < 39149 Then
      'Caso de tableds Auxiliares
      If pParams.Item("Action") = "Update_View" Then
        ' With CodeToID off, Codes is simply a copy of Argument and errors are ignored; otherwise
        ' every row's Codes is rebuilt from Field, Condition and Argument.
        If CInt(mSAFConnect.GetOption(OPT_DB, "SAFQuery", "CodeToID", 0)) = 0 Then
          mSAFConnect.ExecuteSQL("UPDATE " & SAFType & " SET Codes=Argument", DB_IGNORE_ERRORS)
        Else
          ' One BBookingRow object is created once and reused for every row's conversion.
          lRs2 = mSAFConnect.Parent.NewObject("BBookingRow")

          lRs1 = mSAFConnect.Parent.InitObject("SELECT ID, Field, Argument, Condition FROM " & SAFType)
          With lRs1
            Do While Not .EOF
              lCodes = SAFServFunctions.QueryIDToCode(.Field("Field"), .Field("Condition"), .Field("Argument"), lRs2, "BQList")
              ' Single quotes are doubled so the value stays a valid N'...' literal, e.g. O'Neil
              ' becomes O''Neil.
              mSAFConnect.ExecuteSQL("UPDATE " & SAFType & " SET Codes=N'" & Replace(lCodes, "'", "''") & "' WHERE ID=" & .Field("ID"))
              .NextRec()
            Loop
          End With
          lRs1 = Nothing
          lRs2 = Nothing
        End If
      End If
    End If

    mData.Execute("UpdateTableStruc", pParams)
  End Function
#End Region

#Region "SAFObject's Interface Implementation "

  ''' <summary>
  ''' Inner object that stores rows and does the real work; it is created only in the SAFConnect
  ''' setter.
  ''' </summary>
  Dim mData As ISAFObject
  Dim mSAFConnect As ISAFConnect
  Dim mParent As ISAFObject
  ''' <summary>
  ''' Filled by IsValid and returned through the SOA_ERROR_DESCRIPTION attribute.
  ''' </summary>
  Private mErrorDescription As String = ""

  Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      With mData
        ' A row needs both Field and Argument unless its Condition is a structural token (Or, +-,
        ' DB-CR, HAVING, a parenthesis) or contains "exists" in any case. For example, Condition
        ' "(" with no Field is passed on to the inner check, while "=" with an empty Argument
        ' fails here.
        If (.Field("Field") = "" Or .Field("Argument") = "") AndAlso _
                                   (.Field("Condition") <> "Or" And _
                                    .Field("Condition") <> "+-" And _
                                    .Field("Condition") <> "DB-CR" And _
                                    .Field("Condition") <> "HAVING" And _
                                    .Field("Condition") <> "(" And .Field("Condition") <> ")" And _
                                     InStr(.Field("Condition"), "exists", vbTextCompare) = 0) Then
          mErrorDescription = mSAFConnect.Parent.Translate("Err_FieldAndArgumentNeeded", SAFLenguageActual, SAFLenguageForced)
          IsValid = False
        Else
          ' Only rows that pass the local rule reach the inner validation, whose error text is
          ' copied so both paths report it the same way.
          IsValid = mData.IsValid
          If Not IsValid Then mErrorDescription = mData.Attributes(SOA_ERROR_DESCRIPTION)
        End If
      End With
    End Get
  End Property


  Private Function Init() As Boolean Implements ISAFObject.Init
    ' Order must be set before Init so rows load sorted by SortNo, which AddNew relies on.
    mData.Order = "SortNo"
    Init = mData.Init
    Call mData.LastRec
    Call mData.FirstRec()
  End Function

  Private Function AddNew() As Boolean Implements ISAFObject.AddNew
    Dim lSortNo As Integer
    ' The last row's SortNo is read before AddNew moves the cursor to the new record. With the
    ' SortNo order from Init it is the highest, so a list ending at 5 gets 6.
    With mData
      ' Modificação para que facilite colocar os pares sequênciais
      .LastRec
      lSortNo = CInt(.Field("SortNo")) + 1

      AddNew = .AddNew
      .Field("SortNo") = lSortNo
    End With
  End Function

  Private Function Update() As Boolean Implements ISAFObject.Update
    ' A row without a Condition is never saved: the edit is cancelled and the function returns
    ' False.
    If mData.Field("Condition") = "" Then
      Call CancelUpdate()
    Else
      ' Codes is recomputed from Field, Condition and Argument on every save, using a fresh
      ' BBookingRow helper each time.
      mData.Field("Codes") = _
          SAFServFunctions.QueryIDToCode(mData.Field("Field"), _
                                        mData.Field("Condition"), _
                                        mData.Field("Argument"), _
                                        mSAFConnect.Parent.NewObject("BBookingRow"), "BQList")
      Update = mData.Update
    End If

  End Function

  Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Select Case index
        ' Describes the indexes: ID is the clustered primary key, and I_BQListRow_IDBQLIST covers
        ' IDBQLIST, matching its non-unique index in InitFields.
        Case SOA_LINKPROPERTY
          Dim lParams As ISAFParams
          lParams = mSAFConnect.Parent.newISAFParams

          lParams.Item("Clustered") = "ID"
          lParams.Item("Primary") = "ID"
          lParams.Item("I_BQListRow_IDBQLIST", "Field_1") = "IDBQLIST"


          Return lParams

        Case SOA_ERROR_DESCRIPTION
          Return mErrorDescription
        ' Reading either move attribute performs the move itself, passing the attribute value as
        ' the direction.
        Case SOA_MOVE_UP, SOA_MOVE_DOWN
          Dim lParams As ISAFParams

          lParams = mSAFConnect.Parent.newISAFParams()

          lParams.Item("OB") = mData
          lParams.Item("Direction") = index
          Return MoveRow(lParams)
        Case SOA_TMPLOCK
          Return True
        Case SOA_NODELETEBUTTON, SOA_NOUPDATEBUTTON 'Ao colocar neste estado fazemos com que desapareça o objecto
          Return False
      Case Else
          Return mData.Attributes(index)
      End Select
    End Get
    Set(value As Object)
      ' Objects other than strings are assigned by reference; strings and value types go through
      ' let_Attributes.
      If IsReference(value) And Not TypeOf value Is String Then
        If IsReference(value) Then
          mData.Attributes(index) = value
        Else
          mData.let_Attributes(index, value)
        End If
      Else
        mData.let_Attributes(index, value)
      End If
  End Set
  End Property

  ''' <summary>
  ''' When no params are given, a new set is created and, if pID is nonzero, stored as item "ID".
  ''' Because params is ByRef, the caller's variable receives that new object.
  ''' </summary>
  Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams
      If pID <> 0 Then params("ID", 1) = pID
    End If

    ' Only MoveRow and UpdateTableStruc are handled here; any other command name goes to the inner
    ' object.
    Select Case name
      Case "MoveRow"
        Return MoveRow(params)
      Case "UpdateTableStruc"
        Return UpdateTableStruc(params)
      Case Else
        Return mData.Execute(name, params)
    End Select
  End Function


  ''' <summary>
  ''' Clears and rebuilds the inner field list, so calling it again replaces any earlier layout.
  ''' </summary>
  Private Sub InitFields()
    Dim lField As ISAFField

    With mData.fields
      .Clear()

      lField = .NewField
      With lField
        .Name = "ID"
        .FType = SAFLong
        .Attributes(SAF_IsHidden) = True
        .Attributes(SAF_IsReadOnly) = True
        .IndexType = IndexTypeEnum.IT_PRIMARY
      End With
      .Add(lField)

      lField = .NewField
      With lField
        .Name = "SYS_FLAGS"
        .FType = SAFCurrency
        .Attributes(SAF_IsReadOnly) = True
      End With
      .Add(lField)

      ' Nullable, so a row can exist without a sort number.
      lField = .NewField
      With lField
        .Name = "SORTNO"
        .FType = SAFLong
        .Attributes(SAF_ISNULLABLE) = True
      End With
      .Add(lField)

      lField = .NewField
      With lField
        .Name = "SAFINDEX"
        .FType = SAFString
        .Size = 127
        .Attributes(SAF_IsCalculated) = True
        .Attributes(SAF_IsReadOnly) = True
      End With
      .Add(lField)

      lField = .NewField
      With lField
        .Name = "FIELD"
        .FType = SAFString
        .Size = 127
        .Attributes(SAF_IsCalculated) = True
        .Attributes(SAF_ISNULLABLE) = True
      End With
      .Add(lField)

      lField = .NewField
      With lField
        .Name = "CONDITION"
        .FType = SAFString
        .Size = 127
        .Attributes(SAF_IsCalculated) = True
        .Attributes(SAF_ISNULLABLE) = True
      End With
      .Add(lField)

      lField = .NewField
      With lField
        .Name = "CODES"
        .FType = SAFMemo
        .Attributes(SAF_ISNULLABLE) = True
      End With
      .Add(lField)

      lField = .NewField
      With lField
        .Name = "ARGUMENT"
        .FType = SAFMemo
        .Attributes(SAF_ISNULLABLE) = True
      End With
      .Add(lField)

      ' Read-only key to the parent list, set only when the record is created; its non-unique
      ' index backs the lookups by list.
      lField = .NewField
      With lField
        .Name = "IDBQLIST"
        .FType = SAFLong
        .Attributes(SAF_IsReadOnly) = True
        .Attributes(SAF_VALUECHANGEDONCREATION) = True
        .IndexType = IndexTypeEnum.IT_NOUNIQUE
      End With
      .Add(lField)

      ' A link field with no column of its own: it resolves to the BQLIST object whose ID equals
      ' this row's IDBQLIST.
      lField = .NewField
      With lField
        .Name = "BQLIST"
        .FType = SAFNoSAF
        .LinkObject = "BQLIST"
        .LinkAttributes = SoaLinkFieldIsID
        .LinkQuery = "ID=<?>"
        .LinkProperty.Name = "ID"
        .LinkProperty.Value = "IDBQLIST"
      End With
      .Add(lField)

    End With

    mData.Query = "SELECT * FROM BQLISTROW"

  End Sub

  Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
    Get
      Return "BQListRow"
    End Get
  End Property

  Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    Return mData.CancelUpdate
  End Function

  Private Function Delete() As Boolean Implements ISAFObject.Delete
    Return mData.Delete
  End Function

  Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    Return mData.Move(off, start)
  End Function

  Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
    Return mData.FirstRec
  End Function

  Private Function LastRec() As Boolean Implements ISAFObject.LastRec
    Return mData.LastRec
  End Function

  Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
    Return mData.PrevRec
  End Function

  Private Function NextRec() As Boolean Implements ISAFObject.NextRec
    Return mData.NextRec
  End Function

  Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
    Get
      Return mData.Count
    End Get
  End Property

  Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    Return mData.Requery(memberQuery, deep, localQuery)
  End Function

  Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean Implements ISAFObject.Find
    Return mData.Find(vFind, direction)
  End Function

  Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    Return mData.ChangeStructure(newFields)
  End Function

  Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      Return mData.LinkProperty
    End Get
  End Property

  Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal Fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    Return mData.GetRows(rows, start, Fields, includeBookmarks)
  End Function

  Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      Return mData.Fields
    End Get
  End Property

  ''' <summary>
  ''' Goes through the Field setter so the dotted-name handling applies here as well.
  ''' </summary>
  Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
    Field(pIndex) = pValue
  End Sub

  Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      Return mData.Field(pIndex)
    End Get
    Set(value As Object)
      ' A dotted name such as "BQLIST.Name" marks the inner object as a member, fetches the object
      ' held in field BQLIST and sets its Name. Only the first dot splits the name, so "A.B.C"
      ' passes "B.C" to object A.
      If IsReference(value) AndAlso Not TypeOf value Is String Then
        mData.Field(pIndex) = value
      Else
        If InStr(1, pIndex, ".", vbBinaryCompare) > 0 Then
          mData.let_Attributes(SoaIsMember, True)
          Dim pos As Integer = InStr(1, pIndex, ".", vbBinaryCompare)
          Dim mObj As ISAFObject
          mObj = mData.Field(Left(pIndex, pos - 1))
          mObj.Field(Mid(pIndex, pos + 1)) = value
        Else
          mData.let_Field(pIndex, value)
        End If
      End If
    End Set
  End Property

  Private Property Order() As String Implements ISAFObject.Order
    Get
      Order = mData.Order
    End Get
    Set(ByVal vOrder As String)
      mData.Order = vOrder
    End Set
  End Property

  Private Property Filter() As String Implements ISAFObject.Filter
    Get
      Filter = mData.Filter
    End Get
    Set(ByVal vFilter As String)
      mData.Filter = vFilter
    End Set
  End Property

  Private Property Query() As String Implements ISAFObject.Query
    Get
      Query = mData.Query
    End Get
    Set(ByVal vQuery As String)
      mData.Query = vQuery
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

  Private Property Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      Bookmark = mData.Bookmark
    End Get
    Set(ByVal vBookmark As Object)
      mData.Bookmark = vBookmark
    End Set
  End Property

  ''' <summary>
  ''' Routed through the Attributes setter so reference values and plain values are split the same
  ''' way.
  ''' </summary>
  Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
    Attributes(pIndex) = pValue
  End Sub

  Private Property Tag() As Object Implements ISAFObject.Tag
    Get
      Tag = mData.Tag
    End Get
    Set(ByVal vTag As Object)
      mData.Tag = vTag
    End Set
  End Property

  Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      Return mSAFConnect
    End Get
    Set(value As ISAFConnect)
      ' Only the first assignment creates the inner object, points its Parent back to this wrapper
      ' and builds the fields. Later assignments change only this wrapper's connection, not the
      ' inner object's.
      mSAFConnect = value
      If mData Is Nothing Then ' First time
        mData = mSAFConnect.GetISAFObjectImpl
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Stored here only; the inner object's Parent remains this wrapper.
  ''' </summary>
  Private Property Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      Return mParent
    End Get
    Set(value As ISAFObject)
      mParent = value
    End Set
  End Property

#End Region ' SAFObject's Interface Implementation

End Class
