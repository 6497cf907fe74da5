Imports System.Xml.Linq
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>The jobs of the deposit account screen, each through OM_DepAcctCreation as the page calls it.</summary>
Public Class DepAcctCreationTests
    Implements IClassFixture(Of FreshDatabase)

    ' Products SB01, FD01 (compounded quarterly, paid at maturity) and RD01; menus DEPSB, DEPFD and
    ' DEPRD save directly, DEPFDA (FD01 too) through a checker. Branch BR1; customer C200, and one made by Customer() for each account.
    Friend Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRFD</evScrId><evUsrId>MAKER</evUsrId><evMnuId>DEPFD</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evBusnsDt>2026-12-15</evBusnsDt>" &
        "<evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId><evBrCyId>INR</evBrCyId></EVENTVAR>" &
        "<DEP_tDepAcctMst><BrID>BR1</BrID><PrdID>FD01</PrdID><AcctID/><DBrID/><DAcctID/><AcctBrID/><DAcctBrID/><AcctCyID/><CusID/><AccType/><ApplntLName/><AltID/><DepDt/><DepEffDt/><PerdMnth/><PerdDays/><DepAmt/><InstallAmt/><MatAmt/><MatDt/>" &
        "<IntDev/><IntDevPerc/><PrdSplRateID/><AutoRenwl>N</AutoRenwl><onMaturity/><AcctLvlAddr>N</AcctLvlAddr><PayModeID/><SplAcctType/><NoofAllowPersn/><DDCNo/><AreaCd/><SettlemntPur/><DeliveryMode/><Remarks/><CBOINTTYPE/></DEP_tDepAcctMst>" &
        "<CUS_tCusMst><MemLName/><DOB_CUS_tCusMst/><PANNo/></CUS_tCusMst>" &
        "<TBLCONTROL><param/><IfExists>N</IfExists><HDNAddr/><ApplnAddr/><NomAddrs/><NominDtls_GrdXml/><NominDtls_TotXml/><NominDtls_DelRows/><NominDtls_GridRecCnt/><ROI/><BusnsDate/><OprtnBranch/><MatReq/><IsDDCNo/><HdnSettlemt/><MnuID/><ScrMVal/></TBLCONTROL>" &
        "<DEP_tAcctGuardLnk><GuardBrID/><GuardID_DEP_tAcctGuardLnk/><GuardnReln/></DEP_tAcctGuardLnk>" &
        "<DEP_tApplntNomneeDetl><Nomin_BrID/><NominID/><IsMinor>N</IsMinor><Title_DEP_tApplntNomneeDetl/><Initial_DEP_tApplntNomneeDetl/><ApplnLName/><DOB_DEP_tApplntNomneeDetl/></DEP_tApplntNomneeDetl>" &
        "<DEP_tAcctNominLnk><NominID/><NominReln/></DEP_tAcctNominLnk><DEP_tNominGuardnLnk><GuardBr_ID/><GuardID_DEP_tNominGuardnLnk/><RelnID/></DEP_tNominGuardnLnk><Dep_tAcctCharges><ChargeID/></Dep_tAcctCharges>" &
        "<TBLCONTROLDEF><HDU_PK_ID/><DynTlBrChange/><DisableAll/><URL/></TBLCONTROLDEF><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"
    ''' <summary>
    ''' One adult nominee row with an empty NominID; the save fills it in, and the reply reports the
    ''' new ID. The nominee's address is itself a NewDataSet, so it sits escaped inside the NomAddr
    ''' attribute.
    ''' </summary>
    Private Const NomGrid As String = "<NewDataSet><ITEMDET Nomin_BrID=""BR1"" NominID="""" IsMinor=""N"" Title_DEP_tApplntNomneeDetl=""MR"" Initial_DEP_tApplntNomneeDetl=""K"" ApplnLName=""Kiran Rao"" NominReln=""SON"" IfExists=""N"" GrdRecStatus=""NI"" " &
        "NomAddr=""&lt;NewDataSet&gt;&lt;ITEMDET AddTypeID='RES' Addr1='7 River Lane' City='Pune' STATUS='I' /&gt;&lt;/NewDataSet&gt;"" /></NewDataSet>"

    ''' <summary>
    ''' This runs before every test against the shared database, so each insert either ignores
    ''' existing keys or checks for the row first.
    ''' </summary>
    Public Sub New()
        ' Rate slabs: SB01 has a flat 3.5. FD01 has 6.5 for 0 to 99999 over 0 months 7 days to 12
        ' months, and 7.25 for 12 months 1 day to 60 months. RD01 has 6 for 6 to 60 months. STAFF
        ' adds 0.5 on FD01. Only DEPFDA requires approval. The C200 address uses NOT EXISTS
        ' because that insert has no OR IGNORE.
        For Each s As String In {"INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, PrdGrpID, CyID, Approve) VALUES ('SB01','Savings','SB','INR','Y'), ('FD01','Fixed','FD','INR','Y'), ('RD01','Recurring','RD','INR','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdParams (PrdID, IsMaturityReq, PerdAllowOverride, Approve) VALUES ('SB01','N','Y','Y'), ('FD01','Y','Y','Y'), ('RD01','Y','Y','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIntParam (PrdID, IntRateType, IntCalcType, IntCmpFreq, IntRepayFreq, IRTAllowOverride) VALUES ('SB01','FIX','SMP','','MLY','True'), ('FD01','FIX','CMP','QLY','ONE','True'), ('RD01','FIX','CMP','QLY','ONE','True')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, IsRevActLvl, Approve) VALUES ('SB01','INR','CRDT','2026-01-01','1','N','Y'), ('FD01','INR','CRDT','2026-01-01','2','Y','Y'), ('RD01','INR','CRDT','2026-01-01','3','N','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRDetl (PK_ID, IRID, AmtFrom, AmtTo, DurFromMns, DurFromDays, DurToMns, DurToDays, IntRate) VALUES (1,'1',NULL,NULL,NULL,NULL,NULL,NULL,3.5), " &
                                 "(2,'2',0,99999,0,7,12,0,6.5), (3,'2',NULL,NULL,12,1,60,0,7.25), (4,'3',NULL,NULL,6,0,60,0,6)",
                                 "INSERT OR IGNORE INTO SAM_tPrdSPLRates (PrdID, SplRateID, EffDate, SplRate, Approve) VALUES ('FD01','STAFF','2026-01-01',0.5,'Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdChrgHdr (PrdID, CyID, ChrgID, PrdChrgID, Approve) VALUES ('FD01','INR','FOLIO','1','Y')",
                                 "INSERT OR IGNORE INTO ADM_tBranchMst VALUES ('BR1','Main branch')",
                                 "INSERT OR IGNORE INTO CUS_tCusMst VALUES ('BR1','C200','Ravi Rao','1975-01-20','PAN200')",
                                 "INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) SELECT 'Cus', 'C200', '', 'RES', '200 Lake Road', 'Y' WHERE NOT EXISTS (SELECT 1 FROM SAM_tAddDetl WHERE ID='C200')",
                                 "INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq, PrdID, ScrID) VALUES ('DEPSB','N','SB01','SCRSB'), ('DEPFD','N','FD01','SCRFD'), ('DEPRD','N','RD01','SCRRD'), ('DEPFDA','Y','FD01','SCRFD')"}
            Sql(s)
        Next
    End Sub

    ''' <summary>
    ''' Each call gets a new object, so anything one step needs from an earlier step travels in the
    ''' XML reply or the database.
    ''' </summary>
    Private Shared Function Om() As OM_DepAcctCreation
        Return New OM_DepAcctCreation()
    End Function

    ''' <summary>A new account of the menu's product as the maker fills it: screen opened, number given, customer entered.</summary>
    Private Shared Function Filled(ByVal menu As String, ByVal cus As String, ByVal ParamArray sets() As String) As String
        ' The screen ID comes from the menu: DEPSB becomes SCRSB, and DEPFDA becomes SCRFDA, then
        ' SCRFD once the trailing A is trimmed, so the approval menu shares the FD screen.
        Dim ev() As String = {"evMnuId=" & menu, "evScrId=" & menu.Replace("DEP", "SCR").TrimEnd("A"c)}
        ' The order mirrors the page: open the page, then fetch for a new entry (which proposes
        ' the account number and rate), then enter the customer. Each step feeds its reply to the
        ' next.
        Dim init As String = Om().FnInitPage(Req(Blank, ev))(1)
        ' The caller's settings, such as the period and amount, go into the new-entry fetch, so
        ' the rate and parameters come back for those values.
        Dim n As String = Om().FnFetchFrmDB(Req(init, {"evOprtnTag=N"}.Concat(sets).ToArray()))(1)
        ' The customer ID change fills the applicant's name, PAN and address, which later steps
        ' and the save rely on.
        Return Om().FnCallFrmUIEvent(Req(n, "DEP_tDepAcctMst.CusID=" & cus, "DEP_tDepAcctMst.AccType=SLF"), "TXTCusID", "TextChanged")(1)
    End Function

    ''' <summary>
    ''' Shared counter that yields T1, T2 and so on, so each test opening an account gets a customer
    ''' no other account uses. A second FD01 for the same customer is refused with V150.
    ''' </summary>
    Private Shared Count As Integer

    ''' <summary>A new customer of BR1 with an address (a customer holds one account of a product).</summary>
    Private Shared Function Customer() As String
        Count += 1
        ' The name becomes 'Customer T1' and so on; the date of birth and PAN are left empty.
        Sql("INSERT INTO CUS_tCusMst VALUES ('BR1', @p0, 'Customer ' || @p0, '', '')", "T" & Count)
        ' An approved residential address, so the customer lookup in Filled has an address to
        ' return.
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) VALUES ('Cus', @p0, '', 'RES', 'Main Road', 'Y')", "T" & Count)
        Return "T" & Count
    End Function

    ''' <summary>A 12-month FD of 10000 with a nominee for a new customer saved (NC) on the menu; the reply.</summary>
    Private Shared Function OpenFD(ByVal menu As String, ByVal ParamArray sets() As String) As String
        ' 10000 for 12 months and 0 days falls in the 6.5 slab. NC saves the new account with the
        ' nominee grid. Callers add fields such as PrdSplRateID.
        Dim x As String = Req(Filled(menu, Customer(), "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.PerdDays=0", "DEP_tDepAcctMst.DepAmt=10000"), {"evOprtnTag=NC", "TBLCONTROL.NominDtls_GrdXml=" & NomGrid}.Concat(sets).ToArray())
        ' False is the second argument. ReceiptIsPrintedOnceUnlessOverridden shows that True lets
        ' a save pass a failed FRW_tBRRule check.
        Return Om().FnSetToDB(x, False)(1)
    End Function

    ''' <summary>
    ''' Request for operations that name an existing account by key (V, M, H, U, D, R), built on
    ''' Blank rather than on a page reply.
    ''' </summary>
    Private Shared Function Keyed(ByVal oprtn As String, ByVal acct As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"evOprtnTag=" & oprtn, "DEP_tDepAcctMst.BrID=BR1", "DEP_tDepAcctMst.PrdID=FD01", "DEP_tDepAcctMst.AcctID=" & acct}.Concat(sets).ToArray())
    End Function

    Private Shared Function Stored(ByVal col As String, ByVal acct As String, Optional ByVal table As String = "DEP_tDepAcctMst") As String
        ' The column and table are pasted into the SQL and only the account is a parameter. A
        ' missing row comes back as Nothing, which the delete tests assert.
        Return Scalar("SELECT " & col & " FROM " & table & " WHERE PrdID='FD01' AND AcctID=@p0", acct)
    End Function

    Private Shared Function Queued(ByVal acct As String) As String
        ' The approval queue keys a record as BR1|FD01|account in ScrMnVal. This returns Nothing
        ' when no entry is pending.
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|FD01|" & acct)
    End Function

    <Fact> Public Sub InitPageGivesBranchBusinessDatesAndTheMenusProduct()
        ' evBrId BR7 becomes AcctBrID, the business date becomes DepEffDt, and evBrCyId gives
        ' AcctCyID. The product FD01 comes from the DEPFD menu.
        Dim r() As String = Om().FnInitPage(Req(Blank, "evBrId=BR7"))
        Assert.Equal("-1", r(0))
        Assert.Equal("FD01", Value(r(1), "DEP_tDepAcctMst.PrdID"))
        Assert.Equal("BR7", Value(r(1), "DEP_tDepAcctMst.AcctBrID"))
        Assert.Equal("2026-12-15", Value(r(1), "DEP_tDepAcctMst.DepEffDt"))
        Assert.Equal("INR", Value(r(1), "DEP_tDepAcctMst.AcctCyID"))
        Assert.Contains("<CTLID>CBOSplAcctType</CTLID>", r(1))
    End Sub

    <Fact> Public Sub NewAccountGetsNextNumberChargesAndSlabRate()
        ' 24 months and 5000 lie past the 12-month slab, so the proposed rate is 7.25.
        Dim r() As String = Om().FnFetchFrmDB(Req(Om().FnInitPage(Blank)(1), "evOprtnTag=N", "DEP_tDepAcctMst.PerdMnth=24", "DEP_tDepAcctMst.DepAmt=5000"))
        Assert.Equal("-1", r(0))
        ' The expectation is read after the fetch, so it holds only while proposing a number
        ' leaves ADM_tSeqNos as it was. With no row, the expected number is 0 + 1 = 1.
        Assert.Equal(CStr(CInt(If(Scalar("SELECT LastVal FROM ADM_tSeqNos WHERE Purpose='FD01'"), "0")) + 1), Value(r(1), "DEP_tDepAcctMst.AcctID"))
        Assert.Equal("Main branch", Value(r(1), "DEP_tDepAcctMst.DBrID"))
        Assert.Equal("FOLIO", Value(r(1), "Dep_tAcctCharges.ChargeID"))
        Assert.Contains("NETROI=""7.25""", Value(r(1), "TBLCONTROL.ROI"))
        Assert.Contains("<IntCmpFreq>QLY</IntCmpFreq>", Value(r(1), "TBLCONTROL.param"))
        ' With an empty PrdID, the new-entry fetch reports V001 as its only code.
        Assert.Equal("V001", Codes(Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=N", "DEP_tDepAcctMst.PrdID="))(1)).Single())
    End Sub

    <Fact> Public Sub CustomerIdFillsApplicantAndAddressOrIsRefused()
        ' C200 has a name, PAN and address from the constructor, so all three come back.
        Dim x As String = Filled("DEPSB", "C200")
        Assert.Equal("Ravi Rao", Value(x, "DEP_tDepAcctMst.ApplntLName"))
        Assert.Equal("PAN200", Value(x, "CUS_tCusMst.PANNo"))
        Assert.Contains("200 Lake Road", Value(x, "TBLCONTROL.ApplnAddr"))
        ' C999 has no CUS_tCusMst row: the result flag is 0 and the only code is V023.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.CusID=C999"), "TXTCusID", "TextChanged")
        Assert.Equal({"0", "V023"}, {r(0), Codes(r(1)).Single()})
        ' An empty AcctBrID is answered with V002 alone.
        Assert.Equal("V002", Codes(Om().FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.AcctBrID="), "TXTCusID", "TextChanged")(1)).Single())
        Dim cus As String = Value(OpenFD("DEPFD"), "DEP_tDepAcctMst.CusID")
        ' The customer from OpenFD already holds an FD01 account, so entering it again for FD01
        ' gives V150.
        Assert.Equal("V150", Codes(Om().FnCallFrmUIEvent(Req(Blank, "DEP_tDepAcctMst.PrdID=FD01", "DEP_tDepAcctMst.AcctBrID=BR1", "DEP_tDepAcctMst.CusID=" & cus), "TXTCusID", "TextChanged")(1)).Single())
    End Sub

    <Fact> Public Sub MakerOpensFdApprovedAtOnceWithNomineeChargesAndRate()
        ' DEPFD needs no approval, so the save writes the account as approved at once.
        Dim r As String = OpenFD("DEPFD")
        Dim acct As String = Value(r, "DEP_tDepAcctMst.AcctID")
        ' Worked example: quarterly compounding at 6.5% for 12 months gives 10000 × (1 +
        ' 0.065/4)^4 = 10000 × 1.0666016 = 10666.02.
        Assert.Equal("10666.02", Stored("MatAmt", acct))
        Assert.Equal("Y", Stored("Approve", acct))
        Assert.Equal("FOLIO", Stored("ChargeID", acct, "Dep_tAcctCharges"))
        Assert.Equal("6.5", Stored("NETROI", acct, "DEP_tAcctRateDetl"))
        Assert.Equal("CMP", Stored("IntCalcType", acct, "DEP_tAcctIntParam"))
        Dim nom As String = Stored("NominID", acct, "DEP_tAcctNominLnk")
        Assert.Equal("Kiran Rao", Scalar("SELECT ApplnLName FROM DEP_tApplntNomneeDetl WHERE NominID=@p0 AND Approve='Y'", nom))
        ' The nominee ID is created during the save, and the reply reports it in a message.
        Assert.Contains("<MSGDESC>NominID is : " & nom & "</MSGDESC>", r)
        ' The nominee's address from NomAddr is stored with PURPOSE NOM under the new nominee ID.
        Assert.Equal("7 River Lane", Scalar("SELECT Addr1 FROM SAM_tAddDetl WHERE PURPOSE='NOM' AND ID=@p0", nom))
        Assert.Null(Queued(acct))
    End Sub

    <Fact> Public Sub RecordRulesStopTheSave()
        ' Three faults in one request: an unknown customer, an empty account type and a
        ' non-numeric amount. The save refuses and reports them in the order V023, V001, V004.
        Dim r() As String = Om().FnSetToDB(Req(Filled("DEPFD", Customer()), "evOprtnTag=NC", "DEP_tDepAcctMst.CusID=C999", "DEP_tDepAcctMst.AccType=", "DEP_tDepAcctMst.DepAmt=x"), False)
        Assert.Equal("0", r(0))
        Assert.Equal({"V023", "V001", "V004"}, Codes(r(1)))
        ' Nothing is written for the refused request.
        Assert.Null(Scalar("SELECT AcctID FROM DEP_tDepAcctMst WHERE CusID='C999'"))
    End Sub

    <Fact> Public Sub ViewGivesTheAccountWithItsRateOrReportsIt()
        Dim opened As String = OpenFD("DEPFD")
        ' V reads the saved account by key and also returns its nominee grid and rate.
        Dim r() As String = Om().FnFetchFrmDB(Keyed("V", Value(opened, "DEP_tDepAcctMst.AcctID")))
        Assert.Equal("-1", r(0))
        Assert.Equal(Value(opened, "DEP_tDepAcctMst.ApplntLName"), Value(r(1), "DEP_tDepAcctMst.ApplntLName"))
        Assert.Equal("Main branch", Value(r(1), "DEP_tDepAcctMst.DAcctBrID"))
        Assert.Contains("Kiran Rao", Value(r(1), "TBLCONTROL.NominDtls_GrdXml"))
        Assert.Contains("NETROI=""6.5""", Value(r(1), "TBLCONTROL.ROI"))
        ' An account saved on DEPFD reads back with authorisation status A.
        Assert.Equal("A", Value(r(1), "evRecAuthStatus"))
        ' An unknown account gives P019, and an empty account number gives V001.
        Assert.Equal("P019", Codes(Om().FnFetchFrmDB(Keyed("V", "999"))(1)).Single())
        Assert.Equal("V001", Codes(Om().FnFetchFrmDB(Keyed("V", ""))(1)).Single())
    End Sub

    <Fact> Public Sub DirectModificationKeepsHistoryShownByH()
        Dim acct As String = Value(OpenFD("DEPFD"), "DEP_tDepAcctMst.AcctID")
        Dim m() As String = Om().FnFetchFrmDB(Keyed("M", acct))
        ' Fetching for modification sets DynTlBrChange to D|Y.
        Assert.Equal("D|Y", Value(m(1), "TBLCONTROLDEF.DynTlBrChange"))
        ' MC saves the change directly, since DEPFD needs no approval.
        Dim r() As String = Om().FnSetToDB(Req(m(1), "evOprtnTag=MC", "DEP_tDepAcctMst.DepAmt=20000"), False)
        Assert.Equal("-1", r(0))
        ' Worked example: the same 6.5 rate applies, so 20000 × 1.0666016 = 21332.03.
        Assert.Equal("21332.03", Stored("MatAmt", acct))
        ' The direct save leaves a row in DEP_tDepAcctMst_H, and H with that row's key shows the
        ' earlier values.
        Dim pk As String = Scalar("SELECT HDU_PK_ID FROM DEP_tDepAcctMst_H WHERE AcctID=@p0 AND PrdID='FD01'", acct)
        Dim h() As String = Om().FnFetchFrmDB(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Equal("10000", Value(h(1), "DEP_tDepAcctMst.DepAmt"))
        Assert.Contains("<IntCalcType>CMP</IntCalcType>", Value(h(1), "TBLCONTROL.param"))
        ' A history key with no row gives V017.
        Assert.Equal("V017", Codes(Om().FnFetchFrmDB(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=999"))(1)).Single())
    End Sub

    <Fact> Public Sub CheckerOpensAndApprovesPendingAccount()
        ' The account is opened on the approval menu with the STAFF special rate, so it is saved
        ' unapproved and queued.
        Dim opened As String = OpenFD("DEPFDA", "DEP_tDepAcctMst.PrdSplRateID=STAFF")
        Dim acct As String = Value(opened, "DEP_tDepAcctMst.AcctID")
        Assert.Equal("N", Stored("Approve", acct))
        ' The checker opens the record through its queue key.
        Dim u() As String = Om().FnFetchFrmDB(Keyed("U", acct, "evMnuId=DEPFDA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(acct)))
        Assert.Equal(Value(opened, "DEP_tDepAcctMst.CusID"), Value(u(1), "DEP_tDepAcctMst.CusID"))
        Assert.Equal("Y", Value(u(1), "evRecPending"))
        ' The record was made by MAKER, so MAKER approving it is refused with P014.
        Assert.Equal("P014", Codes(Om().FnSetToDB(Req(u(1), "evOprtnTag=A", "evUsrId=MAKER"), False)(1)).Single())
        Dim a() As String = Om().FnSetToDB(Req(u(1), "evOprtnTag=A", "evUsrId=CHECKER"), False)
        ' Approval by CHECKER succeeds, and its last code is P003.
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Last()})
        Assert.Equal("CHECKER", Stored("LstApprvdBy", acct))
        ' Worked example: slab rate 6.5 plus the STAFF rate 0.5 gives the stored NETROI of 7.
        Assert.Equal("7", Stored("NETROI", acct, "DEP_tAcctRateDetl"))
        Assert.Null(Queued(acct))
        ' Once approved, the record is off the queue, and U without a queue key gives V017.
        Assert.Equal("V017", Codes(Om().FnFetchFrmDB(Keyed("U", acct, "evOprtnTag=U"))(1)).Single())
    End Sub

    <Fact> Public Sub PendingModificationWinsOnModifyAndCheckerRejectsIt()
        ' The account is opened on DEPFD, so it starts approved with DepAmt 10000.
        Dim acct As String = Value(OpenFD("DEPFD"), "DEP_tDepAcctMst.AcctID")
        Dim m As String = Om().FnFetchFrmDB(Keyed("M", acct, "evMnuId=DEPFDA"))(1)
        ' On DEPFDA the modification is held for approval. The last code is P001, and the stored
        ' account keeps 10000 while marked SendToEdit Y.
        Assert.Equal("P001", Codes(Om().FnSetToDB(Req(m, "evOprtnTag=MC", "DEP_tDepAcctMst.DepAmt=30000"), False)(1)).Last())
        Assert.Equal({"10000", "Y"}, {Stored("DepAmt", acct), Stored("SendToEdit", acct)})
        ' The nominee's address is marked SendToEdit as well.
        Assert.Equal("Y", Scalar("SELECT SendToEdit FROM SAM_tAddDetl WHERE PURPOSE='NOM' AND ID=@p0", Stored("NominID", acct, "DEP_tAcctNominLnk")))
        ' Fetching for modification again shows the pending 30000 rather than the stored 10000.
        Assert.Equal("30000", Value(Om().FnFetchFrmDB(Keyed("M", acct, "evMnuId=DEPFDA"))(1), "DEP_tDepAcctMst.DepAmt"))
        ' The checker's rejection (R) answers P004, leaves 10000 in place, clears SendToEdit on
        ' the account and removes the queue entry.
        Dim r() As String = Om().FnSetToDB(Keyed("R", acct, "evMnuId=DEPFDA", "evUsrId=CHECKER"), False)
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal({"10000", "N"}, {Stored("DepAmt", acct), Stored("SendToEdit", acct)})
        Assert.Null(Queued(acct))
    End Sub

    <Fact> Public Sub DraftIsSavedOpenedResavedAndConfirmed()
        ' RD of 1000 a month for 12 months, entered but not yet saved as an account.
        Dim x As String = Filled("DEPRD", Customer(), "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.InstallAmt=1000")
        ' NF saves the screen as a draft in FRW_tDraft, answering P005; the newest draft key is
        ' taken as this draft's.
        Assert.Equal("P005", Codes(Om().FnSetToDB(Req(x, "evOprtnTag=NF"), False)(1)).Single())
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        Dim key() As String = {"evMnuId=DEPRD", "evScrId=SCRRD", "TBLCONTROLDEF.HDU_PK_ID=" & pk}
        ' GF with the draft key saves the draft again, here with new remarks.
        Assert.Equal("P005", Codes(Om().FnSetToDB(Req(x, {"evOprtnTag=GF", "DEP_tDepAcctMst.Remarks=edited"}.Concat(key).ToArray()), False)(1)).Single())
        ' G reopens the draft. DepDt follows the business date given now (2026-12-20), while the
        ' remarks keep the draft's edited value.
        Dim g() As String = Om().FnFetchFrmDB(Req(x, {"evOprtnTag=G", "evBusnsDt=2026-12-20"}.Concat(key).ToArray()))
        Assert.Equal({"edited", "2026-12-20"}, {Value(g(1), "DEP_tDepAcctMst.Remarks"), Value(g(1), "DEP_tDepAcctMst.DepDt")})
        ' GC turns the draft into an account and deletes the draft row.
        Dim r() As String = Om().FnSetToDB(Req(g(1), "evOprtnTag=GC"), False)
        Assert.Equal("-1", r(0))
        ' RD01 uses the 6 slab, and the maturity amount is the same 12395.23 that the maturity
        ' button gives.
        Assert.Equal("12395.23", Scalar("SELECT MatAmt FROM DEP_tDepAcctMst WHERE PrdID='RD01' AND Remarks='edited'"))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
    End Sub

    <Fact> Public Sub ReceiptIsPrintedOnceUnlessOverridden()
        Dim acct As String = Value(OpenFD("DEPFD"), "DEP_tDepAcctMst.AcctID")
        Dim v As String = Om().FnFetchFrmDB(Keyed("V", acct))(1)
        ' Print rule for DEPFD: the query returns the account's receipt number, and V269 is raised
        ' when it finds a row. It is added after the view fetch, and the rule row is deleted at
        ' the end so later tests sharing the database do not meet it.
        Sql("INSERT OR REPLACE INTO FRW_tBRRule VALUES ('DEPFD', 'P', 1, 'SELECT RcptNo FROM DEP_tRcptDetl WHERE BrID=@DEP_tDepAcctMst_BrID AND PrdID=@DEP_tDepAcctMst_PrdID AND AcctID=@DEP_tDepAcctMst_AcctID', 'V269', 'N')")
        ' The first print finds no receipt yet. It answers -1 with the report URL for the account
        ' and writes a receipt whose number the message reports.
        Dim p() As String = Om().FnSetToDB(Req(v, "evOprtnTag=P"), False)
        Assert.Equal("-1", p(0))
        Assert.StartsWith("/Reports/FDRcpt.pdf?BrID=BR1&PrdID=FD01&AcctID=", Value(p(1), "TBLCONTROLDEF.URL"))
        Assert.Equal("Receipt Number " & Stored("RcptNo", acct, "DEP_tRcptDetl"), XDocument.Parse(p(1)).Descendants("MSGDESC").Single().Value)
        ' Now the rule's query finds that receipt, so printing again answers 0 with V269 inside
        ' BRExceptions.
        Dim again() As String = Om().FnSetToDB(Req(v, "evOprtnTag=P"), False)
        Assert.Equal({"0", "V269"}, {again(0), Codes(again(1)).Single()})
        Assert.Contains("BRExceptions", again(1))
        ' Passing True lets the same print through despite the rule.
        Assert.Equal("-1", Om().FnSetToDB(Req(v, "evOprtnTag=P"), True)(0))
        Sql("DELETE FROM FRW_tBRRule")
    End Sub

    <Fact> Public Sub DeleteRemovesAnAccountUnlessAReceiptWasPrinted()
        Dim acct As String = Value(OpenFD("DEPFD"), "DEP_tDepAcctMst.AcctID")
        ' Deleting answers P002 and removes both the account and its charge row.
        Assert.Equal("P002", Codes(Om().FnDeleteFrmDB(Keyed("D", acct))(1)).Single())
        Assert.Null(Stored("AcctID", acct))
        Assert.Null(Stored("ChargeID", acct, "Dep_tAcctCharges"))
        ' Deleting the same key again finds nothing and gives V573.
        Assert.Equal("V573", Codes(Om().FnDeleteFrmDB(Keyed("D", acct))(1)).Single())
        acct = Value(OpenFD("DEPFD"), "DEP_tDepAcctMst.AcctID")
        ' A receipt row for the second account blocks its deletion.
        Sql("INSERT INTO DEP_tRcptDetl (BrID, PrdID, AcctID, RcptNo) VALUES ('BR1', 'FD01', @p0, 'R9')", acct)
        Dim r() As String = Om().FnDeleteFrmDB(Keyed("D", acct))
        ' The delete answers 0 with V744, and the account stays.
        Assert.Equal({"0", "V744"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal(acct, Stored("AcctID", acct))
    End Sub

    <Fact> Public Sub NomineeAndAddressFlagsSwitchTheirFields()
        ' Ticking IfExists enables the nominee ID field for an existing nominee.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(Blank, "TBLCONTROL.IfExists=Y"), "CHKIfExists", "Click")
        Assert.Contains("<CTLID>TXTNominID</CTLID><ENABLE>y</ENABLE>", r(1))
        ' A minor nominee makes the guardian branch field enabled, visible and editable.
        r = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tApplntNomneeDetl.IsMinor=Y"), "CHKIsMinor", "Click")
        Assert.Contains("<CTLID>TXTGuardBr_ID</CTLID><ENABLE>y</ENABLE><VISIBLE>y</VISIBLE><READONLY>n</READONLY><ROWHIDE>n</ROWHIDE>", r(1))
        ' Account-level address Y sets HDNAddr to N.
        r = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tDepAcctMst.AcctLvlAddr=Y"), "CHKAcctLvlAddr", "Click")
        Assert.Equal("N", Value(r(1), "TBLCONTROL.HDNAddr"))
    End Sub

    <Fact> Public Sub AccountTypeSetsMinorOrSelfFields()
        ' For a minor account, the address flag and interest deviation fields are enabled.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tDepAcctMst.PrdID=FD01", "DEP_tDepAcctMst.AccType=MINACCT"), "CBOAccType", "SelectedIndexChanged")
        Assert.Contains("<CTLID>CHKAcctLvlAddr</CTLID><ENABLE>y</ENABLE>", r(1))
        Assert.Contains("<CTLID>CBOIntDev</CTLID><ENABLE>y</ENABLE>", r(1))
        ' For a self account, the customer ID field is enabled.
        r = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tDepAcctMst.PrdID=FD01", "DEP_tDepAcctMst.AccType=SLF"), "CBOAccType", "SelectedIndexChanged")
        Assert.Contains("<CTLID>TXTCusID</CTLID><ENABLE>y</ENABLE>", r(1))
    End Sub

    <Fact> Public Sub MaturityAmountOfFdAndRdSimpleAndCompound()
        Dim fd As String = Filled("DEPFD", Customer(), "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.PerdDays=0", "DEP_tDepAcctMst.DepAmt=10000")
        ' Clicks the maturity button on a request with the given settings and reads back MatAmt.
        Dim Mat As Func(Of String, String(), String) = Function(x, sets) Value(Om().FnCallFrmUIEvent(Req(x, sets), "BTNMaturityAmt", "ServerClick")(1), "DEP_tDepAcctMst.MatAmt")
        ' The FD compound figure: 10000 × (1 + 0.065/4)^4 = 10666.02.
        Assert.Equal("10666.02", Mat(fd, {}))
        ' Changing CMP to SMP in the parameters gives simple interest: 10000 + 10000 × 0.065 =
        ' 10650.
        Assert.Equal("10650", Mat(fd, {"TBLCONTROL.param=" & Value(fd, "TBLCONTROL.param").Replace(">CMP<", ">SMP<")}))
        Dim rd As String = Filled("DEPRD", Customer(), "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.InstallAmt=1000")
        ' RD compounding quarterly at 6% gives 12395.23, a little above the simple figure.
        Assert.Equal("12395.23", Mat(rd, {}))
        ' Simple RD interest: installment k earns for 13 - k months, so 1000 × 0.06/12 × (12 + 11
        ' + … + 1) = 5 × 78 = 390, plus 12000 paid in, gives 12390.
        Assert.Equal("12390", Mat(rd, {"TBLCONTROL.param=" & Value(rd, "TBLCONTROL.param").Replace(">CMP<", ">SMP<")}))
        ' An empty deposit amount stops the calculation with 0 and V740.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(fd, "DEP_tDepAcctMst.DepAmt="), "BTNMaturityAmt", "ServerClick")
        Assert.Equal({"0", "V740"}, {r(0), Codes(r(1)).Single()})
        ' 99 months, longer than any FD01 slab (they end at 60), gives V741.
        Assert.Equal("V741", Codes(Om().FnCallFrmUIEvent(Req(fd, "DEP_tDepAcctMst.PerdMnth=99"), "BTNMaturityAmt", "ServerClick")(1)).Single())
    End Sub

    <Fact> Public Sub NomineeIdFillsStoredNomineeOrIsRefused()
        ' Takes the nominee ID that OpenFD's save created.
        Dim nom As String = Stored("NominID", Value(OpenFD("DEPFD"), "DEP_tDepAcctMst.AcctID"), "DEP_tAcctNominLnk")
        ' Entering a stored nominee ID fills the name and the address saved under PURPOSE NOM.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tApplntNomneeDetl.NominID=" & nom), "TXTNominID", "TextChanged")
        Assert.Equal("Kiran Rao", Value(r(1), "DEP_tApplntNomneeDetl.ApplnLName"))
        Assert.Contains("7 River Lane", Value(r(1), "TBLCONTROL.NomAddrs"))
        ' An unknown nominee ID answers 0 with V002.
        r = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tApplntNomneeDetl.NominID=N404"), "TXTNominID", "TextChanged")
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub GuardianIdFillsTheName()
        ' A guardian ID in branch BR1 fills the guardian's name from CUS_tCusMst.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tAcctGuardLnk.GuardBrID=BR1", "DEP_tAcctGuardLnk.GuardID_DEP_tAcctGuardLnk=C200"), "TXTGuardID_DEP_tAcctGuardLnk", "TextChanged")
        Assert.Equal("Ravi Rao", Value(r(1), "CUS_tCusMst.MemLName"))
    End Sub

    <Fact> Public Sub GuardianIdOfNoCustomerIsRefused()
        ' C999 has no customer row, so the guardian is refused with V023, the same code the
        ' customer field gives.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tAcctGuardLnk.GuardBrID=BR1", "DEP_tAcctGuardLnk.GuardID_DEP_tAcctGuardLnk=C999"), "TXTGuardID_DEP_tAcctGuardLnk", "TextChanged")
        Assert.Equal({"0", "V023"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub ParameterPopupGetsTheMode()
        ' The popup script carries the current operation tag, here M.
        Assert.Contains("argobject.stroprtntag= 'M' ;", Value(Om().FnCallFrmUIEvent(Req(Blank, "evOprtnTag=M"), "BTNintparam", "ServerClick")(1), "evOMSplValue"))
    End Sub

    <Fact> Public Sub PopupsGetParameterScriptAndRateWithSpecialRateAndDeviation()
        ' The parameter button returns a script that opens IntParam.aspx.
        Assert.Contains("IntParam.aspx", Value(Om().FnCallFrmUIEvent(Blank, "BTNintparam", "ServerClick")(1), "evOMSplValue"))
        Dim x As String = Req(Blank, "DEP_tDepAcctMst.PrdID=FD01", "DEP_tDepAcctMst.DepEffDt=2026-12-15", "DEP_tDepAcctMst.PerdMnth=24", "DEP_tDepAcctMst.DepAmt=5000",
                              "DEP_tDepAcctMst.PrdSplRateID=STAFF", "DEP_tDepAcctMst.IntDev=-", "DEP_tDepAcctMst.IntDevPerc=0.25")
        Dim r() As String = Om().FnCallFrmUIEvent(x, "BTNRateofInt", "ServerClick")
        ' Worked example: 24 months gives the 7.25 slab. Adding STAFF 0.5 and subtracting the 0.25
        ' deviation (IntDev "-") gives 7.5.
        Assert.Contains("NETROI=""7.5""", Value(r(1), "TBLCONTROL.ROI"))
        Assert.Contains("UL_ROI.aspx", Value(r(1), "evOMSplValue"))
        ' An effective date before the rate header's 2026-01-01 finds no rate, and ROI comes back
        ' as 0.00.
        Assert.Equal("0.00", Value(Om().FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.DepEffDt=2025-01-01"), "BTNRateofInt", "ServerClick")(1), "TBLCONTROL.ROI"))
    End Sub

    <Fact> Public Sub ListsGiveTheMenusProductsSpecialRatesAndCharges()
        ' SplRt lists the special rates, so STAFF appears.
        Assert.Contains("<SplRateID>STAFF</SplRateID>", Om().FnRtnListItem("SplRt", Blank))
        Assert.Contains("<ChrgID>FOLIO</ChrgID>", Om().FnRtnListItem("pchrge", Blank))
        ' pchrge follows the menu's product. SB01 on DEPSB has no charge header, so FOLIO is
        ' absent.
        Assert.DoesNotContain("FOLIO", Om().FnRtnListItem("pchrge", Req(Blank, "evMnuId=DEPSB")))
    End Sub
End Class
