Imports System.Xml.Linq
Imports OM_DEPOSITS.OM_Deposits
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>The jobs of the post-dated cheque screen, each through OM_PDC_IssueScreen as the page calls it.</summary>
Public Class PDC_IssueScreenTests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu PDC01 saves directly, PDC02 through a checker. The lots are for one RD account of BR1 opened through OM_DepAcctCreation.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRPDC</evScrId><evUsrId>MAKER</evUsrId><evMnuId>PDC01</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evLogTime>10:00:00</evLogTime>" &
        "<evBusnsDt>2026-12-15</evBusnsDt><evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId><evPrdID>RD01</evPrdID></EVENTVAR>" &
        "<SAM_tPDC><BrID/><PrdID/><AcctID/><PDCReceiptRefNo/><PDCReceiptDt/><FromChequeNo/><ToChequeNo/><ChequeDt/><Amount/><TotalChequeAmount/><BankName/><DraweeBranch/><ChequeStatus/></SAM_tPDC>" &
        "<SAM_tMICRTEST><MICRNO/><MICR_TYPE/></SAM_tMICRTEST><TBLCONTROL><Multi_Bank>N</Multi_Bank><Details_GrdXml/><BankDetails_GrdXml/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/><DynTlBrChange/></TBLCONTROLDEF>" &
        "<TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"
    ' The account screen's request (tests/DepAcctCreationTests.vb) on the RD menu.
    Private Shared ReadOnly AcctBlank As String = Req(DepAcctCreationTests.Blank, "evScrId=SCRRD", "evMnuId=DEPRD", "DEP_tDepAcctMst.PrdID=RD01")
    Private Shared Acct As String

    Public Sub New()
        ' Acct is Shared, so it outlives each test instance and this guard lets the seeding and
        ' the account creation below run only once for the class. That is also why the
        ' SAM_tAddDetl insert can do without OR IGNORE.
        If Acct IsNot Nothing Then Return
        ' The seed rows supply what the account and cheque screens read: the RD01 product with its
        ' parameters, an interest slab of 6 to 60 months at 6, branch BR1 and customer C300 with
        ' an address. They also add the three menus (PDC02 alone needs approval) and two MICR
        ' codes with their bank and branch.
        For Each s As String In {"INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, PrdGrpID, CyID, Approve) VALUES ('RD01','Recurring','RD','INR','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdParams (PrdID, IsMaturityReq, PerdAllowOverride, Approve) VALUES ('RD01','Y','Y','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIntParam (PrdID, IntRateType, IntCalcType, IntCmpFreq, IntRepayFreq, IRTAllowOverride) VALUES ('RD01','FIX','CMP','QLY','ONE','True')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, IsRevActLvl, Approve) VALUES ('RD01','INR','CRDT','2026-01-01','3','N','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRDetl (PK_ID, IRID, DurFromMns, DurFromDays, DurToMns, DurToDays, IntRate) VALUES (4,'3',6,0,60,0,6)",
                                 "INSERT OR IGNORE INTO ADM_tBranchMst VALUES ('BR1','Main branch')",
                                 "INSERT OR IGNORE INTO CUS_tCusMst VALUES ('BR1','C300','Asha Rao','1980-04-02','PAN300')",
                                 "INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) VALUES ('Cus', 'C300', '', 'RES', '12 Lake Road', 'Y')",
                                 "INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq, PrdID, ScrID) VALUES ('DEPRD','N','RD01','SCRRD'), ('PDC01','N','',''), ('PDC02','Y','','')",
                                 "INSERT OR IGNORE INTO SAM_tMICRTEST VALUES ('411002003','State Bank','Pune Camp'), ('411229004','City Bank','Shivaji Nagar')"}
            ' OR IGNORE keeps most of these inserts from failing when rows from an earlier run of
            ' the constructor are present.
            Sql(s)
        Next
        ' Element (1) of each result is the screen XML, and the next call takes it as its input.
        ' Element (0) is the status, which the tests compare with "-1" for success.
        Dim x As String = New OM_DepAcctCreation().FnInitPage(AcctBlank)(1)
        ' The new account is fetched with a 12-month period and an instalment of 1000. These fall
        ' inside the seeded 6 to 60 month slab.
        x = New OM_DepAcctCreation().FnFetchFrmDB(Req(x, "evOprtnTag=N", "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.InstallAmt=1000"))(1)
        ' The customer TextChanged event runs before the save, as the page would run it, so the
        ' customer's details are in the XML the save receives.
        x = New OM_DepAcctCreation().FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.CusID=C300", "DEP_tDepAcctMst.AccType=SLF"), "TXTCusID", "TextChanged")(1)
        ' The NC save's returned XML carries the AcctID that the database gave the account. Every
        ' lot below is issued against it.
        Acct = Value(New OM_DepAcctCreation().FnSetToDB(Req(x, "evOprtnTag=NC"), False)(1), "DEP_tDepAcctMst.AcctID")
    End Sub

    ''' <summary>
    ''' A new screen object is made for each call. Nothing a test asserts can therefore depend on
    ''' state left in an object by an earlier call, except where a test keeps one on purpose.
    ''' </summary>
    Private Shared Function Om() As OM_PDC_IssueScreen
        Return New OM_PDC_IssueScreen()
    End Function

    ''' <summary>The schedule of a new lot on the menu (N): cheques 000101..000106 of 1000 each from 2027-01-10 on State Bank.</summary>
    Private Shared Function Generated(ByVal menu As String, ByVal ParamArray sets() As String) As String()
        ' The page is first initialised for the menu, which fills branch, product and receipt
        ' date, and the N fetch then works on that result.
        Dim init As String = Om().FnInitPage(Req(Blank, "evMnuId=" & menu))(1)
        ' The extra settings come after the defaults. The tests rely on them taking precedence: an
        ' AcctID of 999 here yields V601.
        Return Om().FnFetchFrmDB(Req(init, {"evOprtnTag=N", "SAM_tPDC.AcctID=" & Acct, "SAM_tMICRTEST.MICRNO=411002003", "SAM_tPDC.FromChequeNo=000101", "SAM_tPDC.ToChequeNo=000106",
                                            "SAM_tPDC.ChequeDt=2027-01-10", "SAM_tPDC.Amount=1000"}.Concat(sets).ToArray()))
    End Function

    ''' <summary>A new lot saved (NC) on the menu; its PDCReceiptRefNo.</summary>
    Private Shared Function Saved(ByVal menu As String, ByVal ParamArray sets() As String) As String
        ' The number saved is the one offered at generation. The save keeps it as long as no other
        ' lot has taken that number in the meantime.
        Dim n As String = Generated(menu, sets)(1)
        ' The helper asserts that the save succeeded, so every caller gets back a lot that is
        ' actually stored.
        Assert.Equal("-1", Om().FnSetToDB(Req(n, "evOprtnTag=NC"), False)(0))
        Return Value(n, "SAM_tPDC.PDCReceiptRefNo")
    End Function

    Private Shared Function Keyed(ByVal oprtn As String, ByVal ref As String, ByVal ParamArray sets() As String) As String
        ' These requests identify an existing lot by branch, product, account and receipt number.
        ' They serve view, modify, history, reject and delete.
        Return Req(Blank, {"evOprtnTag=" & oprtn, "SAM_tPDC.BrID=BR1", "SAM_tPDC.PrdID=RD01", "SAM_tPDC.AcctID=" & Acct, "SAM_tPDC.PDCReceiptRefNo=" & ref}.Concat(sets).ToArray())
    End Function

    Private Shared Function Lot(ByVal col As String, ByVal ref As String) As String
        ' Scalar gives Nothing when no row matches, so Assert.Null on this helper means the lot is
        ' absent.
        Return Scalar("SELECT " & col & " FROM SAM_tPDC WHERE PDCReceiptRefNo=@p0", ref)
    End Function

    Private Shared Function Queued(ByVal ref As String) As String
        ' Pending lots are queued under the key account|receipt number. A Nothing result means
        ' nothing is waiting for the checker.
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", Acct & "|" & ref)
    End Function

    <Fact> Public Sub InitPageGivesBranchProductReceiptDateAndPendingStatus()
        Dim r() As String = Om().FnInitPage(Blank)
        ' Initialising the page fills the event's branch and product, takes the receipt date from
        ' the business date, sets the status to PENDING and sets the MICR type to PDC.
        Assert.Equal({"-1", "BR1", "RD01", "2026-12-15", "PENDING", "PDC"}, {r(0), Value(r(1), "SAM_tPDC.BrID"), Value(r(1), "SAM_tPDC.PrdID"), Value(r(1), "SAM_tPDC.PDCReceiptDt"),
                                                                          Value(r(1), "SAM_tPDC.ChequeStatus"), Value(r(1), "SAM_tMICRTEST.MICR_TYPE")})
    End Sub

    <Fact> Public Sub NewLotGetsNextNumberAndMonthlyChequesOrIsRefused()
        Dim r() As String = Generated("PDC01")
        Assert.Equal("-1", r(0))
        ' The receipt number is the stored last PDCIssue value for BR1 plus one. When there is no
        ' sequence row, the expected value is 0 + 1 = 1.
        Assert.Equal(CStr(CInt(If(Scalar("SELECT LastVal FROM ADM_tSeqNos WHERE Purpose='PDCIssue' AND BrID='BR1'"), "0")) + 1), Value(r(1), "SAM_tPDC.PDCReceiptRefNo"))
        Dim grid As String = Value(r(1), "TBLCONTROL.Details_GrdXml")
        ' Cheques 000101 to 000106 make six grid rows, one per cheque number.
        Assert.Equal(6, XElement.Parse(grid).Elements("ITEMDET").Count())
        ' The dates step one month per cheque, so the sixth cheque falls five months after the
        ' first, still with the amount 1000 and the lot's MICR code.
        Assert.Contains("ChequeNo=""000106"" ChequeDt=""2027-06-10"" Amount=""1000"" MICRNO=""411002003""", grid)
        Dim banks As String = "<NewDataSet><ITEMDET MICRNO=""411229004"" BankName=""City Bank"" DraweeBranch=""Camp"" FromChequeNo=""90"" ToChequeNo=""91"" ChequeDt=""2027-01-31"" Amount=""500""/></NewDataSet>"
        grid = Value(Generated("PDC01", "TBLCONTROL.Multi_Bank=Y", "TBLCONTROL.BankDetails_GrdXml=" & banks)(1), "TBLCONTROL.Details_GrdXml")
        ' With Multi_Bank set to Y, the lots come from the bank grid rather than the header
        ' fields. A lot starting on the 31st puts its second cheque on the last day of the next
        ' month, the 28th.
        Assert.Contains("ChequeNo=""91"" ChequeDt=""2027-02-28"" Amount=""500"" MICRNO=""411229004""", grid)
        r = Generated("PDC01", "SAM_tPDC.AcctID=999")
        ' An unknown account gives status "0" with the single message V601.
        Assert.Equal({"0", "V601"}, {r(0), Codes(r(1)).Single()})
        r = Generated("PDC01", "SAM_tPDC.ToChequeNo=000100")
        ' A To number below the From number gives status "1" and V017, which is a different status
        ' from the refused account.
        Assert.Equal({"1", "V017"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub MakerSavesLotAtOnceUnlessAChequeIsBeyondSixMonths()
        ' Both lots are generated before either is saved, so the twin on PDC02 is offered the same
        ' receipt number as n.
        Dim n As String = Generated("PDC01")(1)
        Dim ref As String = Value(n, "SAM_tPDC.PDCReceiptRefNo")
        Dim twin As String = Generated("PDC02")(1)
        ' Moving only the last cheque to one day beyond six months after the receipt date is
        ' enough to refuse the whole lot with V007.
        Dim far() As String = Om().FnSetToDB(Req(n, "evOprtnTag=NC", "TBLCONTROL.Details_GrdXml=" & Value(n, "TBLCONTROL.Details_GrdXml").Replace("2027-06-10", "2027-06-16")), False)
        Assert.Equal({"0", "V007"}, {far(0), Codes(far(1)).Single()})
        ' The refused save leaves no header row behind.
        Assert.Null(Lot("Approve", ref))
        ' The same lot, unchanged, saves on PDC01 straight away with P006.
        Dim r() As String = Om().FnSetToDB(Req(n, "evOprtnTag=NC"), False)
        Assert.Equal({"-1", "P006"}, {r(0), Codes(r(1)).Single()})
        ' The total is 6 cheques × 1000 = 6000, and one detail row is stored per cheque.
        Assert.Equal({"Y", "6000", "6"}, {Lot("Approve", ref), Lot("TotalChequeAmount", ref), Scalar("SELECT COUNT(*) FROM SAM_tPDCDetl WHERE PDCReceiptRefNo=@p0", ref)})
        ' PDC01 needs no approval, so nothing is queued.
        Assert.Null(Queued(ref))
        ' The twin was offered the same number, taken meanwhile: it is stored, queued and approved under the next one.
        r = Om().FnSetToDB(Req(twin, "evOprtnTag=NC"), False)
        ' The new number is read from the save's response, because the number the twin carried is
        ' already taken.
        Dim ref2 As String = Value(r(1), "SAM_tPDC.PDCReceiptRefNo")
        Assert.Equal({"-1", CStr(CInt(ref) + 1), "6000"}, {r(0), ref2, Lot("TotalChequeAmount", ref2)})
        ' The checker reaches the queued lot through its queue row's HDU_PK_ID, fetched with
        ' operation U.
        Dim u As String = Om().FnFetchFrmDB(Keyed("U", ref2, "evMnuId=PDC02", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(ref2)))(1)
        ' Approval goes through FnSetToDB with operation A, made by a user other than the maker.
        Assert.Equal("-1", Om().FnSetToDB(Req(u, "evOprtnTag=A", "evUsrId=CHECKER"), False)(0))
        Assert.Equal("Y", Lot("Approve", ref2))
    End Sub

    <Fact> Public Sub LotOnCheckerMenuWaitsUntilAnotherUserApprovesIt()
        ' On PDC02 the lot is stored unapproved and flagged SendToEdit until a checker acts on it.
        Dim ref As String = Saved("PDC02")
        Assert.Equal({"N", "Y"}, {Lot("Approve", ref), Lot("SendToEdit", ref)})
        ' The receipt number is left empty, and the fetch still finds the lot from the queue key
        ' alone.
        Dim u() As String = Om().FnFetchFrmDB(Keyed("U", "", "evMnuId=PDC02", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(ref)))
        Assert.Equal({"-1", ref}, {u(0), Value(u(1), "SAM_tPDC.PDCReceiptRefNo")})
        ' The maker who saved the lot cannot approve it, and gets E001.
        Dim own() As String = Om().FnSetToDB(Req(u(1), "evOprtnTag=A", "evUsrId=MAKER"), False)
        Assert.Equal({"0", "E001"}, {own(0), Codes(own(1)).Single()})
        ' Also on the screen object that has just loaded the lot (M): the refusal is not taken for an approval.
        Dim o As OM_PDC_IssueScreen = Om()
        ' This fetch with M and the refused approval that follows run on the same object, so
        ' anything the object keeps from the fetch cannot turn the refusal into an approval.
        o.FnFetchFrmDB(Keyed("M", ref, "evMnuId=PDC02"))
        own = o.FnSetToDB(Req(u(1), "evOprtnTag=A", "evUsrId=MAKER"), False)
        Assert.Equal({"0", "E001"}, {own(0), Codes(own(1)).Single()})
        Dim a() As String = Om().FnSetToDB(Req(u(1), "evOprtnTag=A", "evUsrId=CHECKER"), False)
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Single()})
        ' Approval clears SendToEdit and records the approving user.
        Assert.Equal({"Y", "N", "CHECKER"}, {Lot("Approve", ref), Lot("SendToEdit", ref), Lot("LstApprvdBy", ref)})
        Assert.Null(Queued(ref))
    End Sub

    <Fact> Public Sub ModifyAndViewLoadTheLotsBanksAndCheques()
        Dim ref As String = Saved("PDC01")
        For Each op As String In {"M", "V"}
            Dim r() As String = Om().FnFetchFrmDB(Keyed(op, ref))
            Assert.Equal("-1", r(0))
            ' The bank grid gives one row per lot with its From, To, date, amount and a cheque
            ' count of 000106 − 000101 + 1 = 6.
            Assert.Contains("FromChequeNo=""000101"" ToChequeNo=""000106"" ChequeDt=""2027-01-10"" Amount=""1000"" NoOfCheques=""6""", Value(r(1), "TBLCONTROL.BankDetails_GrdXml"))
            Assert.Contains("ChequeNo=""000106""", Value(r(1), "TBLCONTROL.Details_GrdXml"))
        Next
        ' A receipt number that was never stored gives V017.
        Assert.Equal("V017", Codes(Om().FnFetchFrmDB(Keyed("V", "999"))(1)).Single())
        ' A lot still waiting on the checker menu cannot be viewed, and gives P019.
        Assert.Equal("P019", Codes(Om().FnFetchFrmDB(Keyed("V", Saved("PDC02")))(1)).Single())
    End Sub

    <Fact> Public Sub ModificationWaitsForCheckerAndHistoryListLeadsToTheOldCheques()
        ' Angle brackets in the drawee branch check that the value survives being carried inside
        ' the screen XML and stored in the detail rows.
        Dim ref As String = Saved("PDC01", "SAM_tPDC.DraweeBranch=Pune <Camp>")
        Dim m As String = Om().FnFetchFrmDB(Keyed("M", ref))(1)
        Dim r() As String = Om().FnSetToDB(Req(m, "evOprtnTag=MC", "TBLCONTROL.Details_GrdXml=" & Value(m, "TBLCONTROL.Details_GrdXml").Replace("Amount=""1000""", "Amount=""1200""")), False)
        Assert.Equal({"-1", "P001"}, {r(0), Codes(r(1)).Single()})
        ' The modification on PDC01 is queued with P001. Until it is approved, the stored lot
        ' keeps its total and SendToEdit stays Y.
        Assert.Equal({"Y", "6000"}, {Lot("SendToEdit", ref), Lot("TotalChequeAmount", ref)})
        Dim u As String = Om().FnFetchFrmDB(Keyed("U", ref, "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(ref)))(1)
        Assert.Equal("-1", Om().FnSetToDB(Req(u, "evOprtnTag=A", "evUsrId=CHECKER"), False)(0))
        ' After approval the total becomes 6 × 1200 = 7200. The detail rows hold both the new
        ' amount and the bracketed branch unchanged.
        Assert.Equal({"N", "7200", "1200", "Pune <Camp>"}, {Lot("SendToEdit", ref), Lot("TotalChequeAmount", ref), Scalar("SELECT MAX(Amount) FROM SAM_tPDCDetl WHERE PDCReceiptRefNo=@p0", ref),
                                                    Scalar("SELECT MAX(DraweeBranch) FROM SAM_tPDCDetl WHERE PDCReceiptRefNo=@p0", ref)})
        ' The PDCHist list has one entry per history snapshot, and its HDU_PK_ID is the key that
        ' operation H needs.
        Dim pk As String = XElement.Parse(Om().FnRtnListItem("PDCHist", Blank)).Elements("PDCHist").Single(Function(e) e.Element("PDCReceiptRefNo").Value = ref).Element("HDU_PK_ID").Value
        Dim h() As String = Om().FnFetchFrmDB(Keyed("H", ref, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        ' The history snapshot shows the lot as it was before the change: 6 × 1000 = 6000.
        Assert.Equal({"-1", "6000"}, {h(0), Value(h(1), "SAM_tPDC.TotalChequeAmount")})
        Assert.Contains("ChequeNo=""000106"" ChequeDt=""2027-06-10"" Amount=""1000""", Value(h(1), "TBLCONTROL.Details_GrdXml"))
        ' A history key that does not exist gives P019.
        Assert.Equal("P019", Codes(Om().FnFetchFrmDB(Keyed("H", ref, "TBLCONTROLDEF.HDU_PK_ID=999"))(1)).Single())
    End Sub

    <Fact> Public Sub ModifyOnCheckerMenuShowsThePendingChangeOrP009FromAnotherBranch()
        Dim ref As String = Saved("PDC01")
        Dim m As String = Om().FnFetchFrmDB(Keyed("M", ref, "evMnuId=PDC02"))(1)
        ' The modification saved on the checker menu is queued, not applied.
        Om().FnSetToDB(Req(m, "evOprtnTag=MC", "TBLCONTROL.Details_GrdXml=" & Value(m, "TBLCONTROL.Details_GrdXml").Replace("Amount=""1000""", "Amount=""1750""")), False)
        Dim r() As String = Om().FnFetchFrmDB(Keyed("M", ref, "evMnuId=PDC02"))
        Assert.Contains("Amount=""1750""", Value(r(1), "TBLCONTROL.Details_GrdXml"))
        ' Reloading for modify shows the queued amount 1750 rather than the stored 1000, with
        ' evRecPending set to Y.
        Assert.Equal({"-1", "Y"}, {r(0), Value(r(1), "evRecPending")})
        r = Om().FnFetchFrmDB(Keyed("M", ref, "evMnuId=PDC02", "evBrId=BR2"))
        ' The same lot opened from branch BR2 gives status "6" and P009.
        Assert.Equal({"6", "P009"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub NewLotRefusesAnAccountOfAnotherProductOrBranch()
        ' The account must belong to both the lot's product and its branch, or the lot is refused
        ' with V601.
        For Each s As String In {"SAM_tPDC.PrdID=FD01", "SAM_tPDC.BrID=BR2"}
            Dim r() As String = Generated("PDC01", s)
            Assert.Equal({"0", "V601"}, {r(0), Codes(r(1)).Single()})
        Next
    End Sub

    <Fact> Public Sub CheckerRejectsNewLotWhichCanThenNotBeModified()
        Dim ref As String = Saved("PDC02", "SAM_tPDC.DraweeBranch=Pune <Camp>")
        ' Operation R with the checker user rejects the queued new lot.
        Dim r() As String = Om().FnSetToDB(Keyed("R", ref, "evMnuId=PDC02", "evUsrId=CHECKER", "SAM_tPDC.DraweeBranch=Pune <Camp>"), False)
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Single()})
        ' A rejected lot stays stored, marked as rejected, unapproved and no longer pending.
        Assert.Equal({"N", "Y", "N"}, {Lot("Approve", ref), Lot("Reject", ref), Lot("SendToEdit", ref)})
        Assert.Null(Queued(ref))
        r = Om().FnFetchFrmDB(Keyed("M", ref, "evMnuId=PDC02"))
        ' A rejected lot can no longer be opened for modify, and gives V038.
        Assert.Equal({"0", "V038"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub DraftOpensAndIsSavedAsNewLot()
        Dim draft As XElement = XElement.Parse(Req(Om().FnInitPage(Blank)(1), "SAM_tPDC.AcctID=" & Acct, "SAM_tMICRTEST.MICRNO=411229004", "SAM_tPDC.FromChequeNo=7", "SAM_tPDC.ToChequeNo=9",
                                                   "SAM_tPDC.ChequeDt=2027-02-01", "SAM_tPDC.Amount=800"))
        ' The event block is removed before the draft is stored, so the draft holds only the
        ' screen's tables.
        draft.Element("EVENTVAR").Remove()
        ' The draft's key is branch|product|account, and operation G finds the draft by its
        ' HDU_PK_ID.
        Sql("INSERT INTO FRW_tDraft (MnuID, ScrMnVal, OprBrID, ScrXML, CrtdBy) VALUES ('PDC01', 'BR1|RD01|' || @p0, 'BR1', @p1, 'MAKER')", Acct, draft.ToString())
        Dim g() As String = Om().FnFetchFrmDB(Keyed("G", "", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")))
        Assert.Equal({"-1", "7", "800"}, {g(0), Value(g(1), "SAM_tPDC.FromChequeNo"), Value(g(1), "SAM_tPDC.Amount")})
        ' An N fetch on the opened draft generates the schedule and the receipt number from the
        ' draft's fields.
        Dim n As String = Om().FnFetchFrmDB(Req(g(1), "evOprtnTag=N"))(1)
        Assert.Equal("-1", Om().FnSetToDB(Req(n, "evOprtnTag=GC"), False)(0))
        ' Cheques 7 to 9 make three cheques, and 3 × 800 = 2400.
        Assert.Equal("2400", Lot("TotalChequeAmount", Value(n, "SAM_tPDC.PDCReceiptRefNo")))
    End Sub

    <Fact> Public Sub DeleteRemovesTheAccountsLotsNotYetPresented()
        Dim ref As String = Saved("PDC01")
        ' The delete answers P004 and removes the lot header.
        Dim r() As String = Om().FnDeleteFrmDB(Keyed("D", ref))
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Single()})
        Assert.Null(Lot("AcctID", ref))
        ' No detail rows remain for the account.
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SAM_tPDCDetl WHERE AcctID=@p0", Acct))
        ' Deleting a receipt number that is already gone gives status "0".
        Assert.Equal("0", Om().FnDeleteFrmDB(Keyed("D", ref))(0))
        ' While another user's save holds the database, the delete fails with its error (after the wait), not with Nothing.
        ref = Saved("PDC01")
        ' A second connection of its own writes inside an open transaction, and so holds the
        ' database while the delete runs.
        Dim other As New TTDataAccess.FRW.TTDataAccess.DAComCon
        other.FuncCreateConnection("OTHERSAVE", New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        other.FuncBeginTransaction("OTHERSAVE", TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
        other.FnExecNonQuery("OTHERSAVE", "UPDATE ADM_tBranchMst SET BrName=BrName")
        Try
            ' The delete must raise its error rather than return a result.
            Assert.ThrowsAny(Of Exception)(Function() Om().FnDeleteFrmDB(Keyed("D", ref)))
        Finally
            ' Closing the other connection in Finally releases the hold even when the assertion
            ' fails, so later tests are not blocked.
            other.FuncCloseConnection("OTHERSAVE")
        End Try
        ' The failed delete left the lot in place.
        Assert.Equal(ref, Lot("PDCReceiptRefNo", ref))
    End Sub

    <Fact> Public Sub MicrCodeFillsBankAndBranch()
        ' The MICR TextChanged event fills the bank name and drawee branch from SAM_tMICRTEST.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(Blank, "SAM_tMICRTEST.MICRNO=411229004"), "TXTMICRNO", "TextChanged")
        Assert.Equal({"-1", "City Bank", "Shivaji Nagar"}, {r(0), Value(r(1), "SAM_tPDC.BankName"), Value(r(1), "SAM_tPDC.DraweeBranch")})
    End Sub
End Class
