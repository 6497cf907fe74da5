Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>Accounts for the joint holder and signatory screens, opened through OM_DepAcctCreation.</summary>
Friend Module AcctLinkData
    ' Edits of links are undone (deleted) on the day they were made: requests carry today's date.
    Friend ReadOnly Today As String = Date.Today.ToString("yyyy-MM-dd")
    ''' <summary>
    ''' Numbers the customers that OpenAccount creates (L1, L2, ...). It only grows for the life of
    ''' the process, so every account gets a customer ID that is not yet in CUS_tCusMst. The plain
    ''' INSERT there would fail on a repeated ID.
    ''' </summary>
    Private Count As Integer
    ' What account opening needs of its screen (see DepAcctCreationTests): a 12-month FD of 10000.
    Private ReadOnly AcctBlank As String = Req(DepAcctCreationTests.Blank, "evDateTime=2026-12-15 09:00:00", "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.PerdDays=0", "DEP_tDepAcctMst.DepAmt=10000")

    ''' <summary>Product FD01, branches BR1 and BR2, customers C101 (BR1) and C102 (BR2) with addresses; menus JNT/AUT save directly, JNTA/AUTA through a checker.</summary>
    Friend Sub Seed()
        ' Every statement tolerates an earlier run: INSERT OR IGNORE, or NOT EXISTS for the
        ' address row. This lets each test's constructor call Seed against the class's shared
        ' database. Only C101 gets an address, so only C101 can show one. The account date
        ' 2026-12-15 falls after the rate header's EffDate of 2026-01-01.
        For Each s As String In {"INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, PrdGrpID, CyID, Approve) VALUES ('FD01','Fixed','FD','INR','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdParams (PrdID, IsMaturityReq, PerdAllowOverride, Approve) VALUES ('FD01','Y','Y','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIntParam (PrdID, IntRateType, IntCalcType, IntCmpFreq, IntRepayFreq, IRTAllowOverride) VALUES ('FD01','FIX','CMP','QLY','ONE','True')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, IsRevActLvl, Approve) VALUES ('FD01','INR','CRDT','2026-01-01','2','N','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRDetl (PK_ID, IRID, IntRate) VALUES (1,'2',6.5)",
                                 "INSERT OR IGNORE INTO ADM_tBranchMst VALUES ('BR1','Main branch'), ('BR2','Hill branch')",
                                 "INSERT OR IGNORE INTO CUS_tCusMst VALUES ('BR1','C101','Vikram Rao','',''), ('BR2','C102','Meera Iyer','','')",
                                 "INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) SELECT 'Cus', 'C101', '', 'RES', '14 Lake Road', 'Y' WHERE NOT EXISTS (SELECT 1 FROM SAM_tAddDetl WHERE ID='C101')",
                                 "INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq, PrdID, ScrID) VALUES ('DEPFD','N','FD01','SCRFD'), ('JNT','N','',''), ('JNTA','Y','',''), ('AUT','N','',''), ('AUTA','Y','','')"}
            Sql(s)
        Next
    End Sub

    ''' <summary>A new FD account of BR1 for a new customer (with an address); its AcctID and customer.</summary>
    Friend Function OpenAccount(ByRef cus As String) As String
        ' The first call gives customer L1, the second L2, and so on.
        Count += 1
        cus = "L" & Count
        ' The customer's name becomes "Holder L1" and so on.
        ' NewEntryGivesTheAccountOrRefusesAnUnknownOne expects this name as DAcctID.
        Sql("INSERT INTO CUS_tCusMst VALUES ('BR1', @p0, 'Holder ' || @p0, '', '')", cus)
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) VALUES ('Cus', @p0, '', 'RES', 'Main Road', 'Y')", cus)
        ' Each step takes element (1), the screen XML returned by the step before it, and passes
        ' it on. This follows the page's order: init, new fetch, customer event, then save.
        Dim init As String = New OM_DepAcctCreation().FnInitPage(AcctBlank)(1)
        Dim n As String = New OM_DepAcctCreation().FnFetchFrmDB(Req(init, "evOprtnTag=N"))(1)
        ' AccType JNT is used rather than SLF, because the joint holder screen's FnInitPage
        ' answers "0" for an SLF account.
        Dim c As String = New OM_DepAcctCreation().FnCallFrmUIEvent(Req(n, "DEP_tDepAcctMst.CusID=" & cus, "DEP_tDepAcctMst.AccType=JNT"), "TXTCusID", "TextChanged")(1)
        ' The new account number is read from the XML that the NC save returns.
        Return Value(New OM_DepAcctCreation().FnSetToDB(Req(c, "evOprtnTag=NC"), False)(1), "DEP_tDepAcctMst.AcctID")
    End Function

    ''' <summary>
    ''' Nothing goes to the ByRef parameter, so the generated customer ID is dropped.
    ''' </summary>
    Friend Function OpenAccount() As String
        Return OpenAccount(Nothing)
    End Function

    ''' <summary>A grid of ITEMDET rows, each given as its attributes.</summary>
    Friend Function Grid(ByVal ParamArray rows() As String) As String
        ' Each row string is copied into the tag as it stands, with no escaping. For example,
        ' Grid("A=""1""") gives <NewDataSet><ITEMDET A="1" /></NewDataSet>, and no rows gives
        ' <NewDataSet></NewDataSet>.
        Return "<NewDataSet>" & String.Concat(rows.Select(Function(r) "<ITEMDET " & r & " />")) & "</NewDataSet>"
    End Function

    ''' <summary>The queue entry pending for the account.</summary>
    Friend Function Queued(ByVal acct As String) As String
        ' The queue key is branch|product|account, fixed to BR1 and FD01. The tests treat a
        ' Nothing result as "no pending change".
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|FD01|" & acct)
    End Function
