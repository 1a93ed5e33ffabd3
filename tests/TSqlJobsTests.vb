' Jobs whose SQL the stand-in rewrites from T-SQL: TOP, N'', IsNull, Year, nolock, SELECT INTO,
' OBJECT_ID and UPDATE ... FROM.
Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Each test seeds tables through mServer.Run, calls one SAFServFunctions routine against mConn or
''' an object from mServer.InitObject, and reads the effect back through Scalar, Rows or the
''' recorded mServer.Operations; mServer, mConn and Rows come from HostTest.
''' </summary>
Public Class TSqlJobsTests
    Inherits HostTest

    ''' <summary>
    ''' Returns the routine's success flag together with the params it was given, so tests can read
    ''' ErrText after the call; Delete is always True here, which the first test expects to remove
    ''' the source row and log "Aggregated/Deleted".
    ''' </summary>
    Private Function AggrRec(Table As String, SourceID As Integer, TargetID As Integer) As (Done As Boolean, Params As SAFParams)
        Dim mParams As New SAFParams
        mParams.ParamsValue("TargetID") = TargetID
        mParams.ParamsValue("Delete") = True
        Return (SAFServFunctions.AggrRec(mServer.InitObject(Table), SourceID, mParams), mParams)
    End Function

    <Fact>
    Public Sub AggrRec_MergesArticleBalancesOptionsAndLog()
        ' Articles 1 and 2 share unit 1 and can be merged; article 3 has unit 2 and is used later
        ' for the different-units refusal.
        mServer.Run("INSERT INTO GRArticle (ID, Code, IDGRUnit) VALUES (1, 'SRC', 1), (2, 'TGT', 1), (3, 'KG', 2)")
        ' On the first day both source and target have a row, so they must be summed (5+3=8,
        ' 50+30=80); on the second day only the source has one, which is expected to move to
        ' article 2 unchanged (7, 70).
        mServer.Run("INSERT INTO DBalanceStore (DocDate, IDGRArticle, IDDRStore, DebitQFlow, CreditFlowBase) VALUES ('2024-01-01T00:00:00', 1, 1, 5, 50), ('2024-01-01T00:00:00', 2, 1, 3, 30), ('2024-01-02T00:00:00', 1, 1, 7, 70)")
        mServer.Run("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity) VALUES (1, 1, 12), (2, 1, 3)")
        mServer.Run("INSERT INTO SAFOptionList (Category, Name, TableName, Type) VALUES ('Store', 'DefArticle', 'GRArticle', 'ID')")
        mServer.Run("INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'Store', 'DefArticle', '1')")
        ' 16 Or 1 is a bitwise OR giving 17; with it set, a SAFLog row is expected, while the bank
        ' test sets no audit value and expects SAFLog empty.
        mServer.Audit("REGISTER|GRArticle") = 16 Or 1

        Assert.True(AggrRec("GRArticle", 1, 2).Done)
        ' Rows joins one value per row with ';'; the ".0" endings are how SQLite renders the
        ' stored reals.
        Assert.Equal("2024-01-01T00:00:00|2|8.0|80.0;2024-01-02T00:00:00|2|7.0|70.0", Rows("SELECT DocDate || '|' || IDGRArticle || '|' || DebitQFlow || '|' || CreditFlowBase AS R FROM DBalanceStore ORDER BY DocDate"))
        Assert.Equal(0, CInt(mServer.Scalar("SELECT count(*) FROM DCurBalanceStore WHERE IDGRArticle = 1")))
        ' The merge must leave no helper table whose name starts with TmpDBalanceStore.
        Assert.Equal(0, CInt(mServer.Scalar("SELECT count(*) FROM sqlite_master WHERE name LIKE 'TmpDBalanceStore%'")))
        ' The option points to article 1 and SAFOptionList marks it as an ID link into GRArticle,
        ' so it is rewritten to the target 2.
        Assert.Equal("2", CStr(mConn.GetUserOption(0, "Store", "DefArticle", "")))
        Assert.Equal("GRArticle Aggregated/Deleted (into: TGT)|SRC", CStr(mServer.Scalar("SELECT Text || '|' || Code FROM SAFLog")))
        Assert.Equal(0, CInt(mServer.Scalar("SELECT count(*) FROM GRArticle WHERE ID = 1")))
        ' Follow-up operations are recorded in call order; the Update_DCurBalance call carries the
        ' target 2 as FieldValue and the CountCost call carries it under ID, key "1".
        Assert.Equal({"ResetOptions", "Update_DCurBalance", "GRArticle.CountCost"}, mServer.Operations.Select(Function(o) o.Name))
        Assert.Equal(2, mServer.Operations(1).Params.ParamsValue("FieldValue"))
        Assert.Equal(2, mServer.Operations(2).Params.ParamsValue("ID", "1"))

        ' A target that does not exist fails before any balance row moves.
        Assert.False(AggrRec("GRArticle", 2, 99).Done)
        ' Article 2 still owns both of its balance rows after the failed call.
        Assert.Equal(2, CInt(mServer.Scalar("SELECT count(*) FROM DBalanceStore WHERE IDGRArticle = 2")))

        ' Different units are refused; equal IDs do nothing; a zero target fails.
        Dim mResult = AggrRec("GRArticle", 2, 3)
        ' Target 3 has unit 2 while source 2 has unit 1.
        Assert.False(mResult.Done)
        Assert.Equal("Err_AggrRec - Err_DiffUnits", CStr(mResult.Params.ParamsValue("ErrText")))
        ' Source ID 9 names no article; the expected suffix is Err_TargetNotFound.
        Assert.Equal("Err_AggrRec - Err_TargetNotFound", CStr(AggrRec("GRArticle", 9, 2).Params.ParamsValue("ErrText")))
        ' A zero target yields only the bare prefix, with no reason appended.
        Assert.Equal("Err_AggrRec", CStr(AggrRec("GRArticle", 2, 0).Params.ParamsValue("ErrText")))
        mResult = AggrRec("GRArticle", 2, 2)
        ' Equal source and target count as success and set no ErrText.
        Assert.True(mResult.Done AndAlso Not mResult.Params.Exists("ErrText"))
    End Sub

    <Fact>
    Public Sub AggrRec_MergesBankBalancesByDateAndCurrency()
        mServer.Run("CREATE TABLE GRBankAccount (ID INTEGER PRIMARY KEY, Code TEXT)")
        mServer.Run("INSERT INTO GRBankAccount VALUES (1, 'A'), (2, 'B')")
        ' Account 1, currency 1 (10, 1) merges with account 2, currency 1 (20, 2) into 30 and 3;
        ' account 1, currency 2 (30, 3) has no match and just moves to account 2.
        mServer.Run("INSERT INTO VBalanceBank (DocDate, IDGRBankAccount, IDGRCurrency, DebitFlow, CreditFlow) VALUES ('2024-01-01T00:00:00', 1, 1, 10, 1), ('2024-01-01T00:00:00', 2, 1, 20, 2), ('2024-01-01T00:00:00', 1, 2, 30, 3)")
        Assert.True(AggrRec("GRBankAccount", 1, 2).Done)
        Assert.Equal("1|30.0|3.0;2|30.0|3.0", Rows("SELECT IDGRCurrency || '|' || DebitFlow || '|' || CreditFlow AS R FROM VBalanceBank WHERE IDGRBankAccount = 2 ORDER BY IDGRCurrency"))
        Assert.Equal(0, CInt(mServer.Scalar("SELECT count(*) FROM VBalanceBank WHERE IDGRBankAccount = 1")))
        Assert.Equal(0, CInt(mServer.Scalar("SELECT count(*) FROM SAFLog")))
    End Sub

    <Fact>
    Public Sub ReplaceOptionLinks_AndExistsTable()
        ' Both options point at GRBankAccount, but only DefAccount has Type 'ID'.
        mServer.Run("INSERT INTO SAFOptionList (Category, Name, TableName, Type) VALUES ('Bank', 'DefAccount', 'GRBankAccount', 'ID'), ('Bank', 'Other', 'GRBankAccount', 'Text')")
        mServer.Run("INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'Bank', 'DefAccount', '4'), (1, 'Bank', 'Other', '4')")
        Assert.True(SAFServFunctions.ReplaceOptionLinks(mConn, "GRBankAccount", 4))
        ' Ordered by Name, DefAccount comes first with its value 4 cleared to empty, while the
        ' Text-typed Other keeps '4', giving ";4".
        Assert.Equal(";4", Rows("SELECT OptValue AS R FROM SAFUserOption ORDER BY Name"))
        ' A blank table name makes the call return False.
        Assert.False(SAFServFunctions.ReplaceOptionLinks(mConn, " ", 4))
        Assert.True(SAFServFunctions.ExistsTable(mConn, "GRCompany"))
        Assert.False(SAFServFunctions.ExistsTable(mConn, "NoSuchTable"))
    End Sub

    <Fact>
    Public Sub CountCost_StoredPriceListAndAverage()
        ' The three article types are expected to take three routes: S returns the stored Cost, P
        ' a price-list price and A an average from balances.
        mServer.Run("INSERT INTO GRArticle (ID, ArticleType, Cost) VALUES (1, 'S', 12.5), (2, 'P', 0), (3, 'A', 0)")
        mServer.Run("INSERT INTO DRStore (ID, IDGRPriceList) VALUES (1, 10)")
        mServer.Run("INSERT INTO GDocument (ID, DocDate) VALUES (7, '2024-06-01T00:00:00'), (8, '2024-02-01T00:00:00')")
        ' Store 1 uses list 10, valid only through March; list 10's IDFirst points to list 11,
        ' whose price the test expects once the document date falls outside list 10's range.
        mServer.Run("INSERT INTO GRPriceList (ID, IDFirst, BeginDate, EndDate) VALUES (10, 11, '2024-01-01T00:00:00', '2024-03-31T00:00:00'), (11, 0, '2020-01-01T00:00:00', '1899-12-30T00:00:00')")
        mServer.Run("INSERT INTO GRPriceListRel (IDGRPriceList, IDGRArticle, IDGRUnit, Price) VALUES (10, 2, 4, 50), (11, 2, 5, 40)")
        mServer.Run("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity, RQuantity, AmountBase) VALUES (3, 1, 10, 5, 300), (3, 2, 5, 0, 200)")
        mServer.Run("INSERT INTO DDStoreDRow (ID, IDGRArticle, IDSenderStore, BaseQuantity, Cost, ArticleType) VALUES (9, 3, 1, 5, 200, 'A')")

        Assert.Equal(12.5, SAFServFunctions.CountCost(mConn, 1, 1))
        Dim lUnit As Integer
        ' Document 8 falls inside list 10's range, so its price 50 and unit 4 are used; the unit
        ' comes back through the ByRef pIDGRPriceListUnit.
        Assert.Equal(50.0, SAFServFunctions.CountCost(mConn, 2, 1, 8, pIDGRPriceListUnit:=lUnit))
        Assert.Equal(4, lUnit)
        ' Document 7 falls outside list 10's range, so list 11 supplies 40 in unit 5.
        Assert.Equal(40.0, SAFServFunctions.CountCost(mConn, 2, 1, 7, pIDGRPriceListUnit:=lUnit))
        Assert.Equal(5, lUnit)
        ' A list that links to the store's list through IDFirst is not part of the store's chain.
        mServer.Run("INSERT INTO GRPriceList (ID, IDFirst, BeginDate, EndDate) VALUES (12, 10, '2020-01-01T00:00:00', '1899-12-30T00:00:00')")
        mServer.Run("INSERT INTO GRPriceListRel (IDGRPriceList, IDGRArticle, IDGRUnit, Price) VALUES (11, 4, 5, 40), (12, 4, 6, 90)")
        mServer.Run("INSERT INTO GRArticle (ID, ArticleType) VALUES (4, 'P')")
        ' Article 4 is priced only in lists 11 and 12; the expected 40 shows list 12 is never
        ' reached from store 1.
        Assert.Equal(40.0, SAFServFunctions.CountCost(mConn, 4, 1, 8))

        mConn.SetOption(0, "CostCounting", "CostByStore", 0)
        ' The expected values match AmountBase over Quantity plus RQuantity: across all stores
        ' 500/(10+5+5)=25.
        Assert.Equal(25.0, SAFServFunctions.CountCost(mConn, 3, 1, pResetOptions:=True))
        ' Adding the document row's cost and quantity gives 700/25=28.
        Assert.Equal(28.0, SAFServFunctions.CountCost(mConn, 3, 1, 9))
        mConn.SetOption(0, "CostCounting", "CostByStore", 1)
        ' Changing CostByStore without pResetOptions still yields the all-store 25, so the option
        ' takes effect only on reset.
        Assert.Equal(25.0, SAFServFunctions.CountCost(mConn, 3, 1))
        ' Store 1 alone gives 300/(10+5)=20, and with the row 500/20=25 on the next line.
        Assert.Equal(20.0, SAFServFunctions.CountCost(mConn, 3, 1, pResetOptions:=True))
        Assert.Equal(25.0, SAFServFunctions.CountCost(mConn, 3, 1, 9))
        ' An unknown article costs 0.
        Assert.Equal(0.0, SAFServFunctions.CountCost(mConn, 99, 1))
    End Sub

    ''' <summary>
    ''' Fills the ByRef outputs for asset 5; the two Ref values for basic and depreciated cost are
    ''' not part of the string, and the Decimal scale shows through (11900.00 against 12000).
    ''' </summary>
    Private Function CABalance(DocDate As Date) As String
        Dim dBasic, dBasicRef, dDepreciated, dDepreciatedRef, dAmount, dAmountRef As Decimal
        Dim dRate, dQuantity As Double, lRow As Integer
        Assert.True(SAFServFunctions.CountCABalance(mConn, 5, 0, DocDate, dBasic, dBasicRef, dDepreciated, dDepreciatedRef, dRate, dAmount, dAmountRef, dQuantity, lRow))
        Return String.Join("|", dBasic, dDepreciated, dRate, dAmount, dAmountRef, dQuantity, lRow)
    End Function

    <Fact>
    Public Sub CountCABalance_ReceiptDepreciationAndOpeningRow()
        mServer.Run("INSERT INTO CADocRow (ID, DocName, DocDate, IDCRCapitalAssets, Quantity, BaseQuantity, BasicCost, BasicCostRef, DepreciatedCost, DepreciatedCostRef, DepreciationRate, DepreciationBegin) VALUES (1, 'CDReceipts', '2024-01-15T00:00:00', 5, 1, 1, 12000, 6000, 12000, 6000, 10, 'C')")
        ' A month's depreciation is 12000×10%/12=100, leaving 11900, and the Ref side gives
        ' 6000×10%/12=50.
        Assert.Equal("12000|11900.00|10|100.00|50.00|1|1", CABalance(#2/15/2024#))

        mServer.Run("INSERT INTO CADocRow (ID, DocName, DocDate, IDCRCapitalAssets, DepreciatedCost, DepreciatedCostRef) VALUES (2, 'CDAmortizing', '2024-01-31T00:00:00', 5, 300, 150)")
        mServer.Run("INSERT INTO BRAccountingYear (AccYearBegin) VALUES ('2024-01-01T00:00:00'), ('2023-01-01T00:00:00'), ('2022-01-01T00:00:00')")
        ' The amortizing row sets the depreciated cost to 12000−300=11700, while the month's
        ' amount stays 100.
        Assert.Equal("12000|11700|10|100.00|50.00|1|1", CABalance(#2/15/2024#))
        Assert.False(SAFServFunctions.CountCABalance(mConn, 0, 0, #2/15/2024#))
        ' Omitting the date makes the call fail even for an existing asset.
        Assert.False(SAFServFunctions.CountCABalance(mConn, 5))
    End Sub

    <Fact>
    Public Sub CheckUniqueFields_CodeAndDXCode()
        ' Rows 1 and 2 share Code A'1 (the quote doubled for SQL); rows 1 and 3 share DXCode D1;
        ' row 4 has an empty DXCode.
        mServer.Run("INSERT INTO GRCompany (ID, Code, DXCode) VALUES (1, 'A''1', 'D1'), (2, 'A''1', 'D2'), (3, 'B', 'D1'), (4, 'C', '')")
        Dim mObject = mServer.InitObject("GRCompany", , , "ID")
        ' Row 1 is also a DXCode duplicate, but the Code clash is the one reported, with the value
        ' unescaped.
        Assert.Equal("Code (A'1) - Err_MustBeUnique", SAFServFunctions.CheckUniqueFields(mObject))
        ' Two moves put the cursor on row 3, whose only clash is DXCode.
        mObject.NextRec() : mObject.NextRec()
        Assert.Equal("DXCode (D1) - Err_MustBeUnique", SAFServFunctions.CheckUniqueFields(mObject))
        mObject.NextRec()
        Assert.Null(SAFServFunctions.CheckUniqueFields(mObject))
        ' This moves past the fourth and last row, and the check still returns Nothing.
        mObject.NextRec()
        Assert.Null(SAFServFunctions.CheckUniqueFields(mObject))

        ' With no DXCode, a duplicate SAFIndex is still reported.
        mServer.Run("ALTER TABLE GRCompany ADD SAFIndex TEXT DEFAULT ''")
        mServer.Run("INSERT INTO GRCompany (ID, Code, SAFIndex) VALUES (5, 'E', 'S1'), (6, 'F', 'S1')")
        mObject = mServer.InitObject("GRCompany", , "ID = 5")
        ' The new column exists only after ALTER TABLE, and rows 5 and 6 share S1.
        Assert.Equal("SAFIndex (S1) - Err_MustBeUnique", SAFServFunctions.CheckUniqueFields(mObject))
    End Sub

    <Fact>
    Public Sub BaseCurrencyCode_BeforeAndAfterSwitch()
        mServer.Run("INSERT INTO GRCurrency (ID, Code) VALUES (1, 'EURO'), (2, 'EEK')")
        mConn.SetOption(0, "GRCurrency", "BaseCurrency", 1)
        mConn.SetOption(0, "GRCurrency", "RefCurrency", 2)
        ' The expected result is EUR, not the stored code EURO.
        Assert.Equal("EUR", SAFServFunctions.BaseCurrencyCode(mConn, #6/1/2012#))
        ' The switch date is stored as an OLE Automation date number.
        mServer.Run("INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'EURReady', 'ShowEEKFrom', @p0)", #1/1/2011#.ToOADate())
        Assert.Equal("EUR", SAFServFunctions.BaseCurrencyCode(mConn, #6/1/2010#))
        Assert.Equal("EEK", SAFServFunctions.BaseCurrencyCode(mConn, #6/1/2012#))
        mConn.SetOption(0, "GRCurrency", "CurrencyChanged", 1)
        ' With CurrencyChanged set, the codes on each side of the switch date swap.
        Assert.Equal("EEK", SAFServFunctions.BaseCurrencyCode(mConn, #6/1/2010#))
        Assert.Equal("EUR", SAFServFunctions.BaseCurrencyCode(mConn, #6/1/2012#))
    End Sub

    ''' <summary>
    ''' Replaces all rights with one REGISTER row for user 1 on GRCompany, so each call sees only
    ''' the given condition.
    ''' </summary>
    Private Sub Rights(Condition As String)
        mServer.Run("DELETE FROM SAFURights")
        mServer.Run("INSERT INTO SAFURights (IDSAFUser, ObjectName, Category, FCondition) VALUES (1, 'GRCompany', 'REGISTER', @p0)", Condition)
    End Sub

    <Fact>
    Public Sub GetTableFilter_RightsConditionsAndMaster()
        mServer.Run("INSERT INTO GRCompany (ID, Code) VALUES (1, 'A1'), (2, 'B1'), (3, 'A2')")
        mServer.Run("CREATE TABLE GRContact (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER)")
        mServer.Run("INSERT INTO GRContact VALUES (10, 1), (11, 2), (12, 3)")
        mServer.TableInfos.ParamsValue("GRCompany", "isRegister") = True
        mServer.TableInfos.ParamsValue("GRContact", "SecCategory") = "REGISTER"
        ' GRContact takes its rights from the GRCompany rows it points to.
        mServer.TableInfos.ParamsValue("GRContact", "SecObject") = "GRCompany"
        Rights("#.Code LIKE 'A%' AND #.ID <> #UID")
        ' Without SAFSERV_CHECKRIGHTS the filter stays empty even though a condition exists.
        Assert.Equal("", SAFServFunctions.GetTableFilter(mConn, "GRCompany"))

        mServer.Attributes(SAFServerAttributeEnum.SAFSERV_CHECKRIGHTS) = True
        ' # becomes the alias C and #UID the user ID 1; only company 3 (A2) satisfies both parts,
        ' as the ID-list form on the next line shows.
        Assert.Equal("C.Code LIKE 'A%' AND C.ID <> 1", SAFServFunctions.GetTableFilter(mConn, "GRCompany", , "C"))
        Assert.Equal("3", SAFServFunctions.GetTableFilter(mConn, "GRCompany", True))
        ' Contacts are filtered by permitted company IDs, and in ID-list form this yields contact
        ' 12.
        Assert.Equal("IDGRCompany in(3)", SAFServFunctions.GetTableFilter(mConn, "GRContact"))
        Assert.Equal("12", SAFServFunctions.GetTableFilter(mConn, "GRContact", True))
        ' User 2 has no rights row, so no filter applies.
        Assert.Equal("", SAFServFunctions.GetTableFilter(New SAFConnect(mServer, 2), "GRCompany"))

        ' No permitted master row lets no contact pass, and neither does an error.
        Rights("#.Code = 'Z'")
        ' With no permitted company, the list holds NULL and the ID-list form "0", so no contact
        ' passes.
        Assert.Equal("IDGRCompany in(NULL)", SAFServFunctions.GetTableFilter(mConn, "GRContact"))
        Assert.Equal("0", SAFServFunctions.GetTableFilter(mConn, "GRContact", True))
        Rights("#.NoSuchColumn = 1")
        Assert.Equal("0", SAFServFunctions.GetTableFilter(mConn, "GRCompany", True))
        ' An invalid condition yields "1=0" for the contact table.
        Assert.Equal("1=0", SAFServFunctions.GetTableFilter(mConn, "GRContact"))

        Dim bExclusive As Boolean
        Rights("EXCL Code = 'B1'")
        ' An EXCL condition is returned as written and sets the ByRef ExclusiveFilter.
        Assert.Equal("EXCL Code = 'B1'", SAFServFunctions.GetTableFilter(mConn, "GRCompany", ExclusiveFilter:=bExclusive))
        Assert.True(bExclusive)
        bExclusive = False
        Assert.Equal("0", SAFServFunctions.GetTableFilter(mConn, "GRCompany", True, ExclusiveFilter:=bExclusive))
        Rights("")
        ' An empty condition gives no filter.
        Assert.Equal("", SAFServFunctions.GetTableFilter(mConn, "GRCompany"))
    End Sub

End Class
