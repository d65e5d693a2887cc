Imports Xunit
Imports SAFTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' The jobs that read and write data, through the stand-in server over a database each test fills.
''' </summary>
Public Class DataJobsTests
    Inherits StandInTest

    <Fact>
    Public Sub CheckCategoryRefusesASecondCategoryOfTheSameKind()
        ' Categories 1 and 2 are both of kind Color, and article 10 is already linked to category
        ' 1.
        Exec("INSERT INTO GRArticleCat (ID, Category) VALUES (1, 'Color'), (2, 'Color'), (3, 'Size')",
             "INSERT INTO GRArticleCatRel (IDGRArticle, IDGRArticleCat) VALUES (10, 1)")
        ' Category 2 would be a second Color, so it is refused. Size is a new kind, and relinking
        ' category 1 itself is not a second category, so both return True.
        Assert.False(CheckCategory(Conn, "GRArticle", 10, 2))
        Assert.True(CheckCategory(Conn, "GRArticle", 10, 3))
        Assert.True(CheckCategory(Conn, "GRArticle", 10, 1))
    End Sub

    <Fact>
    Public Sub SQLDeleteAndSQLUpdateRunTheirSql()
        Exec("INSERT INTO GRUnit (ID, Code) VALUES (1, 'pcs'), (2, 'kg')")
        Assert.True(SQLUpdate(Conn, "UPDATE GRUnit SET Code = 'tk' WHERE ID = 1"))
        Assert.True(SQLDelete(Conn, "DELETE FROM GRUnit WHERE ID = 2"))
        Assert.Equal("tk", CStr(Value("SELECT Code FROM GRUnit WHERE ID = 1")))
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM GRUnit"))
        ' A blank statement, or one that fails on a missing table, gives False instead of an
        ' exception. This holds with or without an explicit SQLExecuteEnum mode.
        Assert.False(SQLDelete(Conn, "  "))
        Assert.False(SQLUpdate(Conn, ""))
        Assert.False(SQLDelete(Conn, "DELETE FROM NoSuchTable"))
        Assert.False(SQLUpdate(Conn, "UPDATE NoSuchTable SET X = 1", SQLExecuteEnum.SQLEXEC_DEFAULT))
    End Sub

    <Fact>
    Public Sub CountBankAndCashBalanceSumFlowsUpToTheDate()
        Exec("INSERT INTO VBalanceBank (IDGRBankAccount, DocDate, DebitFlow, CreditFlow) VALUES " &
             "(1, '2026-01-05T00:00:00', 100, 0), (1, '2026-01-10T00:00:00', 0, 30), (1, '2026-02-01T00:00:00', 500, 0), (2, '2026-01-05T00:00:00', 7, 0)",
             "INSERT INTO VBalanceCash (IDVRCashDesk, DocDate, DebitFlow, CreditFlow) VALUES " &
             "(3, '2026-01-01T00:00:00', 50, 20), (3, '2026-03-01T00:00:00', 10, 0)")
        ' Account 1 up to 2026-01-10, that date included: 100 debit − 30 credit = 70. The February
        ' row and account 2 are left out. Cash desk 3 up to 2026-02-01: 50 − 20 = 30, without the
        ' March row.
        Assert.Equal(70D, CountBankBalance(Conn, 1, #1/10/2026#))
        Assert.Equal(30D, CountCashBalance(Conn, 3, #2/1/2026#))
    End Sub

    <Fact>
    Public Sub CountCostFollowsTheArticleTypeAndTheCostOptions()
        Exec("INSERT INTO GRArticle (ID, ArticleType, Cost) VALUES (1, 'S', 12), (2, 'P', 0), (3, 'A', 4), (4, 'P', 0)",
             "INSERT INTO DRStore (ID, IDGRPriceList) VALUES (1, 10)",
             "INSERT INTO GRPriceList (ID, IDFirst, BeginDate) VALUES (10, 11, '2020-01-01T00:00:00'), (11, 0, '2020-01-01T00:00:00')",
             "INSERT INTO GRPriceListRel (IDGRPriceList, IDGRArticle, IDGRUnit, Price) VALUES (11, 2, 5, 7), (10, 4, 6, 9), (11, 4, 6, 8)",
             "INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity, RQuantity, AmountBase, Cost) VALUES (3, 1, 8, 2, 250, 3), (3, 2, 10, 0, 100, 5)",
             "INSERT INTO DDStoreDRow (ID, IDGRArticle, IDSenderStore, BaseQuantity, Cost) VALUES (50, 3, 1, 10, 150)")
        Dim unit As Integer
        ' Article 1 has type S and returns its own Cost of 12. Article 2 has type P and is priced
        ' from list 11, the IDFirst of store 1's list 10, at 7; the unit 5 of that price row comes
        ' back through the ByRef argument.
        Assert.Equal(12.0, CountCost(Conn, 1, 1, 0, True))
        Assert.Equal(7.0, CountCost(Conn, 2, 1, 0, True, "X", unit))
        Assert.Equal(5, unit)
        ' Article 4 is priced in both lists, and store 1's own list 10 wins with 9 over the 8 in
        ' list 11. Article 3 has type A and, with no options set, falls back to its GRArticle Cost
        ' of 4.
        Assert.Equal(9.0, CountCost(Conn, 4, 1, 0, True))
        Assert.Equal(4.0, CountCost(Conn, 3, 1, 0, True))
        Conn.SetOption(0, "CostCounting", "CostByStore", "1")
        ' With CostByStore on, the Cost column of store 1's DCurBalanceStore row, 3, is used.
        Assert.Equal(3.0, CountCost(Conn, 3, 1, 0, True))
        Conn.SetOption(0, "CostCounting", "RunningCost", "1")
        ' With RunningCost also on, store 1 gives AmountBase 250 / (Quantity 8 + RQuantity 2) =
        ' 25. Naming row 50 (sender store 1, 10 units, cost 150) adds it back: (250 + 150) / (10 +
        ' 10) = 20.
        Assert.Equal(25.0, CountCost(Conn, 3, 1, 0, True))
        Assert.Equal(20.0, CountCost(Conn, 3, 1, 50, True))
        Conn.SetOption(0, "CostCounting", "CostByStore", "0")
        ' With CostByStore off, both stores are pooled: (250 + 100) / (10 + 10) = 17.5.
        Assert.Equal(17.5, CountCost(Conn, 3, 1, 0, True))
    End Sub

    <Fact>
    Public Sub CountStockBalanceAddsReservationsSetsAndCorrections()
        Exec("INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity, RQuantity, PQuantity) VALUES " &
             "(1, 1, 10, 2, 1), (1, 2, 5, 0, 0), (101, 1, 10, 0, 0), (102, 1, 3, 0, 0)",
             "INSERT INTO GRArtCompletion (ID, IDGRArticle) VALUES (1, 100)",
             "INSERT INTO GRArtCompletionRow (IDGRArtCompletion, IDGRArticle, Quantity) VALUES (1, 101, 2), (1, 102, 1)",
             "INSERT INTO DDStoreDRow (ID, IDGRArticle, BaseQuantity, IDReceiverStore, IDSenderStore) VALUES (7, 1, 4, 1, 2)")
        ' Article 1 in store 1 is Quantity 10 + RQuantity 2 = 12. The fifth argument adds
        ' PQuantity 1, giving 13. With no store given, both stores are summed: 12 + 5 = 17.
        Assert.Equal(12.0, CountStockBalance(Conn, 1, 1))
        Assert.Equal(13.0, CountStockBalance(Conn, 1, 1, 0, True))
        Assert.Equal(17.0, CountStockBalance(Conn, 1))
        ' Set article 100 has no balance of its own. Its parts give min(10 / 2, 3 / 1) = 3
        ' complete sets.
        Assert.Equal(3.0, CountStockBalance(Conn, 100, 0, 0, False, True))
        ' Naming transfer row 7 (4 units, received by store 1 and sent from store 2) gives store 1
        ' 12 + 4 = 16 and store 2 5 − 4 = 1. Over all stores the two cancel, and the total stays
        ' 17.
        Assert.Equal(16.0, CountStockBalance(Conn, 1, 1, 7))
        Assert.Equal(1.0, CountStockBalance(Conn, 1, 2, 7))
        Assert.Equal(17.0, CountStockBalance(Conn, 1, 0, 7))
    End Sub

    <Fact>
    Public Sub GetCompanyPriceFindsTheCompanysPrice()
        Exec("INSERT INTO GRArticle (ID, IDGRArticlePriceCat) VALUES (1, 6)",
             "INSERT INTO GRCompany (ID, IDGRPriceList, IDGRCompanyPriceCat) VALUES (1, 10, 0), (2, 0, 5), (3, 20, 0), (4, 30, 0)",
             "INSERT INTO GRCompany (ID, IDGRPriceList, IDGRPriceListC) VALUES (5, 10, 40)",
             "INSERT INTO GRPriceList (ID, IDFirst, BeginDate) VALUES (10, 0, '2026-01-01T00:00:00'), (20, 10, '2026-01-01T00:00:00'), (30, 0, '2026-01-01T00:00:00'), (40, 0, '2027-01-01T00:00:00')",
             "INSERT INTO GRPriceListRel (IDGRPriceList, IDGRArticle, Price, BeginDate) VALUES (10, 1, 100, '2026-01-01T00:00:00'), (10, 1, 110, '2026-07-01T00:00:00')",
             "INSERT INTO GRPriceCatRel (IDGRPriceList, IDGRArticlePriceCat, IDGRCompanyPriceCat, PriceCut) VALUES (10, 6, 5, -10)")
        ' Company 1 uses list 10, whose rows are dated. On 2026-06-01 the January row applies
        ' (100); on 2026-08-01 the July row applies (110).
        Assert.Equal(100D, GetCompanyPrice(Conn, 1, 1, #6/1/2026#))
        Assert.Equal(110D, GetCompanyPrice(Conn, 1, 1, #8/1/2026#))
        ' Company 2 has no list of its own. Its price category 5, together with the article's
        ' category 6, matches the GRPriceCatRel row on list 10, whose cut of −10 turns 100 into
        ' 90.
        Assert.Equal(90D, GetCompanyPrice(Conn, 1, 2, #6/1/2026#))
        ' List 20 has no rows, so company 3 is priced through its IDFirst list 10. A date before
        ' every row, or list 30 with no rows, gives 0.
        Assert.Equal(100D, GetCompanyPrice(Conn, 1, 3, #6/1/2026#))
        Assert.Equal(0D, GetCompanyPrice(Conn, 1, 1, #6/1/2025#))
        Assert.Equal(0D, GetCompanyPrice(Conn, 1, 4, #6/1/2026#))
        ' A price-cut list not yet valid gives way to the company's own list.
        Assert.Equal(100D, GetCompanyPrice(Conn, 1, 5, #6/1/2026#))
    End Sub

    <Fact>
    Public Sub ReplaceOptionLinksRedirectsOptionsOfTypeID()
        Exec("INSERT INTO SAFOptionList (Category, Name, TableName, Type) VALUES ('Sales', 'DefStore', 'DRStore', 'ID'), ('Sales', 'Copies', '', 'N')",
             "INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'Sales', 'DefStore', '5'), (1, 'Sales', 'Copies', '5')")
        ' Only options listed in SAFOptionList with Type ID and table DRStore are rewritten.
        ' Copies holds the same 5 but has type N, so it is untouched. With no new ID given the
        ' value is cleared to empty, and an empty table name gives False.
        Assert.True(ReplaceOptionLinks(Conn, "DRStore", 5, 9))
        Assert.Equal("9", CStr(Conn.GetUserOption(1, "Sales", "DefStore")))
        Assert.Equal("5", CStr(Conn.GetUserOption(1, "Sales", "Copies")))
        Assert.True(ReplaceOptionLinks(Conn, "DRStore", 9))
        Assert.Equal("", CStr(Conn.GetUserOption(1, "Sales", "DefStore")))
        Assert.False(ReplaceOptionLinks(Conn, "", 9))
    End Sub

    <Fact>
    Public Sub SQLDateReadsAParametersObject()
        Dim p As ISAFParams = Server.newISAFParams()
        ParamsValue(p) = #3/4/2026#
        ' A params object is accepted in place of a date; its value is read and written as a
        ' quoted ISO literal.
        Assert.Equal("'2026-03-04T00:00:00'", SQLDate(p))
    End Sub

    <Fact>
    Public Sub CurRateAndConvertUseTheFixedOrTheDatedRate()
        Exec("INSERT INTO GRCurrency (ID, Code, FixedRate, DivThreshold) VALUES (1, 'USD', 1.5, 0), (2, 'GBP', 2, 1), (3, 'EUR', 1.25, 0)",
             "INSERT INTO GRCurValue (IDGRCurrency, ChangeDate, ConversionRate) VALUES (2, '2026-03-01T00:00:00', 2.5)")
        Conn.SetOption(0, "GRCurrency", "BaseCurrency", "3")
        ' Currency 1 returns its FixedRate of 1.5. For currency 2 the GRCurValue row gives 2.5 on
        ' its own date, and the test expects the fixed 2 one day later. An unknown currency gives
        ' 0.
        Assert.Equal(1.5, CurRate(Conn, 1, #3/1/2026#))
        Assert.Equal(2.5, CurRate(Conn, 2, #3/1/2026#))
        Assert.Equal(2.0, CurRate(Conn, 2, #3/2/2026#))
        Assert.Equal(0.0, CurRate(Conn, 9))
        Dim refAmount As Decimal
        ' 100 at rate 2.5 is 250. The ByRef reference amount is then expressed in the base
        ' currency 3 (fixed 1.25): 250 / 1.25 = 200. Likewise 100 × 1.5 = 150 and 150 / 1.25 =
        ' 120. An unknown currency leaves both amounts at 100.
        Assert.Equal(250D, Convert(Conn, 2, #3/1/2026#, 100D, refAmount))
        Assert.Equal(200D, refAmount)
        Assert.Equal(150D, Convert(Conn, 1, #3/1/2026#, 100D, refAmount))
        Assert.Equal(120D, refAmount)
        Assert.Equal(100D, Convert(Conn, 9, #3/1/2026#, 100D, refAmount))
        Assert.Equal(100D, refAmount)
    End Sub

    <Fact>
    Public Sub GetBalanceDateGivesTheLatestEarlierDate()
        Exec("INSERT INTO DBalanceStore (DocDate) VALUES ('2026-01-05T00:00:00'), ('2026-01-10T00:00:00'), ('2026-01-20T00:00:00')")
        ' The date asked for is itself excluded, so 2026-01-20 yields 2026-01-10. Nothing earlier
        ' than 2026-01-05 gives Nothing, while a missing table gives 0 instead.
        Assert.Equal(#1/10/2026#, GetBalanceDate(Conn, #1/20/2026#, "DBalanceStore"))
        Assert.Null(GetBalanceDate(Conn, #1/5/2026#, "DBalanceStore"))
        Assert.Equal(0, GetBalanceDate(Conn, #1/5/2026#, "NoSuchTable"))
    End Sub

    <Fact>
    Public Sub GetEmployeeIDReadsTheUsersEmployee()
        Exec("INSERT INTO SAFUser (ID, IDEREmployee) VALUES (1, 42), (2, 43)")
        ' Conn belongs to user 1, so the employee of SAFUser row 1 is returned, not that of row 2.
        Assert.Equal(42, GetEmployeeID(Conn))
    End Sub

    <Fact>
    Public Sub ExistsTableAndRunQueryAreTrueOnlyWhenTheQueryOpens()
        Assert.True(ExistsTable(Conn, "GRArticle"))
        Assert.False(ExistsTable(Conn, "NoSuchTable"))
        Assert.True(RunQuery(Conn, "SELECT * FROM GRArticle WHERE ID = 1"))
        Assert.False(RunQuery(Conn, "SELECT * FROM NoSuchTable"))
        ' An empty statement counts as a query that did not open.
        Assert.False(RunQuery(Conn, ""))
    End Sub

    <Fact>
    Public Sub BaseCurrencyCodeSwitchesOnTheDate()
        Exec("INSERT INTO GRCurrency (ID, Code) VALUES (1, 'EEK'), (2, 'EUR')",
             "INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (0, 'EURReady', 'ShowEEKFrom', '" & #1/1/2011#.ToOADate() & "')")
        Conn.SetOption(0, "GRCurrency", "BaseCurrency", "1")
        Conn.SetOption(0, "GRCurrency", "RefCurrency", "2")
        Conn.SetOption(0, "GRCurrency", "CurrencyChanged", "0")
        ' With CurrencyChanged 0, dates before the switch name the base currency and later dates
        ' name the reference currency. CurrencyChanged 1 swaps the two sides.
        Assert.Equal("EEK", BaseCurrencyCode(Conn, #6/1/2010#))
        Assert.Equal("EUR", BaseCurrencyCode(Conn, #6/1/2011#))
        Conn.SetOption(0, "GRCurrency", "CurrencyChanged", "1")
        Assert.Equal("EUR", BaseCurrencyCode(Conn, #6/1/2010#))
        Assert.Equal("EEK", BaseCurrencyCode(Conn, #6/1/2011#))
    End Sub

    <Fact>
    Public Sub AddSPParamsWritesTheParameterEntries()
        Dim p As ISAFParams = Server.newISAFParams()
        ' The arguments are the entry number, type, direction, value and an optional size. Each
        ' becomes a key of the form number|field under SPParams, and an entry written without a
        ' size has no |Size key.
        AddSPParams(p, 1, 3, 1, 42, 4)
        AddSPParams(p, 2, 200, 2, "x")
        Assert.Equal(3, ParamsValue(p, "SPParams", "1|Type"))
        Assert.Equal(4, ParamsValue(p, "SPParams", "1|Size"))
        Assert.Equal(1, ParamsValue(p, "SPParams", "1|Direction"))
        Assert.Equal(42, ParamsValue(p, "SPParams", "1|Value"))
        Assert.Equal("x", CStr(ParamsValue(p, "SPParams", "2|Value")))
        Assert.False(ParamsObject(p, "SPParams").Exists("2|Size"))
    End Sub

    <Fact>
    Public Sub ParamsValueObjectAndCountWalkKeyPaths()
        Dim p As ISAFParams = Server.newISAFParams()
        ' Assigning through a key path creates the objects in between. Keys are matched without
        ' regard to case, as the lower-case lookup of doc and name shows.
        ParamsValue(p, "Doc", "Rows", "Count") = 3
        ParamsValue(p, "Doc", "Name") = "Invoice"
        Assert.Equal(3, ParamsValue(p, "Doc", "Rows", "Count"))
        Assert.Equal("Invoice", CStr(ParamsValue(p, "doc", "name")))
        ' Doc directly holds Rows and Name, so the count is 2. The nested Count under Rows is not
        ' included.
        Assert.Equal(2, ParamsCount(p, "Doc"))
        Assert.Equal(3, ParamsObject(p, "Doc", "Rows").ParamsValue("Count"))
    End Sub

    <Fact>
    Public Sub TableKindsComeFromTheTableInformation()
        ' The kind flags are read from Server.TableInfos, which each test fills for itself. A
        ' table can be named directly or given as an opened object, and an empty name is no
        ' report.
        ParamsValue(Server.TableInfos, "GDocument", "isDocument") = True
        ParamsValue(Server.TableInfos, "GRArticle", "isRegister") = True
        ParamsValue(Server.TableInfos, "GRReport", "isReport") = True
        Assert.True(isDocument(Conn, , "GDocument"))
        Assert.False(isRegister(Conn, , "GDocument"))
        Assert.True(isRegister(Conn, Server.InitObject("GRArticle")))
        Assert.True(isReport(Conn, , "GRReport"))
        Assert.False(isReport(Conn, , ""))
    End Sub

    <Fact>
    Public Sub CountCABalanceDepreciatesMonthByMonthUpToTheDate()
        Exec("INSERT INTO CADocRow (ID, DocName, DocDate, IDCRCapitalAssets, Quantity, BaseQuantity, BasicCost, DepreciatedCost, DepreciationRate) " &
             "VALUES (1, 'CDReceipts', '2026-01-15T00:00:00', 1, 1, 1, 12000, 12000, 20)")
        Dim basic, basicRef, depreciated, depreciatedRef, amount, amountRef As Decimal
        Dim rate, quantity As Double
        Dim lastRow As Integer
        ' The asset was received on 2026-01-15 at 12000 with a rate of 20. One month's share is
        ' 12000 × 20 / 100 / 12 = 200, and two such months bring 12000 down to 11600 by
        ' 2026-04-30.
        Assert.True(CountCABalance(Conn, 1, 0, #4/30/2026#, basic, basicRef, depreciated, depreciatedRef, rate, amount, amountRef, quantity, lastRow))
        Assert.Equal(12000D, basic)
        Assert.Equal(11600D, depreciated)
        Assert.Equal(200D, amount)
        Assert.Equal(20.0, rate)
        Assert.Equal(1.0, quantity)
        Assert.Equal(1, lastRow)

        ' Amortization runs dated on the day asked for are left out, with or without an earlier run,
        ' by date or by document row (the zero rebuildings only name a later row of that day).
        Exec("INSERT INTO CADocRow (ID, DocName, DocDate, IDCRCapitalAssets, DepreciatedCost, DepreciationRate) " &
             "VALUES (2, 'CDAmortizing', '2026-02-28T00:00:00', 1, 500, 20), (3, 'CDRebuilding', '2026-02-28T00:00:00', 1, 0, 20), " &
             "(4, 'CDAmortizing', '2026-04-30T00:00:00', 1, 200, 20), (5, 'CDRebuilding', '2026-04-30T00:00:00', 1, 0, 20)")
        ' The February run on 2026-02-28 falls on the date asked for, so it is not yet deducted
        ' and the value stays 12000. Asking by row 3, a later row of that same day, also leaves it
        ' out.
        Assert.True(CountCABalance(Conn, 1, 0, #2/28/2026#, basic, basicRef, depreciated, depreciatedRef, rate, amount, amountRef, quantity, lastRow))
        Assert.Equal(12000D, depreciated)
        Assert.True(CountCABalance(Conn, 1, 3, , basic, basicRef, depreciated, depreciatedRef, rate, amount, amountRef, quantity, lastRow))
        Assert.Equal(12000D, depreciated)
        ' By row 5, the February run counts: 12000 − 500 − one month's 200 = 11300. On 2026-04-30
        ' the run of that day is left out, and the result is the same.
        Assert.True(CountCABalance(Conn, 1, 5, , basic, basicRef, depreciated, depreciatedRef, rate, amount, amountRef, quantity, lastRow))
        Assert.Equal(11300D, depreciated)
        Assert.True(CountCABalance(Conn, 1, 0, #4/30/2026#, basic, basicRef, depreciated, depreciatedRef, rate, amount, amountRef, quantity, lastRow))
        Assert.Equal(12000D, basic)
        Assert.Equal(11300D, depreciated)
        Assert.Equal(200D, amount)
        Assert.Equal(1, lastRow)

        ' An asset ID of 0, or no date and no row, gives False.
        Assert.False(CountCABalance(Conn, 0, 0, #4/30/2026#))
        Assert.False(CountCABalance(Conn, 1))
    End Sub

    <Fact>
    Public Sub TheStandInRewritesWhatSQLiteLacks()
        Exec("INSERT INTO GRUnit (ID, Code) VALUES (1, 'a'), (2, 'b'), (3, 'c')",
             "INSERT INTO GRArticle (ID, IDGRUnit, Cost) VALUES (1, 3, 0)",
             "INSERT INTO DDStoreDRow (ID) VALUES (1)")
        ' These statements use SQL Server syntax, and the test database must accept them: TOP in a
        ' subquery, IsNull, N'' literals, with (nolock), UPDATE … FROM with a join, SELECT INTO
        ' and IF OBJECT_ID … DROP.
        Assert.Equal("b", CStr(Value("SELECT Code FROM GRUnit WHERE ID = (SELECT TOP 1 ID FROM GRUnit WHERE ID > 1 ORDER BY ID)")))
        Assert.Equal("x", CStr(Value("SELECT IsNull(IDSenderStore, N'x') AS N FROM DDStoreDRow with (nolock) WHERE ID = 1")))
        Assert.Null(Value("SELECT IDSenderStore FROM DDStoreDRow"))
        Exec("UPDATE A SET Cost = B.ID + A.IDGRUnit FROM GRArticle A INNER JOIN GRUnit B ON A.IDGRUnit = B.ID WHERE A.ID = 1",
             "SELECT ID, Code INTO TmpUnit FROM GRUnit WHERE ID > 1")
        ' Article 1 has unit 3, so the joined update sets Cost to B.ID 3 + IDGRUnit 3 = 6. SELECT
        ' INTO copies units 2 and 3, which is 2 rows.
        Assert.Equal(6.0, Value("SELECT Cost FROM GRArticle"))
        Assert.Equal(2L, Value("SELECT COUNT(*) FROM TmpUnit"))
        Exec("IF OBJECT_ID (N'TmpUnit', N'U') IS NOT NULL DROP TABLE TmpUnit")
        Assert.False(ExistsTable(Conn, "TmpUnit"))
    End Sub

End Class
