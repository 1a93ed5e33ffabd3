' Jobs that read and write the database, through the module's public calls on the stand-in host.
Imports System.IO
Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Public Class HostTests
    Inherits HostTest

    ''' <summary>
    ''' Reads the first column of the first row as an Integer; each caller passes a count(*) query.
    ''' </summary>
    Private Function Count(SQL As String) As Integer
        Return CInt(mServer.Scalar(SQL))
    End Function

    ' Uncertified documents of two subsystems and bookings around 1 Feb 2024, every subsystem fixed at 1 Jan.
    Private Function ClosePeriodSetup(Answer As String, Output As TextWriter) As SAFParams
        ' The dates straddle the close date: two documents and one booking fall before 1 Feb, and
        ' the rows dated exactly 1 Feb show that CloseDate itself stays uncertified. Each call
        ' inserts these rows again, so a test that runs setup twice holds duplicates.
        mServer.Run("INSERT INTO GDocument (RefType, DealDate) VALUES ('DDMovement', '2024-01-10T00:00:00'), ('VDVoucher', '2024-01-31T00:00:00'), ('VDVoucher', '2024-02-01T00:00:00')")
        mServer.Run("INSERT INTO BBooking (DealDate) VALUES ('2024-01-10T00:00:00'), ('2024-02-01T00:00:00')")
        ' Eight subsystem names; the first test expects exactly this many DateFixed options to
        ' move to the close date, so adding a name here means changing that count too.
        For Each sSystem In {"Booking", "Store", "Bank", "Purchase", "Sales", "CapitalAssets", "BookingOrder", "Wages"}
            ' DateFixed is stored as an OLE Automation date number, the same form the assertions
            ' compare against.
            mConn.SetOption(0, "DateFixed", sSystem, #1/1/2024#.ToOADate())
        Next
        Dim mParams As New SAFParams
        ' ClosePeriod receives the connection, subsystem, close date and callback through this one
        ' parameter tree.
        mParams.ParamsValue("SAFConnect") = mConn
        mParams.ParamsValue("SystemName") = "Booking"
        mParams.ParamsValue("CloseDate") = #2/1/2024#
        ' The callback takes its replies from Answer and writes to Output, so a test can script
        ' the reply and then search the printed text.
        mParams.ParamsValue("CallBack") = New ConsoleCallback(New StringReader(Answer), Output)
        Return mParams
    End Function

    <Fact>
    Public Sub ClosePeriod_CertifiesBeforeCloseDateAndFixesEverySubsystem()
        Dim mOut As New StringWriter
        Dim mParams = ClosePeriodSetup("y", mOut)
        ' A subsystem whose DateFixed was never set closes like the others.
        mServer.Run("DELETE FROM SAFOption WHERE Category = 'DateFixed' AND Name = 'Sales'")
        ' With the reply "y" the job returns True; the asserts below then check documents,
        ' bookings, fixed dates and recomputed balances.
        Assert.True(SAFServFunctions.Execute("ClosePeriod", mParams))
        ' Of the three documents, only those dated 10 Jan and 31 Jan lie before 1 Feb, which gives
        ' 2.
        Assert.Equal(2, Count("SELECT count(*) FROM GDocument WHERE IsCertified = 1 AND DealDate < '2024-02-01'"))
        Assert.Equal(0, Count("SELECT count(*) FROM GDocument WHERE IsCertified = 1 AND DealDate >= '2024-02-01'"))
        Assert.Equal(1, Count("SELECT count(*) FROM BBooking WHERE IsCertified = 1 AND DealDate = '2024-01-10T00:00:00'"))
        Assert.Equal(0, Count("SELECT count(*) FROM BBooking WHERE IsCertified = 1 AND DealDate = '2024-02-01T00:00:00'"))
        ' All eight subsystems end with DateFixed equal to the close date's OA number, including
        ' Sales, whose option was deleted. Concatenation turns the number into text that matches
        ' the stored value.
        Assert.Equal(8, Count("SELECT count(*) FROM SAFOption WHERE Category = 'DateFixed' AND OptValue = '" & #2/1/2024#.ToOADate() & "'"))
        ' The host records each balance recomputation in Operations, and this exact order is
        ' asserted: store, then bank, then cash.
        Assert.Equal({"DBalanceStore.ComputeBalance", "VBalanceBank.ComputeBalance", "VBalanceCash.ComputeBalance"}, mServer.Operations.Select(Function(o) o.Name))
        ' Ask mode prompts once; the first answer certifies the rest.
        Assert.Equal(2, Split(mOut.ToString(), "Certify?").Length)
    End Sub

    <Fact>
    Public Sub ClosePeriod_NoAnswerOrReservedDocumentStopsAutoCertifyDoesNotAsk()
        Dim mOut As New StringWriter
        ' The reply "n" to the single prompt makes ClosePeriod return False and leaves every
        ' document and booking uncertified.
        Dim mParams = ClosePeriodSetup("n", mOut)
        Assert.False(SAFServFunctions.Execute("ClosePeriod", mParams))
        Assert.Equal(0, Count("SELECT count(*) FROM GDocument WHERE IsCertified = 1") + Count("SELECT count(*) FROM BBooking WHERE IsCertified = 1"))

        ' Only the DDMovement row that exists now is marked reserved; the setup call below inserts
        ' a fresh unreserved copy, and the one reserved row is enough to stop the job.
        mServer.Run("UPDATE GDocument SET DealState = 'R' WHERE RefType = 'DDMovement'")
        mParams = ClosePeriodSetup("y", mOut)
        Assert.False(SAFServFunctions.Execute("ClosePeriod", mParams))
        ' The refusal is reported through the callback's output writer.
        Assert.Contains("There are reserved documents in this period!", mOut.ToString())
        Assert.Equal(0, Count("SELECT count(*) FROM GDocument WHERE IsCertified = 1"))

        ' AutoCertify "Yes" certifies without asking, so the "n" answer is never read.
        mServer.Run("UPDATE GDocument SET DealState = ''")
        ' A fresh writer, so the check below sees only this run's output.
        mOut = New StringWriter
        mParams = ClosePeriodSetup("n", mOut)
        mParams.ParamsValue("AutoCertify") = "Yes"
        Assert.True(SAFServFunctions.Execute("ClosePeriod", mParams))
        Assert.DoesNotContain("Certify?", mOut.ToString())
    End Sub

    <Fact>
    Public Sub ClosePeriod_SubsystemAfterBookingFixedChangesNothing()
        Dim mParams = ClosePeriodSetup("y", New StringWriter)
        ' Booking is fixed at 1 Mar, later than the 1 Feb close date, so closing Bank returns True
        ' but certifies nothing and leaves Bank's DateFixed at 1 Jan.
        mConn.SetOption(0, "DateFixed", "Booking", #3/1/2024#.ToOADate())
        mParams.ParamsValue("SystemName") = "Bank"
        Assert.True(SAFServFunctions.Execute("ClosePeriod", mParams))
        Assert.Equal(0, Count("SELECT count(*) FROM GDocument WHERE IsCertified = 1"))
        Assert.Equal(#1/1/2024#.ToOADate(), CDbl(mConn.GetOption(0, "DateFixed", "Bank", 0)))
        ' Execute returns Nothing, not False, for a function name it does not know.
        Assert.Null(SAFServFunctions.Execute("NoSuchFunction", mParams))
    End Sub

    <Fact>
    Public Sub SwitchCurFields_SwapsInRefModeOnly()
        ' Each amount has a Ref twin holding a different value (1/10, 2/20, 3/30), so any swap
        ' shows up in the result.
        mServer.Run("CREATE TABLE RPTest (ID INTEGER, AmountRef REAL, AmountBase REAL, VatRef REAL, Vat REAL, ExchangeRateRef REAL, ExchangeRate REAL)")
        mServer.Run("INSERT INTO RPTest VALUES (1, 1, 10, 2, 20, 3, 30), (2, 1, 10, 2, 20, 3, 30)")
        Dim mParams As New SAFParams
        ' In BASE mode the call returns True yet leaves AmountRef at 1.
        mParams.ParamsValue("RptCurMode") = "BASE"
        Assert.True(SAFServFunctions.SwitchCurFields(mConn, "RPTest", mParams, "ID = 1"))
        Assert.Equal(1.0, mServer.Scalar("SELECT AmountRef FROM RPTest WHERE ID = 1"))
        ' REF mode swaps AmountRef with AmountBase and VatRef with Vat but leaves ExchangeRateRef
        ' and ExchangeRate as they were, which gives 10|1|20|2|3|30. Only the row matching the
        ' filter ID = 1 changes.
        mParams.ParamsValue("RptCurMode") = "REF"
        Assert.True(SAFServFunctions.SwitchCurFields(mConn, "RPTest", mParams, "ID = 1"))
        ' Replace strips the ".0" that REAL values carry when concatenated as text.
        Assert.Equal("10|1|20|2|3|30", mServer.Scalar("SELECT AmountRef || '|' || AmountBase || '|' || VatRef || '|' || Vat || '|' || ExchangeRateRef || '|' || ExchangeRate FROM RPTest WHERE ID = 1").ToString().Replace(".0", ""))
        Assert.Equal(1.0, mServer.Scalar("SELECT AmountRef FROM RPTest WHERE ID = 2"))
        ' An unknown table or a Nothing connection gives False.
        Assert.False(SAFServFunctions.SwitchCurFields(mConn, "NoSuchTable", mParams))
        Assert.False(SAFServFunctions.SwitchCurFields(Nothing, "RPTest", mParams))
    End Sub

    <Fact>
    Public Sub CalculateRefFields_FromReferenceRate()
        mServer.Run("CREATE TABLE RPTest (ID INTEGER, AmountRef REAL, Amount REAL)")
        mServer.Run("INSERT INTO RPTest VALUES (1, 0, 1000)")
        ' Currency 2 has a fixed rate but is not yet the reference currency.
        mServer.Run("INSERT INTO GRCurrency (ID, Code, FixedRate) VALUES (2, 'EEK', 15.6466)")
        ' Without a RefCurrency option the call still returns True, but AmountRef keeps 0.
        Assert.True(SAFServFunctions.CalculateRefFields(mConn, "RPTest"))
        Assert.Equal(0.0, mServer.Scalar("SELECT AmountRef FROM RPTest"))
        ' Once currency 2 is the reference currency, AmountRef comes from Amount and its
        ' FixedRate: 1000 / 15.6466 is about 63.91, stored as 64.
        mConn.SetOption(0, "GRCurrency", "RefCurrency", 2)
        Assert.True(SAFServFunctions.CalculateRefFields(mConn, "RPTest"))
        Assert.Equal(64.0, mServer.Scalar("SELECT AmountRef FROM RPTest"))
    End Sub

    <Fact>
    Public Sub CheckCategory_ClashAndBlank()
        mServer.Run("CREATE TABLE GRCompanyCat (ID INTEGER, Category TEXT); CREATE TABLE GRCompanyCatRel (ID INTEGER, IDGRCompany INTEGER, IDGRCompanyCat INTEGER)")
        ' Company 1 already holds categories 10 ('A') and 12 (blank). Category 11 shares the name
        ' 'A' with 10, 13 is new, and 14 is blank like 12.
        mServer.Run("INSERT INTO GRCompanyCat VALUES (10, 'A'), (11, 'A'), (12, ''), (13, 'B'), (14, ''); INSERT INTO GRCompanyCatRel VALUES (1, 1, 10), (2, 1, 12)")
        ' Adding 11 clashes with the linked 'A' category, so the result is False.
        Assert.False(SAFServFunctions.CheckCategory(mConn, "GRCompany", 1, 11))
        Assert.True(SAFServFunctions.CheckCategory(mConn, "GRCompany", 1, 13))
        ' A blank name does not clash, so 14 passes beside the blank 12.
        Assert.True(SAFServFunctions.CheckCategory(mConn, "GRCompany", 1, 14))
        ' Checking the already linked ID 10 is not a clash with itself.
        Assert.True(SAFServFunctions.CheckCategory(mConn, "GRCompany", 1, 10))
        ' A table name carrying extra SQL text yields False.
        Assert.False(SAFServFunctions.CheckCategory(mConn, "GRCompany; DROP", 1, 11))
    End Sub

    <Fact>
    Public Sub SQLDeleteUpdateRunQuery()
        mServer.Run("INSERT INTO SAFUser (ID) VALUES (1), (2)")
        ' Both calls return True on success; the result row shows ID 1 updated to employee 5 and
        ' ID 2 gone.
        Assert.True(SAFServFunctions.SQLUpdate(mConn, "UPDATE SAFUser SET IDEREmployee = 5 WHERE ID = 1"))
        Assert.True(SAFServFunctions.SQLDelete(mConn, "DELETE FROM SAFUser WHERE ID = 2", SQLExecuteEnum.sqlExecuteExec))
        Assert.Equal("1:5", CStr(mServer.Scalar("SELECT group_concat(ID || ':' || IDEREmployee) FROM SAFUser")))
        ' Whitespace-only SQL gives False, and so does an update on a missing table.
        Assert.False(SAFServFunctions.SQLDelete(mConn, "  "))
        Assert.False(SAFServFunctions.SQLUpdate(mConn, "UPDATE NoSuchTable SET X = 1"))
        ' RunQuery returns True for a valid SELECT and False for empty text or a syntax error.
        Assert.True(SAFServFunctions.RunQuery(mConn, "SELECT * FROM SAFUser"))
        Assert.False(SAFServFunctions.RunQuery(mConn, ""))
        Assert.False(SAFServFunctions.RunQuery(mConn, "SELECT nonsense FROM"))
    End Sub

    <Fact>
    Public Sub CountStockBalance_StoresMovementAndKits()
        ' Article 1 has Quantity 10, RQuantity -2 and PQuantity -1 in store 1, and 5 in store 2;
        ' article 2 has 30 in store 1.
        mServer.Run("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity, RQuantity, PQuantity) VALUES (1, 1, 10, -2, -1), (1, 2, 5, 0, 0), (2, 1, 30, 0, 0)")
        ' Row 50 sends 3 of article 1 out of store 1; row 51 moves 4 from store 2 into store 1.
        mServer.Run("INSERT INTO DDStoreDRow (ID, IDGRArticle, IDSenderStore, IDReceiverStore, BaseQuantity, ArticleType) VALUES (50, 1, 1, 0, 3, 'A'), (51, 1, 2, 1, 4, 'A')")
        ' One set of kit article 100 needs 2 of article 1 and 1 of article 2.
        mServer.Run("INSERT INTO GRArtCompletion (ID, IDGRArticle) VALUES (1, 100); INSERT INTO GRArtCompletionRow (IDGRArtCompletion, IDGRArticle, Quantity) VALUES (1, 1, 2), (1, 2, 1)")
        ' The plain balance adds RQuantity: 10 - 2 = 8. Counting pre-reservations also adds
        ' PQuantity: 10 - 2 - 1 = 7. Store 0 sums every store: 8 + 5 = 13.
        Assert.Equal(8.0, SAFServFunctions.CountStockBalance(mConn, 1, 1))
        Assert.Equal(7.0, SAFServFunctions.CountStockBalance(mConn, 1, 1, pCountPreReservations:=True))
        Assert.Equal(13.0, SAFServFunctions.CountStockBalance(mConn, 1))
        ' Passing row 50 takes its 3 off the sender store: 8 - 3 = 5 in store 1, and 13 - 3 = 10
        ' over all stores.
        Assert.Equal(5.0, SAFServFunctions.CountStockBalance(mConn, 1, 1, 50))
        Assert.Equal(10.0, SAFServFunctions.CountStockBalance(mConn, 1, 0, 50))
        ' Row 51 adds 4 to store 1, giving 8 + 4 = 12; across all stores its send and receive
        ' cancel, so the total stays 13.
        Assert.Equal(12.0, SAFServFunctions.CountStockBalance(mConn, 1, 1, 51))
        Assert.Equal(13.0, SAFServFunctions.CountStockBalance(mConn, 1, 0, 51))
        ' Sets are limited by the scarcest part. Over all stores, article 1 gives 13 / 2 = 6.5
        ' sets against 30 for article 2; store 1 alone gives 8 / 2 = 4.
        Assert.Equal(6.5, SAFServFunctions.CountStockBalance(mConn, 100, pCountSets:=True))
        Assert.Equal(4.0, SAFServFunctions.CountStockBalance(mConn, 100, 1, pCountSets:=True))
        ' An article with no balance rows gives 0.
        Assert.Equal(0.0, SAFServFunctions.CountStockBalance(mConn, 999, 1))
    End Sub

    <Fact>
    Public Sub GetCompanyPrice_ListsAndPriceCut()
        mServer.Run("INSERT INTO GRArticle (ID, IDGRArticlePriceCat) VALUES (1, 7)")
        ' List 11 points to list 10 through IDFirst; list 12 begins in 2030.
        mServer.Run("INSERT INTO GRPriceList (ID, IDFirst, BeginDate) VALUES (10, 0, '2020-01-01T00:00:00'), (11, 10, '2020-01-01T00:00:00'), (12, 0, '2030-01-01T00:00:00')")
        ' The 150 price ends on 1 Jan 2021 and the 200 price starts the next day; EndDate
        ' 1899-12-30 leaves the 200 and 300 prices open-ended.
        mServer.Run("INSERT INTO GRPriceListRel (IDGRPriceList, IDGRArticle, Price, BeginDate, EndDate) VALUES (10, 1, 150, '2020-01-01T00:00:00', '2021-01-01T00:00:00'), (10, 1, 200, '2021-01-02T00:00:00', '1899-12-30T00:00:00'), (12, 1, 300, '2020-01-01T00:00:00', '1899-12-30T00:00:00')")
        ' On list 10, article price category 7 combined with company price category 5 carries a
        ' PriceCut of -10.
        mServer.Run("INSERT INTO GRPriceCatRel (IDGRPriceList, IDGRArticlePriceCat, IDGRCompanyPriceCat, PriceCut) VALUES (10, 7, 5, -10)")
        mServer.Run("INSERT INTO GRPriceList (ID, IDFirst, BeginDate) VALUES (13, 0, '2020-01-01T00:00:00')")
        mServer.Run("INSERT INTO GRCompany (ID, IDGRPriceList, IDGRCompanyPriceCat) VALUES (1, 10, 0), (2, 11, 0), (3, 10, 5), (4, 0, 5), (5, 0, 0), (6, 12, 0), (7, 13, 5)")
        ' Company 1 on list 10 gets 200 in 2024 and 150 in 2020, chosen by each row's date range.
        Assert.Equal(200D, SAFServFunctions.GetCompanyPrice(mConn, 1, 1, #6/1/2024#))
        Assert.Equal(150D, SAFServFunctions.GetCompanyPrice(mConn, 1, 1, #6/1/2020#))
        ' Company 2's list 11 resolves to list 10 through IDFirst, so it also gets 200.
        Assert.Equal(200D, SAFServFunctions.GetCompanyPrice(mConn, 1, 2, #6/1/2024#))
        ' Company 3 has price category 5, so the -10 cut applies: 200 × 0.9 = 180. Company 4 has
        ' no list of its own but reaches list 10 through the same category rule.
        Assert.Equal(180D, SAFServFunctions.GetCompanyPrice(mConn, 1, 3, #6/1/2024#))
        Assert.Equal(180D, SAFServFunctions.GetCompanyPrice(mConn, 1, 4, #6/1/2024#))
        ' Company 5 has neither a list nor a category, and company 6's list is not yet valid in
        ' 2024, so both get 0.
        Assert.Equal(0D, SAFServFunctions.GetCompanyPrice(mConn, 1, 5, #6/1/2024#))
        Assert.Equal(0D, SAFServFunctions.GetCompanyPrice(mConn, 1, 6, #6/1/2024#))
        ' A valid list with no price row for the article gives no price.
        Assert.Equal(0D, SAFServFunctions.GetCompanyPrice(mConn, 1, 7, #6/1/2024#))
    End Sub

    <Fact>
    Public Sub CurRate_Convert_FixedAndDayRate()
        ' Currency 1 becomes the base currency below; currency 2 has FixedRate 2 and a day rate of
        ' 2.5 on 31 Jan.
        mServer.Run("INSERT INTO GRCurrency (ID, DivThreshold, FixedRate) VALUES (1, 0, 1.5), (2, 1, 2)")
        mServer.Run("INSERT INTO GRCurValue (IDGRCurrency, ChangeDate, ConversionRate) VALUES (1, '2024-01-31T00:00:00', 9), (2, '2024-01-31T00:00:00', 2.5)")
        mConn.SetOption(0, "GRCurrency", "BaseCurrency", 1)
        ' The base currency returns its FixedRate 1.5 even though a day rate of 9 exists.
        Assert.Equal(1.5, SAFServFunctions.CurRate(mConn, 1, #1/31/2024#))
        ' Currency 2 uses its day rate on 31 Jan but falls back to FixedRate 2 on 1 Feb, which has
        ' no GRCurValue row; an unknown currency gives 0.
        Assert.Equal(2.5, SAFServFunctions.CurRate(mConn, 2, #1/31/2024#))
        Assert.Equal(2.0, SAFServFunctions.CurRate(mConn, 2, #2/1/2024#))
        Assert.Equal(0.0, SAFServFunctions.CurRate(mConn, 3))
        Dim dRef As Decimal
        ' 100 at 2.5 gives 250, and the ByRef reference amount is 250 / 1.5 = 166.6667, using the
        ' base currency's rate.
        Assert.Equal(250D, SAFServFunctions.Convert(mConn, 2, #1/31/2024#, 100D, dRef))
        Assert.Equal(166.6667D, Math.Round(dRef, 4))
        Assert.Equal(200D, SAFServFunctions.Convert(mConn, 2, #2/1/2024#, 100D, dRef))
        ' With rate 0, both the returned amount and dRef stay 100.
        Assert.Equal(100D, SAFServFunctions.Convert(mConn, 3, #2/1/2024#, 100D, dRef))
        Assert.Equal(100D, dRef)
    End Sub

    <Fact>
    Public Sub GetBalanceDate_LatestBefore()
        mServer.Run("INSERT INTO DBalanceStore (DocDate) VALUES ('2024-01-15T00:00:00'), ('2024-02-01T00:00:00'), ('2023-12-31T00:00:00')")
        ' Returns the latest DocDate strictly before the given date: 1 Feb itself is skipped, so
        ' 15 Jan wins over 31 Dec.
        Assert.Equal(#1/15/2024#, SAFServFunctions.GetBalanceDate(mConn, #2/1/2024#, "DBalanceStore"))
        ' No earlier row gives Nothing, while a missing table gives 0.
        Assert.Null(SAFServFunctions.GetBalanceDate(mConn, #1/1/2020#, "DBalanceStore"))
        Assert.Equal(0, SAFServFunctions.GetBalanceDate(mConn, #2/1/2024#, "NoSuchTable"))
    End Sub

    <Fact>
    Public Sub GetEmployeeID_OfConnectedUser()
        mServer.Run("INSERT INTO SAFUser (ID, IDEREmployee) VALUES (1, 77)")
        ' Connection 1 maps to SAFUser row 1; connection 2 has no user row and gives 0.
        Assert.Equal(77, SAFServFunctions.GetEmployeeID(mConn))
        Assert.Equal(0, SAFServFunctions.GetEmployeeID(mServer.Connect(2)))
    End Sub

    <Fact>
    Public Sub TableKinds_FromTableInfos()
        ' Table kinds come from the host's TableInfos flags, keyed by table name; a kind that is
        ' not flagged reads as False.
        mServer.TableInfos.ParamsValue("GDocument", "isDocument") = True
        mServer.TableInfos.ParamsValue("GRCompany", "isRegister") = True
        ' The type can be given by name through SAFType or by an object; with neither, or with a
        ' Nothing connection, the result is False.
        Assert.True(SAFServFunctions.isDocument(mConn, SAFType:="GDocument"))
        Assert.False(SAFServFunctions.isReport(mConn, SAFType:="GDocument"))
        Assert.True(SAFServFunctions.isRegister(mConn, mServer.NewObject("GRCompany")))
        Assert.False(SAFServFunctions.isDocument(mConn, mServer.NewObject("GRCompany")))
        Assert.False(SAFServFunctions.isRegister(mConn))
        Assert.False(SAFServFunctions.isDocument(Nothing, SAFType:="GDocument"))
    End Sub

    <Fact>
    Public Sub ParamsTrees_AndStoredProcedureParams()
        Dim mParams As ISAFParams = mServer.newISAFParams()
        ' Writing a path creates the intermediate node A, which holds no value of its own, only
        ' its children B and C.
        SAFServFunctions.ParamsValue(mParams, "A", "B") = 5
        SAFServFunctions.ParamsValue(mParams, "A", "C") = "x"
        Assert.Equal(5, SAFServFunctions.ParamsValue(mParams, "A", "B"))
        Assert.Null(SAFServFunctions.ParamsValue(mParams, "A"))
        ' Path keys match regardless of case.
        Assert.Equal(5, mParams.ParamsValue("a", "b"))
        Assert.Equal(2, SAFServFunctions.ParamsCount(mParams, "A"))
        Assert.Equal("x", CStr(SAFServFunctions.ParamsObject(mParams, "A").ParamsValue("C")))
        Assert.Null(SAFServFunctions.ParamsValue(mParams, "Missing"))
        ' A Nothing tree reads as empty text instead of failing.
        Assert.Equal("", CStr(SAFServFunctions.ParamsValue(Nothing, "A")))

        mParams("SPParams") = New SAFParams
        ' The arguments map to index 1, Type 3, Direction 1, Value "v" and Size 10, as the asserts
        ' below read them back.
        SAFServFunctions.AddSPParams(mParams, 1, 3, 1, "v", 10)
        SAFServFunctions.AddSPParams(mParams, 2, 4, 2)
        ' The index key matches whether it is given as the string "1" or the number 1.
        Assert.Equal({3, 10, 1}, {mParams.ParamsValue("SPParams", "1", "Type"), mParams.ParamsValue("SPParams", 1, "Size"), mParams.ParamsValue("SPParams", 1, "Direction")})
        Assert.Equal("v", CStr(mParams.ParamsValue("SPParams", 1, "Value")))
        ' When Size is omitted, no Size key is written at all.
        Assert.False(SAFServFunctions.ParamsObject(mParams, "SPParams", "2").Exists("Size"))
    End Sub

    <Fact>
    Public Sub SQLDate_OfParamsNode()
        Dim mParams As ISAFParams = mServer.newISAFParams()
        mParams.ParamsValue("D") = #1/31/2024 10:45:00 AM#
        ' SQLDate also accepts a parameter node holding a date; True keeps the time part.
        Assert.Equal("'2024-01-31T10:45:00'", SAFServFunctions.SQLDate(mParams.ParamsObject("D"), True))
        mParams.ParamsValue("N") = 2.5
        ' SQLDouble reads a node's number and writes it with a decimal point.
        Assert.Equal("2.5", SAFServFunctions.SQLDouble(mParams.ParamsObject("N")))
    End Sub

End Class
