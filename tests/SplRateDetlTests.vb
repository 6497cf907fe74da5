Imports OM_DEPOSITS.OM_DEPOSITS

''' <summary>The jobs of the special-rate screen, each through OM_SplRateDetl as the page calls it.</summary>
Public Class SplRateDetlTests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu SR saves directly; menu SRA goes through a checker.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SPL</evScrId><evUsrId>MAKER</evUsrId><evMnuId>SR</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evBusnsDt>2026-12-15</evBusnsDt><evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
        "<SAM_tPrdSPLRates><SRID/><PrdId>SB01</PrdId><SplRateID>STAFF</SplRateID><EffDate/><IsParent>Y</IsParent><SplRateTopLvl/><SplRate>1</SplRate><DPrdID/><DSplRateID/></SAM_tPrdSPLRates>" &
        "<TBLCONTROL><OpBrid/><BusnsDt/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this seeding runs before every test, while
    ''' FreshDatabase deletes the file only once per class. INSERT OR IGNORE keeps the second and
    ''' later runs from failing on the existing keys. SB01 and STAFF are the product and rate that
    ''' Blank names. Marking menu SRA with IsApprReq='Y' is what sends its saves to a checker.
    ''' </summary>
    Public Sub New()
        Sql("INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, Approve) VALUES ('SB01', 'Savings', 'Y')")
        Sql("INSERT OR IGNORE INTO SAM_tSplRateMst (SplRateID, SplRateName) VALUES ('STAFF', 'Staff')")
        Sql("INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq) VALUES ('SRA', 'Y')")
    End Sub

    ''' <summary>
    ''' EffDate is applied first and the caller's sets after it, so a later set overrides an earlier
    ''' one. Each test uses its own effective date, so rows left by other tests in the shared
    ''' database never share its key.
    ''' </summary>
    Private Shared Function Page(ByVal eff As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"SAM_tPrdSPLRates.EffDate=" & eff}.Concat(sets).ToArray())
    End Function

    ''' <summary>
    ''' Every call uses a new OM_SplRateDetl, so no state carries over between steps. The tests read
    ''' the reply XML from index 1 of the returned array.
    ''' </summary>
    Private Shared Function Fetch(ByVal xml As String) As String()
        Return New OM_SplRateDetl().FnFetchFrmDB(xml)
    End Function

    ''' <summary>
    ''' Index 0 of the result is compared with "0" or "-1" as a status, and index 1 holds the reply
    ''' that Codes reads.
    ''' </summary>
    Private Shared Function Save(ByVal xml As String) As String()
        Return New OM_SplRateDetl().FnSetToDB(xml, "False")
    End Function

    Private Shared Function Stored(ByVal col As String, ByVal eff As String) As String
        Return Scalar("SELECT " & col & " FROM SAM_tPrdSPLRates WHERE EffDate=@p0", eff)
    End Function

    ''' <summary>
    ''' The LIKE pattern "%|2026-02-01" matches a queued entry whose ScrMnVal ends with a pipe and
    ''' the date. The result is Nothing once that entry has been approved, rejected or deleted.
    ''' </summary>
    Private Shared Function Pending(ByVal eff As String) As String
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal LIKE @p0", "%|" & eff)
    End Function

    ''' <summary>
    ''' The init reply copies evBusnsDt and evBrId from EVENTVAR into TBLCONTROL.
    ''' </summary>
    <Fact> Public Sub InitPageGivesBusinessDateAndBranch()
        Dim r() As String = New OM_SplRateDetl().FnInitPage(Page(""))
        Assert.Equal("2026-12-15", Value(r(1), "TBLCONTROL.BusnsDt"))
        Assert.Equal("BR1", Value(r(1), "TBLCONTROL.OpBrid"))
    End Sub

    ''' <summary>
    ''' A fetch on a new key fills the name fields from the seeded masters. An empty date together
    ''' with an unknown rate gives two codes in this order. A modify on a date with no row gives a
    ''' single code.
    ''' </summary>
    <Fact> Public Sub NewKeyGetsNamesAndUnknownRateIsRefused()
        Dim r() As String = Fetch(Page("2026-01-10"))
        Assert.Equal("Savings", Value(r(1), "SAM_tPrdSPLRates.DPrdID"))
        Assert.Equal("Staff", Value(r(1), "SAM_tPrdSPLRates.DSplRateID"))
        Assert.Equal({"V001", "V002"}, Codes(Fetch(Page("", "SAM_tPrdSPLRates.SplRateID=NONE"))(1)))
        Assert.Equal("V017", Codes(Fetch(Page("2030-01-01", "evOprtnTag=M"))(1)).Single())
    End Sub

    ''' <summary>
    ''' Under menu SR the new row's SRID equals the SRID sequence's LastVal, and a second insert on
    ''' the same key throws. Modify refills the blanked rate with the stored 1 before saving 1.5.
    ''' The history row still holds the old value of 1.
    ''' </summary>
    <Fact> Public Sub MakerSavesModifiesAndViewsWithHistory()
        Assert.Equal("P020", Codes(Save(Page("2026-01-01", "evOprtnTag=NC"))(1)).Single())
        Assert.Equal(Scalar("SELECT LastVal FROM ADM_tSeqNos WHERE Purpose='SRID'"), Stored("SRID", "2026-01-01"))
        Assert.ThrowsAny(Of Exception)(Function() Save(Page("2026-01-01", "evOprtnTag=NC")))
        Assert.Equal("V003", Codes(Fetch(Page("2026-01-01"))(1)).Single())
        Dim m() As String = Fetch(Page("2026-01-01", "evOprtnTag=M", "SAM_tPrdSPLRates.SplRate="))
        Assert.Equal("1", Value(m(1), "SAM_tPrdSPLRates.SplRate"))
        Assert.Equal("P001", Codes(Save(Req(m(1), "evOprtnTag=MC", "SAM_tPrdSPLRates.SplRate=1.5"))(1)).Single())
        Assert.Equal("1.5", Value(Fetch(Page("2026-01-01", "evOprtnTag=V"))(1), "SAM_tPrdSPLRates.SplRate"))
        Dim h() As String = Fetch(Page("2026-01-01", "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT HDU_PK_ID FROM SAM_tPrdSPLRates_H WHERE EffDate='2026-01-01'")))
        Assert.Equal("1", Value(h(1), "SAM_tPrdSPLRates.SplRate"))
    End Sub

    ''' <summary>
    ''' The maker's own approval is refused with P014, and the row stays at Approve N until CHECKER
    ''' approves it. A second approval returns status "0" because the queue entry is already gone.
    ''' </summary>
    <Fact> Public Sub CheckerApprovesNewRate()
        Assert.Equal("P006", Codes(Save(Page("2026-02-01", "evOprtnTag=NC", "evMnuId=SRA"))(1)).Single())
        Assert.Equal("N", Stored("Approve", "2026-02-01"))
        Dim u() As String = Fetch(Page("2026-02-01", "evOprtnTag=U", "evMnuId=SRA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Pending("2026-02-01")))
        Assert.Equal(Stored("SRID", "2026-02-01"), Value(u(1), "SAM_tPrdSPLRates.SRID"))
        Assert.Equal("P014", Codes(Save(Page("2026-02-01", "evOprtnTag=A", "evMnuId=SRA"))(1)).Single())
        Assert.Equal("P003", Codes(Save(Page("2026-02-01", "evOprtnTag=A", "evMnuId=SRA", "evUsrId=CHECKER"))(1)).Single())
        Assert.Equal("CHECKER", Stored("LstApprvdBy", "2026-02-01"))
        Assert.Equal("0", Save(Page("2026-02-01", "evOprtnTag=A", "evMnuId=SRA", "evUsrId=CHECKER"))(0))
        Assert.Null(Pending("2026-02-01"))
    End Sub

    ''' <summary>
    ''' The row starts out approved under SR. A modify under SRA leaves SplRate at 1 and sets
    ''' SendToEdit to 'Y', while the next modify fetch shows the queued 2.5 instead. The 2.75 change
    ''' rewrites that same queued XML. Rejecting it clears SendToEdit and keeps the rate at 1, and a
    ''' second reject returns "0".
    ''' </summary>
    <Fact> Public Sub QueuedChangeWinsOnModifyAndCheckerRejectsIt()
        Save(Page("2026-03-01", "evOprtnTag=NC"))
        Dim m() As String = Fetch(Page("2026-03-01", "evOprtnTag=M", "evMnuId=SRA"))
        Assert.Equal("P001", Codes(Save(Req(m(1), "evOprtnTag=MC", "SAM_tPrdSPLRates.SplRate=2.5"))(1)).Single())
        Assert.Equal("1", Scalar("SELECT SplRate FROM SAM_tPrdSPLRates WHERE EffDate='2026-03-01' AND SendToEdit='Y'"))
        Dim q() As String = Fetch(Page("2026-03-01", "evOprtnTag=M", "evMnuId=SRA"))
        Assert.Equal("2.5", Value(q(1), "SAM_tPrdSPLRates.SplRate"))
        Save(Req(q(1), "evOprtnTag=MC", "SAM_tPrdSPLRates.SplRate=2.75"))
        Assert.Contains("2.75", Scalar("SELECT ScrXML FROM FRW_tUnAuth WHERE HDU_PK_ID=@p0", Pending("2026-03-01")))
        Assert.Equal("0", Save(Page("2026-03-02", "evOprtnTag=MC", "evMnuId=SRA"))(0))
        Assert.Equal("P004", Codes(Save(Page("2026-03-01", "evOprtnTag=R", "evMnuId=SRA", "evUsrId=CHECKER"))(1)).Single())
        Assert.Equal("0", Save(Page("2026-03-01", "evOprtnTag=R", "evMnuId=SRA", "evUsrId=CHECKER"))(0))
        Assert.Equal("N", Stored("SendToEdit", "2026-03-01"))
        Assert.Equal("1", Stored("SplRate", "2026-03-01"))
    End Sub

    ''' <summary>
    ''' NF and GF both answer P005, with GF updating the draft to a rate of 3. G reads the draft
    ''' back, and GC stores the draft's rate, returns status "-1" and removes the draft row.
    ''' </summary>
    <Fact> Public Sub DraftIsSavedOpenedUpdatedAndConfirmed()
        Assert.Equal("P005", Codes(Save(Page("2026-04-01", "evOprtnTag=NF"))(1)).Single())
        Dim id As String = Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE ScrMnVal LIKE '%|2026-04-01'")
        Assert.Equal("P005", Codes(Save(Page("2026-04-01", "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & id, "SAM_tPrdSPLRates.SplRate=3"))(1)).Single())
        Dim g() As String = Fetch(Page("2026-04-01", "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & id))
        Assert.Equal("3", Value(g(1), "SAM_tPrdSPLRates.SplRate"))
        Assert.Equal("-1", Save(Req(g(1), "evOprtnTag=GC"))(0))
        Assert.Equal("3", Stored("SplRate", "2026-04-01"))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", id))
    End Sub

    ''' <summary>
    ''' Deleting a row that is still pending removes both the row and its queue entry, which frees
    ''' the key to be saved again directly. Deleting the approved row is refused and leaves Approve
    ''' at Y.
    ''' </summary>
    <Fact> Public Sub MakerDeletesPendingRateButNotAuthorisedOne()
        Save(Page("2026-05-01", "evOprtnTag=NC", "evMnuId=SRA"))
        Assert.Equal("P002", Codes(New OM_SplRateDetl().FnDeleteFrmDB(Page("2026-05-01", "evOprtnTag=D", "evMnuId=SRA"))(1)).Single())
        Assert.Null(Stored("SRID", "2026-05-01"))
        Assert.Null(Pending("2026-05-01"))
        Save(Page("2026-05-01", "evOprtnTag=NC"))
        Assert.Equal("V099", Codes(New OM_SplRateDetl().FnDeleteFrmDB(Page("2026-05-01", "evOprtnTag=D"))(1)).Single())
        Assert.Equal("0", New OM_SplRateDetl().FnDeleteFrmDB(Page("2026-05-01", "evOprtnTag=D"))(0))
        Assert.Equal("Y", Stored("Approve", "2026-05-01"))
    End Sub

    ''' <summary>
    ''' The task name returned depends only on whether IsParent is Y or N.
    ''' </summary>
    <Fact> Public Sub IsParentEventSwitchesTopLevelFields()
        Assert.Equal("TopLevelDi", Value(New OM_SplRateDetl().FnCallFrmUIEvent(Page(""), "CHKIsParent", "CheckedChanged")(1), "evTASKNAME"))
        Assert.Equal("TopLevelEn", Value(New OM_SplRateDetl().FnCallFrmUIEvent(Page("", "SAM_tPrdSPLRates.IsParent=N"), "CHKIsParent", "CheckedChanged")(1), "evTASKNAME"))
    End Sub

    ''' <summary>
    ''' The list for SplRateID includes the name of the rate seeded in the constructor.
    ''' </summary>
    <Fact> Public Sub ListGivesSpecialRateNames()
        Assert.Contains("<SplRateName>Staff</SplRateName>", New OM_SplRateDetl().FnRtnListItem("SplRateID", Page("")))
    End Sub
End Class
