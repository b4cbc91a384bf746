Imports Mellaria.SAF.SAFAccount

Public Class UIStringsTests

    <Fact>
    Public Sub SStrFillsPlaceholdersAndFallsBackToEnglish()
        UIStrings.gSAFLanguage = CType(0, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum)
        Assert.Equal("Query begin must be grater than 1.1.2024", UIStrings.SStr(UIStrings.safStrings.str_BQC_GreaterValueNeeded, UIStrings.SStr(UIStrings.safStrings.str_BQC_QueryBDate), "1.1.2024"))
        UIStrings.gSAFLanguage = CType(4, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum)
        Assert.Equal("Sisesta X", UIStrings.SStr(UIStrings.safStrings.str_BQC_EnterValue, "X"))
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_Last))
    End Sub

End Class
