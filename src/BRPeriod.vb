' Exposes a period-definition record to the SAF framework as a COM object. Each interface member
' forwards to an inner ISAFObject that the SAFConnect setter creates, so SAFConnect must be set
' before anything else. Beyond forwarding, the class requires Code to be filled, stamps DXCode, TS
' and SYS_FLAGS on save, and describes its indexes and the tables that reference it. Its main
' logic, reached through Execute "CalcPeriod", turns a period definition and a reference date into
' a begin/end date pair: GetDate resolves anchor codes and CompDate applies offset expressions
' through DateExpr. Option Compare Text makes every string Select Case below case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.ServFunctions.SAFServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFParser

''' <summary>
''' COM clients see only the ISAFObject interface; the implementing members are Private and
''' reachable only through it, while CalcPeriod is Public and can also be called directly on the
''' class.
''' </summary>
<ProgId("BRPeriod_NET.BRPeriod")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ComVisible(True)> _
Public Class BRPeriod
    Implements ISAFObject

    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that does the real record work; it stays Nothing until SAFConnect is first
    ''' assigned, and every delegating member below dereferences it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Container of this wrapper, kept apart from mData.Parent, which always points back to this
    ''' instance.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Filled by IsValid and handed out through the svAttrErrorDescription attribute.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Validity is checked on the inner object first, then on the current record's Code.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.svAttrErrorDescription)
                Return False
            End If
            ' An empty set or a position past the last record has no current row to check, so it
            ' counts as valid.
            If mData.EOF Then Return True
            ' OrElse means the comparison with "" runs only when Code is not a database null.
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                ' The message is the translated field label followed by the translated
                ' must-have-a-value text.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.svForeignLanguage, SAFLanguageEnum.svTranslationLanguage) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.svForeignLanguage, SAFLanguageEnum.svTranslationLanguage)
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Collects a length plus optional begin and end anchors (anchor code and stretch expression)
    ''' from one of three sources. It then resolves them against RefDate into a two-element array
    ''' {begin, end}, or returns Nothing when there is no anchor, the record is missing or an anchor
    ''' cannot be resolved.
    ''' </summary>
    Public Function CalcPeriod(ByRef Params As ISAFParams)
        Dim Length As String = ""
        Dim BegTime As String = ""
        Dim BegStretch As String = ""
        Dim EndTime As String = ""
        Dim EndStretch As String = ""
        Dim DateToReturn As Object = Nothing
        Dim DateBase As DateTime
        Dim DateBegin As DateTime
        Dim DateEnd As DateTime
        Dim DBeginP As ISAFObject


        Select Case ParamsValue(Params, "CalculationType")
            ' Only the beginning anchor comes from the params; Length and the end stay empty, so
            ' the begin-only branch below yields a single day.
            Case "CheckBeginning"
                BegTime = ParamsValue(Params, "BegTime")
                BegStretch = ParamsValue(Params, "BegStretch")
            Case "CheckPeriod"
                Length = Trim(ParamsValue(Params, "Length"))

                ' An ID of 0 means no anchor on that side; otherwise the anchor row is read from
                ' BRPeriodBeginning, and the end side reads the same table and columns.
                If CInt(ParamsValue(Params, "IDBeginPeriod")) <> 0 Then
                    DBeginP = mSAFConnect.Parent.InitObject("SELECT BeginTime, Stretch FROM BRPeriodBeginning WHERE ID=" & CInt(ParamsValue(Params, "IDBeginPeriod")), "", "", "", SAFRecordSetType.svRecordSetTypeForwardOnly)
                    BegTime = Trim(DBeginP.Field("BeginTime"))
                    BegStretch = Trim(DBeginP.Field("Stretch"))
                End If
                If CInt(ParamsValue(Params, "IDEndPeriod")) <> 0 Then
                    DBeginP = mSAFConnect.Parent.InitObject("SELECT BeginTime, Stretch FROM BRPeriodBeginning WHERE ID=" & CInt(ParamsValue(Params, "IDEndPeriod")), "", "", "", SAFRecordSetType.svRecordSetTypeForwardOnly)
                    EndTime = Trim(DBeginP.Field("BeginTime"))
                    EndStretch = Trim(DBeginP.Field("Stretch"))
                End If
                DBeginP = Nothing
            Case Else
                ' Reads the same "ID","1" params entry that Execute fills from pID. Find moves
                ' this object's current record as a side effect; a missing ID ends the call with
                ' Nothing.
                If mData.Find("ID=" & CStr(ParamsValue(Params, "ID", "1"))) Then
                    Length = Trim(mData.Field("Length"))

                    If CInt(mData.Field("IDBeginPeriod")) <> 0 Then
                        ' BeginPeriod is the linked field declared in InitFields, resolved from
                        ' IDBEGINPERIOD. It yields the same BeginTime and Stretch columns that the
                        ' CheckPeriod branch queries directly.
                        DBeginP = mData.Field("BeginPeriod")
                        BegTime = Trim(DBeginP.Field("BeginTime"))
                        BegStretch = Trim(DBeginP.Field("Stretch"))
                    End If
                    If CInt(mData.Field("IDEndPeriod")) <> 0 Then
                        DBeginP = mData.Field("EndPeriod")
                        EndTime = Trim(DBeginP.Field("BeginTime"))
                        EndStretch = Trim(DBeginP.Field("Stretch"))
                    End If
                    DBeginP = Nothing
                Else
                    Return Nothing
                End If
        End Select

        ' A leading sign is dropped so Length can be reused below with an explicit "+" or "-"
        ' prefix. An empty Length stays empty, because Mid of "" from position 2 is "".
        If InStr("+-", Left(Length, 1)) > 0 Then Length = Mid(Length, 2)
        If BegTime = "" Then
            ' With neither anchor there is nothing to compute.
            If EndTime = "" Then Return Nothing
            DateBase = GetDate(ParamsValue(Params, "RefDate"), EndTime)
            ' GetDate reports failure with a date before 1900 (the default Date, left when a
            ' literal fails to parse or no fiscal-year row matches), so every anchor is checked
            ' before it is used.
            If DateBase < #1/1/1900# Then Return Nothing
            ' The end is built from the day after the anchor, so a backward Length is counted from
            ' an exclusive bound; the step back one day further down makes the end inclusive
            ' again.
            DateEnd = CompDate(DateBase.AddDays(1), EndStretch)
            If Length = "" Then ' la période est celle de la date de fin fixe
                ' Without a Length, begin and end both end up one day before the computed end,
                ' giving a single-day period.
                DateBegin = DateEnd.AddDays(-1)
            Else
                DateBegin = CompDate(DateEnd, "-" & Length)
            End If
            DateEnd = DateEnd.AddDays(-1)
        Else
            If EndTime = "" Then
                DateBase = GetDate(ParamsValue(Params, "RefDate"), BegTime)
                If DateBase < #1/1/1900# Then Return Nothing
                DateBegin = CompDate(DateBase, BegStretch)
                ' Without a Length the period is the single day produced by the beginning stretch.
                If Length = "" Then
                    DateEnd = DateBegin
                Else
                    ' A Length of "X" becomes the expression "+X-1", evaluated by DateExpr from
                    ' the computed begin date.
                    DateEnd = CompDate(DateBegin, "+" & Length & "-1")
                End If
            Else
                ' With both anchors, each side is resolved independently from the same RefDate,
                ' and Length is not used.
                DateBase = GetDate(ParamsValue(Params, "RefDate"), BegTime)
                If DateBase < #1/1/1900# Then Return Nothing
                DateBegin = CompDate(DateBase, BegStretch)
                DateBase = GetDate(ParamsValue(Params, "RefDate"), EndTime)
                If DateBase < #1/1/1900# Then Return Nothing
                DateEnd = CompDate(DateBase, EndStretch)
            End If
        End If
        ' Callers receive a plain object array: element 0 is the begin date, element 1 the end
        ' date.
        DateToReturn = New Object() {DateBegin, DateEnd}
        Return DateToReturn
    End Function

    Private Function CompDate(ByVal RefDate As Date, ByVal Expr As String) As Date
        ' A fresh DateExpr is built for each call and bound to the connection's parent server; the
        ' meaning of the expression is entirely DateExpr's.
        Dim Parser As New DateExpr
        Parser.SAFServer = mSAFConnect.Parent
        Return Parser.ComputeDate(RefDate, Expr)
    End Function

    ''' <summary>
    ''' Maps an anchor code to a date relative to RefDate; text matching no code is parsed as a
    ''' literal date. SB, FB and FE query the database, CB and CE read connection options, and the
    ''' other codes are pure calendar arithmetic.
    ''' </summary>
    Private Function GetDate(ByVal RefDate As Date, ByVal BegDate As String) As Date
        Dim LastDayOfMonth As Integer
        Dim NoDate As Date
        Dim DDocSeries1 As ISAFObject = Nothing

        Select Case BegDate
            Case "D" ' Date du document
                GetDate = RefDate
            Case "TB" ' Début de la décade
                ' The month is split into decades starting on days 1, 11 and 21, and day 31
                ' belongs to the third. Day 15 gives ((15 - 1) \ 10) * 10 + 1 = 11.
                If RefDate.Day > 30 Then
                    LastDayOfMonth = 21
                Else
                    LastDayOfMonth = Int((RefDate.Day - 1) \ 10) * 10 + 1 ' le premier jour du premier decade correspond a 1
                End If
                ' The date is 1 January of RefDate's year plus (month - 1) months plus (day - 1)
                ' days; for day 11 in March this gives 11 March.
                GetDate = DateSerial(RefDate.Year, 1, 1).AddMonths(RefDate.Month - 1).AddDays(LastDayOfMonth - 1)
            Case "TE" ' Fin de la décade
                If RefDate.Day > 30 Then
                    LastDayOfMonth = 31
                Else
                    ' The decade end is capped at the month's last day. For 25 February in a
                    ' non-leap year, (24 \ 10) * 10 + 10 = 30, which exceeds 28, so 28 is used.
                    LastDayOfMonth = Int((RefDate.Day - 1) \ 10) * 10 + 10
                    If LastDayOfMonth > DateSerial(RefDate.Year, 1, 1).AddMonths(RefDate.Month).AddDays(-1).Day Then
                        LastDayOfMonth = DateSerial(RefDate.Year, 1, 1).AddMonths(RefDate.Month).AddDays(-1).Day
                    End If
                End If
                GetDate = DateSerial(RefDate.Year, 1, 1).AddMonths(RefDate.Month - 1).AddDays(LastDayOfMonth - 1)
            Case "YB" ' Debut d'année
                GetDate = DateSerial(RefDate.Year, 1, 1)
            Case "YE" ' fin d'année
                GetDate = DateSerial(RefDate.Year, 12, 31)
            Case "SB" ' début de la première transaction enregistrée
                ' Earliest booking date after 1900; if the value read is before 1900, 1 January of
                ' RefDate's year is used instead.
                DDocSeries1 = mSAFConnect.Parent.InitObject("SELECT Min(DealDate) AS D FROM BBooking WHERE Year(DealDate) > 1900", "", "", "", SAFRecordSetType.svRecordSetTypeKeyset)
                GetDate = DDocSeries1.Field("D")
                DDocSeries1 = Nothing
                If GetDate < #1/1/1900# Then GetDate = DateSerial(RefDate.Year, 1, 1)
            Case "FB" ' début de l'exercice fiscal
                ' The rows are ordered newest first, which both the scan below and the FE case
                ' rely on.
                If DDocSeries1 Is Nothing Then DDocSeries1 = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.svRecordSetTypeKeyset)
                With DDocSeries1
                    ' An empty table leaves the result at the default Date, which CalcPeriod
                    ' rejects.
                    If Not .EOF Then
                        ' Walks down to the first, and therefore latest, stored value that is
                        ' strictly earlier than RefDate.
                        Do Until RefDate > CDate(.Field("AccYearBegin"))
                            .NextRec()
                            If .EOF Then Exit Do
                        Loop
                        ' If every stored value is on or after RefDate, the scan runs off the end
                        ' and the earliest row is used.
                        If .EOF Then .LastRec()
                        ' The fiscal begin is the stored value plus one day.
                        GetDate = CDate(.Field("AccYearBegin")).AddDays(1)
                        ' Happens when RefDate is still earlier than that result, which is
                        ' possible only after falling back to the earliest row. The first booking
                        ' date from the SB case is used then.
                        If RefDate < GetDate Then
                            GetDate = GetDate(RefDate, "SB")
                        End If
                    End If
                End With
            Case "FE" ' fin de l'exercice fiscal
                If DDocSeries1 Is Nothing Then DDocSeries1 = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.svRecordSetTypeKeyset)
                With DDocSeries1
                    If Not .EOF Then
                        Do Until RefDate > CDate(.Field("AccYearBegin"))
                            .NextRec()
                            If .EOF Then Exit Do
                        Loop
                        If .EOF Then .LastRec()
                        ' Uses the same scan as FB, then steps to the previous row, which in
                        ' newest-first order is the next later stored value, returned without the
                        ' +1 day. If the matching row is the newest, BOF is hit and the result
                        ' stays at the default Date, which CalcPeriod rejects.
                        .PrevRec()
                        If Not .BOF Then
                            GetDate = CDate(.Field("AccYearBegin"))
                        End If
                    End If
                End With
            Case "CB" ' Debut de l'exercice de la comptabilité
                ' The option is read as an OLE Automation date number; the fallback uses the
                ' current year, not RefDate's year.
                GetDate = Date.FromOADate(CDbl(mSAFConnect.GetOption(0, "GRDocSeries", "AccountingYearBegin", 0, False)))
                If GetDate < #1/1/1900# Then GetDate = DateSerial(Today.Year, 1, 1)
            Case "CE" ' fin de l'exercice de la comptabilité
                GetDate = Date.FromOADate(CDbl(mSAFConnect.GetOption(0, "GRDocSeries", "AccountingYearEnd", 0, False)))
                ' The fallback is 1 January of next year minus one day, which is 31 December of
                ' the current year.
                If GetDate < #1/1/1900# Then GetDate = DateSerial(Today.Year + 1, 1, 1).AddDays(-1)
            Case "MB" ' debut de mois
                GetDate = DateSerial(RefDate.Year, 1, 1).AddMonths(RefDate.Month - 1)
            Case "ME" ' fin de mois
                ' The first of the next month minus one day, so February of a leap year gives the
                ' 29th.
                GetDate = DateSerial(RefDate.Year, 1, 1).AddMonths(RefDate.Month).AddDays(-1)
            Case "QB" ' debut du trimestre
                ' Snaps to the quarter's first month. For August: ((8 - 1) \ 3) * 3 = 6 months after
                ' 1 Jan, which gives 1 Jul.
                GetDate = DateSerial(RefDate.Year, 1, 1).AddMonths(((RefDate.Month - 1) \ 3) * 3)
            Case "QE" ' fin de trimestre
                ' For May, ((5 - 1) \ 3 + 1) * 3 = 6 months after 1 January gives 1 July, and one
                ' day back gives 30 June.
                GetDate = DateSerial(RefDate.Year, 1, 1).AddMonths(((RefDate.Month - 1) \ 3 + 1) * 3).AddDays(-1)
            Case "WB" ' début de semaine
                ' Weeks run Monday to Sunday: step back to the Monday of RefDate's week.
                GetDate = RefDate.AddDays(-((RefDate.DayOfWeek + 6) Mod 7))
            Case "WE" ' fin de semaine
                ' Forward to Sunday: Wednesday (DayOfWeek 3) gives 6 - (9 Mod 7) = 4 days ahead,
                ' and Sunday (0) gives 6 - 6 = 0, so it stays put.
                GetDate = RefDate.AddDays(6 - (RefDate.DayOfWeek + 6) Mod 7)
            Case Else
                ' A failed parse returns the default Date, which CalcPeriod's pre-1900 checks turn
                ' into Nothing.
                On Error Resume Next
                GetDate = CDate(BegDate)
                If Err.Number > 0 Then
                    Return NoDate
                End If
        End Select
        DDocSeries1 = Nothing
    End Function

    ''' <summary>
    ''' When called without params, a new bag is created and pID is written into the entry
    ''' CalcPeriod reads for the record ID. Only "CalcPeriod" is handled here; every other name goes
    ''' to mData.Execute with the same params.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        Select Case name
            Case "CalcPeriod"
                Return CalcPeriod(params)
        End Select
        Return mData.Execute(name, params)
    End Function

    Private Sub InitFields()
        ' Clears and rebuilds the whole schema, then sets the base query. It runs once, when the
        ' SAFConnect setter creates mData.
        With mData.Fields
            .Clear()
            Dim field As SAFTypeLibNET.ISAFField
            field = .newField()
            With field
                ' Primary key; its value is what CalcPeriod finds by and what the BQSTATEMENTROW
                ' link matches on.
                .Name = "ID"
                .FType = SAFTypeLibNET.SAFDataType.svTypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svIndexedField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svIndexableField) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.svFieldIndexPrimary
            End With
            .Add(field)
            field = .newField()
            With field
                ' Bit 256 of this value is cleared by every Update.
                .Name = "SYS_FLAGS"
                .FType = SAFTypeLibNET.SAFDataType.svTypeInt
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svIndexableField) = True
            End With
            .Add(field)
            field = .newField()
            With field
                ' Overwritten with the current time by every Update.
                .Name = "TS"
                .FType = SAFTypeLibNET.SAFDataType.svTypeDate
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svIndexableField) = True
            End With
            .Add(field)
            field = .newField()
            With field
                .Name = "SAFINDEX"
                .FType = SAFTypeLibNET.SAFDataType.svTypeText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svUnclusteredIndexField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svIndexableField) = True
            End With
            .Add(field)
            field = .newField()
            With field
                .Name = "NAME"
                .FType = SAFTypeLibNET.SAFDataType.svTypeText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svUnclusteredIndexField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svWritableField) = True
            End With
            .Add(field)
            field = .newField()
            With field
                .Name = "LENGTH"
                .FType = SAFTypeLibNET.SAFDataType.svTypeText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svUnclusteredIndexField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svWritableField) = True
            End With
            .Add(field)
            field = .newField()
            With field
                ' Filled or refreshed by Update; it is declared unique in the
                ' svAttrDBBasicStructure attribute.
                .Name = "DXCODE"
                .FType = SAFTypeLibNET.SAFDataType.svTypeText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svUnclusteredIndexField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svWritableField) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.svFieldIndexSecondary
            End With
            .Add(field)
            field = .newField()
            With field
                ' Required by IsValid and declared unique in the svAttrDBBasicStructure attribute.
                .Name = "CODE"
                .FType = SAFTypeLibNET.SAFDataType.svTypeText
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svUnclusteredIndexField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svWritableField) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.svFieldIndexSecondary
            End With
            .Add(field)
            field = .newField()
            With field
                ' A value of 0 means the period has no beginning anchor, as CalcPeriod checks.
                .Name = "IDBEGINPERIOD"
                .FType = SAFTypeLibNET.SAFDataType.svTypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svIndexableField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svSystematicallySaved) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.svFieldIndexIDRef
            End With
            .Add(field)
            field = .newField()
            With field
                .Name = "IDENDPERIOD"
                .FType = SAFTypeLibNET.SAFDataType.svTypeLong
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svIndexableField) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.svSystematicallySaved) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.svFieldIndexIDRef
            End With
            .Add(field)
            field = .newField()
            With field
                ' Linked BRPERIODBEGINNING object loaded by ID; LinkProperty maps the linked ID to
                ' this record's IDBEGINPERIOD, and CalcPeriod reads BeginTime and Stretch through
                ' it.
                .Name = "BEGINPERIOD"
                .FType = SAFTypeLibNET.SAFDataType.svTypeSAFObject
                .LinkObject = "BRPERIODBEGINNING"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.svLinkObjectByID
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBEGINPERIOD"
                End With
            End With
            .Add(field)
            field = .newField()
            With field
                ' Same link as BEGINPERIOD, but driven by IDENDPERIOD for the end anchor.
                .Name = "ENDPERIOD"
                .FType = SAFTypeLibNET.SAFDataType.svTypeSAFObject
                .LinkObject = "BRPERIODBEGINNING"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.svLinkObjectByID
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDENDPERIOD"
                End With
            End With
            .Add(field)
            field = .newField()
            With field
                ' Reverse link: the BQSTATEMENTROW rows whose IDBRPERIOD equals this record's ID,
                ' looked up by clustered index.
                .Name = "BQSTATEMENTROW"
                .FType = SAFTypeLibNET.SAFDataType.svTypeSAFObject
                .LinkObject = "BQSTATEMENTROW"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.svLinkObjectByClusteredIndex
                .LinkQuery = "IDBRPERIOD=<?>"
                With .LinkProperty
                    .Name = "IDBRPERIOD"
                    .Value = "ID"
                End With
            End With
            .Add(field)
        End With
        mData.Query = "SELECT * FROM BRPERIOD"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "BRPeriod"
        End Get
    End Property
    ''' <summary>
    ''' Init and the navigation and persistence members below forward unchanged to mData, so they
    ''' all need SAFConnect to have been set.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function
    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        Dim AddNew_ As Boolean = mData.AddNew()

        Return AddNew_
    End Function

    Private Function Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated; otherwise the UpdateRegisterXML user option makes DXCode
        ' follow Code on every save.
        If mData.Field("DXCode") = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        ElseIf mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If

        mData.Field("TS") = Now()
        ' x And (x Xor 256) clears only bit 256: 260 gives 260 And 4 = 4, and 4 gives 4 And 260 =
        ' 4.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor 256))

        ' The stamps above are made before saving, so they are written in the same update.
        Dim Update_ As Boolean = mData.Update()

        Return Update_
    End Function

    Private Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery:=memberQuery, deep:=deep, localQuery:=localQuery)
    End Function

    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.svFindNext) As Boolean Implements ISAFObject.Find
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

    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function


    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Routed through the Field setter so both entry points share the dotted-name handling.
    ''' </summary>
    Private Sub let_Field(ByVal pIndex As String, ByVal pValue As Object) Implements ISAFObject.let_Field
        Field(pIndex) = pValue
    End Sub
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are assigned through the property; strings and value types take
            ' the let path or the dotted path.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Field(pIndex) = value
            Else
                ' A name such as "BEGINPERIOD.Stretch" has its dot at position 12, so the value
                ' goes into field "Stretch" of the linked object in field "BEGINPERIOD", after
                ' svAttrAllowMemberModif is set on mData.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.let_Attributes(ISAFObjectAttributeEnum.svAttrAllowMemberModif, True)
                    Dim idx As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim lObject As ISAFObject = mData.Field(Left(pIndex, idx - 1))
                    lObject.Field(Mid(pIndex, idx + 1)) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    Private Sub let_Attributes(ByVal pIndex As ISAFObjectAttributeEnum, ByVal pValue As Object) Implements ISAFObject.let_Attributes
        Attributes(pIndex) = pValue
    End Sub
    ''' <summary>
    ''' Several attributes are answered here; any other index is forwarded to mData.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.svAttrDBBasicStructure
                    ' ID is the clustered and primary key, DXCODE and CODE get unique indexes, and
                    ' the two anchor IDs get plain indexes, matching the index flags in
                    ' InitFields.
                    Dim s As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(s, "Clustered") = "ID"
                    ParamsValue(s, "Primary") = "ID"
                    ParamsValue(s, "U_BRPeriod_DXCODE", "Unique") = True
                    ParamsValue(s, "U_BRPeriod_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(s, "U_BRPeriod_CODE", "Unique") = True
                    ParamsValue(s, "U_BRPeriod_CODE", "Field_1") = "CODE"
                    ParamsValue(s, "I_BRPeriod_IDBEGINPERIOD", "Field_1") = "IDBEGINPERIOD"
                    ParamsValue(s, "I_BRPeriod_IDENDPERIOD", "Field_1") = "IDENDPERIOD"
                    Return s
                Case ISAFObjectAttributeEnum.svAttrDBFKs
                    ' Each entry names a table and a column of it that holds a BRPeriod ID, with
                    ' the flag True. BQStatement and BQStatementRow refer through IDBRPERIOD and
                    ' IDPERIOD2 to IDPERIOD12.
                    Dim reply(,) As Object = {{"BQClosingRelationRow", "IDPRODUCTIONPERIOD", True}, {"BQClosingRelationRow", "IDBRPERIOD", True}, {"BQStatement", "IDBRPERIOD", True}, {"BQStatement", "IDPERIOD2", True}, {"BQStatement", "IDPERIOD3", True}, {"BQStatement", "IDPERIOD4", True}, {"BQStatement", "IDPERIOD5", True}, {"BQStatement", "IDPERIOD6", True}, {"BQStatement", "IDPERIOD7", True}, {"BQStatement", "IDPERIOD8", True}, {"BQStatement", "IDPERIOD9", True}, {"BQStatement", "IDPERIOD10", True}, {"BQStatement", "IDPERIOD11", True}, {"BQStatement", "IDPERIOD12", True}, {"BQStatementRow", "IDPERIOD2", True}, {"BQStatementRow", "IDPERIOD3", True}, {"BQStatementRow", "IDPERIOD4", True}, {"BQStatementRow", "IDPERIOD5", True}, {"BQStatementRow", "IDPERIOD6", True}, {"BQStatementRow", "IDPERIOD7", True}, {"BQStatementRow", "IDPERIOD8", True}, {"BQStatementRow", "IDPERIOD9", True}, {"BQStatementRow", "IDPERIOD10", True}, {"BQStatementRow", "IDPERIOD11", True}, {"BQStatementRow", "IDPERIOD12", True}, {"WQStatementRow", "IDBRPERIOD", True}, {"BQStatementRow", "IDBRPERIOD", True}}
                    Return reply
                Case ISAFObjectAttributeEnum.svAttrErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.svAttrRegionalProtection
                    Return False
                Case ISAFObjectAttributeEnum.svReadOnly
                    Return False
                Case ISAFObjectAttributeEnum.svAttrVersion
                    ' A fixed value reported as this object's version attribute.
                    Return 93
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Same object versus value split as the Field setter.
            If IsReference(value) AndAlso TypeOf value IsNot String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal pConnect As ISAFConnect)
            ' The first assignment creates mData, makes this wrapper its parent and builds the
            ' schema. Later assignments only replace mSAFConnect, and mData keeps the connection
            ' it was given first.
            mSAFConnect = pConnect
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal pValue As ISAFObject)
            ' Only this wrapper's own container is set here; mData.Parent is left pointing at this
            ' instance.
            mParent = pValue
        End Set
    End Property

End Class
