Imports OM_DEPOSITS.OM_Deposits

''' <summary>The jobs of the rate change screen, each through OM_ChangeROI as the page calls it.</summary>
Public Class ChangeROITests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu CHROI goes through a checker, CHROID saves directly; its business rule refuses an account that is not authorised.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRROI</evScrId><evUsrId>MAKER</evUsrId><evMnuId>CHROI</evMnuId><evDateTime>2026-12-17 10:00:00</evDateTime><evLogDt>2026-12-17</evLogDt><evBusnsDt>2026-12-17</evBusnsDt>" &
        "<evOprtnTag>M</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
        "<DEP_tDepAcctMst><BrID>BR1</BrID><PrdID>FD01</PrdID><AcctID/><DAcctID/><DepDt/><DepEffDt/><DepAmt/><InstallAmt/><PerdMnth/><PerdDays/><PerdYrs/><MatDt/><MatAmt/><IntDev/><IntDevPerc/><PrdSplRateID/><AcctCyID/><LstApprvdDt/></DEP_tDepAcctMst>" &
        "<TBLCONTROL><OprBrID/><OldROI/><IntRepayFreq/><param/><ROI/><GROSSROI/><NetROI/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>" &
        "<TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"

    Public Sub New()
        Tests.ServicingAccounts.Seed()
        ' These two menu rows set which menu needs approval; INSERT OR IGNORE leaves existing rows
        ' alone.
        Sql("INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq) VALUES ('CHROI','Y'), ('CHROID','N')")
        ' Slab 9 covers amounts 0 to 99999 and terms from 7 days to 12 months, at 7. Slab 10 has
        ' no amount bounds and covers 6 to 60 months, at 6.5.
        Sql("INSERT OR IGNORE INTO SAM_tPrdIRDetl (PK_ID, IRID, AmtFrom, AmtTo, DurFromMns, DurFromDays, DurToMns, DurToDays, IntRate) VALUES (9,'9',0,99999,0,7,12,0,7), (10,'10',NULL,NULL,6,0,60,0,6.5)")
        ' The rule's query returns a row only when no approved account matches the branch, product
        ' and account. That row is what raises V002.
        Sql("INSERT OR REPLACE INTO FRW_tBRRule VALUES ('CHROI', 'M', 1, 'SELECT @DEP_tDepAcctMst_AcctID WHERE NOT EXISTS (SELECT 1 FROM DEP_tDepAcctMst WHERE BrID=@DEP_tDepAcctMst_BrID AND PrdID=@DEP_tDepAcctMst_PrdID AND AcctID=@DEP_tDepAcctMst_AcctID AND Approve=''Y'')', 'V002', 'N')")
    End Sub

    ''' <summary>A new account of the product (FD 6.5 %, RD 6 %), then the product's rates revised from 2026-06-01 (FD 7 %, RD 6.5 %). Its AcctID.</summary>
    Private Shared Function Revised(ByVal prd As String) As String
        ' The revision headers are deleted first, so an account opened later in the same test
        ' still gets the earlier rate before the revision is inserted again.
        Sql("DELETE FROM SAM_tPrdIRHdr WHERE IRID IN ('9','10')")
        Dim acct As String = OpenAcct(prd)
        Sql("INSERT INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, Approve) VALUES ('FD01','INR','CRDT','2026-06-01','9','Y'), ('RD01','INR','CRDT','2026-06-01','10','Y')")
        Return acct
    End Function

    Private Shared Function Keyed(ByVal oprtn As String, ByVal prd As String, ByVal acct As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"evOprtnTag=" & oprtn, "DEP_tDepAcctMst.PrdID=" & prd, "DEP_tDepAcctMst.AcctID=" & acct}.Concat(sets).ToArray())
    End Function

    Private Shared Function Save(ByVal xml As String, ByVal oprtn As String, ByVal ParamArray sets() As String) As String()
        Return New OM_ChangeROI().FnSetToDB(Req(xml, {"evOprtnTag=" & oprtn}.Concat(sets).ToArray()), "False")
    End Function

    Private Shared Function Stored(ByVal prd As String, ByVal acct As String, Optional ByVal cols As String = "DepAmt, MatAmt, SendToEdit") As String
        ' The selected columns are joined with "|", for example "10000|10666.02|Y".
        Return String.Join("|", Sql("SELECT " & cols & " FROM DEP_tDepAcctMst WHERE PrdID=@p0 AND AcctID=@p1", prd, acct).Rows(0).ItemArray)
    End Function

    Private Shared Function Rates(ByVal prd As String, ByVal acct As String) As String()
        ' Each rate row becomes "EffDate|NETROI", in date order.
        Return Sql("SELECT EffDate, NETROI FROM DEP_tAcctRateDetl WHERE PrdID=@p0 AND AcctID=@p1 ORDER BY EffDate", prd, acct).Select().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    <Fact> Public Sub InitPageGivesTheBranch()
        Dim r() As String = New OM_ChangeROI().FnInitPage(Req(Blank, "evBrId=BR7"), False)
        Assert.Equal({"-1", "BR7", "BR7"}, {r(0), Value(r(1), "TBLCONTROL.OprBrID"), Value(r(1), "DEP_tDepAcctMst.BrID")})
    End Sub

    <Fact> Public Sub ModifyGivesTheAccountItsRateAndTheNewRateOrRefusesIt()
        Dim acct As String = Revised("FD01")
        Dim r() As String = New OM_ChangeROI().FnFetchFrmDB(Keyed("M", "FD01", acct), False)
        ' The stored rate 6.5 is shown as OldROI, and the revised 7 as both gross and net rate.
        Assert.Equal({"-1", "6.5", "7", "7", "ONE", "10000"}, {r(0), Value(r(1), "TBLCONTROL.OldROI"), Value(r(1), "TBLCONTROL.GROSSROI"), Value(r(1), "TBLCONTROL.NetROI"), Value(r(1), "TBLCONTROL.IntRepayFreq"), Value(r(1), "DEP_tDepAcctMst.DepAmt")})
        Assert.Contains("IntCalcType=""CMP""", Value(r(1), "TBLCONTROL.param"))
        r = New OM_ChangeROI().FnFetchFrmDB(Keyed("M", "FD01", "999"), False)
        ' Account 999 fails the business rule with V002.
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
        Dim big As String = Revised("FD01")
        Sql("UPDATE DEP_tDepAcctMst SET DepAmt='150000' WHERE PrdID='FD01' AND AcctID=@p0", big)
        r = New OM_ChangeROI().FnFetchFrmDB(Keyed("M", "FD01", big), False)
        ' A deposit of 150000 is above slab 9's upper bound of 99999, so no slab rate applies and
        ' ROI comes back as 0.00.
        Assert.Equal({"-1", "0.00"}, {r(0), Value(r(1), "TBLCONTROL.ROI")})
    End Sub

    <Fact> Public Sub MakerSavesNewRateAndCheckerOpensAndApprovesIt()
        Dim acct As String = Revised("FD01")
        Dim m As String = New OM_ChangeROI().FnFetchFrmDB(Keyed("M", "FD01", acct), False)(1)
        Dim r() As String = Save(m, "MC")
        Assert.Equal({"-1", "P001"}, {r(0), Codes(r(1)).Single()})
        ' Under CHROI the save only queues the change. The maturity amount stays 10666.02 and
        ' SendToEdit is Y.
        Assert.Equal("10000|10666.02|Y", Stored("FD01", acct))
        Dim u() As String = New OM_ChangeROI().FnFetchFrmDB(Keyed("U", "FD01", acct, "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|FD01|" & acct)), False)
        ' The pending change carries the maturity amount recomputed at 7: 10718.59.
        Assert.Equal({"10718.59", "7", "Y"}, {Value(u(1), "DEP_tDepAcctMst.MatAmt"), Value(u(1), "TBLCONTROL.NetROI"), Value(u(1), "evRecModifiedStatus")})
        ' The maker's own approval answers P014.
        Assert.Equal("P014", Codes(Save(Keyed("A", "FD01", acct), "A")(1)).Single())
        Dim a() As String = Save(Keyed("A", "FD01", acct), "A", "evUsrId=CHECKER")
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Single()})
        Assert.Equal("10000|10718.59|N|CHECKER", Stored("FD01", acct, "DepAmt, MatAmt, SendToEdit, LstApprvdBy"))
        ' Approval adds a rate row dated with the business date 2026-12-17, alongside the opening
        ' row at 6.5.
        Assert.Equal({"2026-12-15|6.5", "2026-12-17|7"}, Rates("FD01", acct))
        Dim v() As String = New OM_ChangeROI().FnFetchFrmDB(Keyed("V", "FD01", acct), False)
        ' After approval, a view shows 7 as the account's current rate.
        Assert.Equal({"-1", "7", "A"}, {v(0), Value(v(1), "TBLCONTROL.OldROI"), Value(v(1), "evRecAuthStatus")})
        Dim mly As String = Revised("FD01")
        Sql("UPDATE DEP_tDepAcctMst SET DepAmt='150000' WHERE PrdID='FD01' AND AcctID=@p0", mly)
        Sql("UPDATE DEP_tAcctIntParam SET IntRepayFreq='MLY' WHERE PrdID='FD01' AND AcctID=@p0", mly)
        Assert.Equal("P001", Codes(Save(New OM_ChangeROI().FnFetchFrmDB(Keyed("M", "FD01", mly), False)(1), "MC")(1)).Single())
        Assert.Equal("P003", Codes(Save(Keyed("A", "FD01", mly), "A", "evUsrId=CHECKER")(1)).Single())
        ' For the monthly, 150000 account, approval keeps the maturity amount equal to the deposit
        ' and adds no rate row.
        Assert.Equal({"150000|150000|N", "2026-12-15|6.5"}, {Stored("FD01", mly), Rates("FD01", mly).Single()})
    End Sub

    <Fact> Public Sub DirectRateChangeOfRdKeepsHistoryShownByH()
        Dim acct As String = Revised("RD01")
        ' CHROID needs no approval, so the RD change is applied at once.
        Dim m As String = New OM_ChangeROI().FnFetchFrmDB(Keyed("M", "RD01", acct, "evMnuId=CHROID"), False)(1)
        Assert.Equal("P001", Codes(Save(m, "MC")(1)).Single())
        Assert.Equal("12000|12428.65|N", Stored("RD01", acct))
        ' The RD rate moves from 6 to 6.5, with a new row on 2026-12-17.
        Assert.Equal({"2026-12-15|6", "2026-12-17|6.5"}, Rates("RD01", acct))
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM DEP_tDepAcctMst_H WHERE PrdID='RD01' AND AcctID=@p0", acct)
        Assert.Contains("<HDU_PK_ID>" & pk & "</HDU_PK_ID>", New OM_ChangeROI().FnRtnListItem("DepAcctHist", Blank))
        Dim h() As String = New OM_ChangeROI().FnFetchFrmDB(Keyed("H", "RD01", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk), False)
        ' The history row holds the account as it was before the change: maturity amount 12395.23
        ' at rate 6.
        Assert.Equal({"-1", "12395.23", "6"}, {h(0), Value(h(1), "DEP_tDepAcctMst.MatAmt"), Value(h(1), "TBLCONTROL.NetROI")})
        ' The same history key asked for under product FD01 answers P019.
        Assert.Equal("P019", Codes(New OM_ChangeROI().FnFetchFrmDB(Keyed("H", "FD01", acct, "evMnuId=CHROID", "TBLCONTROLDEF.HDU_PK_ID=" & pk), False)(1)).Single())
        ' Setting the history flag for CHROID to N makes the next save skip the history copy.
        Sql("INSERT OR REPLACE INTO FRW_tHistReq VALUES ('SCRROI', 'CHROID', 'N')")
        Save(m, "MC")
        ' The highest history key is unchanged, so no history row was written.
        Assert.Equal(pk, Scalar("SELECT MAX(HDU_PK_ID) FROM DEP_tDepAcctMst_H WHERE PrdID='RD01' AND AcctID=@p0", acct))
    End Sub

    <Fact> Public Sub CheckerRejectsAPendingRateChange()
        Dim acct As String = Revised("FD01")
        Save(New OM_ChangeROI().FnFetchFrmDB(Keyed("M", "FD01", acct), False)(1), "MC")
        Dim r() As String = Save(Keyed("R", "FD01", acct), "R", "evUsrId=CHECKER")
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Single()})
        ' Rejection leaves the amounts as they were, clears SendToEdit and adds no rate row.
        Assert.Equal("10000|10666.02|N", Stored("FD01", acct))
        Assert.Equal({"2026-12-15|6.5"}, Rates("FD01", acct))
    End Sub

    <Fact> Public Sub RefusedSaveAndOwnApprovalFail()
        Dim acct As String = Revised("FD01")
        Dim screen As New OM_ChangeROI()
        Dim m As String = screen.FnFetchFrmDB(Keyed("M", "FD01", acct), False)(1)
        ' Changing the account to 999 at save time fails the same business rule with V002.
        Dim r() As String = Save(m, "MC", "DEP_tDepAcctMst.AcctID=999")
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
        Save(m, "MC")
        Dim a() As String = screen.FnSetToDB(Keyed("A", "FD01", acct), "False")
        ' All message codes are joined, and P014 must be the only one.
        Assert.Equal({"0", "P014"}, {a(0), String.Join(" ", Codes(a(1)))})
        Sql("UPDATE DEP_tDepAcctMst SET DepAmt='150000' WHERE PrdID='FD01' AND AcctID=@p0", acct)
        r = Save(screen.FnFetchFrmDB(Keyed("M", "FD01", acct), False)(1), "MC")
        ' Once the deposit is 150000, saving the rate change is refused with V741.
        Assert.Equal({"0", "V741"}, {r(0), Codes(r(1)).Single()})
    End Sub
End Class