End Module

''' <summary>The jobs of the joint holders screen, each through OM_JointDetails as the page calls it.</summary>
Public Class JointDetailsTests
    Implements IClassFixture(Of FreshDatabase)

    ''' <summary>
    ''' The request runs on menu JNT, which saves without a checker, as user MAKER on branch BR1.
    ''' evDateTime and evLogDt carry today's date, so links saved through it count as made today for
    ''' the delete rule. evOprtnTag stays empty until Keyed sets it.
    ''' </summary>
    Private Shared ReadOnly Blank As String = "<DETAIL><EVENTVAR><evUsrId>MAKER</evUsrId><evMnuId>JNT</evMnuId><evDateTime>" & Today & " 10:00:00</evDateTime><evLogDt>" & Today & "</evLogDt><evOprtnTag/><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
        "<DEP_tAcctJntHldrLnk><BrID>BR1</BrID><PrdID>FD01</PrdID><AcctID/><DBrID/><DPrdID/><DAcctID/><JntHldrID/></DEP_tAcctJntHldrLnk><DEP_tDepJointHldrDetl><JntHldrBrID/></DEP_tDepJointHldrDetl><CUS_tCusMst><MemLName/></CUS_tCusMst>" &
        "<TBLCONTROL><OprtnBranch/><GrdJointDet_GrdXml/><GrdJointDet_DelRows/><AccType/><HdnAddr/><JointAdd/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>" &
        "<TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"
    ''' <summary>
    ''' These are new grid rows (GrdRecStatus NI) for the two seeded customers, one per branch.
    ''' JNADD is left empty, yet the View grid still shows C101's stored address.
    ''' </summary>
    Private Const Vikram As String = "JntHldrBrID=""BR1"" JntHldrID=""C101"" MemLName=""Vikram Rao"" JNADD="""" GrdRecStatus=""NI"""
    Private Const Meera As String = "JntHldrBrID=""BR2"" JntHldrID=""C102"" MemLName=""Meera Iyer"" JNADD="""" GrdRecStatus=""NI"""

    ''' <summary>
    ''' xUnit builds a new instance for each fact but shares the FreshDatabase fixture across the
    ''' class. Seed therefore runs once per fact, and rows from earlier facts remain. For that
    ''' reason each fact opens its own account.
    ''' </summary>
    Public Sub New()
        AcctLinkData.Seed()
    End Sub

    Private Shared Function Om() As OM_JointDetails
        Return New OM_JointDetails()
    End Function

    ''' <summary>
    ''' The operation tag and account come first, and any extra settings are appended after them.
    ''' </summary>
    Private Shared Function Keyed(ByVal oprtn As String, ByVal acct As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"evOprtnTag=" & oprtn, "DEP_tAcctJntHldrLnk.AcctID=" & acct}.Concat(sets).ToArray())
    End Function

    ''' <summary>The screen of the account saved (evOprtnTag) with the grid given.</summary>
    Private Shared Function Save(ByVal oprtn As String, ByVal acct As String, ByVal grd As String, ByVal ParamArray sets() As String) As String()
        ' The grid XML goes into GrdJointDet_GrdXml. Extra settings such as evMnuId=JNTA can
        ' switch the save to the checker menu.
        Return Om().FnSetToDB(Keyed(oprtn, acct, {"TBLCONTROL.GrdJointDet_GrdXml=" & grd}.Concat(sets).ToArray()), "False")
    End Function

    ''' <summary>The account's holders as "id:Approve:SendToEdit", in order.</summary>
    Private Shared Function Holders(ByVal acct As String) As String
        ' The subquery sorts by holder ID, so two holders read "C101:Y:N C102:Y:N" whatever order
        ' they were inserted in. An account with no links gives the value the tests check with
        ' Assert.Empty.
        Return Scalar("SELECT group_concat(JntHldrID || ':' || Approve || ':' || SendToEdit, ' ') FROM (SELECT * FROM DEP_tAcctJntHldrLnk WHERE AcctID=@p0 ORDER BY JntHldrID)", acct)
    End Function

    <Fact> Public Sub InitPageGivesTheBranchAndRefusesSelfAccounts()
        ' Element (0) "-1" marks success. The branch from evBrId (BR7 here) fills both the
        ' operating branch and the holder branch.
        Dim r() As String = Om().FnInitPage(Req(Blank, "evBrId=BR7"))
        Assert.Equal({"-1", "BR7", "BR7"}, {r(0), Value(r(1), "TBLCONTROL.OprtnBranch"), Value(r(1), "DEP_tDepJointHldrDetl.JntHldrBrID")})
        ' A self account (AccType SLF) is refused with "0".
        Assert.Equal("0", Om().FnInitPage(Req(Blank, "TBLCONTROL.AccType=SLF"))(0))
    End Sub

    <Fact> Public Sub NewEntryGivesTheAccountOrRefusesAnUnknownOne()
        Dim cus As String = Nothing
        Dim r() As String = Om().FnFetchFrmDB(Keyed("N", OpenAccount(cus)))
        ' The new fetch turns the keys into descriptions: the branch name, the product's PrdDesc
        ' and the account's customer name.
        Assert.Equal({"-1", "Main branch", "Fixed", "Holder " & cus}, {r(0), Value(r(1), "DEP_tAcctJntHldrLnk.DBrID"), Value(r(1), "DEP_tAcctJntHldrLnk.DPrdID"), Value(r(1), "DEP_tAcctJntHldrLnk.DAcctID")})
        r = Om().FnFetchFrmDB(Keyed("N", "999"))
        ' An account number that does not exist gives "0" and the single code V002.
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub HolderIdFillsNameAndAddressUnlessItIsTheAccountsOwnCustomer()
        Dim cus As String = Nothing
        Dim x As String = Keyed("N", OpenAccount(cus), "DEP_tDepJointHldrDetl.JntHldrBrID=BR1")
        ' A known holder ID fills the name, sets HdnAddr to Y and puts the stored address into
        ' JointAdd.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(x, "DEP_tAcctJntHldrLnk.JntHldrID=C101"), "TXTJntHldrID", "TextChanged")
        Assert.Equal({"-1", "Vikram Rao", "Y"}, {r(0), Value(r(1), "CUS_tCusMst.MemLName"), Value(r(1), "TBLCONTROL.HdnAddr")})
        Assert.Contains("14 Lake Road", Value(r(1), "TBLCONTROL.JointAdd"))
        ' The account's own customer cannot be its joint holder (V002).
        r = Om().FnCallFrmUIEvent(Req(x, "DEP_tAcctJntHldrLnk.JntHldrID=" & cus), "TXTJntHldrID", "TextChanged")
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
        ' An unknown customer gives V025, a different code from the save's V023 for the same case.
        r = Om().FnCallFrmUIEvent(Req(x, "DEP_tAcctJntHldrLnk.JntHldrID=C999"), "TXTJntHldrID", "TextChanged")
        Assert.Equal({"0", "V025"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal("-1", Om().FnCallFrmUIEvent(x, "btnHidden", "Click")(0))
    End Sub

    ''' <summary>
    ''' Menu JNT has IsApprReq N, so holders are stored with Approve Y and SendToEdit N, and nothing
    ''' waits for a checker.
    ''' </summary>
    <Fact> Public Sub MakerSavesHoldersApprovedAtOnceAndViewShowsThem()
        Dim acct As String = OpenAccount()
        Assert.Equal("-1", Save("NC", acct, Grid(Vikram, Meera))(0))
        Assert.Equal("C101:Y:N C102:Y:N", Holders(acct))
        Dim v() As String = Om().FnFetchFrmDB(Keyed("V", acct))
        ' View reports the record as authorised ("A"). Its grid adds names and addresses that the
        ' saved rows did not carry.
        Assert.Equal({"-1", "A"}, {v(0), Value(v(1), "evRecAuthStatus")})
        Assert.Contains("Meera Iyer", Value(v(1), "TBLCONTROL.GrdJointDet_GrdXml"))
        Assert.Contains("14 Lake Road", Value(v(1), "TBLCONTROL.GrdJointDet_GrdXml"))
        ' Viewing an account with no holders gives P019.
        Assert.Equal("P019", Codes(Om().FnFetchFrmDB(Keyed("V", OpenAccount()))(1)).Single())
    End Sub

    <Fact> Public Sub RecordRulesStopTheSave()
        Dim cus As String = Nothing
        Dim acct As String = OpenAccount(cus)
        ' The four rows are Vikram, Vikram again, the account's own customer and unknown C999.
        ' Each rule is reported once, in the order V003 (duplicate), V002 (own customer), V023
        ' (unknown). Nothing is written.
        Dim r() As String = Save("NC", acct, Grid(Vikram, Vikram, Vikram.Replace("C101", cus), Vikram.Replace("C101", "C999")))
        Assert.Equal({"0", "V003", "V002", "V023"}, {r(0)}.Concat(Codes(r(1))).ToArray())
        Assert.Empty(Holders(acct))
    End Sub

    <Fact> Public Sub DirectModificationKeepsHistoryShownByH()
        Dim acct As String = OpenAccount()
        Save("NC", acct, Grid(Vikram, Meera))
        Dim m() As String = Om().FnFetchFrmDB(Keyed("M", acct))
        ' evRecModifiedStatus N shows that no change is pending on this account.
        Assert.Equal({"-1", "N"}, {m(0), Value(m(1), "evRecModifiedStatus")})
        ' Saving only Vikram on direct modify removes Meera at once (P001).
        Dim r() As String = Om().FnSetToDB(Req(m(1), "evOprtnTag=MC", "TBLCONTROL.GrdJointDet_GrdXml=" & Grid(Vikram)), "False")
        Assert.Equal({"-1", "P001"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal("C101:Y:N", Holders(acct))
        ' The history row with the highest key holds the state before this modification.
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM DEP_tAcctJntHldrLnk_H WHERE AcctID=@p0", acct)
        ' The history list offers that key.
        Assert.Contains(">" & pk & "<", Om().FnRtnListItem("JntHldrHist", Blank))
        ' H with that key rebuilds the earlier grid, which still includes Meera.
        Dim h() As String = Om().FnFetchFrmDB(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Contains("Meera Iyer", Value(h(1), "TBLCONTROL.GrdJointDet_GrdXml"))
    End Sub

    <Fact> Public Sub PendingHoldersWinOnModifyAndCheckerApprovesThem()
        Dim acct As String = OpenAccount()
        ' On JNTA the link is stored unapproved and flagged for the checker (N:Y) and queued under
        ' BR1|FD01|account.
        Save("NC", acct, Grid(Vikram), "evMnuId=JNTA")
        Assert.Equal("C101:N:Y", Holders(acct))
        Dim m() As String = Om().FnFetchFrmDB(Keyed("M", acct, "evMnuId=JNTA"))
        Assert.Equal({"-1", "Y"}, {m(0), Value(m(1), "evRecPending")})
        ' Modify shows the pending rows marked GrdRecStatus U.
        Assert.Contains("GrdRecStatus=""U""", Value(m(1), "TBLCONTROL.GrdJointDet_GrdXml"))
        ' A user of another branch gets P009 instead of the pending record.
        Assert.Equal("P009", Codes(Om().FnFetchFrmDB(Keyed("M", acct, "evMnuId=JNTA", "evBrId=BR2"))(1)).Single())
        ' The checker opens the change with the queue key that Queued returns.
        Dim u() As String = Om().FnFetchFrmDB(Keyed("U", acct, "evMnuId=JNTA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.AcctLinkData.Queued(acct)))
        Assert.Equal("Y", Value(u(1), "evRecModifiedStatus"))
        ' The maker cannot approve the maker's own change (P014). The refused call leaves u(1)
        ' usable for the checker's approval next.
        Assert.Equal("P014", Codes(Om().FnSetToDB(Req(u(1), "evOprtnTag=A", "evUsrId=MAKER"), "False")(1)).Single())
        Dim a() As String = Om().FnSetToDB(Req(u(1), "evOprtnTag=A"), "False")
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Single()})
        ' Approval sets Approve Y, clears SendToEdit and records CHECKER as approver. It also
        ' removes the queue entry.
        Assert.Equal({"C101:Y:N", "CHECKER"}, {Holders(acct), Scalar("SELECT LstApprvdBy FROM DEP_tAcctJntHldrLnk WHERE AcctID=@p0", acct)})
        Assert.Null(Tests.AcctLinkData.Queued(acct))
        ' A queue key that does not exist gives V017.
        Assert.Equal("V017", Codes(Om().FnFetchFrmDB(Keyed("U", acct, "TBLCONTROLDEF.HDU_PK_ID=-1"))(1)).Single())
    End Sub

    <Fact> Public Sub CheckerRejectsAPendingChange()
        Dim acct As String = OpenAccount()
        ' This save runs on JNT, so C101 is authorised at once.
        Save("NC", acct, Grid(Vikram))
        ' The modify request is fetched on JNTA, and the later saves through m keep that menu.
        Dim m As String = Om().FnFetchFrmDB(Keyed("M", acct, "evMnuId=JNTA"))(1)
        Om().FnSetToDB(Req(m, "evOprtnTag=MC", "TBLCONTROL.GrdJointDet_GrdXml=" & Grid(Vikram, Meera)), "False")
        ' The pending addition of Meera does not enter the link table. Only the existing C101 row
        ' is flagged SendToEdit Y.
        Assert.Equal("C101:Y:Y", Holders(acct))
        Dim r() As String = Om().FnSetToDB(Req(m, "evOprtnTag=R", "evUsrId=CHECKER"), "False")
        ' Rejection restores C101 to its authorised state and empties the queue.
        Assert.Equal({"-1", "P004", "C101:Y:N"}, {r(0), Codes(r(1)).Single(), Holders(acct)})
        Assert.Null(Tests.AcctLinkData.Queued(acct))
        ' Rejecting again, with nothing pending, gives E001.
        Assert.Equal("E001", Codes(Om().FnSetToDB(Req(m, "evOprtnTag=R", "evUsrId=CHECKER"), "False")(1)).Single())
    End Sub

    <Fact> Public Sub DraftIsSavedOpenedResavedAndConfirmed()
        Dim acct As String = OpenAccount()
        ' NF keeps the grid as a draft (P005) and leaves the link table untouched.
        Assert.Equal("P005", Codes(Save("NF", acct, Grid(Vikram))(1)).Single())
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        ' GF with the draft key overwrites that same draft.
        Assert.Equal("P005", Codes(Save("GF", acct, Grid(Vikram, Meera), "TBLCONTROLDEF.HDU_PK_ID=" & pk)(1)).Single())
        Dim g() As String = Om().FnFetchFrmDB(Keyed("G", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Contains("Meera Iyer", Value(g(1), "TBLCONTROL.GrdJointDet_GrdXml"))
        ' GC writes the draft's grid, which is now both holders. Because the menu is JNT they are
        ' stored approved, and the draft row is removed.
        Assert.Equal("-1", Om().FnSetToDB(Req(g(1), "evOprtnTag=GC"), "False")(0))
        Assert.Equal("C101:Y:N C102:Y:N", Holders(acct))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
    End Sub

    <Fact> Public Sub DeleteRemovesHoldersAndPendingChangeUnlessAuthorisedEarlier()
        Dim acct As String = OpenAccount()
        Save("NC", acct, Grid(Vikram), "evMnuId=JNTA")
        ' Deleting an unapproved change on JNTA gives P002. It drops the links and their queue
        ' entry.
        Assert.Equal("P002", Codes(Om().FnDeleteFrmDB(Keyed("D", acct, "evMnuId=JNTA"))(1)).Single())
        Assert.Empty(Holders(acct))
        Assert.Null(Tests.AcctLinkData.Queued(acct))
        ' With no links left, the delete gives V573.
        Assert.Equal("V573", Codes(Om().FnDeleteFrmDB(Keyed("D", acct))(1)).Single())
        Save("NC", acct, Grid(Vikram))
        ' Links created today on the direct menu can still be deleted.
        Assert.Equal("P002", Codes(Om().FnDeleteFrmDB(Keyed("D", acct))(1)).Single())
        Save("NC", acct, Grid(Vikram))
        ' Backdating CrtdDt puts the links outside the same-day window.
        Sql("UPDATE DEP_tAcctJntHldrLnk SET CrtdDt='2020-01-01' WHERE AcctID=@p0", acct)
        Dim r() As String = Om().FnDeleteFrmDB(Keyed("D", acct))
        ' The delete is refused with V099, and the holder stays authorised.
        Assert.Equal({"0", "V099", "C101:Y:N"}, {r(0), Codes(r(1)).Single(), Holders(acct)})
    End Sub
End Class
