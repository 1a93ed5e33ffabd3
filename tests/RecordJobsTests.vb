' Jobs that work on a record through the host's objects: moving, link checks, codes, balances.
Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Public Class RecordJobsTests
    Inherits HostTest

    ''' <summary>
    ''' MoveRecord receives the object under "OB" and the direction under "Direction" in one
    ''' parameter tree, and returns whether a swap happened.
    ''' </summary>
    Private Function Move(Obj As ISAFObject, Direction As Integer) As Boolean
        Dim mParams As New SAFParams
        mParams.ParamsValue("OB") = Obj
        mParams.ParamsValue("Direction") = Direction
        Return SAFServFunctions.MoveRecord(mParams)
    End Function

    <Fact>
    Public Sub MoveRecord_SwapsSortNoWithNeighbour()
        ' Three rows with SortNo 10, 20 and 30; the object is opened sorted by SortNo.
        mServer.Run("CREATE TABLE SAFList (ID INTEGER PRIMARY KEY, SortNo INTEGER); INSERT INTO SAFList VALUES (1, 10), (2, 20), (3, 30)")
        Dim mObject = mServer.InitObject("SAFList", , , "SortNo")
        ' Moving ID 1 down swaps its SortNo with the next row's, giving 2:10;1:20, and the object
        ' still points at ID 1.
        Assert.True(Move(mObject, SAF_MOVE_DOWN))
        Assert.Equal("2:10;1:20;3:30", Rows("SELECT ID || ':' || SortNo AS R FROM SAFList ORDER BY SortNo"))
        Assert.Equal(1, CInt(mObject.Field("ID")))

        ' With the fixed-order attribute set, moving ID 1 up swaps it back with ID 2 and restores
        ' 1:10;2:20;3:30.
        mObject.Attributes(CType(SAF_DATA_FIXED_ORDER, ISAFObjectAttributeEnum)) = True
        Assert.True(Move(mObject, SAF_MOVE_UP))
        Assert.Equal("1:10;2:20;3:30", Rows("SELECT ID || ':' || SortNo AS R FROM SAFList ORDER BY SortNo"))
        Assert.Equal(1, CInt(mObject.Field("ID")))

        ' ID 1 is first again, so moving up fails. After two NextRec calls the object is on ID 3,
        ' the last row, so moving down fails too, and direction 0 is refused. None of these calls
        ' change the table.
        Assert.False(Move(mObject, SAF_MOVE_UP))
        mObject.NextRec() : mObject.NextRec()
        Assert.False(Move(mObject, SAF_MOVE_DOWN))
        Assert.False(Move(mObject, 0))
        Assert.Equal(3, CInt(mObject.Field("ID")))
        Assert.Equal("1:10;2:20;3:30", Rows("SELECT ID || ':' || SortNo AS R FROM SAFList ORDER BY SortNo"))
    End Sub

    <Fact>
    Public Sub CheckIDFields_ResetsLinksAndCleansLists()
        ' Company 1 and store 5 exist; store 9 and company 99 do not.
        mServer.Run("INSERT INTO GRCompany (ID) VALUES (1), (2); INSERT INTO DRStore (ID) VALUES (5)")
        mServer.Run("CREATE TABLE RPCheck (ID INTEGER, IDGRCompany INTEGER, IDDRStore INTEGER, IDNoTable INTEGER, PartnerIDs TEXT, SenderStoreIDs TEXT, OtherIDs TEXT)")
        ' PartnerIDs mixes valid, missing and non-numeric entries.
        mServer.Run("INSERT INTO RPCheck VALUES (1, 1, 9, 4, '2, x,99,1', '5', '7, 8')")
        Dim mObject = mServer.InitObject("RPCheck")
        mObject.Attributes(ISAFObjectAttributeEnum.SAFObjectAttribute_LogServErrors) = True
        ' Afterwards IDGRCompany 1 is kept and IDDRStore 9 is reset to 0. IDNoTable 4 is
        ' untouched, since no table matches it. PartnerIDs is cut to the existing 1,2,
        ' SenderStoreIDs 5 is kept as a store ID, and OtherIDs stays as it was.
        SAFServFunctions.CheckIDFields(mObject)
        Assert.Equal("1|0|4|1,2|5|7, 8", String.Join("|", {"IDGRCompany", "IDDRStore", "IDNoTable", "PartnerIDs", "SenderStoreIDs", "OtherIDs"}.Select(Function(f) mObject.Field(f))))
        ' With LogServErrors on, the check switches the connection's SAFDebugger attribute to
        ' True.
        Assert.True(CBool(mConn.Attributes(ISAFConnectAttributeEnum.SAFDebugger)))
    End Sub

    <Fact>
    Public Sub GetDXCode_ByObjectKind()
        mServer.Run("INSERT INTO GRCompany (ID, Code, Name, DXCode) VALUES (1, 'C1', 'Acme', 'DX1')")
        ' A company's code is its Code field unless a DXCode option for GRCompany names another
        ' field, here Name.
        Assert.Equal("C1", SAFServFunctions.GetDXCode(mServer.InitObject("GRCompany")))
        mConn.SetOption(0, "DXCode", "GRCompany", "Name")
        Assert.Equal("Acme", SAFServFunctions.GetDXCode(mServer.InitObject("GRCompany")))

        ' Person 1 belongs to company 1; person 2 has no company.
        mServer.Run("CREATE TABLE GRCompContPerson (ID INTEGER, IDGRCompany INTEGER, SurName TEXT, FirstName TEXT); INSERT INTO GRCompContPerson VALUES (1, 1, 'Tamm', 'Mari'), (2, 0, 'Kask', 'Jaan')")
        Dim mPerson = mServer.InitObject("GRCompContPerson", , , "ID")
        ' A linked person gets the company's DXCode column 'DX1' plus the surname; an unlinked
        ' person gets the surname followed by the first name.
        Assert.Equal("DX1Tamm", SAFServFunctions.GetDXCode(mPerson))
        ' An explicit code in braces comes back without the braces; a lone brace gives Nothing.
        Assert.Equal("ABC-1", SAFServFunctions.GetDXCode(mPerson, "{ABC-1}"))
        Assert.Null(SAFServFunctions.GetDXCode(mPerson, "{"))
        mPerson.NextRec()
        Assert.Equal("KaskJaan", SAFServFunctions.GetDXCode(mPerson))

        mServer.Run("CREATE TABLE GRReport (ID INTEGER, Code TEXT, SAFIndex TEXT); INSERT INTO GRReport VALUES (1, 'R1', 'saf.Sales'), (2, 'R2', 'X.Sales')")
        Dim mReport = mServer.InitObject("GRReport", , , "ID")
        ' A report whose SAFIndex starts with "saf." returns SAFIndex; any other report returns
        ' its Code.
        Assert.Equal("saf.Sales", SAFServFunctions.GetDXCode(mReport))
        mReport.NextRec()
        Assert.Equal("R2", SAFServFunctions.GetDXCode(mReport))
    End Sub

    <Fact>
    Public Sub FillCodes_FromIDLists()
        mServer.Run("INSERT INTO GRCompany (ID, Code, Name) VALUES (1, 'C1', 'N1'), (2, 'O''K', 'N2')")
        mServer.Run("CREATE TABLE RPSales (ID INTEGER, PartnerIDs TEXT, PartnerCodes TEXT, SellerIDs TEXT, SellerCodes TEXT, GRCurrencyIDs TEXT)")
        ' Row 2 holds the non-numeric ID 'x'.
        mServer.Run("INSERT INTO RPSales VALUES (1, '1,2', 'old', '', 'old', '1'), (2, '1,x', 'old', '', 'old', '')")
        ' Codes are joined with ", " and the quote in O'K survives; an empty SellerIDs gives empty
        ' SellerCodes.
        Assert.True(SAFServFunctions.FillCodes(mServer.InitObject("RPSales", , "ID = 1")))
        Assert.Equal("C1, O'K|", CStr(mServer.Scalar("SELECT PartnerCodes || '|' || SellerCodes FROM RPSales WHERE ID = 1")))
        ' A bad ID makes the call return False and leaves both code columns at 'old'.
        Assert.False(SAFServFunctions.FillCodes(mServer.InitObject("RPSales", , "ID = 2")))
        Assert.Equal("old|old", CStr(mServer.Scalar("SELECT PartnerCodes || '|' || SellerCodes FROM RPSales WHERE ID = 2")))

        ' User 1's FillParameters option set to Name fills in names instead of codes.
        mServer.Run("INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'Reports', 'FillParameters', 'Name')")
        mServer.Run("CREATE TABLE BPReport (ID INTEGER, PartnerIDs TEXT, PartnerCodes TEXT, PartnerCUse INTEGER, SellerIDs TEXT, SellerCodes TEXT, SellerCUse INTEGER)")
        mServer.Run("INSERT INTO BPReport VALUES (1, '2', '', 0, '', 'old', 1)")
        Assert.True(SAFServFunctions.FillCodes(mServer.InitObject("BPReport")))
        ' The partner column gets the name N2 and its CUse flag becomes 1; the empty SellerIDs
        ' clears SellerCodes and sets SellerCUse to 0.
        Assert.Equal("N2|1||0", CStr(mServer.Scalar("SELECT PartnerCodes || '|' || PartnerCUse || '|' || SellerCodes || '|' || SellerCUse FROM BPReport")))
    End Sub

    <Fact>
    Public Sub QueryCodeToID_QueryIDToCode_RoundTrip()
        mServer.Run("INSERT INTO GRCompany (ID, Code) VALUES (1, 'C1'), (2, 'C2'), (3, 'A,B'), (4, 'O''N')")
        Dim mSource = mServer.NewObject("GRCompany")
        ' A doubled comma stands for a comma inside a code, so "A,,B" is the code A,B. The unknown
        ' "none" is dropped, which gives IDs 1,3,4.
        Assert.Equal("1,3,4", SAFServFunctions.QueryCodeToID("Header.GRCompany.Code", "IN", "C1,A,,B,O'N,none", mSource, ""))
        ' The reverse call doubles commas inside codes again and drops the non-numeric 'x'.
        Assert.Equal("C1,A,,B", SAFServFunctions.QueryIDToCode("GRCompany.Code", "NOT IN", "1,x,3", mSource, ""))
        ' With IN QUERY the table comes from the last argument, whatever the field text says.
        Assert.Equal("2", SAFServFunctions.QueryCodeToID("Anything", "IN QUERY", "C2", mSource, "GRCompany"))
        Assert.Equal("C2", SAFServFunctions.QueryIDToCode("Anything", "IN QUERY", "2", mSource, "GRCompany"))
        ' A LIKE pattern and a field other than Code come back unchanged; an = lookup that finds
        ' nothing gives Nothing.
        Assert.Equal("C%", SAFServFunctions.QueryCodeToID("GRCompany.Code", "LIKE", "C%", mSource, ""))
        Assert.Equal("5", SAFServFunctions.QueryIDToCode("GRCompany.Name", "=", "5", mSource, ""))
        Assert.Null(SAFServFunctions.QueryCodeToID("GRCompany.Code", "=", "none", mSource, ""))
    End Sub

    <Fact>
    Public Sub BankAndCashBalance_OnADate()
        ' Account 2 and the 1 Feb row must not count toward account 1 on 31 Jan.
        mServer.Run("INSERT INTO VBalanceBank (DocDate, IDGRBankAccount, DebitFlow, CreditFlow) VALUES ('2024-01-10T00:00:00', 1, 100, 30), ('2024-01-31T00:00:00', 1, 50, 0), ('2024-02-01T00:00:00', 1, 1000, 0), ('2024-01-10T00:00:00', 2, 999, 0)")
        mServer.Run("INSERT INTO VBalanceCash (DocDate, IDVRCashDesk, DebitFlow, CreditFlow) VALUES ('2024-01-10T00:00:00', 3, 10, 2.5), ('2024-02-10T00:00:00', 3, 100, 0)")
        ' Flows count up to and including the date: (100 - 30) + (50 - 0) = 120. On 1 Jan there
        ' are no rows, so 0. Cash gives 10 - 2.5 = 7.5.
        Assert.Equal(120D, SAFServFunctions.CountBankBalance(mConn, 1, #1/31/2024#))
        Assert.Equal(0D, SAFServFunctions.CountBankBalance(mConn, 1, #1/1/2024#))
        Assert.Equal(7.5D, SAFServFunctions.CountCashBalance(mConn, 3, #1/31/2024#))
    End Sub

    <Fact>
    Public Sub GetTableFilter_SubSelectReturnsPermittedIDs()
        mServer.Run("INSERT INTO GRCompany (ID, Code) VALUES (1, 'A1'), (2, 'B1'), (3, 'A2')")
        ' The condition uses # for the table alias; user 1's right limits GRCompany to codes
        ' starting with A.
        mServer.Run("INSERT INTO SAFURights (IDSAFUser, ObjectName, Category, FieldName, FCondition) VALUES (1, 'GRCompany', 'REGISTER', '', '#.Code LIKE ''A%''')")
        mServer.TableInfos.ParamsValue("GRCompany", "isRegister") = True
        ' The register flag and strong security are both set before the filter is built.
        mServer.Attributes(SAFServerAttributeEnum.SAFSERV_STRONGSECURITY) = True
        Dim sSQL = SAFServFunctions.GetTableFilter(mConn, "GRCompany", SubSelect:=True)
        ' In the subselect, "#." is dropped from the condition and the table gets the alias A23;
        ' running it returns IDs 1 and 3.
        Assert.Equal("SELECT A23.ID FROM GRCompany A23 WHERE Code LIKE 'A%'", sSQL)
        Assert.Equal("1;3", Rows(sSQL.Replace("SELECT A23.ID", "SELECT A23.ID AS R") & " ORDER BY 1"))
    End Sub

End Class
