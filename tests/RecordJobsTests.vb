Imports Xunit
Imports SAFTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' The jobs on records, with the objects opened as the server opens them.
''' </summary>
Public Class RecordJobsTests
    Inherits StandInTest

    Private Function RefMode(ByVal Mode As String) As ISAFParams
        Dim p As ISAFParams = Server.newISAFParams()
        ' RptCurMode chooses the currency side. REF swaps the paired fields, and BASE leaves the
        ' table as it is.
        ParamsValue(p, "RptCurMode") = Mode
        Return p
    End Function

    <Fact>
    Public Sub SwitchCurFieldsSwapsReferenceAndBaseFields()
        Exec("INSERT INTO VBalanceBank (ID, DebitFlow, DebitFlowBase, DebitFlowRef, CreditFlowBase, CreditFlowRef) VALUES (1, 5, 10, 20, 30, 40), (2, 5, 1, 2, 3, 4)",
             "INSERT INTO CADocRow (ID, BasicCost, BasicCostRef) VALUES (1, 100, 25)")
        ' For table VBalanceBank each Base column trades values with its Ref column; DebitFlow
        ' itself is untouched. Only rows matching the condition change, so row 2 keeps
        ' DebitFlowBase 1. For table CADocRow, BasicCost pairs directly with BasicCostRef.
        Assert.True(SwitchCurFields(Conn, "VBalanceBank", RefMode("REF"), "ID = 1"))
        Assert.Equal(20.0, Value("SELECT DebitFlowBase FROM VBalanceBank WHERE ID = 1"))
        Assert.Equal(10.0, Value("SELECT DebitFlowRef FROM VBalanceBank WHERE ID = 1"))
        Assert.Equal(30.0, Value("SELECT CreditFlowRef FROM VBalanceBank WHERE ID = 1"))
        Assert.Equal(5.0, Value("SELECT DebitFlow FROM VBalanceBank WHERE ID = 1"))
        Assert.Equal(1.0, Value("SELECT DebitFlowBase FROM VBalanceBank WHERE ID = 2"))
        Assert.True(SwitchCurFields(Conn, "CADocRow", RefMode("REF")))
        Assert.Equal(25.0, Value("SELECT BasicCost FROM CADocRow"))
        Assert.Equal(100.0, Value("SELECT BasicCostRef FROM CADocRow"))
        Assert.True(SwitchCurFields(Conn, "CADocRow", RefMode("BASE")))
        Assert.Equal(25.0, Value("SELECT BasicCost FROM CADocRow"))
        ' A missing connection or a missing table gives False.
        Assert.False(SwitchCurFields(Nothing, "CADocRow", RefMode("REF")))
        Assert.False(SwitchCurFields(Conn, "NoSuchTable", RefMode("REF")))
    End Sub

    <Fact>
    Public Sub SwitchCurFieldsSplitsPastTheSixtySecondPairOnAccess()
        Dim cols As New List(Of String)
        For i As Integer = 1 To 63
            cols.Add("A" & i & " REAL DEFAULT 1, A" & i & "Ref REAL DEFAULT 2")
        Next
        ' 63 pairs of columns, plain ones defaulting to 1 and Ref ones to 2, go past the
        ' sixty-second pair named by the test.
        Exec("CREATE TABLE L_Wide (ID INTEGER PRIMARY KEY, " & String.Join(", ", cols) & ")", "INSERT INTO L_Wide (ID) VALUES (1)")
        Conn.DBType = DBTypeEnum.SDB_Access
        ' With the connection marked as Access, every pair must still be swapped, the last one,
        ' A63, included.
        Assert.True(SwitchCurFields(Conn, "L_Wide", RefMode("REF")))
        Assert.Equal(2.0, Value("SELECT A1 FROM L_Wide"))
        Assert.Equal(2.0, Value("SELECT A63 FROM L_Wide"))
        Assert.Equal(1.0, Value("SELECT A63Ref FROM L_Wide"))
    End Sub

    <Fact>
    Public Sub CalculateRefFieldsDividesByTodaysReferenceRate()
        Exec("INSERT INTO CADocRow (ID, BasicCost, DepreciatedCost) VALUES (1, 1000, 998)",
             "INSERT INTO GRCurrency (ID, Code, FixedRate) VALUES (2, 'EUR', 4)")
        ' With no RefCurrency option set, the Ref fields are left at 0.
        Assert.True(CalculateRefFields(Conn, "CADocRow"))
        Assert.Equal(0.0, Value("SELECT BasicCostRef FROM CADocRow"))
        Conn.SetOption(0, "GRCurrency", "RefCurrency", "2")
        ' Reference currency 2 has FixedRate 4, so BasicCost 1000 / 4 = 250. The test also expects
        ' 250 for DepreciatedCost, where 998 / 4 = 249.5.
        Assert.True(CalculateRefFields(Conn, "CADocRow", "ID = 1"))
        Assert.Equal(250.0, Value("SELECT BasicCostRef FROM CADocRow"))
        Assert.Equal(250.0, Value("SELECT DepreciatedCostRef FROM CADocRow"))
        Assert.False(CalculateRefFields(Conn, "NoSuchTable"))
    End Sub

    <Fact>
    Public Sub FillCodesWritesTheCodesOfTheListedRecords()
        Exec("CREATE TABLE DPStockRep (ID INTEGER PRIMARY KEY, DRStoreIDs TEXT, StoreCodes TEXT, DocIDs TEXT, WorkerIDs TEXT, WorkerCodes TEXT)",
             "CREATE TABLE BPStockRep (ID INTEGER PRIMARY KEY, DRStoreIDs TEXT, StoreCodes TEXT, StoreCUse INTEGER)",
             "INSERT INTO DRStore (ID, Code, Name) VALUES (1, 'S1', 'Main'), (2, 'S''2', 'Side'), (3, 'S3', 'Other')",
             "INSERT INTO EREmployee (ID, Code, SurName) VALUES (1, 'E1', 'Smith')",
             "INSERT INTO DPStockRep VALUES (1, '1, 2, x', 'old', '1', '1', 'old'), (2, '', 'old', '', '', 'old')",
             "INSERT INTO BPStockRep VALUES (1, '3', '', 0), (2, ' ', 'old', 1)")
        ' The IDs 1, 2 and x give the codes S1 and S'2. The non-numeric entry is dropped, the
        ' quote inside a code survives, and an empty ID list gives an empty code list.
        Assert.True(FillCodes(Server.InitObject("DPStockRep", , "ID = 1")))
        Assert.Equal("S1, S'2", CStr(Value("SELECT StoreCodes FROM DPStockRep WHERE ID = 1")))
        Assert.True(FillCodes(Server.InitObject("DPStockRep", , "ID = 2")))
        Assert.Equal("", CStr(Value("SELECT StoreCodes FROM DPStockRep WHERE ID = 2")))
        ' In BPStockRep a non-empty list sets StoreCUse to 1, and a blank list sets it to 0.
        Assert.True(FillCodes(Server.InitObject("BPStockRep", , "ID = 1")))
        Assert.Equal("S3", CStr(Value("SELECT StoreCodes FROM BPStockRep WHERE ID = 1")))
        Assert.Equal(1, Value("SELECT StoreCUse FROM BPStockRep WHERE ID = 1"))
        Assert.True(FillCodes(Server.InitObject("BPStockRep", , "ID = 2")))
        Assert.Equal(0, Value("SELECT StoreCUse FROM BPStockRep WHERE ID = 2"))
        ' User 1, the owner of Conn, asks for names: stores then show their Name, and employees
        ' show their SurName.
        Exec("INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'Reports', 'FillParameters', 'Name')")
        Assert.True(FillCodes(Server.InitObject("DPStockRep", , "ID = 1")))
        Assert.Equal("Main, Side", CStr(Value("SELECT StoreCodes FROM DPStockRep WHERE ID = 1")))
        Assert.Equal("Smith", CStr(Value("SELECT WorkerCodes FROM DPStockRep WHERE ID = 1")))
    End Sub

    <Fact>
    Public Sub AggrRecMergesAnArticleIntoAnother()
        Exec("INSERT INTO GRArticle (ID, Code, IDGRUnit, QuantityType) VALUES (1, 'OLD', 1, 'N'), (2, 'NEW', 1, 'N'), (3, 'KG', 2, 'N')",
             "INSERT INTO DBalanceStore (IDGRArticle, IDDRStore, DocDate, DebitQFlow) VALUES " &
             "(1, 1, '2026-01-05T00:00:00', 3), (2, 1, '2026-01-05T00:00:00', 4), (1, 2, '2026-01-06T00:00:00', 5)",
             "INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity) VALUES (1, 1, 8)",
             "INSERT INTO GRPriceListRel (IDGRArticle, Price) VALUES (1, 9)",
             "INSERT INTO GRArtCompletion (IDGRArticle) VALUES (1)",
             "INSERT INTO SAFOptionList (Category, Name, TableName, Type) VALUES ('Sales', 'DefArticle', 'GRArticle', 'ID')",
             "INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'Sales', 'DefArticle', '1')",
             "INSERT INTO SAFAudit (Category, ObjectName, Flags) VALUES ('REGISTER', 'GRArticle', 17)")
        Dim p As ISAFParams = Server.newISAFParams()
        ParamsValue(p, "TargetID") = 2
        ParamsValue(p, "Delete") = True
        ' Article 1 is merged into article 2 and then deleted. Balance rows with the same store
        ' and date are summed, 3 + 4 = 7, and the store 2 row is moved over with its 5.
        Assert.True(AggrRec(Server.InitObject("GRArticle"), 1, p))
        Assert.Equal(7.0, Value("SELECT DebitQFlow FROM DBalanceStore WHERE IDGRArticle = 2 AND IDDRStore = 1"))
        Assert.Equal(5.0, Value("SELECT DebitQFlow FROM DBalanceStore WHERE IDGRArticle = 2 AND IDDRStore = 2"))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM DBalanceStore WHERE IDGRArticle = 1"))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM DCurBalanceStore WHERE IDGRArticle = 1"))
        ' Price rows, options of type ID that point at GRArticle, and the current balances of
        ' article 1 no longer refer to article 1 after the merge.
        Assert.Equal(2, Value("SELECT IDGRArticle FROM GRPriceListRel"))
        Assert.Equal("2", CStr(Conn.GetUserOption(1, "Sales", "DefArticle")))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM GRArticle WHERE ID = 1"))
        ' The log text names the target by its code NEW, and the Code column keeps the merged
        ' article's code OLD. The bank-account merges below write no SAFLog row.
        Assert.Equal("GRArticle Aggregated/Deleted (into: NEW)", CStr(Value("SELECT Text FROM SAFLog")))
        Assert.Equal("OLD", CStr(Value("SELECT Code FROM SAFLog")))

        ParamsValue(p, "TargetID") = 3
        ' Articles with different units (1 and 2) are refused. ErrText names the reason, and
        ' article 2 stays in place.
        Assert.False(AggrRec(Server.InitObject("GRArticle"), 2, p))
        Assert.Equal("Err_AggrRec - Err_DiffUnits", CStr(ParamsValue(p, "ErrText")))
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM GRArticle WHERE ID = 2"))
    End Sub

    <Fact>
    Public Sub AggrRecMovesCategoryLinksAndBankBalances()
        Exec("INSERT INTO GRArticleCat (ID, Code, Category) VALUES (1, 'C1', 'Color'), (2, 'C2', 'Color'), (3, 'C3', 'Size')",
             "INSERT INTO GRArticleCatRel (IDGRArticle, IDGRArticleCat) VALUES (10, 1)",
             "INSERT INTO GRBankAccount (ID, Code) VALUES (1, 'B1'), (2, 'B2')",
             "INSERT INTO VBalanceBank (IDGRBankAccount, IDGRCurrency, DocDate, DebitFlow) VALUES " &
             "(1, 1, '2026-01-05T00:00:00', 3), (2, 1, '2026-01-05T00:00:00', 4), (1, 1, '2026-01-06T00:00:00', 5)")
        Dim p As ISAFParams = Server.newISAFParams()
        ParamsValue(p, "TargetID") = 2
        ' Without Delete the merged category 1 remains, and only its article link moves to
        ' category 2. Merging a Color category into the Size category is refused.
        Assert.True(AggrRec(Server.InitObject("GRArticleCat"), 1, p))
        Assert.Equal(2, Value("SELECT IDGRArticleCat FROM GRArticleCatRel"))
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM GRArticleCat WHERE ID = 1"))
        ParamsValue(p, "TargetID") = 3
        Assert.False(AggrRec(Server.InitObject("GRArticleCat"), 2, p))
        Assert.Equal("Err_AggrRec - Err_DiffCategory", CStr(ParamsValue(p, "ErrText")))

        ParamsValue(p, "TargetID") = 2
        ' Bank balances on the same date are summed, 3 + 4 = 7, and the 2026-01-06 row moves to
        ' account 2.
        Assert.True(AggrRec(Server.InitObject("GRBankAccount"), 1, p))
        Assert.Equal(7.0, Value("SELECT DebitFlow FROM VBalanceBank WHERE IDGRBankAccount = 2 AND DocDate = '2026-01-05T00:00:00'"))
        Assert.Equal(5.0, Value("SELECT DebitFlow FROM VBalanceBank WHERE IDGRBankAccount = 2 AND DocDate = '2026-01-06T00:00:00'"))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM VBalanceBank WHERE IDGRBankAccount = 1"))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM SAFLog"))
        ' Merging an account into itself returns True.
        Assert.True(AggrRec(Server.InitObject("GRBankAccount"), 2, p))
        ParamsValue(p, "TargetID") = 9
        ' A target that does not exist gives False and leaves account 2's two rows as they are.
        Assert.False(AggrRec(Server.InitObject("GRBankAccount"), 2, p))
        Assert.Equal(2L, Value("SELECT COUNT(*) FROM VBalanceBank WHERE IDGRBankAccount = 2"))
        Assert.False(AggrRec(Server.InitObject("GRBankAccount"), 7, p))
        Assert.Equal("Err_AggrRec - Err_TargetNotFound", CStr(ParamsValue(p, "ErrText")))
    End Sub

    <Fact>
    Public Sub GetDXCodeBuildsTheExchangeCode()
        Exec("INSERT INTO GRUnit (ID, Code, Name) VALUES (1, 'pcs', 'Pieces')",
             "INSERT INTO GRCompany (ID, DXCode) VALUES (5, 'ACME')",
             "INSERT INTO GRCompContPerson (ID, IDGRCompany, SurName, FirstName) VALUES (1, 5, 'Tamm', 'Mari'), (2, 0, 'Kask', 'Jaan')",
             "INSERT INTO GRArticle (ID, DXCode) VALUES (7, 'ART')",
             "INSERT INTO DRStockReserve (ID, IDGRArticle, SerialNo) VALUES (1, 7, 'SN1'), (2, 0, 'SN2')")
        ' With no option set a unit's exchange code is its Code. The DXCode option for GRUnit
        ' names another field instead.
        Assert.Equal("pcs", GetDXCode(Server.InitObject("GRUnit")))
        Conn.SetOption(0, "DXCode", "GRUnit", "Name")
        Assert.Equal("Pieces", GetDXCode(Server.InitObject("GRUnit")))
        ' A contact person of a known company gets the company DXCode followed by the surname.
        ' Without a company the surname is followed by the first name, and text in braces is
        ' returned as given.
        Assert.Equal("ACMETamm", GetDXCode(Server.InitObject("GRCompContPerson", , "ID = 1")))
        Assert.Equal("KaskJaan", GetDXCode(Server.InitObject("GRCompContPerson", , "ID = 2")))
        Assert.Equal("AB-12", GetDXCode(Server.InitObject("GRCompContPerson", , "ID = 2"), "{AB-12}"))
        ' A reservation joins the article DXCode and the serial number. Without an article only
        ' the serial number is used, and an empty record gives Nothing.
        Assert.Equal("ARTSN1", GetDXCode(Server.InitObject("DRStockReserve", , "ID = 1")))
        Assert.Equal("SN2", GetDXCode(Server.InitObject("DRStockReserve", , "ID = 2")))
        Assert.Null(GetDXCode(Server.InitObject("GRUnit", , "ID = 9")))
    End Sub

    <Fact>
    Public Sub CheckIDFieldsDropsLinksToMissingRecords()
        Exec("CREATE TABLE DPStockRep (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, IDGRArticle INTEGER, DRStoreIDs TEXT)",
             "INSERT INTO GRCompany (ID) VALUES (5)",
             "INSERT INTO DRStore (ID) VALUES (1), (3)",
             "INSERT INTO DPStockRep VALUES (1, 5, 8, '1, 2," & vbCrLf & "3,1')")
        Dim rep As ISAFObject = Server.InitObject("DPStockRep")
        ' Company 5 exists and is kept, while article 8 does not exist and becomes 0. In the list,
        ' store 2 and the repeated 1 are dropped, and spaces and the line break are removed,
        ' leaving 1,3.
        CheckIDFields(rep)
        Assert.Equal(5, rep("IDGRCompany"))
        Assert.Equal(0, rep("IDGRArticle"))
        Assert.Equal("1,3", CStr(rep("DRStoreIDs")))
        ' A list separated by semicolons is left untouched.
        rep("DRStoreIDs") = "1;3"
        CheckIDFields(rep)
        Assert.Equal("1;3", CStr(rep("DRStoreIDs")))
    End Sub

    <Fact>
    Public Sub CheckUniqueFieldsNamesTheFirstClash()
        Exec("INSERT INTO GRArticle (ID, Code, DXCode) VALUES (1, 'A1', 'DX1'), (2, 'A1', ''), (3, 'A3', 'DX1'), (4, 'A4', 'DX4'), (5, 'A5', '')")
        ' Code is checked before DXCode, so record 1 reports its Code clash with record 2 first.
        ' Empty DXCodes, as on records 2 and 5, are not counted as clashes, and a new record gives
        ' Nothing.
        Assert.Equal("Code (A1) - Err_MustBeUnique", CheckUniqueFields(Server.InitObject("GRArticle", , "ID = 1")))
        Assert.Equal("DXCode (DX1) - Err_MustBeUnique", CheckUniqueFields(Server.InitObject("GRArticle", , "ID = 3")))
        Assert.Null(CheckUniqueFields(Server.InitObject("GRArticle", , "ID = 4")))
        Assert.Null(CheckUniqueFields(Server.InitObject("GRArticle", , "ID = 5")))
        Assert.Null(CheckUniqueFields(Server.NewObject("GRArticle")))
        ' For GRReport, SAFIndex must be unique as well.
        Exec("INSERT INTO GRReport (ID, Code, SAFIndex) VALUES (3, 'R3', 'SAFZ'), (4, 'R4', 'SAFZ')")
        Assert.Equal("SAFIndex (SAFZ) - Err_MustBeUnique", CheckUniqueFields(Server.InitObject("GRReport", , "ID = 4")))
        ' A record whose uniqueness query fails gets a message, not the all-clear.
        Assert.NotNull(CheckUniqueFields(Server.InitObject("SELECT * FROM GRArticle WHERE ID = 1")))
    End Sub

    <Fact>
    Public Sub GetTableFilterReadsTheUsersRights()
        Exec("INSERT INTO GRArticle (ID, IDGRUnit) VALUES (3, 1), (4, 2), (5, 1)",
             "INSERT INTO GRCompany (ID) VALUES (1), (2), (3)",
             "INSERT INTO GRCompContPerson (ID, IDGRCompany) VALUES (10, 1), (11, 2), (12, 3)",
             "INSERT INTO SAFURights (IDSAFUser, ObjectName, Category, FCondition) VALUES " &
             "(1, 'GRArticle', 'REGISTER', '#.IDGRUnit = #UID'), (1, 'GRCompany', 'REGISTER', '#.ID IN (1, 3)'), (1, 'GRUnit', 'REGISTER', 'EXCL #.ID = 99'), (2, 'GRArticle', 'REGISTER', '')")
        ParamsValue(Server.TableInfos, "GRArticle", "isRegister") = True
        ParamsValue(Server.TableInfos, "GRUnit", "isRegister") = True
        ParamsValue(Server.TableInfos, "DRStockReserve", "SecCategory") = "REGISTER"
        ParamsValue(Server.TableInfos, "DRStockReserve", "SecObject") = "GRArticle"
        ParamsValue(Server.TableInfos, "GRCompContPerson", "SecCategory") = "REGISTER"
        ParamsValue(Server.TableInfos, "GRCompContPerson", "SecObject") = "GRCompany"
        ' User 1's conditions are used. The # before the field name is dropped or replaced by the
        ' alias, and #UID becomes the user's ID 1.
        Assert.Equal("IDGRUnit = 1", GetTableFilter(Conn, "GRArticle"))
        Assert.Equal("A.IDGRUnit = 1", GetTableFilter(Conn, "GRArticle", , "A"))
        ' With the third argument True the matching IDs are listed, 3 and 5. The fifth argument
        ' gives a subquery instead.
        Assert.Equal("3,5", GetTableFilter(Conn, "GRArticle", True))
        Assert.Equal("SELECT A23.ID FROM GRArticle A23 WHERE IDGRUnit = 1", GetTableFilter(Conn, "GRArticle", , , True))
        ' Tables secured through another object take that object's IDs: reservations filter on the
        ' article IDs, and contact persons are limited to companies 1 and 3.
        Assert.Equal("IDGRArticle in(3,5)", GetTableFilter(Conn, "DRStockReserve"))
        Assert.Equal("10,12", GetTableFilter(Conn, "GRCompContPerson", True))
        Dim exclusive As Boolean
        ' A condition starting with EXCL sets the ByRef flag to True.
        Assert.Equal("0", GetTableFilter(Conn, "GRUnit", True, , , exclusive))
        Assert.True(exclusive)
        ' A table with no rights row, or a user whose condition is empty, gets an empty filter.
        Assert.Equal("", GetTableFilter(Conn, "GDocument"))
        Assert.Equal("", GetTableFilter(New SAFConnect(Server, 2), "GRArticle"))
        ' A filter that fails denies every row; one that matches no company lets no contact person through.
        Exec("INSERT INTO SAFURights (IDSAFUser, ObjectName, Category, FCondition) VALUES (3, 'GRArticle', 'REGISTER', '#.NoSuchColumn = 1'), (3, 'GRCompany', 'REGISTER', '#.ID = 99')")
        Dim other As New SAFConnect(Server, 3)
        Assert.Equal("0", GetTableFilter(other, "GRArticle", True))
        Assert.Equal("IDGRCompany in(NULL)", GetTableFilter(other, "GRCompContPerson"))
    End Sub

    <Fact>
    Public Sub QueryCodeToIDAndIDToCodeTranslateThroughTheLinkedTable()
        Exec("INSERT INTO GRArticle (ID, Code) VALUES (1, 'A1'), (2, 'B,2'), (3, 'C3')")
        Dim src As ISAFObject = Server.InitObject("DRStockReserve")
        ' A comma inside a code is written doubled, so B,,2 is the single code B,2. IN QUERY takes
        ' its table from the last argument.
        Assert.Equal("1,2", QueryCodeToID("GRArticle.Code", "IN", "A1,B,,2", src, ""))
        Assert.Equal("A1,B,,2", QueryIDToCode("GRArticle.Code", "IN", "1,2", src, ""))
        Assert.Equal("3", QueryCodeToID("Anything", "IN QUERY", "C3", src, "GRArticle"))
        Assert.Equal("C3", QueryIDToCode("Anything", "IN QUERY", "3", src, "GRArticle"))
        ' A Name field and the LIKE operator return the value unchanged. An = search for a code
        ' that does not exist gives Nothing.
        Assert.Equal("A1", QueryCodeToID("GRArticle.Name", "=", "A1", src, ""))
        Assert.Equal("A1", QueryCodeToID("GRArticle.Code", "LIKE", "A1", src, ""))
        Assert.Null(QueryCodeToID("GRArticle.Code", "=", "Z9", src, ""))
    End Sub

    <Fact>
    Public Sub MoveRecordSwapsSortNoWithTheNeighbour()
        Exec("INSERT INTO GRReport (ID, SortNo) VALUES (1, 1), (2, 2), (3, 3)")
        ' The object is ordered by SortNo and starts on record 1, so Next swaps SortNo 1 and 2
        ' between IDs 1 and 2.
        Dim ob As ISAFObject = Server.InitObject("GRReport", , , "SortNo")
        Dim p As ISAFParams = Server.newISAFParams()
        ParamsValue(p, "OB") = ob
        ParamsValue(p, "Direction") = ISAFSearchEnum.saftypeNext
        Assert.True(MoveRecord(p))
        Assert.Equal(2, Value("SELECT SortNo FROM GRReport WHERE ID = 1"))
        Assert.Equal(1, Value("SELECT SortNo FROM GRReport WHERE ID = 2"))
        ' Bookmark holds the record ID here. Prev from ID 3 (SortNo 3) swaps it with ID 1 (SortNo
        ' 2).
        ob.Bookmark = 3
        ParamsValue(p, "Direction") = ISAFSearchEnum.saftypePrev
        Assert.True(MoveRecord(p))
        Assert.Equal(3, Value("SELECT SortNo FROM GRReport WHERE ID = 1"))
        Assert.Equal(2, Value("SELECT SortNo FROM GRReport WHERE ID = 3"))
        ' ID 1 now holds the last SortNo and ID 2 the first, so both moves fail and the order 2,
        ' 3, 1 keeps SortNo 1, 2, 3.
        ob.Bookmark = 1
        ParamsValue(p, "Direction") = ISAFSearchEnum.saftypeNext
        Assert.False(MoveRecord(p))
        ob.Bookmark = 2
        ParamsValue(p, "Direction") = ISAFSearchEnum.saftypePrev
        Assert.False(MoveRecord(p))
        Assert.Equal("1,2,3", String.Join(",", {Value("SELECT SortNo FROM GRReport WHERE ID = 2"), Value("SELECT SortNo FROM GRReport WHERE ID = 3"), Value("SELECT SortNo FROM GRReport WHERE ID = 1")}))
    End Sub

End Class
