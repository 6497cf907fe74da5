Imports OM_DEPOSITS.OM_DEPOSITS

''' <summary>The jobs of the product charges screen, each through OM_ProdCharges as the page calls it.</summary>
Public Class ProdChargesTests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu CHG saves directly; menu CHGA goes through a checker. Product SB01, charges FOLIO and CLOSE.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>CHG</evScrId><evUsrId>MAKER</evUsrId><evMnuId>CHG</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
        "<SAM_tPrdChrgHdr><PrdID>SB01</PrdID><CyID/><ChrgID>FOLIO</ChrgID><DPrdID/><DChrgID/><PrdChrgID/><DurSlabType>M</DurSlabType><AmtSlabType/><PercSlabType/><Allowoverride>N</Allowoverride></SAM_tPrdChrgHdr>" &
        "<TBLCONTROL><OpbrId/><ChargeDetails_GrdXml/><SlabDet/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"
    ''' <summary>
    ''' Two new rows (GrdRecStatus NI), both with empty keys: months 0-12 at 50 and 13-60 at 25.
    ''' Slabs reads them back in insert order as {"50", "25"}, which several tests expect.
    ''' </summary>
    Private Const Grid As String = "<NewDataSet><ITEMDET PKID="""" PrdChrgID="""" DurSlab=""0-12"" AmtSlab="""" PerSlab="""" ChrgAmt=""50"" GrdRecStatus=""NI""/><ITEMDET PKID="""" PrdChrgID="""" DurSlab=""13-60"" AmtSlab="""" PerSlab="""" ChrgAmt=""25"" GrdRecStatus=""NI""/></NewDataSet>"

    ''' <summary>
    ''' xUnit builds a new instance for each test but shares one FreshDatabase across the class.
    ''' Each seed therefore uses INSERT OR IGNORE, so it writes once and is a no-op after that. Each
    ''' test keys its charge set by its own currency code (K1, R1, M1…) so tests do not collide in
    ''' the shared tables.
    ''' </summary>
    Public Sub New()
        ' Only CHGA is given IsApprReq 'Y'. Saves under the default CHG menu are expected to be
        ' approved at once, while CHGA saves wait in FRW_tUnAuth.
        Sql("INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq) VALUES ('CHGA', 'Y')")
        Sql("INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, Approve) VALUES ('SB01', 'Savings', 'Y')")
        ' These descriptions come back through the screen. "Folio charge" appears as DChrgID in
        ' KeyCheck, and CLOSE appears in the ChrgID list.
        Sql("INSERT OR IGNORE INTO SAM_tChargeMst VALUES ('FOLIO', 'Folio charge'), ('CLOSE', 'Early closure')")
    End Sub

    ''' <summary>The screen for charge FOLIO of SB01 in currency cy, with two new slab rows.</summary>
    Private Shared Function Page(ByVal cy As String, ByVal ParamArray sets() As String) As String
        ' The caller's sets follow the defaults. In RecordRulesStopTheSave a later grid entry
        ' replaces the default Grid, so one negative amount is posted.
        Return Req(Blank, {"SAM_tPrdChrgHdr.CyID=" & cy, "TBLCONTROL.ChargeDetails_GrdXml=" & Grid}.Concat(sets).ToArray())
    End Function

    Private Shared Function Save(ByVal xml As String) As String()
        ' Throughout this class the first element is "-1" on success and "0" on a refused save.
        ' The second element is the reply XML that Codes and Value read.
        Return New OM_ProdCharges().FnSetToDB(xml, "False")
    End Function

    Private Shared Function Fetch(ByVal xml As String) As String()
        ' Unlike a save, a fetch returns other first elements as well: "1" for a key already
        ' defined and "6" for a record held from another branch.
        Return New OM_ProdCharges().FnFetchFrmDB(xml)
    End Function

    Private Shared Function Slabs(ByVal cy As String) As String()
        ' Joins detail to header on PrdChrgID and filters by currency. This works because each
        ' test owns its currency code. Ordering by PKID returns the amounts in the order they were
        ' inserted.
        Return Sql("SELECT d.ChrgAmt FROM SAM_tPrdChrgDETL d JOIN SAM_tPrdChrgHdr h ON h.PrdChrgID=d.PrdChrgID WHERE h.CyID=@p0 ORDER BY d.PKID", cy).Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r(0))).ToArray()
    End Function

    <Fact> Public Sub InitPageGivesBlankScreenInRupeesOfTheBranch()
        ' Only the branch is overridden. The currency still comes back as INR, and the posted
        ' evBrId is copied into OpbrId.
        Dim r() As String = New OM_ProdCharges().FnInitPage(Req(Blank, "evBrId=BR7"))
        Assert.Equal("INR", Value(r(1), "SAM_tPrdChrgHdr.CyID"))
        Assert.Equal("BR7", Value(r(1), "TBLCONTROL.OpbrId"))
    End Sub

    <Fact> Public Sub KeyCheckDescribesANewChargeSetAndRefusesADefinedOne()
        ' For a new key the fetch succeeds ("-1") and fills DChrgID with the description seeded in
        ' SAM_tChargeMst.
        Dim r() As String = Fetch(Page("K1"))
        Assert.Equal("-1", r(0))
        Assert.Equal("Folio charge", Value(r(1), "SAM_tPrdChrgHdr.DChrgID"))
        Save(Page("K1", "evOprtnTag=NC"))
        ' Once saved, the same key returns "1" with the single code V003. A second NC save of it
        ' is refused with "0".
        r = Fetch(Page("K1"))
        Assert.Equal("1", r(0))
        Assert.Equal("V003", Codes(r(1)).Single())
        Assert.Equal("0", Save(Page("K1", "evOprtnTag=NC"))(0))
    End Sub

    <Fact> Public Sub RecordRulesStopTheSave()
        ' An empty currency stops the save at V001 alone, so no other rule is reported with it.
        Dim r() As String = Save(Page("", "evOprtnTag=NC"))
        Assert.Equal({"V001"}, Codes(r(1)))
        ' Unknown product and unknown charge each give V002. The first slab amount, changed from
        ' 50 to -1, gives V004. The codes arrive in that order, and no header row is written.
        r = Save(Page("R1", "evOprtnTag=NC", "SAM_tPrdChrgHdr.PrdID=NONE", "SAM_tPrdChrgHdr.ChrgID=NONE", "TBLCONTROL.ChargeDetails_GrdXml=" & Grid.Replace("50", "-1")))
        Assert.Equal("0", r(0))
        Assert.Equal({"V002", "V002", "V004"}, Codes(r(1)))
        Assert.Null(Scalar("SELECT PrdChrgID FROM SAM_tPrdChrgHdr WHERE CyID='R1'"))
    End Sub

    <Fact> Public Sub MakerCreatesModifiesAndViewsAndHistoryKeepsTheOldSlabs()
        Assert.Equal("-1", Save(Page("M1", "evOprtnTag=NC"))(0))
        Assert.Equal({"50", "25"}, Slabs("M1"))
        ' Modify (M) returns the stored set. Its reply is then posted back, edited, as the MC
        ' request.
        Dim m() As String = Fetch(Page("M1", "evOprtnTag=M"))
        Assert.Equal("-1", m(0))
        Dim grid As String = Value(m(1), "TBLCONTROL.ChargeDetails_GrdXml")
        ' Replacing "50" with "60" keeps the length the same, so the original grid's offsets still
        ' hold. Searching for "<ITEMDET" from index 20 skips the first row, which starts at 12
        ' right after "<NewDataSet>", and finds the second row. Cutting there and closing the
        ' element leaves one row with ChrgAmt 60. Slabs then returns {"60"}, which shows that MC
        ' replaces the stored rows rather than adding to them.
        Dim edited As String = grid.Replace("""50""", """60""").Substring(0, grid.IndexOf("<ITEMDET", 20)) & "</NewDataSet>"
        Assert.Equal("P001", Codes(Save(Req(m(1), "evOprtnTag=MC", "SAM_tPrdChrgHdr.AmtSlabType=R", "TBLCONTROL.ChargeDetails_GrdXml=" & edited))(1)).Single())
        Assert.Equal({"60"}, Slabs("M1"))
        Dim v() As String = Fetch(Page("M1", "evOprtnTag=V"))
        Assert.Equal("R", Value(v(1), "SAM_tPrdChrgHdr.AmtSlabType"))
        ' The history row in SAM_tPrdChrgHdr_H holds the set as it was before MC. It has an empty
        ' AmtSlabType and still includes the 25 slab.
        Dim h() As String = Fetch(Page("M1", "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT HDU_PK_ID FROM SAM_tPrdChrgHdr_H WHERE CyID='M1'")))
        Assert.Equal("", Value(h(1), "SAM_tPrdChrgHdr.AmtSlabType"))
        Assert.Contains("ChrgAmt=""25""", Value(h(1), "TBLCONTROL.ChargeDetails_GrdXml"))
    End Sub

    <Fact> Public Sub ViewOrModifyOfAnUnknownChargeSetIsReported()
        ' Both view and modify report V017 when no header exists for the key.
        Assert.Equal("V017", Codes(Fetch(Page("NONE", "evOprtnTag=V"))(1)).Single())
        Assert.Equal("V017", Codes(Fetch(Page("NONE", "evOprtnTag=M"))(1)).Single())
    End Sub

    <Fact> Public Sub DraftIsSavedUpdatedOpenedAndConfirmed()
        ' NF stores the screen in FRW_tDraft only. Its ScrMnVal is product|currency|charge,
        ' 'SB01|D1|FOLIO'.
        Assert.Equal("P005", Codes(Save(Page("D1", "evOprtnTag=NF"))(1)).Single())
        Dim id As String = Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE ScrMnVal='SB01|D1|FOLIO'")
        ' GF rewrites the draft found by HDU_PK_ID. It returns P005 again and echoes the edited
        ' field.
        Dim gf() As String = Save(Page("D1", "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & id, "SAM_tPrdChrgHdr.AmtSlabType=Edited"))
        Assert.Equal("P005", Codes(gf(1)).Single())
        Assert.Equal("Edited", Value(gf(1), "SAM_tPrdChrgHdr.AmtSlabType"))
        ' The page posted here has an empty currency. The Edited value can only come from the
        ' stored draft, which G loads by HDU_PK_ID.
        Dim g() As String = Fetch(Page("", "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & id))
        Assert.Equal("Edited", Value(g(1), "SAM_tPrdChrgHdr.AmtSlabType"))
        ' Confirming from the opened draft's reply writes both slabs and deletes the draft row.
        Assert.Equal("-1", Save(Req(g(1), "evOprtnTag=GC"))(0))
        Assert.Equal({"50", "25"}, Slabs("D1"))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", id))
    End Sub

    <Fact> Public Sub ConfirmingAMissingDraftRollsTheChargeSetBack()
        ' Draft 999 does not exist. The result is "0" with P027 as the last code, and no header
        ' for D2 remains, so the charge set written before the draft lookup is undone.
        Dim r() As String = Save(Page("D2", "evOprtnTag=GC", "TBLCONTROLDEF.HDU_PK_ID=999"))
        Assert.Equal("0", r(0))
        Assert.Equal("P027", Codes(r(1)).Last())
        Assert.Null(Scalar("SELECT PrdChrgID FROM SAM_tPrdChrgHdr WHERE CyID='D2'"))
    End Sub

    <Fact> Public Sub CheckerOpensAndApprovesANewChargeSet()
        ' Under CHGA the save returns P006 and stores the header with Approve 'N' until a checker
        ' acts.
        Assert.Equal("P006", Codes(Save(Page("A1", "evOprtnTag=NC", "evMnuId=CHGA"))(1)).Single())
        Assert.Equal("N", Scalar("SELECT Approve FROM SAM_tPrdChrgHdr WHERE CyID='A1'"))
        Dim u() As String = Fetch(Page("A1", "evOprtnTag=U", "evMnuId=CHGA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal='SB01|A1|FOLIO'")))
        Assert.Equal("-1", u(0))
        ' The grid comes back inside the reply as escaped XML text, which is why the "&gt;" form
        ' is searched for.
        Assert.Contains("ChrgAmt&gt;25", u(1))
        ' The maker's own approval is refused with P014. Only the same reply with evUsrId CHECKER
        ' is accepted with P003, and it records LstApprvdBy.
        Assert.Equal("P014", Codes(Save(Req(u(1), "evOprtnTag=A", "evUsrId=MAKER"))(1)).Single())
        Assert.Equal("P003", Codes(Save(Req(u(1), "evOprtnTag=A"))(1)).Single())
        Assert.Equal("CHECKER", Scalar("SELECT LstApprvdBy FROM SAM_tPrdChrgHdr WHERE CyID='A1' AND Approve='Y'"))
        Assert.Equal({"50", "25"}, Slabs("A1"))
    End Sub

    <Fact> Public Sub PendingChangeWinsOnModifyAndCheckerRejectsIt()
        Save(Page("Q1", "evOprtnTag=NC"))
        ' Q1 was approved directly under CHG. This later change goes through CHGA, so it is queued
        ' instead of being applied.
        Dim m() As String = Fetch(Page("Q1", "evOprtnTag=M", "evMnuId=CHGA"))
        Assert.Equal("P001", Codes(Save(Req(m(1), "evOprtnTag=MC", "SAM_tPrdChrgHdr.AmtSlabType=Queued"))(1)).Single())
        ' The live header keeps its old empty AmtSlabType and is flagged SendToEdit 'Y'.
        Assert.Equal("Y", Scalar("SELECT SendToEdit FROM SAM_tPrdChrgHdr WHERE CyID='Q1' AND AmtSlabType=''"))
        ' Modify now shows the queued values rather than the live ones, and marks evRecPending
        ' 'Y'.
        m = Fetch(Page("Q1", "evOprtnTag=M", "evMnuId=CHGA"))
        Assert.Equal("Queued", Value(m(1), "SAM_tPrdChrgHdr.AmtSlabType"))
        Assert.Equal("Y", Value(m(1), "evRecPending"))
        ' A second user on branch BR2 opening the pending record gets "6" in place of the record.
        Assert.Equal("6", Fetch(Page("Q1", "evOprtnTag=M", "evMnuId=CHGA", "evBrId=BR2"))(0))
        ' Rejection clears SendToEdit and removes the FRW_tUnAuth entry. The live row keeps its
        ' old values.
        Assert.Equal("P004", Codes(Save(Req(m(1), "evOprtnTag=R", "evUsrId=CHECKER"))(1)).Single())
        Assert.Equal("N", Scalar("SELECT SendToEdit FROM SAM_tPrdChrgHdr WHERE CyID='Q1' AND AmtSlabType=''"))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal='SB01|Q1|FOLIO'"))
    End Sub

    <Fact> Public Sub DeleteRemovesAChargeSetMadeTodayButNotAnOlderOne()
        ' Deletion depends on the creation date in evDateTime. A set stamped today is deleted with
        ' P002, header and slabs together.
        Save(Page("X1", "evOprtnTag=NC", "evDateTime=" & Date.Today.ToString("yyyy-MM-dd") & " 09:00:00"))
        Assert.Equal("P002", Codes(New OM_ProdCharges().FnDeleteFrmDB(Page("X1", "evOprtnTag=D"))(1)).Single())
        Assert.Null(Scalar("SELECT PrdChrgID FROM SAM_tPrdChrgHdr WHERE CyID='X1'"))
        Assert.Empty(Slabs("X1"))
        Save(Page("X2", "evOprtnTag=NC", "evDateTime=2020-01-02 09:00:00"))
        ' The same request for a set stamped 2020-01-02 is refused with V099, and both slab rows
        ' stay.
        Assert.Equal("V099", Codes(New OM_ProdCharges().FnDeleteFrmDB(Page("X2", "evOprtnTag=D"))(1)).Single())
        Assert.Equal(2, Slabs("X2").Length)
    End Sub

    <Fact> Public Sub SlabTypeEventEnablesTheSlabFieldsOfTheTypesChosen()
        ' After the event, each slab field is enabled only if its type is set. Duration type is
        ' blanked and percentage type set to P, so TXTDurSlab is disabled and TXTPerSlab is
        ' enabled.
        Dim r() As String = New OM_ProdCharges().FnCallFrmUIEvent(Page("E1", "SAM_tPrdChrgHdr.DurSlabType=", "SAM_tPrdChrgHdr.PercSlabType=P"), "CBOPercSlabType", "OnChange")
        Assert.Contains("<CTLID>TXTDurSlab</CTLID><ENABLE>n</ENABLE>", r(1))
        Assert.Contains("<CTLID>TXTPerSlab</CTLID><ENABLE>y</ENABLE>", r(1))
    End Sub

    <Fact> Public Sub SlabListsComeFromThePostedSlabsAndOtherListsFromTheDatabase()
        Dim slab As String = "<NewDataSet><SLAB><SlabType>Amount</SlabType><SlabID>0-1000</SlabID></SLAB><SLAB><SlabType>Duration</SlabType><SlabID>0-12</SlabID></SLAB></NewDataSet>"
        ' Slab lists are filtered from the SlabDet posted with the page by SlabType. Duration
        ' returns 0-12 and leaves out the Amount slab 0-1000.
        Dim xml As String = New OM_ProdCharges().FnRtnListItem("Duration", Page("L1", "TBLCONTROL.SlabDet=" & slab))
        Assert.Contains("0-12", xml)
        Assert.DoesNotContain("0-1000", xml)
        ' The ChrgID list is read from SAM_tChargeMst, so it includes CLOSE even though the page
        ' names FOLIO.
        Assert.Contains("<ChrgID>CLOSE</ChrgID>", New OM_ProdCharges().FnRtnListItem("ChrgID", Page("L1")))
    End Sub

    <Fact> Public Sub SlabListIsEmptyBeforeAnySlabIsDefined()
        Assert.DoesNotContain("SlabID", New OM_ProdCharges().FnRtnListItem("Amount", Page("L1")))
    End Sub

    <Fact> Public Sub DeletingAnUnknownChargeSetFails()
        ' An unknown set fails with "0" and V017 alone.
        Dim r() As String = New OM_ProdCharges().FnDeleteFrmDB(Page("X3", "evOprtnTag=D"))
        Assert.Equal({"0", "V017"}, {r(0), Codes(r(1)).Single()})
    End Sub
End Class
