' Jobs that need no database: the module's public functions called as a caller would.
Imports System.Globalization
Imports System.IO
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SelfContainedTests

    ''' <summary>
    ''' Runs pFunc under the named culture and restores the previous culture in Finally, so a
    ''' failing assert inside cannot carry the culture into later tests.
    ''' </summary>
    Private Shared Function InCulture(Of T)(pName As String, pFunc As Func(Of T)) As T
        Dim mOld = CultureInfo.CurrentCulture
        CultureInfo.CurrentCulture = New CultureInfo(pName)
        Try
            Return pFunc()
        Finally
            CultureInfo.CurrentCulture = mOld
        End Try
    End Function

    <Fact>
    Public Sub Dec2Bin_WritesBinaryDigits()
        ' Zero gives empty text, not "0".
        Assert.Equal("110", SAFServFunctions.Dec2Bin(6))
        Assert.Equal("", SAFServFunctions.Dec2Bin(0))
    End Sub

    <Fact>
    Public Sub GetBytes_GetString_RoundTrip()
        Dim mBytes = SAFServFunctions.GetBytes("Aõ")
        ' Two bytes per character, low byte first: A is 65,0 and õ is 245,0.
        Assert.Equal(New Byte() {65, 0, 245, 0}, mBytes)
        Assert.Equal("Aõ", SAFServFunctions.GetString(mBytes))
    End Sub

    <Fact>
    Public Sub NumericConversion_AcceptsPointAndComma()
        For Each sCulture In {"et-EE", "en-US"}
            ' Both separators are accepted in a comma culture and in a point culture alike.
            Assert.True(InCulture(sCulture, Function() SAFServFunctions.SAFNumeric("1.5") AndAlso SAFServFunctions.SAFNumeric("1,5")))
            Assert.False(InCulture(sCulture, Function() SAFServFunctions.SAFNumeric("1x5")))
        Next
        Assert.Equal(1.5, InCulture("et-EE", Function() SAFServFunctions.SAFDbl("1.5")))
        Assert.Equal(1.5, InCulture("et-EE", Function() SAFServFunctions.SAFDbl("1,5")))
        Assert.Equal(2.25, InCulture("en-US", Function() SAFServFunctions.SAFDbl("2.25")))
        ' Non-numeric text converts to 0.
        Assert.Equal(0.0, SAFServFunctions.SAFDbl("abc"))
        ' "True", True and nonzero numbers give True; empty text, Nothing, unrecognised text and 0
        ' give False.
        Assert.True(SAFServFunctions.SAFCBool("True"))
        Assert.False(SAFServFunctions.SAFCBool(""))
        Assert.False(SAFServFunctions.SAFCBool(Nothing))
        Assert.False(SAFServFunctions.SAFCBool("maybe"))
        Assert.True(SAFServFunctions.SAFCBool(True))
        Assert.True(SAFServFunctions.SAFCBool(1))
        Assert.False(SAFServFunctions.SAFCBool(0))
    End Sub

    <Fact>
    Public Sub Bin2File_File2Bin_BytesAndUtf8Text()
        Dim sFile = Path.GetTempFileName()
        Try
            Assert.True(SAFServFunctions.Bin2File(sFile, New Byte() {1, 2, 255}))
            Assert.Equal(New Byte() {1, 2, 255}, CType(SAFServFunctions.File2Bin(sFile), Byte()))
            ' String mode writes UTF-8 with its three-byte byte-order mark, checked next, and
            ' reads it back as the same text.
            Assert.True(SAFServFunctions.Bin2File(sFile, "Tõnu šokk", SAFServFunctions.ReadMode.sString))
            Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, File.ReadAllBytes(sFile).Take(3).ToArray())
            Assert.Equal("Tõnu šokk", CStr(SAFServFunctions.File2Bin(sFile, SAFServFunctions.ReadMode.sString)))
        Finally
            File.Delete(sFile)
        End Try
        ' Once the file is deleted, File2Bin gives Nothing; a path under a file cannot be written,
        ' so Bin2File gives False.
        Assert.Null(SAFServFunctions.File2Bin(sFile))
        Assert.False(SAFServFunctions.Bin2File(Path.Combine(sFile, "no", "such"), New Byte() {1}))
    End Sub

    <Fact>
    Public Sub TempPath_ClearedWithItsFiles()
        ' Repeated calls return the same folder, whose name holds today's date as dd_MM_yyyy.
        Dim sPath = SAFServFunctions.GetSAFTempPath()
        Assert.Equal(sPath, SAFServFunctions.GetSAFTempPath())
        Assert.Contains("SAFTempPath_" & Today.ToString("dd_MM_yyyy") & "_", sPath)
        ' The path ends with a separator, so plain concatenation and Path.Combine name the same
        ' file.
        File.WriteAllText(sPath & "a.txt", "x")
        Assert.True(File.Exists(Path.Combine(sPath, "a.txt")))
        ' Clearing removes the folder together with its files, and the next GetSAFTempPath creates
        ' it again. Clearing twice in a row still returns True.
        Assert.True(SAFServFunctions.ClearSAFTempPath())
        Assert.False(File.Exists(sPath & "a.txt"))
        Assert.False(Directory.Exists(sPath))
        Assert.True(Directory.Exists(SAFServFunctions.GetSAFTempPath()))
        Assert.True(SAFServFunctions.ClearSAFTempPath())
        Assert.True(SAFServFunctions.ClearSAFTempPath())

        Dim sDir = Directory.CreateTempSubdirectory().FullName
        Directory.CreateDirectory(Path.Combine(sDir, "sub"))
        File.WriteAllText(Path.Combine(sDir, "sub", "b.txt"), "y")
        File.WriteAllText(Path.Combine(sDir, "c.txt"), "z")
        ' A read-only file makes EmptyFolder return False, yet the folder ends up empty, subfolder
        ' included.
        File.SetAttributes(Path.Combine(sDir, "c.txt"), FileAttributes.ReadOnly)
        Assert.False(SAFServFunctions.EmptyFolder(sDir))
        Assert.Empty(Directory.EnumerateFileSystemEntries(sDir))
        Directory.Delete(sDir)
    End Sub

    <Fact>
    Public Sub SetTargetFigure_731CheckDigit()
        ' The last character is replaced by a 7-3-1 check digit. From the right, 4*7 + 3*3 + 2*1 +
        ' 1*7 = 46, and 50 - 46 gives 4.
        Assert.Equal("12344", SAFServFunctions.SetTargetFigure("1234X"))
        ' 7*7 + 3*3 = 58 gives 2; a sum ending in 0 gives 0.
        Assert.Equal("372", SAFServFunctions.SetTargetFigure("37?"))
        Assert.Equal("550", SAFServFunctions.SetTargetFigure("55?"))
    End Sub

    <Fact>
    Public Sub Round_PositiveAndNegativePositions()
        InCulture("en-US", Function()
                               ' Halves round away from zero, 2.5 to 3 and -2.5 to -3; a negative
                               ' position rounds to tens or hundreds, so 1234.5 becomes 1200.
                               Assert.Equal("2.35", CStr(SAFServFunctions.Round(2.345, 2)))
                               Assert.Equal("1200", CStr(SAFServFunctions.Round(1234.5, -2)))
                               Assert.Equal("3", CStr(SAFServFunctions.Round(2.5)))
                               Assert.Equal("-3", CStr(SAFServFunctions.Round(-2.5)))
                               ' With True, 1.499 at 4 places prints as 1.50; with False it keeps
                               ' four places, 1.4990. 1250 at -2 goes to 1300.
                               Assert.Equal("1.50", CStr(SAFServFunctions.TSDRound(True, 1.499, 4)))
                               Assert.Equal("1.4990", CStr(SAFServFunctions.TSDRound(False, 1.499, 4)))
                               Assert.Equal("1300", CStr(SAFServFunctions.TSDRound(False, 1250, -2)))
                               Return 0
                           End Function)
        ' CStr follows the current culture, so the same result prints with a comma in et-EE.
        Assert.Equal("2,35", InCulture("et-EE", Function() CStr(SAFServFunctions.Round(2.345, 2))))
    End Sub

    <Fact>
    Public Sub SQLLiterals_DateAndDouble()
        ' Without the time flag the time part is dropped. A number is read as an OA date, so 1.5
        ' is noon on 31 Dec 1899, and Nothing gives day zero, 30 Dec 1899.
        Assert.Equal("'2024-01-31T00:00:00'", SAFServFunctions.SQLDate(#1/31/2024 10:45:00 AM#))
        Assert.Equal("'2024-01-31T10:45:00'", SAFServFunctions.SQLDate(#1/31/2024 10:45:00 AM#, True))
        Assert.Equal("'1899-12-31T12:00:00'", SAFServFunctions.SQLDate(1.5, True))
        Assert.Equal("'1899-12-30T00:00:00'", SAFServFunctions.SQLDate(Nothing))
        ' The output uses a decimal point whether the input has a comma or the culture uses one.
        Assert.Equal("1234.56", SAFServFunctions.SQLDouble("1234,56"))
        Assert.Equal("1.5", InCulture("en-US", Function() SAFServFunctions.SQLDouble(1.5)))
        Assert.Equal("1.5", InCulture("et-EE", Function() SAFServFunctions.SQLDouble(1.5)))
    End Sub

    <Fact>
    Public Sub ConvertWithRates_DirectAndTriangulated()
        ' 100 × 1.95583 = 195.583, rounded to 195.58. With True the result is also divided by the
        ' second rate, 195.583 / 2 = 97.79; with False the second rate has no effect.
        Assert.Equal(195.58D, SAFServFunctions.ConvertWithRates(100D, 1.95583))
        Assert.Equal(97.79D, SAFServFunctions.ConvertWithRates(100D, 1.95583, 2, True))
        Assert.Equal(195.58D, SAFServFunctions.ConvertWithRates(100D, 1.95583, 2, False))
        ' A rate of 0 leaves the amount unchanged.
        Assert.Equal(100D, SAFServFunctions.ConvertWithRates(100D, 0))
    End Sub

    <Fact>
    Public Sub InWhereStr_SkipsMatchesInsideQuotes()
        ' Returns the 1-based position of the word outside quotes, ignoring case: the quoted 'and'
        ' at 9 is skipped and the bare one at 14 is found.
        Assert.Equal(14, SAFServFunctions.InWhereStr("name = 'and' and x", "AND"))
        Assert.Equal(14, SAFServFunctions.InWhereStr("name = ""and"" and x", "and"))
        Assert.Equal(5, SAFServFunctions.InWhereStr("a=1 AND b=2", "and"))
        ' No match gives 0; an empty word gives back the start position 3.
        Assert.Equal(0, SAFServFunctions.InWhereStr("a=1", "and"))
        Assert.Equal(3, SAFServFunctions.InWhereStr("a=1", "", 3))
    End Sub

    <Fact>
    Public Sub DocumentNameMappings()
        ' Names match after trimming and regardless of case; some results come back upper-case,
        ' and unknown names are returned as given.
        Assert.Equal("DDStoreDRow", SAFServFunctions.GetRowName(" pdreceiptd "))
        Assert.Equal("CADocRow", SAFServFunctions.GetRowName("CDAmortizing"))
        Assert.Equal("SDORDERRow", SAFServFunctions.GetRowName("SDOrder"))
        Assert.Equal("SDORDERROW", SAFServFunctions.GetRowName("SDOrderRow"))
        Assert.Equal("VDVoucher", SAFServFunctions.GetTableName("vdcash"))
        Assert.Equal("WRPERSON", SAFServFunctions.GetTableName("ERPerson"))
        Assert.Equal("Other", SAFServFunctions.GetTableName("Other"))
        Assert.Equal("IDCADocument", SAFServFunctions.GetIDFieldName("CDReceipts"))
        Assert.Equal("IDWDocument", SAFServFunctions.GetIDFieldName("wdpayout"))
        Assert.Equal("IDSDORDER", SAFServFunctions.GetIDFieldName("sdorder"))
        ' GetSysName gives empty text for an unknown prefix.
        Assert.Equal("SALES", SAFServFunctions.GetSysName("sdinvoice"))
        Assert.Equal("STORE", SAFServFunctions.GetSysName("DDOrder"))
        Assert.Equal("", SAFServFunctions.GetSysName("XX"))
    End Sub

    <Fact>
    Public Sub ComputePenalty_PerDayLate()
        ' Ten days late at 0.5% a day on 1000 gives 1000 × 0.005 × 10 = 50.
        Assert.Equal(50.0, SAFServFunctions.ComputePenalty(1000, #1/11/2024#, #1/1/2024#, 0.5))
        ' Payment on or before the due date, or a zero amount, gives 0; leaving the due date at
        ' its default also gives 0 here.
        Assert.Equal(0.0, SAFServFunctions.ComputePenalty(1000, #1/1/2024#, #1/11/2024#, 0.5))
        Assert.Equal(0.0, SAFServFunctions.ComputePenalty(0, #1/11/2024#, #1/1/2024#, 0.5))
        Assert.Equal(0.0, SAFServFunctions.ComputePenalty(2500, #3/20/2024#, PenaltyPercent:=0.1))
    End Sub

    <Fact>
    Public Sub ComputeWDays_CountsMondayToFriday()
        ' Both ends count: Mon 1 Jan to Fri 12 Jan 2024 is 10 weekdays, Sat to Sun is 0, and Fri
        ' to Sun is 1.
        Assert.Equal(10, SAFServFunctions.ComputeWDays(#1/1/2024#, #1/12/2024#))
        Assert.Equal(0, SAFServFunctions.ComputeWDays(#1/6/2024#, #1/7/2024#))
        Assert.Equal(1, SAFServFunctions.ComputeWDays(#1/5/2024#, #1/7/2024#))
    End Sub

    <Fact>
    Public Sub VerbalSum_InEachLanguage()
        InCulture("en-US", Function()
                               ' Cents print as two digits; -1.01 gets a "minus" prefix with the
                               ' singular dollar and cent.
                               Assert.Equal("One thousand two hundred thirty four euros and 56 cents", SAFServFunctions.VerbalSum(1234.56, "ENG", "EUR"))
                               Assert.Equal("minus One dollar and 01 cent", SAFServFunctions.VerbalSum(-1.01, "ENG", "USD"))
                               ' An empty language or EST gives Estonian. LAT writes the currency
                               ' code and leaves the cent word blank. Non-numeric input gives
                               ' empty text.
                               Assert.Equal("Kaksteist eurot ja 05 senti", SAFServFunctions.VerbalSum(12.05, "", "EUR"))
                               Assert.Equal("Null eurot ja 50 senti", SAFServFunctions.VerbalSum(0.5, "EST", "EUR"))
                               Assert.Equal("Divdesmit viens EUR un 00 ", SAFServFunctions.VerbalSum(21, "LAT", "EUR"))
                               Assert.Equal("", SAFServFunctions.VerbalSum("abc", "ENG", "EUR"))
                               Return 0
                           End Function)
    End Sub

    <Fact>
    Public Sub ArraySort_OneAndTwoDimensions()
        Dim mList As Object = New Object() {5, 3, 9, 1, 3}
        ' ArraySort sorts in place through the Object variable, and duplicates stay.
        SAFServFunctions.ArraySort(mList)
        Assert.Equal(New Object() {1, 3, 3, 5, 9}, mList)

        Dim mTable As Object = New Object(,) {{"b", 2}, {"C", 3}, {"a", 1}}
        ' A two-dimensional array is sorted by rows on the first column, ignoring case, so C comes
        ' after b.
        SAFServFunctions.ArraySort(mTable)
        Assert.Equal(New Object(,) {{"a", 1}, {"b", 2}, {"C", 3}}, mTable)

        Dim mNone As Object = 5
        ' A value that is not an array is left as it is.
        SAFServFunctions.ArraySort(mNone)
        Assert.Equal(5, mNone)
    End Sub

    <Fact>
    Public Sub MinMax_NumbersDatesMixed()
        ' Numeric strings compare as numbers, so 9 is smaller than 10; a mix of dates and numbers
        ' gives Nothing.
        Assert.Equal("9", CStr(SAFServFunctions.Min("10", "9")))
        Assert.Equal(10, CInt(SAFServFunctions.Max(10, 9)))
        Assert.Equal(#1/1/2024#, CDate(SAFServFunctions.Min(#1/1/2024#, #2/1/2024#)))
        Assert.Equal(#2/1/2024#, CDate(SAFServFunctions.Max(#1/1/2024#, #2/1/2024#)))
        Assert.Null(SAFServFunctions.Min(1, #1/1/2024#))
        Assert.Null(SAFServFunctions.Max("x", 1))
    End Sub

    <Fact>
    Public Sub GetBankCode_FromAccountNumber()
        ' The bank code comes from the digits of the account number; letters in that part, or a
        ' number too short, give empty text.
        Assert.Equal("767", SAFServFunctions.GetBankCode("EE382200221020145685"))
        Assert.Equal("", SAFServFunctions.GetBankCode("EE38XX"))
        Assert.Equal("", SAFServFunctions.GetBankCode("EE3"))
    End Sub

    <Fact>
    Public Sub UTF8_EncodeDecode_RoundTrip()
        Dim sEncoded = SAFServFunctions.UTF8_Encode("aé€")
        ' Each character of the result holds one UTF-8 byte: é becomes C3 A9 and € becomes E2 82
        ' AC.
        Assert.Equal("a" & Chr(&HC3) & Chr(&HA9) & Chr(&HE2) & Chr(&H82) & Chr(&HAC), sEncoded)
        Assert.Equal("aé€", SAFServFunctions.UTF8_Decode(sEncoded))
        ' F0 9F 98 80 is U+1F600, a surrogate pair in .NET.
        Assert.Equal(Char.ConvertFromUtf32(&H1F600), SAFServFunctions.UTF8_Decode(Chr(&HF0) & Chr(&H9F) & Chr(&H98) & Chr(&H80)))
    End Sub

    <Fact>
    Public Sub CheckIBAN_CheckBIC()
        ' A valid IBAN comes back unchanged; lower-case input with wrong check digits is
        ' upper-cased and given the correct check digits 82.
        Assert.Equal("GB82WEST12345698765432", SAFServFunctions.CheckIBAN("GB82WEST12345698765432"))
        Assert.Equal("GB82WEST12345698765432", SAFServFunctions.CheckIBAN("gb00WEST12345698765432"))
        ' An IBAN that is too short or contains a non-alphanumeric character gives empty text.
        Assert.Equal("", SAFServFunctions.CheckIBAN("GB82WEST1234"))
        Assert.Equal("", SAFServFunctions.CheckIBAN("GB82WEST12345698765#32"))
        Dim sBic = " deut deff "
        ' CheckBIC works ByRef: it removes the spaces and upper-cases the letters in the caller's
        ' variable.
        Assert.True(SAFServFunctions.CheckBIC(sBic))
        Assert.Equal("DEUTDEFF", sBic)
        ' An 11-character BIC passes; a digit in the bank part, the ending DEUTDEFO and a
        ' 7-character code all fail.
        Assert.True(SAFServFunctions.CheckBIC("DEUTDEFF500"))
        Assert.False(SAFServFunctions.CheckBIC("DEUT1EFF"))
        Assert.False(SAFServFunctions.CheckBIC("DEUTDEFO"))
        Assert.False(SAFServFunctions.CheckBIC("DEUTDEF"))
    End Sub

End Class
