Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' Matured deposits for the renewal and cancellation tests: product FD1 (6.5 %, compounded quarterly)
''' whose deposits renew into RFD (7 %, simple), both paid at maturity; menu RNFD opens FD1 accounts.
''' </summary>
Friend Module Deposits
    ''' <summary>
    ''' Module-level counter shared by every call in the test process. It gives each deposit a new
    ''' customer R1, R2…, so repeated OpenFD calls never reuse a CusID.
    ''' </summary>
    Private Count As Integer

    Public Sub Seed()
        ' Every statement is INSERT OR IGNORE, so calling Seed from each test's constructor writes
        ' only once per database. FD1 and RFD share rate slabs from 7 days to 60 months, at 6.5
        ' and 7. Product 77 uses DSS interest. Only FD1 has the SENIOR special rate. Of the
        ' renewal menus, RNWA and CCNA require approval.
        For Each s As String In {"INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, PrdGrpID, CyID, Approve) VALUES ('FD1','Fixed','FD','INR','Y'), ('RFD','Renewed','FD','INR','Y'), ('77','Discounted','FD','INR','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdParams (PrdID, IsMaturityReq, PerdAllowOverride, Approve) VALUES ('FD1','Y','Y','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIntParam (PrdID, IntRateType, IntCalcType, IntCmpFreq, IntRepayFreq, IRTAllowOverride) VALUES ('FD1','FIX','CMP','QLY','ONE','True'), ('RFD','FIX','SMP','','ONE','True'), ('77','FIX','DSS','','ONE','True')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, IsRevActLvl, Approve) VALUES ('FD1','INR','CRDT','2025-01-01','11','Y','Y'), ('RFD','INR','CRDT','2025-01-01','12','N','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRDetl (PK_ID, IRID, AmtFrom, AmtTo, DurFromMns, DurFromDays, DurToMns, DurToDays, IntRate) VALUES (11,'11',0,999999,0,7,60,0,6.5), (12,'12',0,999999,0,7,60,0,7)",
                                 "INSERT OR IGNORE INTO SAM_tPrdSPLRates (PrdID, SplRateID, EffDate, SplRate, Approve) VALUES ('FD1','SENIOR','2025-01-01',0.5,'Y')",
                                 "INSERT OR IGNORE INTO ADM_tBranchMst VALUES ('BR1','Main branch')",
                                 "INSERT OR IGNORE INTO DEP_tPrdRenwlParam VALUES ('FD1', 30, 'FDCLOSE')",
                                 "INSERT OR IGNORE INTO SAM_tOprtnMst (OprtnID, OprtnName, OprtnType, PrdID) VALUES ('FDCLOSE', 'FD closure', 'CLOSURE', 'FD1')",
                                 "INSERT OR IGNORE INTO SAM_tOprtnOptn (OprtnID, GLHeadName, OptnName, OptnTypeID) VALUES ('FDCLOSE', 'PRIN', 'Principal', '1'), ('FDCLOSE', 'INT', 'Interest', '2')",
                                 "INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq, PrdID, ScrID) VALUES ('RNFD','N','FD1','SCRFD'), ('RNW','N','',''), ('RNWA','Y','',''), ('CCN','N','',''), ('CCNA','Y','','')"}
            Sql(s)
        Next
    End Sub

    ''' <summary>A 12-month FD1 deposit of 10000 opened a year before it matures for a new customer; its AcctID.</summary>
    Public Function OpenFD(Optional ByVal mat As String = "2026-12-01") As String
        ' Each deposit gets its own customer and residential address, so the TXTCusID event below
        ' can find them.
        Count += 1
        Sql("INSERT INTO CUS_tCusMst VALUES ('BR1', @p0, 'Holder ' || @p0, '', '')", "R" & Count)
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) VALUES ('Cus', @p0, '', 'RES', 'Main Road', 'Y')", "R" & Count)
        ' The account screen starts with a business date one year before maturity. For the default
        ' 2026-12-01 that is 2025-12-01, which makes the 12-month term end exactly on mat.
        Dim x As String = New OM_DepAcctCreation().FnInitPage(Req(DepAcctCreationTests.Blank, "evMnuId=RNFD", "evBusnsDt=" & CDate(mat).AddYears(-1).ToString("yyyy-MM-dd")))(1)
        x = New OM_DepAcctCreation().FnFetchFrmDB(Req(x, "evOprtnTag=N", "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.PerdDays=0", "DEP_tDepAcctMst.DepAmt=10000", "DEP_tDepAcctMst.MatDt=" & mat))(1)
        ' The customer-id event fills in the holder's details. The save needs them, so this step
        ' must come between the fetch and the NC save.
        x = New OM_DepAcctCreation().FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.CusID=R" & Count, "DEP_tDepAcctMst.AccType=SLF"), "TXTCusID", "TextChanged")(1)
        Return Value(New OM_DepAcctCreation().FnSetToDB(Req(x, "evOprtnTag=NC"), False)(1), "DEP_tDepAcctMst.AcctID")
    End Function
End Module

''' <summary>The jobs of the renewal screen, each through OM_RenewalDetails as the page calls it.</summary>
Public Class RenewalDetailsTests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu RNW saves directly, RNWA through a checker.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRRNW</evScrId><evUsrId>MAKER</evUsrId><evMnuId>RNW</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evBusnsDt>2026-12-15</evBusnsDt>" &
        "<evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR><DEP_tDepAcctMst><BrID>BR1</BrID><PrdID>FD1</PrdID><AcctID/><DBrID/><AccType/><ApplntLName/><AcctCyID/><CusID/><TXTURNNO/><TXTUINO/><TXTMICR/>" &
        "<DepDt/><DepEffDt/><PerdMnth/><PerdDays/><DepAmt/><MatAmt/><MatDt/><IntDev/><IntDevPerc/><PrdSplRateID/><RenwlPenalAmt/><ODInterest/></DEP_tDepAcctMst><TBLCONTROL><RPrdID>RFD</RPrdID><OldAcctID/><intparameters/><OldDepAmt/>" &
        "<ROI/><ODInt/><Int/><IsODReq/><BusnsDate/><OprtnBranch/><MnuID/><ScrMVal/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/><DisableAll/></TBLCONTROLDEF><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK>" &
        "<DEP_tAcctBaln><TotIntDueTo/></DEP_tAcctBaln></DETAIL>"

    Public Sub New()
        ' Seed is idempotent, so calling it for every test instance is harmless.
        Deposits.Seed()
    End Sub

    Private Shared Function Om() As OM_RenewalDetails
        Return New OM_RenewalDetails()
    End Function

    Private Shared Function Keyed(ByVal oprtn As String, ByVal acct As String, ByVal ParamArray sets() As String) As String
        ' The old deposit is named through TBLCONTROL.OldAcctID. The renewal product RFD comes
        ' from Blank unless a set overrides RPrdID.
        Return Req(Blank, {"evOprtnTag=" & oprtn, "TBLCONTROL.OldAcctID=" & acct}.Concat(sets).ToArray())
    End Function

    ''' <summary>The reply of the maker's proposal (N) to renew the deposit.</summary>
    Private Shared Function Proposed(ByVal acct As String, ByVal ParamArray sets() As String) As String
        Return Om().FnFetchFrmDB(Keyed("N", acct, sets))(1)
    End Function

    ''' <summary>The deposit renewed (NC) on the menu straight after the proposal; the reply.</summary>
    Private Shared Function Renewed(ByVal acct As String, ByVal ParamArray sets() As String) As String()
        ' The save posts the proposal reply itself, with IsODReq 'Y'. Any changed sets, such as
        ' evMnuId=RNWA, therefore carry through to the save.
        Return Om().FnSetToDB(Req(Proposed(acct, sets), "evOprtnTag=NC", "TBLCONTROL.IsODReq=Y"), False)
    End Function

    Private Shared Function Stored(ByVal col As String, ByVal acct As String, Optional ByVal table As String = "DEP_tDepAcctMst") As String
        ' Renewal rows are found by OldPrdID and OldAcctID. Ordering by rowid descending picks the
        ' latest one when a deposit was proposed again after a rejection. Balance tables are
        ' instead keyed by the old PrdID and AcctID.
        Return Scalar("SELECT " & col & " FROM " & table & " WHERE BrID='BR1' AND " & If(table = "DEP_tDepAcctMst", "OldPrdID='FD1' AND OldAcctID=@p0 ORDER BY rowid DESC", "PrdID='FD1' AND AcctID=@p0"), acct)
    End Function

    Private Shared Function Queued(ByVal acct As String) As String
        ' Pending renewals are keyed branch|product|old account, for example "BR1|FD1|" plus the
        ' AcctID.
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|FD1|" & acct)
    End Function

    <Fact> Public Sub InitPageGivesBranchAndBusinessDates()
        Dim r() As String = Om().FnInitPage(Req(Blank, "evBrId=BR7"))
        ' BrID and OprtnBranch follow the posted branch, and DepEffDt takes the business date.
        Assert.Equal({"-1", "BR7", "2026-12-15", "BR7"}, {r(0), Value(r(1), "DEP_tDepAcctMst.BrID"), Value(r(1), "DEP_tDepAcctMst.DepEffDt"), Value(r(1), "TBLCONTROL.OprtnBranch")})
    End Sub

    <Fact> Public Sub ProposalTakesTheMaturedDepositWithItsInterestAndTheNextNumber()
        Dim acct As String = OpenFD()
        Dim r() As String = Om().FnFetchFrmDB(Keyed("N", acct))
        Assert.Equal("-1", r(0))
        ' The 10000 deposit at 6.5 % compounded quarterly for 12 months gives 10000 × 1.01625⁴ =
        ' 10666.02, with 666.02 interest, and that becomes the new principal. The new term starts
        ' on the old maturity date, 2026-12-01. Overdue interest of 26.59 agrees with 10666.02 ×
        ' 6.5 % × 14/365 for the 14 days to the business date. The reply shows MatDt as
        ' day-month-year.
        Assert.Equal({"10666.02", "666.02", "26.59", "2026-12-01", "01-12-2027"}, {"DepAmt", "Int", "ODInterest", "DepEffDt", "MatDt"}.Select(Function(c) Value(r(1), If(c = "Int", "TBLCONTROL.", "DEP_tDepAcctMst.") & c)))
        ' The new account number is RFD's LastVal in ADM_tSeqNos plus one, or 1 when no sequence
        ' row exists.
        Assert.Equal(CStr(CInt(If(Scalar("SELECT LastVal FROM ADM_tSeqNos WHERE Purpose='RFD'"), "0")) + 1), Value(r(1), "DEP_tDepAcctMst.AcctID"))
        Assert.Equal("Main branch", Value(r(1), "DEP_tDepAcctMst.DBrID"))
        Assert.Contains("<IntCalcType>SMP</IntCalcType>", Value(r(1), "TBLCONTROL.intparameters"))
    End Sub

    <Fact> Public Sub PastTheGracePeriodTheNewTermRunsFromTheBusinessDate()
        ' At 2027-01-20 the new term starts on the business date, so maturity moves to 20-01-2028.
        ' Overdue interest grows to 94.97, which agrees with 10666.02 × 6.5 % × 50/365 for 50
        ' days. A business date written day-first gives the same maturity.
        Dim r As String = Proposed(OpenFD(), "evBusnsDt=2027-01-20")
        Assert.Equal({"20-01-2028", "10666.02", "94.97"}, {Value(r, "DEP_tDepAcctMst.MatDt"), Value(r, "DEP_tDepAcctMst.DepAmt"), Value(r, "DEP_tDepAcctMst.ODInterest")})
        Assert.Equal("20-01-2028", Value(Proposed(OpenFD(), "evBusnsDt=20-01-2027"), "DEP_tDepAcctMst.MatDt"))
    End Sub

    <Fact> Public Sub KeyCheckRefusesMissingUnknownUnmaturedOrRenewedDeposits()
        ' Matures 2027-03-01, after the default business date of 2026-12-15.
        Dim acct As String = OpenFD("2027-03-01")
        Assert.Equal("V001", Codes(Om().FnFetchFrmDB(Keyed("N", ""))(1)).Single())
        Assert.Equal("V002", Codes(Om().FnFetchFrmDB(Keyed("N", "999"))(1)).Single())
        ' The unmatured deposit is refused with "0" and V810 alone.
        Assert.Equal({"0", "V810"}, {Om().FnFetchFrmDB(Keyed("N", acct))(0), Codes(Om().FnFetchFrmDB(Keyed("N", acct))(1)).Single()})
        ' Once the business date reaches maturity, an unknown renewal product is reported as V002.
        Assert.Equal("V002", Codes(Om().FnFetchFrmDB(Keyed("N", acct, "evBusnsDt=2027-03-01", "TBLCONTROL.RPrdID=NONE"))(1)).Single())
        Renewed(acct, "evBusnsDt=2027-03-01")
        ' After a renewal has been saved, a second proposal for the same deposit gives V811.
        Assert.Equal("V811", Codes(Om().FnFetchFrmDB(Keyed("N", acct, "evBusnsDt=2027-03-01"))(1)).Single())
    End Sub

    <Fact> Public Sub ButtonsGiveMaturityAmountRateAndParameterDialog()
        Dim n As String = Proposed(OpenFD())
        Dim m() As String = Om().FnCallFrmUIEvent(n, "BTNMaturityAmt", "ServerClick")
        ' The maturity amount uses RFD's 7 % simple rate on the new principal: 10666.02 × 1.07 =
        ' 11412.64. The script in evOMSplValue refers to LBLMatAmt.
        Assert.Equal({"-1", "11412.64"}, {m(0), Value(m(1), "DEP_tDepAcctMst.MatAmt")})
        Assert.Contains("LBLMatAmt", Value(m(1), "evOMSplValue"))
        Dim r As String = Om().FnCallFrmUIEvent(n, "BTNROint", "ServerClick")(1)
        Assert.Contains("NETROI=""7""", Value(r, "TBLCONTROL.ROI"))
        Assert.Contains("UL_ROI.aspx", Value(r, "evOMSplValue"))
        Assert.Contains("IntParam.aspx", Value(Om().FnCallFrmUIEvent(n, "BTNintparam", "ServerClick")(1), "evOMSplValue"))
        ' Renewing into product 77, whose interest type is DSS, makes the maturity button fail
        ' with V277.
        m = Om().FnCallFrmUIEvent(Proposed(OpenFD(), "TBLCONTROL.RPrdID=77"), "BTNMaturityAmt", "ServerClick")
        Assert.Equal({"0", "V277"}, {m(0), Codes(m(1)).Single()})
        ' A 72-month term lies beyond the DurToMns of 60 in the seeded slabs, and is refused with
        ' V741.
        m = Om().FnCallFrmUIEvent(Req(n, "DEP_tDepAcctMst.PerdMnth=72"), "BTNMaturityAmt", "ServerClick")
        Assert.Equal({"0", "V741"}, {m(0), Codes(m(1)).Single()})
    End Sub

    <Fact> Public Sub RenewalSavedAtOnceClosesTheOldDepositIntoTheNewAccount()
        Dim acct As String = OpenFD()
        Dim r() As String = Renewed(acct)
        ' A direct save ends with P020, and its reply carries the new account number.
        Assert.Equal({"-1", "P020"}, {r(0), Codes(r(1)).Last()})
        Dim renewal As String = Value(r(1), "DEP_tDepAcctMst.AcctID")
        ' The renewal row is stored under product RFD and the new AcctID, approved at once, for
        ' the same customer as the old deposit.
        Assert.Equal({"RFD", renewal, "Y", "11412.64", "2027-12-01", Scalar("SELECT CusID FROM DEP_tDepAcctMst WHERE PrdID='FD1' AND AcctID=@p0", acct)},
                     {"PrdID", "AcctID", "Approve", "MatAmt", "MatDt", "CusID"}.Select(Function(c) Stored(c, acct)))
        ' The old account is emptied. Its balance goes to 0 and the 666.02 interest is recorded as
        ' TotIntDueTo. The new account opens with 10666.02.
        Assert.Equal({"0", "666.02"}, {Stored("ClrBaln", acct, "DEP_tAcctBaln"), Stored("TotIntDueTo", acct, "DEP_tAcctBaln")})
        Assert.Equal("10666.02", Scalar("SELECT ClrBaln FROM DEP_tAcctBaln WHERE PrdID='RFD' AND AcctID=@p0", renewal))
        Assert.Equal("7", Scalar("SELECT NETROI FROM DEP_tAcctRateDetl WHERE PrdID='RFD' AND AcctID=@p0", renewal))
        Assert.Equal("SMP", Scalar("SELECT IntCalcType FROM DEP_tAcctIntParam WHERE PrdID='RFD' AND AcctID=@p0", renewal))
        Assert.Null(Queued(acct))
    End Sub

    <Fact> Public Sub SaveStopsOnABrokenBusinessRule()
        ' A business rule on RNW/NC returns a row whenever the term is under 24 months, so the
        ' 12-month renewal breaks it with V002.
        Sql("INSERT OR REPLACE INTO FRW_tBRRule VALUES ('RNW', 'NC', 1, 'SELECT 1 WHERE CAST(@DEP_tDepAcctMst_PerdMnth AS INTEGER) < 24', 'V002', 'N')")
        Dim acct As String = OpenFD()
        Dim r() As String = Renewed(acct)
        ' The rule is deleted before any assert runs, so a failing assert cannot leave it in place
        ' for the class's other tests.
        Sql("DELETE FROM FRW_tBRRule")
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Last()})
        Assert.Null(Stored("AcctID", acct))
        ' A failed save leaves no renewal row and no balance row for the old account.
        Assert.Null(Scalar("SELECT ClrBaln FROM DEP_tAcctBaln WHERE PrdID='FD1' AND AcctID=@p0", acct))
        ' The 72-month term is refused at save time too, with V741, and nothing is stored.
        r = Om().FnSetToDB(Req(Proposed(acct), "evOprtnTag=NC", "DEP_tDepAcctMst.PerdMnth=72"), False)
        Assert.Equal({"0", "V741", Nothing}, {r(0), Codes(r(1)).Last(), Stored("AcctID", acct)})
    End Sub

    <Fact> Public Sub CheckerOpensAndApprovesPendingRenewalWhichPaysOverdueInterest()
        Dim acct As String = OpenFD()
        ' Under RNWA the save ends with P006 and leaves the renewal unapproved, marked SendToEdit
        ' 'Y'.
        Assert.Equal("P006", Codes(Renewed(acct, "evMnuId=RNWA")(1)).Last())
        Assert.Equal({"N", "Y"}, {Stored("Approve", acct), Stored("SendToEdit", acct)})
        ' The checker opens the queued renewal by its FRW_tUnAuth id. The reply carries
        ' evRecPending 'Y'.
        Dim u() As String = Om().FnFetchFrmDB(Keyed("U", acct, "evMnuId=RNWA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(acct)))
        Assert.Equal({"-1", "10666.02", "Y"}, {u(0), Value(u(1), "DEP_tDepAcctMst.DepAmt"), Value(u(1), "evRecPending")})
        Dim a() As String = Om().FnSetToDB(Req(u(1), "evOprtnTag=A"), False)
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Last()})
        Assert.Equal({"Y", "N", "CHECKER"}, {Stored("Approve", acct), Stored("SendToEdit", acct), Stored("LstApprvdBy", acct)})
        ' After approval, the old account's balance holds 26.59, the overdue interest from the
        ' proposal.
        Assert.Equal("26.59", Stored("ClrBaln", acct, "DEP_tAcctBaln"))
        Assert.Null(Queued(acct))
        ' With nothing pending and no id, U reports V017.
        Assert.Equal("V017", Codes(Om().FnFetchFrmDB(Keyed("U", acct))(1)).Single())
    End Sub

    <Fact> Public Sub MakerCannotApproveTheirOwnRenewal()
        Dim acct As String = OpenFD()
        Renewed(acct, "evMnuId=RNWA")
        ' No evUsrId override is given here, so the approver is MAKER, the same user who saved.
        Dim u As String = Om().FnFetchFrmDB(Keyed("U", acct, "evMnuId=RNWA", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(acct)))(1)
        Dim a() As String = Om().FnSetToDB(Req(u, "evOprtnTag=A"), False)
        ' The call still returns "-1", yet the codes end with P014 and the renewal stays
        ' unapproved and queued.
        Assert.Equal({"-1", "P014", "N"}, {a(0), Codes(a(1)).Last(), Stored("Approve", acct)})
        Assert.NotNull(Queued(acct))
    End Sub

    <Fact> Public Sub CheckerRejectsPendingRenewalAndTheDepositMayBeProposedAgain()
        Dim acct As String = OpenFD()
        Renewed(acct, "evMnuId=RNWA")
        Dim u As String = Om().FnFetchFrmDB(Keyed("U", acct, "evMnuId=RNWA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(acct)))(1)
        Dim r() As String = Om().FnSetToDB(Req(u, "evOprtnTag=R"), False)
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Last()})
        ' A rejected row stays in DEP_tDepAcctMst with Reject 'Y' and SendToEdit 'N'.
        Assert.Equal({"Y", "N"}, {Scalar("SELECT Reject FROM DEP_tDepAcctMst WHERE OldAcctID=@p0 AND OldPrdID='FD1'", acct), Scalar("SELECT SendToEdit FROM DEP_tDepAcctMst WHERE OldAcctID=@p0 AND OldPrdID='FD1'", acct)})
        Assert.Null(Queued(acct))
        ' After a rejection the deposit can be proposed again.
        Assert.Equal("-1", Om().FnFetchFrmDB(Keyed("N", acct))(0))
        ' Rejecting when nothing is pending ends with Err006.
        Assert.Equal("Err006", Codes(Om().FnSetToDB(Keyed("R", acct, "evMnuId=RNWA"), False)(1)).Last())
    End Sub

    <Fact> Public Sub ModifiedRenewalKeepsHistoryShownByH()
        Dim acct As String = OpenFD()
        ' Modify before any renewal exists fails with "0" and V015.
        Assert.Equal({"0", "V015"}, {Om().FnFetchFrmDB(Keyed("M", acct))(0), Codes(Om().FnFetchFrmDB(Keyed("M", acct))(1)).Last()})
        Dim intparam As String = Value(Renewed(acct)(1), "TBLCONTROL.intparameters")
        Dim m() As String = Om().FnFetchFrmDB(Keyed("M", acct))
        Assert.Equal({"-1", Stored("AcctID", acct), "N"}, {m(0), Value(m(1), "DEP_tDepAcctMst.AcctID"), Value(m(1), "evRecModifiedStatus")})
        ' The interest parameters from the renewal reply are posted back with the modify. Raising
        ' the term to 24 months gives 10666.02 × 1.14 = 12159.26 and records the maker.
        Dim r() As String = Om().FnSetToDB(Req(m(1), "evOprtnTag=MC", "TBLCONTROL.intparameters=" & intparam, "DEP_tDepAcctMst.PerdMnth=24", "DEP_tDepAcctMst.MatDt=2028-12-01"), False)
        Assert.Equal({"-1", "P001"}, {r(0), Codes(r(1)).Last()})
        Assert.Equal({"24", "12159.26", "MAKER"}, {Stored("PerdMnth", acct), Stored("MatAmt", acct), Stored("LstModBy", acct)})
        Dim pk As String = Scalar("SELECT HDU_PK_ID FROM DEP_tDepAcctMst_H WHERE OldPrdID='FD1' AND OldAcctID=@p0", acct)
        ' The history row still holds the 12-month term and 11412.64.
        Dim h() As String = Om().FnFetchFrmDB(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Equal({"-1", "12", "11412.64"}, {h(0), Value(h(1), "DEP_tDepAcctMst.PerdMnth"), Value(h(1), "DEP_tDepAcctMst.MatAmt")})
        ' The RenewalHist list includes that history id.
        Assert.Contains("<HDU_PK_ID>" & pk & "</HDU_PK_ID>", Om().FnRtnListItem("RenewalHist", Blank))
        ' H without an id reports V017.
        Assert.Equal("V017", Codes(Om().FnFetchFrmDB(Keyed("H", acct))(1)).Single())
    End Sub

    <Fact> Public Sub ViewShowsAnAuthorisedRenewalOnly()
        Dim acct As String = OpenFD()
        Renewed(acct, "evMnuId=RNWA")
        ' View finds nothing while the renewal is pending, or before any renewal exists, and
        ' answers "0" with P019.
        Assert.Equal({"0", "P019"}, {Om().FnFetchFrmDB(Keyed("V", acct))(0), Codes(Om().FnFetchFrmDB(Keyed("V", acct))(1)).Last()})
        acct = OpenFD()
        Assert.Equal({"0", "P019"}, {Om().FnFetchFrmDB(Keyed("V", acct))(0), Codes(Om().FnFetchFrmDB(Keyed("V", acct))(1)).Last()})
        Renewed(acct)
        Dim v() As String = Om().FnFetchFrmDB(Keyed("V", acct))
        ' After a direct renewal, view succeeds and marks the record authorised, 'A'.
        Assert.Equal({"-1", "10666.02", "A"}, {v(0), Value(v(1), "DEP_tDepAcctMst.DepAmt"), Value(v(1), "evRecAuthStatus")})
    End Sub

    <Fact> Public Sub DraftIsSavedOpenedAndConfirmed()
        ' The deposit matures 2026-12-14, six days before the business date used here.
        Dim acct As String = OpenFD("2026-12-14")
        Dim n As String = Proposed(acct, "evBusnsDt=2026-12-20")
        Assert.Equal("P005", Codes(Om().FnSetToDB(Req(n, "evOprtnTag=NF"), False)(1)).Single())
        ' MAX picks the draft just saved, because the database is shared by the class's tests.
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        Assert.Equal("P005", Codes(Om().FnSetToDB(Req(n, "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & pk, "DEP_tDepAcctMst.PerdDays=10"), False)(1)).Single())
        Dim g() As String = Om().FnFetchFrmDB(Keyed("G", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        ' The opened draft has the edited 10 days, while MatDt still shows the proposal's
        ' 14-12-2027.
        Assert.Equal({"-1", "10", "14-12-2027"}, {g(0), Value(g(1), "DEP_tDepAcctMst.PerdDays"), Value(g(1), "DEP_tDepAcctMst.MatDt")})
        Assert.Equal("-1", Om().FnSetToDB(Req(g(1), "evOprtnTag=GC"), False)(0))
        ' Confirming writes the draft's values to the renewal row and deletes the draft.
        Assert.Equal({"10", "2027-12-14"}, {Stored("PerdDays", acct), Stored("MatDt", acct)})
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
    End Sub

    <Fact> Public Sub DeleteRemovesAPendingRenewalButNotAnAuthorisedOne()
        Dim acct As String = OpenFD()
        Dim r As String = Renewed(acct, "evMnuId=RNWA")(1)
        ' A pending renewal is deleted with P002, together with its queue entry.
        Dim d() As String = Om().FnDeleteFrmDB(Req(r, "evOprtnTag=D"))
        Assert.Equal({"-1", "P002"}, {d(0), Codes(d(1)).Last()})
        Assert.Null(Stored("AcctID", acct))
        Assert.Null(Queued(acct))
        r = Renewed(acct)(1)
        ' A renewal already approved under RNW is refused with "0" and V099, even when the delete
        ' is made under RNWA, and it stays approved.
        d = Om().FnDeleteFrmDB(Req(r, "evOprtnTag=D", "evMnuId=RNWA"))
        Assert.Equal({"0", "V099"}, {d(0), Codes(d(1)).Last()})
        Assert.Equal("Y", Stored("Approve", acct))
    End Sub

    <Fact> Public Sub ListsGiveTheProductsSpecialRates()
        ' Special rates follow the page's PrdID. Blank's FD1 lists SENIOR, and RFD has none.
        Assert.Contains("<SplRateID>SENIOR</SplRateID>", Om().FnRtnListItem("SplRt", Blank))
        Assert.DoesNotContain("SENIOR", Om().FnRtnListItem("SplRt", Req(Blank, "DEP_tDepAcctMst.PrdID=RFD")))
    End Sub
End Class
