Imports System.Xml.Linq
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>The jobs of the instalment ledger, each through OM_DepInstLdgr as the page calls it.</summary>
Public Class DepInstLdgrTests
    Implements IClassFixture(Of FreshDatabase)

    ' RD01 (GL GLRD, penalty 1.5 per 100 a month) and SB01; operation RDINST (receipts: head INST to the account, PENAL to
    ' GLPEN) posted directly on menu DM130 and through a checker on DM131; RDCLS (preclosure) on DM130. Accounts are
    ' opened through OM_DepAcctCreation on 2026-09-15 (RD: 12 instalments of 1000); the ledger works on 2026-12-15.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>DS130</evScrId><evUsrId>MAKER</evUsrId><evMnuId>DM130</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evLogDt>2026-12-15</evLogDt>" &
        "<evBusnsDt>2026-12-15</evBusnsDt><evOprtnTag/><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId><evBrCyID>INR</evBrCyID></EVENTVAR>" &
        "<DEP_tInstLdgrHdr><OprID>RDINST</OprID><DOprID/><BrID/><DBrID/><PrdID/><AcctID/><DAcctID/><CyID/><BusnDt>2026-12-15</BusnDt><InsGrpID>0</InsGrpID><DDCID/><LnkdAccts/><IFSC/><BankName/><BranchName/></DEP_tInstLdgrHdr>" &
        "<TBLCONTROL><OprBrID>BR1</OprBrID><ScrID/><Oprtn/><AppropReq/><TxnSrc/><BOXML/><CHKForIDH>N</CHKForIDH><PendingApp/><ActualApp/><HdrCnt>0</HdrCnt><NewClk/><GetGridRowsCnt>0</GetGridRowsCnt><DepAmt/><CusID/><HasLien/><DeletedRec/></TBLCONTROL>" &
        "<TBLCONTROLDEF><DynTlBrChange/><URL/><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"
    ' The account-opening request, as tests/DepAcctCreationTests.vb holds it.
    Private Shared ReadOnly AcctBlank As String = Req(DepAcctCreationTests.Blank, "evScrId=SCRRD", "evMnuId=DEPRD", "evDateTime=2026-09-15 10:00:00", "evLogDt=2026-09-15", "evBusnsDt=2026-09-15", "DEP_tDepAcctMst.PrdID=RD01", "DEP_tDepAcctMst.AccType=SLF", "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.InstallAmt=1000")

    ''' <summary>
    ''' The constructor runs before every test, because xUnit builds a new instance of the class for
    ''' each test, while the FreshDatabase fixture and its rows are shared by the whole class. Each
    ''' seed uses INSERT OR IGNORE so that running it again only skips rows already present and
    ''' never fails on a duplicate key.
    ''' </summary>
    Public Sub New()
        ' RDINST is mapped to both DM130 and DM131, but RDCLS is mapped only to DM130. Later tests
        ' depend on that split: RDCLS is refused as a new entry on DM131 and is left out of the
        ' DM131 operation list. DM131 alone has IsApprReq 'Y'.
        For Each s As String In {"INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, PrdGrpID, CyID, PrdGLHeadID, Approve) VALUES ('RD01','Recurring','RD','INR','GLRD','Y'), ('SB01','Savings','SB','INR','GLSB','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdParams (PrdID, IsMaturityReq, PerdAllowOverride, Approve) VALUES ('RD01','Y','Y','Y'), ('SB01','N','Y','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIntParam (PrdID, IntRateType, IntCalcType, IntCmpFreq, IntRepayFreq, IRTAllowOverride) VALUES ('RD01','FIX','CMP','QLY','ONE','True'), ('SB01','FIX','SMP','','MLY','True')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, IsRevActLvl, Approve) VALUES ('RD01','INR','CRDT','2026-01-01','3','N','Y'), ('SB01','INR','CRDT','2026-01-01','1','N','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRDetl (PK_ID, IRID, IntRate) VALUES (1,'3',6), (2,'1',3.5)",
                                 "INSERT OR IGNORE INTO ADM_tBranchMst VALUES ('BR1','Main branch')",
                                 "INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq, PrdID, ScrID) VALUES ('DEPRD','N','RD01','SCRRD'), ('DEPSB','N','SB01','SCRSB'), ('DM130','N','',''), ('DM131','Y','','')",
                                 "INSERT OR IGNORE INTO SAM_tOprtnMst VALUES ('RDINST','RD instalment','RECEIPTS','RD01','Y'), ('RDCLS','RD closure','PRECLOSURE','RD01','Y')",
                                 "INSERT OR IGNORE INTO SAM_tMnuOprtn (MnuID, OprtnID) VALUES ('DM130','RDINST'), ('DM131','RDINST'), ('DM130','RDCLS')",
                                 "INSERT OR IGNORE INTO SAM_tOprtnOptn VALUES ('RDINST','INST','Instalment','2','','Y','Y',''), ('RDINST','PENAL','Penalty','8','GLPEN','N','N',''), ('RDCLS','PRIN','Principal','1','','Y','Y','')",
                                 "INSERT OR IGNORE INTO SAM_tSetlmntMst VALUES ('TCSH','Cash','CASH'), ('BCSH','Cash at bank counter','CASH'), ('TTFR','Transfer','')",
                                 "INSERT OR IGNORE INTO SAM_tRDPenalParam VALUES ('RD01', 1.5)"}
            Sql(s)
        Next
    End Sub

    ''' <summary>
    ''' A fresh OM_DepInstLdgr is built on every call. A test can therefore pass state from one step
    ''' to the next only through the XML it hands on and through the database, never through fields
    ''' of the object.
    ''' </summary>
    Private Shared Function Om() As OM_DepInstLdgr
        Return New OM_DepInstLdgr()
    End Function

    ''' <summary>
    ''' Count is Shared, so it keeps rising across the per-test instances. That gives every opened
    ''' account its own customer L1, L2, and so on, in the database shared by the class.
    ''' </summary>
    Private Shared Count As Integer

    ''' <summary>A new customer's account of the product opened on its menu; its number.</summary>
    Private Shared Function Opened(Optional ByVal prd As String = "RD01") As String
        ' Count is raised before use, so the first customer is L1.
        Count += 1
        ' The customer row and its 'RES' address row are inserted before the opening, which then
        ' enters this customer's ID.
        Sql("INSERT INTO CUS_tCusMst VALUES ('BR1', @p0, 'Customer ' || @p0, '', '')", "L" & Count)
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) VALUES ('Cus', @p0, '', 'RES', 'Main Road', 'Y')", "L" & Count)
        Dim acct As New OM_DepAcctCreation
        ' The menu and screen are derived from the product code. For "RD01", dropping "01" leaves
        ' "RD", which becomes "DEPRD" and "SCRRD". For "SB01" the result is "DEPSB" and "SCRSB".
        ' "DEPRD" contains no "SB", so the second Replace cannot touch it. A product other than
        ' these two keeps its code with "01" removed.
        Dim ev() As String = {"evMnuId=" & prd.Replace("01", "").Replace("RD", "DEPRD").Replace("SB", "DEPSB"), "evScrId=" & prd.Replace("01", "").Replace("RD", "SCRRD").Replace("SB", "SCRSB"), "DEP_tDepAcctMst.PrdID=" & prd}
        ' This is the opening sequence: init page, then a fetch tagged N for a new entry. Element
        ' (1) of each reply is the XML that feeds the next call.
        Dim x As String = acct.FnFetchFrmDB(Req(acct.FnInitPage(Req(AcctBlank, ev))(1), "evOprtnTag=N"))(1)
        ' The customer ID is entered through the TXTCusID TextChanged event, as the page does,
        ' before the save tagged NC.
        x = acct.FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.CusID=L" & Count), "TXTCusID", "TextChanged")(1)
        ' The new account number is read from the XML returned by the save.
        Return Value(acct.FnSetToDB(Req(x, "evOprtnTag=NC"), False)(1), "DEP_tDepAcctMst.AcctID")
    End Function

    ''' <summary>The screen opened on the menu, a new entry of the operation and the account entered: the reply.</summary>
    Private Shared Function Entered(ByVal menu As String, ByVal acct As String, Optional ByVal oprID As String = "RDINST") As String
        ' This follows the same sequence on the ledger. The menu and operation go into the init
        ' request, a fetch tagged N opens a new entry, and the account is then entered through the
        ' TXTAcctID TextChanged event. Its reply carries the details and dues asserted in the
        ' second test.
        Dim x As String = Om().FnFetchFrmDB(Req(Om().FnInitPage(Req(Blank, "evMnuId=" & menu, "DEP_tInstLdgrHdr.OprID=" & oprID))(1), "evOprtnTag=N"))(1)
        Return Om().FnCallFrmUIEvent(Req(x, "DEP_tInstLdgrHdr.AcctID=" & acct), "TXTAcctID", "TextChanged")(1)
    End Function

    ''' <summary>A grid row paying the heads of RDINST for the account, in cash or by another settlement, or from an SB account.</summary>
    Private Shared Function Grid(ByVal acct As String, ByVal inst As Double, ByVal penal As Double, Optional ByVal opt As String = "TCSH", Optional ByVal sb As String = "") As String
        ' TxnAmount ({3}) is always inst + penal, so the row's total matches its heads. For
        ' example, Grid(acct, 4000, 90) gives TxnAmount="4090". InsGrpSlNo and HdrUnqID are fixed
        ' at 1. Tests that need a second row rewrite them to 2 and join two grids by cutting the
        ' closing and opening NewDataSet tags.
        Return String.Format("<NewDataSet><ITEMDET HeadName="""" BrID=""BR1"" PrdID=""RD01"" AcctID=""{0}"" INST=""{1}"" PENAL=""{2}"" TxnAmount=""{3}"" AOprtnID="""" TxnBranch=""BR1"" TxnProduct=""SB01"" TxnACNo=""{5}"" " &
                             "Option=""{4}"" GLHead="""" ValueDt=""2026-12-15"" Narration="""" AutoCr=""N"" Purpose="""" DTXTAOprtnID="""" InsGrpSlNo=""1"" HdrUnqID=""1"" GrdRecStatus=""NI"" OprID=""RDINST"" /></NewDataSet>", acct, inst, penal, inst + penal, opt, sb)
    End Function

    ''' <summary>The maker saves (NC) a group of one grid row on the menu; the reply.</summary>
    Private Shared Function Posted(ByVal menu As String, ByVal acct As String, ByVal grd As String) As String()
        ' The whole reply array is returned: (0) is the status ("-1" on success, "0" when refused)
        ' and (1) is the XML. The menu decides the path. DM130 posts at once, while DM131 queues
        ' the group for a checker, as the later tests show.
        Return Om().FnSetToDB(Req(Entered(menu, acct), "evOprtnTag=NC", "TBLCONTROL.BOXML=" & grd), False)
    End Function

    ''' <summary>
    ''' The request is built from Blank rather than from a reply. It always carries menu DM131, the
    ''' operation tag and the group number, and any extra fields are appended after them.
    ''' </summary>
    Private Shared Function Keyed(ByVal oprtn As String, ByVal grp As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"evOprtnTag=" & oprtn, "evMnuId=DM131", "DEP_tInstLdgrHdr.InsGrpID=" & grp}.Concat(sets).ToArray())
    End Function

    Private Shared Function Balance(ByVal prd As String, ByVal acct As String) As String
        ' Returns Nothing when the account has no DEP_tAcctBaln row. The checker tests rely on
        ' that to show that nothing was posted before approval.
        Return Scalar("SELECT ClrBaln FROM DEP_tAcctBaln WHERE PrdID=@p0 AND AcctID=@p1", prd, acct)
    End Function

    Private Shared Function Queued(ByVal grp As String) As String
        ' The queue key of a group's pending change. It becomes Nothing once the group is
        ' approved, rejected or deleted.
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuthTxn WHERE InsGrpID=@p0", grp)
    End Function

    <Fact> Public Sub OpenAndNewEntryGiveTheOperationsProductOrAreRefused()
        Dim init() As String = Om().FnInitPage(Blank)
        ' The branch comes from evBrId, and the deposit-amount field starts hidden.
        Assert.Equal({"-1", "BR1", "HideDepAmt"}, {init(0), Value(init(1), "TBLCONTROL.OprBrID"), Value(init(1), "evTaskName")})
        Dim n() As String = Om().FnFetchFrmDB(Req(init(1), "evOprtnTag=N"))
        ' For a new entry the product is taken from the operation (RDINST belongs to RD01), and
        ' the first group number is 1.
        Assert.Equal({"-1", "RD01", "1", "Y"}, {n(0), Value(n(1), "DEP_tInstLdgrHdr.PrdID"), Value(n(1), "DEP_tInstLdgrHdr.InsGrpID"), Value(n(1), "TBLCONTROL.AppropReq")})
        ' RD01 takes no DDC number: that field's row is hidden, and the focus to the account comes in a row of its own.
        Assert.Equal({"TXTDDCID/y/", "TXTAcctID//TXTAcctID"}, XDocument.Parse(n(1)).Root.Elements("TBLOMTASK").Select(Function(t) t.Element("CTLID").Value & "/" & t.Element("ROWHIDE").Value & "/" & t.Element("FOCUSTOCTRL").Value).ToArray())
        ' RDCLS is not mapped to DM131, so the new entry is refused with status "0" and V031 as
        ' the only message.
        Dim bad() As String = Om().FnFetchFrmDB(Req(init(1), "evOprtnTag=N", "evMnuId=DM131", "DEP_tInstLdgrHdr.OprID=RDCLS"))
        Assert.Equal({"0", "V031"}, {bad(0), Codes(bad(1)).Single()})
        ' RDGONE is mapped to DM130 but has no row in SAM_tOprtnMst. The assertion below shows
        ' that the new entry still succeeds.
        Sql("INSERT OR IGNORE INTO SAM_tMnuOprtn (MnuID, OprtnID) VALUES ('DM130','RDGONE')")
        Assert.Equal("-1", Om().FnFetchFrmDB(Req(init(1), "evOprtnTag=N", "DEP_tInstLdgrHdr.OprID=RDGONE"))(0))
    End Sub

    <Fact> Public Sub AccountEnteredGivesDetailsDuesAndPenaltyOrItsStatus()
        Dim acct As String = Opened()
        Dim x As String = Entered("DM130", acct)
        ' DepAmt shows the account's instalment of 1000.
        Assert.Equal({"Main branch", "1000", "ShowDepAmt|HideKeyFlds"}, {Value(x, "DEP_tInstLdgrHdr.DBrID"), Value(x, "TBLCONTROL.DepAmt"), Value(x, "evTaskName")})
        Assert.StartsWith("Customer L", Value(x, "DEP_tInstLdgrHdr.DAcctID"))
        ' Four instalments due by 2026-12-15, none paid; penalty 1.5% of 1000 for 3 + 2 + 1 months late.
        Assert.Contains("<OverDueAmt>4000</OverDueAmt>", Value(x, "TBLCONTROL.ActualApp"))
        Assert.Contains("<OverDueAmt>90</OverDueAmt>", Value(x, "TBLCONTROL.ActualApp"))
        ' A second account entered keeps the first one's dues.
        Assert.Contains("<AcctID>" & acct & "</AcctID>", Value(Om().FnCallFrmUIEvent(Req(x, "DEP_tInstLdgrHdr.AcctID=" & Opened()), "TXTAcctID", "TextChanged")(1), "TBLCONTROL.ActualApp"))
        ' 999 was never opened, so entering it is refused with status "0" and V830.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(x, "DEP_tInstLdgrHdr.AcctID=999"), "TXTAcctID", "TextChanged")
        Assert.Equal({"0", "V830"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub MakerPostsDirectlyToAccountVoucherAndDayBook()
        Dim acct As String = Opened()
        ' This pays the four overdue instalments and the penalty of 90 in cash: TxnAmount 4090.
        Dim r() As String = Posted("DM130", acct, Grid(acct, 4000, 90))
        ' A direct post on DM130 returns the two codes P020 and P023, in that order.
        Assert.Equal({"-1", "P020", "P023"}, {r(0), Codes(r(1))(0), Codes(r(1))(1)})
        Dim grp As String = Value(r(1), "DEP_tInstLdgrHdr.InsGrpID")
        ' Only the INST head reaches the account balance (4000). The 90 of PENAL goes to GL head
        ' GLPEN instead.
        Assert.Equal("4000", Balance("RD01", acct))
        ' The voucher number is read from the header once it carries Approve='Y'.
        Dim vch As String = Scalar("SELECT VchNo FROM DEP_tInstLdgrHdr WHERE InsGrpID=@p0 AND Approve='Y'", grp)
        ' The cash debits add up to the full TxnAmount, 4000 + 90 = 4090.
        Assert.Equal("4090", Scalar("SELECT SUM(Amount) FROM FAS_tVchDetl WHERE VchNo=@p0 AND DrCr='D' AND GLHeadID='CASH'", vch))
        Assert.Equal("90", Scalar("SELECT Amount FROM FAS_tVchDetl WHERE VchNo=@p0 AND GLHeadID='GLPEN'", vch))
        Assert.Equal("4090", Scalar("SELECT Amount FROM FAS_tDayBook WHERE VchNo=@p0", vch))
        ' One history row is written for the group.
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM DEP_tInstLdgrHdr_H WHERE InsGrpID=@p0", grp))
        ' Paid up: nothing is due and no penalty runs on.
        Assert.Contains("OverDueAmt=""0""", Value(Entered("DM130", acct), "TBLCONTROL.ActualApp"))
    End Sub

    <Fact> Public Sub TransferMovesBothAccountsAndBadRowsAreRefused()
        Dim rd As String = Opened(), sb As String = Opened("SB01")
        ' The SB account is given 5000 directly, so the transfer has funds to draw on.
        Sql("INSERT INTO DEP_tAcctBaln (BrID, PrdID, AcctID, ClrBaln) VALUES ('BR1','SB01',@p0,5000)", sb)
        Assert.Equal("-1", Posted("DM130", rd, Grid(rd, 1000, 0, "TTFR", sb))(0))
        ' The transfer of 1000 credits the RD account and takes 5000 − 1000 = 4000 from the SB
        ' account.
        Assert.Equal({"1000", "4000"}, {Balance("RD01", rd), Balance("SB01", sb)})
        ' This row combines two problems: settlement option XX is not in SAM_tSetlmntMst, and
        ' TxnAmount 900 no longer equals the heads (1000). Both refusals come back in one reply,
        ' with status "0", in the order V834 and V835.
        Dim r() As String = Posted("DM130", rd, Grid(rd, 1000, 0, "XX").Replace("TxnAmount=""1000""", "TxnAmount=""900"""))
        Assert.Equal({"0", "V834", "V835"}, {r(0), Codes(r(1))(0), Codes(r(1))(1)})
        ' A transfer from SB account 999, which does not exist, is refused with V830, the same
        ' code as entering an unknown account.
        Assert.Equal("V830", Codes(Posted("DM130", rd, Grid(rd, 1000, 0, "TTFR", "999"))(1)).Single())
    End Sub

    <Fact> Public Sub CheckerQueueModifyViewApproveAndPrint()
        Dim acct As String = Opened()
        ' On DM131 the group is queued (P006) instead of being posted.
        Dim r() As String = Posted("DM131", acct, Grid(acct, 1000, 0))
        Assert.Equal("P006", Codes(r(1))(0))
        Dim grp As String = Value(r(1), "DEP_tInstLdgrHdr.InsGrpID")
        ' Nothing reaches the account while the group waits.
        Assert.Null(Balance("RD01", acct))
        Dim m() As String = Om().FnFetchFrmDB(Keyed("M", grp))
        ' Fetched for modification, the waiting group reports the status U, the pending flag Y and
        ' its account.
        Assert.Equal({"-1", "U", "Y", acct}, {m(0), Value(m(1), "evRecAuthStatus"), Value(m(1), "evRecPending"), Value(m(1), "DEP_tInstLdgrHdr.AcctID")})
        Assert.Contains("INST=""1000""", Value(m(1), "TBLCONTROL.BOXML"))
        ' The maker's modification (tag MC) replaces the queued grid with a payment of 2000.
        Assert.Equal("P001", Codes(Om().FnSetToDB(Req(m(1), "evOprtnTag=MC", "TBLCONTROL.BOXML=" & Grid(acct, 2000, 0)), False)(1)).Single())
        ' The checker opens the queued change by its queue key, and sees the modified amount
        ' rather than the first one.
        Dim u() As String = Om().FnFetchFrmDB(Keyed("U", grp, "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(grp)))
        Assert.Contains("INST=""2000""", Value(u(1), "TBLCONTROL.BOXML"))
        ' The maker cannot approve the change they made: P014. Nothing is posted.
        Assert.Equal("P014", Codes(Om().FnSetToDB(Req(u(1), "evUsrId=MAKER", "evOprtnTag=A"), False)(1)).Single())
        ' u(1) already carries evUsrId=CHECKER, so this approval succeeds.
        Dim a() As String = Om().FnSetToDB(Req(u(1), "evOprtnTag=A"), False)
        Assert.Equal({"-1", "P003", "P042"}, {a(0), Codes(a(1))(0), Codes(a(1))(1)})
        ' The approved amount is the modified 2000, and the queue entry is gone.
        Assert.Equal({"2000", Nothing}, {Balance("RD01", acct), Queued(grp)})
        ' An approved group can no longer be modified: V038.
        Assert.Equal("V038", Codes(Om().FnFetchFrmDB(Keyed("M", grp))(1)).Single())
        Dim v() As String = Om().FnFetchFrmDB(Keyed("V", grp))
        Assert.Equal({"-1", "A"}, {v(0), Value(v(1), "evRecAuthStatus")})
        ' The appropriation the group was made against: four instalments due before it.
        Assert.Contains("OverDueAmt=""4000""", Value(v(1), "TBLCONTROL.ActualApp"))
        ' Print (tag P) returns the report URL for the group and the account.
        Dim p() As String = Om().FnSetToDB(Req(v(1), "evOprtnTag=P"), False)
        Assert.StartsWith("/Reports/DEPDISP.pdf?InsGrpID=" & grp & "&AcctID=" & acct, Value(p(1), "TBLCONTROLDEF.URL"))
        ' Viewing group 999, which does not exist, gives V002.
        Assert.Equal("V002", Codes(Om().FnFetchFrmDB(Keyed("V", "999"))(1)).Single())
    End Sub

    <Fact> Public Sub ViewOfGroupOfTwoAccountsSetsOffEachAccountsPaymentAndKeepsToItsBranch()
        Dim a1 As String = Opened(), a2 As String = Opened()
        ' Two grid rows make one group. The first grid's closing tag and the second grid's opening
        ' tag are cut, and the second row is renumbered to serial 2.
        Dim grd As String = Grid(a1, 3000, 90).Replace("</NewDataSet>", "") & Grid(a2, 1000, 0).Replace("<NewDataSet>", "").Replace("InsGrpSlNo=""1"" HdrUnqID=""1""", "InsGrpSlNo=""2"" HdrUnqID=""2""")
        Dim grp As String = Value(Posted("DM130", a1, grd)(1), "DEP_tInstLdgrHdr.InsGrpID")
        ' Another branch's group of the same number.
        Sql("INSERT INTO DEP_tInstLdgrDetl (OprBrID, BusnDt, InsGrpID, InsGrpSlNo, OprID, BrID, PrdID, AcctID, OptnTypeID, TxnAmt) VALUES ('BR2', '2026-12-15', @p0, 1, 'RDINST', 'BR1', 'RD01', '99', '2', 500)", grp)
        Dim app As String = Value(Om().FnFetchFrmDB(Keyed("V", grp))(1), "TBLCONTROL.ActualApp")
        ' The view keeps to BR1, so the BR2 row of the same group number (account 99) does not
        ' appear.
        Assert.DoesNotContain("AcctID=""99""", app)
        ' Four instalments of 1000 due before the group on each account.
        Assert.Contains("AcctID=""" & a1 & """ OptnName=""Instalment"" PrdID=""RD01"" BrID=""BR1"" OptnTypeID=""2"" OverDueAmt=""4000"" PendAmt=""1000"" OptnAmt=""3000""", app)
        Assert.Contains("AcctID=""" & a2 & """ OptnName=""Instalment"" PrdID=""RD01"" BrID=""BR1"" OptnTypeID=""2"" OverDueAmt=""4000"" PendAmt=""3000"" OptnAmt=""1000""", app)
        ' 3500 clears the 3000 due before this month and leaves 500 of this month's 1000, on the first row and on a later one.
        Dim a3 As String = Opened(), a4 As String = Opened()
        Dim g3 As String = Value(Posted("DM130", a3, Grid(a3, 3500, 90).Replace("</NewDataSet>", "") & Grid(a4, 3500, 0).Replace("<NewDataSet>", "").Replace("InsGrpSlNo=""1"" HdrUnqID=""1""", "InsGrpSlNo=""2"" HdrUnqID=""2"""))(1), "DEP_tInstLdgrHdr.InsGrpID")
        Dim app3 As String = Value(Om().FnFetchFrmDB(Keyed("V", g3))(1), "TBLCONTROL.ActualApp")
        ' Splitting on the expected attribute run and subtracting one counts its occurrences. It
        ' must appear twice, once for each row. Each row shows PendAmt 500 = 4000 − 3500.
        Assert.Equal(2, app3.Split({"PendAmt=""500"" OptnAmt=""3500"" CurrDueAmt=""1000"" CurrPendingAmt=""500"""}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact> Public Sub CheckerRejectsAndViewAndHistoryShowIt()
        ' Tags R and VR must both reject. Each pass opens a new account and queues a new group.
        For Each tag As String In {"R", "VR"}
            Dim acct As String = Opened()
            Dim grp As String = Value(Posted("DM131", acct, Grid(acct, 1000, 0))(1), "DEP_tInstLdgrHdr.InsGrpID")
            Dim u() As String = Om().FnFetchFrmDB(Keyed("U", grp, "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(grp)))
            Assert.Equal("P004", Codes(Om().FnSetToDB(Req(u(1), "evOprtnTag=" & tag), False)(1)).Single())
            ' A rejected group stays in the header with Reject='Y'. It leaves the queue and never
            ' reaches the balance.
            Assert.Equal({"Y", Nothing, Nothing}, {Scalar("SELECT Reject FROM DEP_tInstLdgrHdr WHERE InsGrpID=@p0", grp), Queued(grp), Balance("RD01", acct)})
            Assert.Equal("Y", Value(Om().FnFetchFrmDB(Keyed("V", grp))(1), "evRecRejected"))
            ' History (tag H) still shows the rejected grid.
            Assert.Contains("INST=""1000""", Value(Om().FnFetchFrmDB(Keyed("H", grp))(1), "TBLCONTROL.BOXML"))
        Next
        ' Rejecting group 999, which does not exist, gives Err006.
        Assert.Equal("Err006", Codes(Om().FnSetToDB(Keyed("R", "999"), False)(1)).Single())
    End Sub

    <Fact> Public Sub DraftIsSavedOpenedAndPosted()
        Dim acct As String = Opened()
        ' The grid is set on the entry reply without saving, so the same request can be saved as a
        ' draft.
        Dim x As String = Req(Entered("DM131", acct), "TBLCONTROL.BOXML=" & Grid(acct, 1000, 0))
        ' Tag NF saves a draft (P005). It is neither posted nor queued.
        Assert.Equal("P005", Codes(Om().FnSetToDB(Req(x, "evOprtnTag=NF"), False)(1)).Single())
        ' The newest draft key is the one just saved.
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        ' Tag GF with the draft key saves over that draft, now with 3000, and also returns P005.
        Assert.Equal("P005", Codes(Om().FnSetToDB(Req(x, "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & pk, "TBLCONTROL.BOXML=" & Grid(acct, 3000, 0)), False)(1)).Single())
        ' A draft opens by its key alone. The group number sent is 0.
        Dim g() As String = Om().FnFetchFrmDB(Keyed("G", "0", "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Equal({"-1", acct}, {g(0), Value(g(1), "DEP_tInstLdgrHdr.AcctID")})
        Assert.Contains("INST=""3000""", Value(g(1), "TBLCONTROL.BOXML"))
        ' Tag GC sends the draft on. On DM131 it is queued (P006), like a new entry.
        Dim r() As String = Om().FnSetToDB(Req(g(1), "evOprtnTag=GC"), False)
        Assert.Equal({"-1", "P006"}, {r(0), Codes(r(1))(0)})
        ' Once the draft has been sent on, its row is removed.
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
        ' Opening draft 999, which does not exist, gives V017.
        Assert.Equal("V017", Codes(Om().FnFetchFrmDB(Keyed("G", "0", "TBLCONTROLDEF.HDU_PK_ID=999"))(1)).Single())
    End Sub

    <Fact> Public Sub WaitingGroupIsDeletedPostedOneIsNot()
        Dim acct As String = Opened()
        Dim grp As String = Value(Posted("DM131", acct, Grid(acct, 1000, 0))(1), "DEP_tInstLdgrHdr.InsGrpID")
        ' A group still waiting in the queue can be deleted (P002).
        Dim r() As String = Om().FnDeleteFrmDB(Keyed("D", grp))
        Assert.Equal({"-1", "P002"}, {r(0), Codes(r(1)).Single()})
        ' Both the header row and the queue entry are removed.
        Assert.Equal({Nothing, Nothing}, {Scalar("SELECT InsGrpID FROM DEP_tInstLdgrHdr WHERE InsGrpID=@p0 AND BrID='BR1' AND AcctID=@p1", grp, acct), Queued(grp)})
        Dim done As String = Value(Posted("DM130", acct, Grid(acct, 1000, 0))(1), "DEP_tInstLdgrHdr.InsGrpID")
        ' A group posted directly cannot be deleted: V838.
        Assert.Equal("V838", Codes(Om().FnDeleteFrmDB(Keyed("D", done))(1)).Single())
        ' Deleting group 999, which does not exist, gives V017, the same code as a missing draft.
        Assert.Equal("V017", Codes(Om().FnDeleteFrmDB(Keyed("D", "999"))(1)).Single())
    End Sub

    <Fact> Public Sub BankCashReceiptPrintsChallanAndListsGiveOperations()
        Dim acct As String = Opened()
        ' BCSH is a CASH settlement, and its receipt comes back with a challan report URL.
        Dim r() As String = Posted("DM130", acct, Grid(acct, 1000, 0, "BCSH"))
        Assert.StartsWith("/Reports/CHP_DEP.pdf?InsGrpID=" & Value(r(1), "DEP_tInstLdgrHdr.InsGrpID") & "&Challan=", Value(r(1), "TBLCONTROLDEF.URL"))
        ' Blank carries menu DM130, where RDCLS is mapped, so the operation list includes it.
        Assert.Contains("<OprtnID>RDCLS</OprtnID>", Om().FnRtnListItem("BSOPR", Blank))
        ' On DM131 only RDINST is mapped, so RDCLS is left out.
        Assert.DoesNotContain("RDCLS", Om().FnRtnListItem("BSOPR", Req(Blank, "evMnuId=DM131")))
    End Sub

    <Fact> Public Sub ClosureStopsLaterPostingsAndFrozenAccountIsNotClosed()
        Dim acct As String = Opened()
        ' The four instalments due are paid, leaving a balance of 4000 to close.
        Posted("DM130", acct, Grid(acct, 4000, 0))
        Sql("UPDATE DEP_tDepAcctMst SET Freezed='Y' WHERE PrdID='RD01' AND AcctID=@p0", acct)
        ' The closure request is built straight from Blank with the branch, product and account
        ' set, without a new-entry fetch. A frozen account is refused with V836.
        Assert.Equal("V836", Codes(Om().FnCallFrmUIEvent(Req(Blank, "DEP_tInstLdgrHdr.OprID=RDCLS", "DEP_tInstLdgrHdr.BrID=BR1", "DEP_tInstLdgrHdr.PrdID=RD01", "DEP_tInstLdgrHdr.AcctID=" & acct), "TXTAcctID", "TextChanged")(1)).Single())
        Sql("UPDATE DEP_tDepAcctMst SET Freezed='N' WHERE PrdID='RD01' AND AcctID=@p0", acct)
        Dim x As String = Entered("DM130", acct, "RDCLS")
        ' The closure grid pays the PRIN head instead of INST. Its TxnAmount is set to the 4000
        ' balance, and every RDINST in the row, including OprID, becomes RDCLS.
        Dim grd As String = Grid(acct, 0, 0).Replace("INST=""0""", "PRIN=""4000""").Replace("TxnAmount=""0""", "TxnAmount=""4000""").Replace("RDINST", "RDCLS")
        Assert.Equal("-1", Om().FnSetToDB(Req(x, "evOprtnTag=NC", "TBLCONTROL.BOXML=" & grd), False)(0))
        ' The preclosure takes the balance down to 0.
        Assert.Equal("0", Balance("RD01", acct))
        ' Blank's operation is RDINST. Entering the closed account for it is refused with V832.
        Assert.Equal("V832", Codes(Om().FnCallFrmUIEvent(Req(Blank, "DEP_tInstLdgrHdr.BrID=BR1", "DEP_tInstLdgrHdr.PrdID=RD01", "DEP_tInstLdgrHdr.AcctID=" & acct), "TXTAcctID", "TextChanged")(1)).Single())
    End Sub
End Class
