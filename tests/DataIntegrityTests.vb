Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>The jobs of the data-integrity check, each through OM_DataIntegrity as the page calls it.</summary>
Public Class DataIntegrityTests
    Implements IClassFixture(Of FreshDatabase)

    ''' <summary>
    ''' Request template with branch BR1, business date 2026-12-01 and as-on date 2026-12-31.
    ''' FromDate, PrdType and DGrdDID are empty so that FnInitPage can fill them.
    ''' </summary>
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>DS900</evScrId><evUsrId>MAKER</evUsrId><evMnuId>DM900</evMnuId><evDateTime>2026-12-15 11:00:00</evDateTime><evLogDt>2026-12-15</evLogDt>" &
        "<evBusnsDt>2026-12-01</evBusnsDt><evOprtnTag/><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
        "<TBLCONTROL><OprBrID/><FromDate/><AsOnDate>2026-12-31</AsOnDate><PrdType/><DGrdDID/></TBLCONTROL><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"

    ''' <summary>Account BR1/SB01/7: a balance of 300 on 2026-12-05 posted to its ledger (500 credit, 200 debit) and one voucher of the 500.</summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so these inserts run once per test against
        ' the one shared FreshDatabase. OR IGNORE skips a row whose key already exists instead of
        ' failing. Of voucher 1, only the GLSB credit line carries the account keys; the CASH line
        ' has blank keys.
        For Each s As String In {"INSERT OR IGNORE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, Approve) VALUES ('BR1','SB01','7','Y')",
                                 "INSERT OR IGNORE INTO DEP_tAcctBaln (BrID, PrdID, AcctID, ClrBaln) VALUES ('BR1','SB01','7',300)",
                                 "INSERT OR IGNORE INTO DEP_tAcctLdgr (TxnSlNo, BrID, PrdID, AcctID, TxnDt, DrCr, Amount) VALUES (1,'BR1','SB01','7','2026-12-05','C',500), (2,'BR1','SB01','7','2026-12-05','D',200)",
                                 "INSERT OR IGNORE INTO FAS_tVchHdr (VchNo, BrID, VchDt) VALUES (1,'BR1','2026-12-05')",
                                 "INSERT OR IGNORE INTO FAS_tVchDetl VALUES (1,1,'GLSB','C',500,'BR1','SB01','7'), (1,2,'CASH','D',500,'','','')",
                                 "INSERT OR IGNORE INTO FAS_tDayBook VALUES (1,'BR1','2026-12-05','TR',500,'')"}
            Sql(s)
        Next
    End Sub

    ''' <summary>
    ''' The result grid travels as XML inside TBLCONTROL.DGrdDID, so every row assertion reads it
    ''' from there.
    ''' </summary>
    Private Shared Function Grid(ByVal reply As String) As String
        Return Value(reply, "TBLCONTROL.DGrdDID")
    End Function

    ''' <summary>
    ''' Opening the page copies evBrId into OprBrID and evBusnsDt (2026-12-01) into FromDate, sets
    ''' PrdType to DEP and hides the grid, whose single row has empty totals. Fetching for a new
    ''' entry (N) keeps the grid hidden.
    ''' </summary>
    <Fact> Public Sub OpenSetsBranchDatesAndEmptyGrid()
        Dim r() As String = New OM_DataIntegrity().FnInitPage(Blank)
        Assert.Equal({"-1", "BR1", "2026-12-01", "DEP", "HideGrid"}, {r(0), Value(r(1), "TBLCONTROL.OprBrID"), Value(r(1), "TBLCONTROL.FromDate"), Value(r(1), "TBLCONTROL.PrdType"), Value(r(1), "evTaskName")})
        Assert.Contains("<ITEMDET Ledger="""" History=""""", Grid(r(1)))
        Dim n() As String = New OM_DataIntegrity().FnFetchFrmDB(Req(r(1), "evOprtnTag=N"))
        Assert.Equal({"-1", "HideGrid"}, {n(0), Value(n(1), "evTaskName")})
    End Sub

    ''' <summary>
    ''' Worked figures: the ledger gives 500 - 200 = 300, which matches ClrBaln 300, and there is
    ''' one day-book entry. The account's voucher lines only credit 500, so GL is 500 and the row is
    ''' marked MISMATCH.
    ''' </summary>
    <Fact> Public Sub CheckReconcilesLedgerBalanceVouchersAndDayBook()
        Dim x As String = New OM_DataIntegrity().FnInitPage(Blank)(1)
        Dim r() As String = New OM_DataIntegrity().FnSetToDB(Req(x, "evOprtnTag=E"), False)
        Assert.Equal({"-1", "ShowGrid"}, {r(0), Value(r(1), "evTaskName")})
        ' The ledger and the balance agree on 300; the vouchers hold only the 500.
        Assert.Contains("AcctID=""7"" Ledger=""300"" History=""300"" DayBookCnt=""1"" GL=""500"" Status=""MISMATCH""", Grid(r(1)))
        ' Adding a 200 debit line to voucher 1 brings GL to 500 - 200 = 300, equal to the ledger,
        ' so the same row turns OK.
        Sql("INSERT OR IGNORE INTO FAS_tVchDetl VALUES (1,3,'GLSB','D',200,'BR1','SB01','7')")
        Assert.Contains("GL=""300"" Status=""OK""", Grid(New OM_DataIntegrity().FnSetToDB(Req(x, "evOprtnTag=E"), False)(1)))
        ' Before the range the balance implies no movement; a range with no account echoes the request.
        Assert.Contains("Ledger=""0"" History=""0"" DayBookCnt=""0""", Grid(New OM_DataIntegrity().FnSetToDB(Req(x, "evOprtnTag=E", "TBLCONTROL.FromDate=2026-11-01", "TBLCONTROL.AsOnDate=2026-11-30"), False)(1)))
        Assert.Equal("HideGrid", Value(New OM_DataIntegrity().FnSetToDB(Req(x, "evOprtnTag=E", "evBrId=BR9"), False)(1), "evTaskName"))
    End Sub

    <Fact> Public Sub DeleteAndUiEventAnswerAsWrittenAndListGivesProductTypes()
        ' Delete answers -1 and hands back the request unchanged as its second element.
        Assert.Equal({"-1", Blank}, New OM_DataIntegrity().FnDeleteFrmDB(Blank).Take(2).ToArray())
        ' The UI event reply begins with an empty EVENTVAR, and the DIPrdType list offers DEP, the
        ' same type FnInitPage sets.
        Assert.StartsWith("<NewDataSet><EVENTVAR />", New OM_DataIntegrity().FnCallFrmUIEvent(Blank, "TXTAsOnDate", "TextChanged")(1))
        Assert.Contains("<PrdType>DEP</PrdType>", New OM_DataIntegrity().FnRtnListItem("DIPrdType", Blank))
    End Sub
End Class
