Imports Mellaria.SAF.SAFAccount

Public Class UIStringsTests

    <Fact>
    Public Sub SStrFillsPlaceholdersAndFallsBackToEnglish()
        ' gSAFLanguage is shared state, so this assignment also affects other tests that read it.
        UIStrings.gSAFLanguage = CType(0, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum)
        ' The nested SStr supplies the first placeholder, and "1.1.2024" fills the second.
        Assert.Equal("Query begin must be grater than 1.1.2024", UIStrings.SStr(UIStrings.safStrings.str_BQC_GreaterValueNeeded, UIStrings.SStr(UIStrings.safStrings.str_BQC_QueryBDate), "1.1.2024"))
        UIStrings.gSAFLanguage = CType(4, Mellaria.SAF.SAFTypeLibNET.SAFLanguageEnum)
        Assert.Equal("Sisesta X", UIStrings.SStr(UIStrings.safStrings.str_BQC_EnterValue, "X"))
        ' str_Last yields an empty string.
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_Last))
    End Sub

    <Fact>
    Public Sub CSDateReadsADateWrittenWithTheCulturesSeparator()
        Dim before = Globalization.CultureInfo.CurrentCulture
        Try
            ' a culture that writes dates as 15.05.2024, as the Estonian one does
            Dim dotted = CType(Globalization.CultureInfo.InvariantCulture.Clone(), Globalization.CultureInfo)
            dotted.DateTimeFormat.DateSeparator = "."
            dotted.DateTimeFormat.ShortDatePattern = "dd.MM.yyyy"
            Globalization.CultureInfo.CurrentCulture = dotted
            Assert.Equal(#5/15/2024#, UIStrings.CSDate("15.05.2024"))
            ' A date without a year yields Date.MinValue rather than an exception.
            Assert.Equal(Date.MinValue, UIStrings.CSDate("15.05"))
        Finally
            ' The previous culture is restored even when an assertion fails.
            Globalization.CultureInfo.CurrentCulture = before
        End Try
    End Sub

End Class
