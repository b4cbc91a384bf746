' Stands in for the host's type library (Mellaria.SAF.SAFTypeLibNET): the interfaces that the module's classes
' implement and call, written from their callers in src/. The host that implements them is stubs/SAFServer.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Interface ISAFObject
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object
        Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean
        Function Init() As Boolean
        Function AddNew() As Boolean
        Function Update() As Boolean
        Function CancelUpdate() As Boolean
        Function Delete() As Boolean
        Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean
        Function FirstRec() As Boolean
        Function LastRec() As Boolean
        Function PrevRec() As Boolean
        Function NextRec() As Boolean
        Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = 0) As Boolean
        Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean
        Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object
        ReadOnly Property SAFType As String
        ReadOnly Property IsValid As Boolean
        ReadOnly Property Count As Integer
        ReadOnly Property EOF As Boolean
        ReadOnly Property BOF As Boolean
        ReadOnly Property Fields As ISAFFields
        ReadOnly Property LinkProperty As ISAFProperty
        Property Parent As ISAFObject
        Property SAFConnect As ISAFConnect
        Property Query As String
        Property Filter As String
        Property Order As String
        Property Tag As Object
        Property Bookmark As Object
        Default Property Field(ByVal pIndex As String) As Object
        Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object
        Sub let_Field(ByVal pIndex As String, ByVal pValue As Object)
        Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object)
    End Interface

    Public Interface ISAFServer
        Function NewObject(ByVal typeName As String) As ISAFObject
        Function InitObject(ByVal source As String, Optional ByVal order As String = "", Optional ByVal filter As String = "", Optional ByVal extra As String = "", Optional ByVal rsType As Object = Nothing) As ISAFObject
        Function newISAFParams() As ISAFParams
        Function Translate(ByVal key As String, Optional ByVal lang1 As Object = Nothing, Optional ByVal lang2 As Object = Nothing) As String
        Property Attributes(ByVal index As SAFServerAttributeEnum) As Object
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFServer
        ReadOnly Property UserID As Integer
        Function GetISAFObjectImpl() As ISAFObject
        Function ExecuteSQL(ByVal sql As String, Optional ByVal mode As Object = Nothing) As Object
        Function GetOption(ByVal user As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object
        Function GetUserOption(ByVal user As Object, ByVal section As String, ByVal key As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal flag As Object = Nothing) As Object
        Function GetAudit(ByVal user As Object, ByVal kind As String, ByVal typeName As String, ByVal id As Object, ByVal mode As Object) As Integer
        Function WriteLog(ByVal action As Object, ByVal typeName As String, ByVal id As Object, ByVal text As String, ByVal code As Object, Optional ByVal extra As Object = Nothing) As Object
        Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing) As Object
        Sub BeginTrans(Optional ByVal mode As Object = Nothing)
        Sub CommitTrans(Optional ByVal mode As Object = Nothing)
        Sub Rollback()
        Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object
    End Interface

    Public Interface ISAFProperty
        Property Name As String
        Property Value As Object
    End Interface

    ' The setter of a field's Attributes, called by its accessor name: .set_Attributes(index, True).
    Public Interface ISAFFieldAttributeSetter
        Sub set_Attributes(ByVal index As Integer, ByVal value As Boolean)
    End Interface

    Public Interface ISAFField
        Inherits ISAFFieldAttributeSetter
        Property Name As String
        Property FType As Integer
        Property Size As Integer
        Property IndexType As Integer
        Property DefaultValue As Object
        Property LinkObject As String
        Property LinkAttributes As Integer
        Property LinkQuery As String
        Property LinkOrder As String
        ReadOnly Property LinkProperty As ISAFProperty
        Property Attributes(ByVal index As Integer) As Boolean
    End Interface

    Public Interface ISAFFields
        Inherits IEnumerable
        Function newField() As ISAFField
        Sub Add(ByVal field As ISAFField)
        Sub Clear()
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal name As Object) As ISAFField
        Property Attributes(ByVal index As Integer) As Boolean
    End Interface

    Public Interface ISAFCallback
        Function Notify(ByVal id As Integer, ByVal kind As Integer, Optional ByVal text As String = "", Optional ByVal value As Object = Nothing) As Boolean
        Function MsgBox(ByVal id As Integer, ByVal text As String, Optional ByVal style As Integer = 0, Optional ByVal title As String = "", Optional ByVal helpFile As String = "", Optional ByVal helpContext As Integer = 0) As Integer
        ' A dialog over params: each entry is a caption with its value ("DefaultValue", "DateFormat" sub-keys; an
        ' array value is a choice list); the answers are written back into the entries. False when cancelled.
        Function InputBox(ByVal id As Integer, ByVal params As ISAFParams, Optional ByVal style As Integer = 0, Optional ByVal title As String = "") As Boolean
    End Interface

End Namespace
