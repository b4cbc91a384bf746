Option Compare Text
Option Explicit On
Option Strict Off

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET

<ProgId("BPGLedger_NET.BPGLedger")>
<ComDefaultInterface(GetType(ISAFObject))>
<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
Partial Public Class BPGLedger
    Implements ISAFObject
    ''' <summary>
    ''' Connection whose Parent supplies the accounting-module server attributes and the Translate
    ''' calls that build every error message below.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Record being validated; its own IsValid runs first, then its EndDate and BeginDate fields
    ''' are read.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the message from the most recent failed check; a passing run of IsValid does not reset
    ''' it.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Checks run in this order and the first one that fails sets mErrorDescription, so later
    ''' checks are skipped.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            ' The record's own error text is passed through unchanged.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.AttrErrorDescription)
                Return False
            ElseIf Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.attrAccountingModuleEnabled)) And Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.AttrAccountingModuleClosed)) Then
                ' The combined condition is true only when the module is neither enabled nor
                ' closed, so a closed module still passes. No explicit Return follows, so the
                ' getter ends and yields Boolean's default, False.
                mErrorDescription = mSAFConnect.Parent.Translate("Mes_AccModuleDisabled", SAFLanguageEnum.idLocal, SAFLanguageEnum.idEng)
            ElseIf CDate(mData.Field("EndDate")) < #1/1/1900# Then
                ' Any EndDate before 1900 counts as empty. The message joins the translated field
                ' name and the translated "must have a value" text with no separator.
                mErrorDescription = mSAFConnect.Parent.Translate("EndDate", SAFLanguageEnum.idLocal, SAFLanguageEnum.idEng) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.idLocal, SAFLanguageEnum.idEng)
                Return False
            ElseIf CDate(mData.Field("BeginDate")) > CDate(mData.Field("EndDate")) Then
                ' Equal dates pass; for example, BeginDate 2/1 with EndDate 1/31 of the same year
                ' fails.
                mErrorDescription = mSAFConnect.Parent.Translate("Err_IncorrectPeriod", SAFLanguageEnum.idLocal, SAFLanguageEnum.idEng)
                Return False
            Else
                Return True
            End If
        End Get
    End Property

End Class
