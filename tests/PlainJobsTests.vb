Imports Xunit
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs that need no server, called as the server calls them.
''' </summary>
Public Class PlainJobsTests
    Inherits CultureFixedTest

    <Fact>
    Public Sub Bin2FileAndFile2BinRoundTripBytesAndText()
        ' A unique temporary name keeps runs from colliding, and Finally deletes the file even
        ' when an assertion fails.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".bin")
        Try
            Assert.True(Bin2File(path, New Byte() {1, 2, 255}))
            Assert.Equal(New Byte() {1, 2, 255}, CType(File2Bin(path), Byte()))
            ' In sString mode a string is written and read back as text, and the accented
            ' character must survive the round trip.
            Assert.True(Bin2File(path, "Pärnu", ReadMode.sString))
            Assert.Equal("Pärnu", CStr(File2Bin(path, ReadMode.sString)))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub SetTargetFigureAddsTheCheckDigit()
        ' The last character of the reference is replaced by the check digit, 2 here.
        Assert.Equal("1232", SetTargetFigure("1230"))
    End Sub

    <Fact>
    Public Sub RoundAndTSDRoundRoundToDecimalsOrPowersOfTen()
        ' A negative number of decimals rounds to powers of ten: −2 turns 1234.5 into 1200.
        Assert.Equal("12.35", CStr(Round(12.3456, 2)))
        Assert.Equal("1200", CStr(Round(1234.5, -2)))
        Assert.Equal("3.14", CStr(TSDRound(True, 3.14159, 4)))
        Assert.Equal("1.235", CStr(TSDRound(False, 1.23456, 3)))
        Assert.Equal("1200", CStr(TSDRound(False, 1234, -2)))
    End Sub

    <Fact>
    Public Sub SQLDateAndSQLDoubleWriteSqlLiterals()
        ' The time is dropped unless the second argument is True. A Double is read as an OLE
        ' Automation date, and Nothing becomes day zero, 1899-12-30.
        Assert.Equal("'2026-12-31T00:00:00'", SQLDate(#12/31/2026 1:45:10 PM#))
        Assert.Equal("'2026-12-31T13:45:10'", SQLDate(#12/31/2026 1:45:10 PM#, True))
        Assert.Equal("'2026-12-31T00:00:00'", SQLDate(#12/31/2026#.ToOADate()))
        Assert.Equal("'1899-12-30T00:00:00'", SQLDate(Nothing))
        ' SQLDouble writes a point as the decimal separator even when given a string with a comma.
        Assert.Equal("12.5", SQLDouble("12,5"))
        Assert.Equal("12.5", SQLDouble(12.5))
    End Sub

    <Fact>
    Public Sub ConvertWithRatesConvertsBothWays()
        ' The results match 100 × 1.5 / 2 = 75 when the flag is True and 100 × 1.5 = 150 when it
        ' is False. A rate of 0 leaves the amount unchanged.
        Assert.Equal(75D, ConvertWithRates(100D, 1.5, 2, True))
        Assert.Equal(150D, ConvertWithRates(100D, 1.5, 2, False))
        Assert.Equal(100D, ConvertWithRates(100D, 0))
    End Sub

    <Fact>
    Public Sub InWhereStrSkipsQuotedText()
        ' The result is a 1-based position, and text inside single or double quotes is skipped. In
        ' the first string the quoted and ends at position 13, and the unquoted and starts at 15.
        ' Matching ignores case.
        Assert.Equal(15, InWhereStr("a = 'x and y' and b", "and"))
        Assert.Equal(15, InWhereStr("a = ""x and y"" and b", "AND"))
        ' The quoted ANDAND is skipped, and the match is the bare AND at position 20.
        Assert.Equal(20, InWhereStr("a ""b"" ""c"" ""ANDAND"" AND", "AND"))
        Assert.Equal(3, InWhereStr("a and b", "and"))
        Assert.Equal(0, InWhereStr("a = 'x and y'", "and"))
    End Sub

    <Fact>
    Public Sub DocumentNamesMapToRowTableIDFieldAndSystem()
        ' The name is trimmed and upper-cased before Row is added. Some documents map to another
        ' document's row table, as PDReceiptD does to DDStoreDRow and DDOrder to PDOrderRow.
        Assert.Equal("SDINVOICERow", GetRowName(" sdInvoice "))
        Assert.Equal("DDStoreDRow", GetRowName("PDReceiptD"))
        Assert.Equal("PDOrderRow", GetRowName("DDOrder"))
        Assert.Equal("VDVoucher", GetTableName("VDCash"))
        Assert.Equal("SDConsignmD", GetTableName("SDExpenseD"))
        Assert.Equal("GRArticle", GetTableName("GRArticle"))
        ' A document whose name is not mapped gets ID plus its upper-cased name. A name that
        ' belongs to no system gives an empty string.
        Assert.Equal("IDGDocument", GetIDFieldName("DDMovement"))
        Assert.Equal("IDSDORDER", GetIDFieldName("sdorder"))
        Assert.Equal("SALES", GetSysName("SDOrder"))
        Assert.Equal("STORE", GetSysName("DDOrder"))
        Assert.Equal("", GetSysName("GRArticle"))
    End Sub

    <Fact>
    Public Sub ComputePenaltyChargesDaysLateTimesPercent()
        ' The second date is 10 days after the third: 1000 × 5 / 100 × 10 = 500. With the dates
        ' swapped no days are late, so the result is 0.
        Assert.Equal(500.0, ComputePenalty(1000, #1/11/2026#, #1/1/2026#, 5))
        Assert.Equal(0.0, ComputePenalty(1000, #1/1/2026#, #1/11/2026#, 5))
    End Sub

    <Fact>
    Public Sub ComputeWDaysCountsMondayToFriday()
        ' Both ends are counted. Monday 2026-12-07 to Friday 2026-12-18 is two full weeks, 10
        ' days, and Friday to Sunday counts only the Friday.
        Assert.Equal(10, ComputeWDays(#12/7/2026#, #12/18/2026#))
        Assert.Equal(1, ComputeWDays(#12/11/2026#, #12/13/2026#))
    End Sub

    <Fact>
    Public Sub VerbalSumWritesAmountsInFourLanguages()
        ' The cents are always written with two digits. The minus word depends on the language,
        ' and LAT and LIT keep the currency code with an empty word after the cents.
        Assert.Equal("One thousand two hundred thirty four euros and 56 cents", VerbalSum(1234.56, "ENG", "EUR"))
        Assert.Equal("minus One dollar and 05 cents", VerbalSum(-1.05, "ENG", "USD"))
        Assert.Equal("Kakskümmend üks eurot ja 01 sent", VerbalSum(21.01, "EST", "EUR"))
        Assert.Equal("miinus Kaks krooni ja 10 senti", VerbalSum(-2.1, "EST", "EEK"))
        Assert.Equal("Piecpadsmit LVL un 50 ", VerbalSum(15.5, "LAT", "LVL"))
        Assert.Equal("- Trys šimtai EUR ir 07 ", VerbalSum(-300.07, "LIT", "EUR"))
        Assert.Equal("Zero euros and 50 cents", VerbalSum(0.5, "ENG", "EUR"))
    End Sub

    <Fact>
    Public Sub ArraySortSortsOneAndTwoDimensions()
        ' The array is sorted in place through the ByRef Object. A two-dimensional array is sorted
        ' on its first column, with each row kept together.
        Dim one As Object = New Object() {5, 3, 9, 1, 3}
        ArraySort(one)
        Assert.Equal(New Object() {1, 3, 3, 5, 9}, CType(one, Object()))

        Dim two(,) As Object = {{3, "c"}, {1, "a"}, {2, "b"}}
        Dim boxed As Object = two
        ArraySort(boxed)
        Assert.Equal(New Object(,) {{1, "a"}, {2, "b"}, {3, "c"}}, CType(boxed, Object(,)))
    End Sub

    <Fact>
    Public Sub MinAndMaxCompareNumbersAndDates()
        Assert.Equal(3, Min(3, 5))
        Assert.Equal(5, Max(3, 5))
        ' Dates compare like numbers. Mixing types, such as a string with a number or a number
        ' with a date, gives Nothing.
        Assert.Equal(#1/1/2026#, Min(#1/1/2026#, #2/1/2026#))
        Assert.Equal(#2/1/2026#, Max(#1/1/2026#, #2/1/2026#))
    End Sub

    <Fact>
    Public Sub GetBankCodeReadsCharactersFiveAndSix()
        ' Characters five and six of the account, 22 and 33 here, are turned into a bank code.
        ' Non-digits there, or a string too short to have them, give an empty string.
        Assert.Equal("767", GetBankCode("EE382200221020145685"))
        Assert.Equal("720", GetBankCode("EE123312345678"))
    End Sub

    <Fact>
    Public Sub UTF8EncodeAndDecodeRoundTrip()
        Dim encoded As String = UTF8_Encode("aé€")
        ' Each byte of the UTF-8 form becomes one character: 1 for a, 2 for é and 3 for €, six in
        ' all.
        Assert.Equal(6, encoded.Length)
        Assert.Equal(Chr(&HC3) & Chr(&HA9), encoded.Substring(1, 2))
        Assert.Equal("aé€", UTF8_Decode(encoded))
    End Sub

    <Fact>
    Public Sub CheckIBANComputesTheCheckDigits()
        ' The 00 placeholder is replaced by the computed check digits. Spacing is kept as given
        ' and letters are upper-cased.
        Assert.Equal("GB82 WEST 1234 5698 7654 32", CheckIBAN("GB00 WEST 1234 5698 7654 32"))
        Assert.Equal("EE382200221020145685", CheckIBAN("ee002200221020145685"))
    End Sub

    <Fact>
    Public Sub CheckBICAcceptsAndNormalisesAValidCode()
        Dim bic As String = " deut de ff "
        ' CheckBIC takes its argument ByRef. A valid code comes back without spaces and in upper
        ' case, while a rejected code is left exactly as given.
        Assert.True(CheckBIC(bic))
        Assert.Equal("DEUTDEFF", bic)
        bic = "deutdeff500"
        Assert.True(CheckBIC(bic))
        Assert.Equal("DEUTDEFF500", bic)
        bic = "DEUTDEFO"
        Assert.False(CheckBIC(bic))
        Assert.Equal("DEUTDEFO", bic)
    End Sub

    <Fact>
    Public Sub GetBytesAndGetStringUseUtf16()
        ' UTF-16 little-endian: each character takes two bytes, low byte first.
        Assert.Equal(New Byte() {65, 0, 66, 0}, GetBytes("AB"))
        Assert.Equal("AB", GetString(New Byte() {65, 0, 66, 0}))
    End Sub

    <Fact>
    Public Sub Dec2BinWritesBinary()
        Assert.Equal("110", Dec2Bin(6))
    End Sub

    <Fact>
    Public Sub EmptyOrInvalidInputIsRefused()
        ' Zero gives an empty string, not 0.
        Assert.Equal("", Dec2Bin(0))
        Assert.Equal("", CheckIBAN("GB82 WEST"))
        Assert.Equal("", CheckIBAN("GB82 WEST 1234 5698 7654 3!"))
        Assert.Equal("", CheckIBAN("1234 5678 9012 3456"))
        Assert.False(CheckBIC("DEUTDE"))
        Assert.False(CheckBIC("DEU1DEFF"))
        Assert.False(CheckBIC("DEUTDE1F"))
        Assert.False(CheckBIC("DEUTDEFF5_0"))
        Assert.Equal("", GetBankCode("EE38XX00"))
        Assert.Equal("", GetBankCode("EE38"))
        Assert.Null(Min("a", 1))
        Assert.Null(Max(1, #1/1/2026#))
        Assert.Equal(0, InWhereStr("", "x"))
        Assert.Equal(4, InWhereStr("abcdef", "", 4))
        ' A missing file gives Nothing. Bin2File refuses a plain string when no sString mode is
        ' given.
        Assert.Null(File2Bin(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())))
        Assert.False(Bin2File(IO.Path.Combine(IO.Path.GetTempPath(), "x.bin"), "not bytes"))
        ' A zero amount or a zero percent gives no penalty.
        Assert.Equal(0.0, ComputePenalty(0, #1/11/2026#, #1/1/2026#, 5))
        Assert.Equal(0.0, ComputePenalty(1000, #1/11/2026#, #1/1/2026#, 0))
        Assert.Equal("", VerbalSum("abc", "ENG", "EUR"))
        Dim notArray As Object = 5
        ' A value that is not an array is left unchanged.
        ArraySort(notArray)
        Assert.Equal(5, notArray)
    End Sub

End Class
