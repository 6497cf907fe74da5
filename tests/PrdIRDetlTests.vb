Imports OM_DEPOSITS.OM_DEPOSITS

''' <summary>
''' The jobs of the two interest-rate table screens, each through its OM class as the page calls
''' it; PrdIRDetlTests and FRWprdIRDetlTests give the screen, its header table and key.
''' </summary>
Public MustInherit Class IRScreenTests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu RT saves directly; menu RTA goes through a checker.
    Protected Const Grid As String = "<NewDataSet><ITEMDET GrdRecStatus=""NI"" PKID="""" IRID="""" AmtFrom=""0"" AmtTo=""99999"" DurFromMns=""0"" DurToMns=""12"" IntRate=""6.5"" />" &
        "<ITEMDET GrdRecStatus=""NI"" PKID="""" IRID="""" AmtFrom=""100000"" AmtTo="""" DurFromMns=""12"" DurFromDays=""1"" DurToMns=""36"" IntRate=""7.25"" /></NewDataSet>"
    ''' <summary>
    ''' The slab definitions hold one Amount slab (A1) and one Duration slab (D1). The list tests
    ''' filter these by kind.
    ''' </summary>
    Private Const Slabs As String = "<NewDataSet><Table><SlabType>Amount</SlabType><SlabID>A1</SlabID></Table><Table><SlabType>Duration</SlabType><SlabID>D1</SlabID></Table></NewDataSet>"
    ''' <summary>
    ''' This is the header table's name. It is also the element name of the screen's header block
    ''' and the prefix of every header field path.
    ''' </summary>
    Protected MustOverride ReadOnly Property Hdr As String
    ''' <summary>
    ''' This XML fragment holds the key fields that the header table has beyond currency, rate type
    ''' and effective date.
    ''' </summary>
    Protected MustOverride ReadOnly Property KeyCells As String
    ''' <summary>
    ''' NewOM returns Object, so every screen call below is late-bound. The same tests then run
    ''' against either screen class.
    ''' </summary>
    Protected MustOverride Function NewOM() As Object

    Public Sub New()
        ' OR IGNORE matters because the constructor runs again for each test instance against the
        ' shared database.
        Sql("INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, Approve) VALUES ('SB01', 'Savings', 'Y')")
        ' Menu RTA requires approval, while RT has no menu row here.
        Sql("INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq) VALUES ('RTA', 'Y')")
    End Sub

    Protected Function Page(ByVal eff As String, ByVal ParamArray sets() As String) As String
        Dim blank As String = "<DETAIL><EVENTVAR><evScrId>IR</evScrId><evUsrId>MAKER</evUsrId><evMnuId>RT</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
            "<" & Hdr & ">" & KeyCells & "<CyID>INR</CyID><IRType>CRDT</IRType><EffDate/><IRID/><DurSlabType>D1</DurSlabType><AmtSlabType/><PerSlabType/><IsRevActLvl>N</IsRevActLvl></" & Hdr & ">" &
            "<TBLCONTROL><OpBrid/><GrdIRDET_GrdXml/><SlabDet/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"
        ' The two-row rate grid and the slab list are put in by default. The test's own settings
        ' follow them and can replace them, as an emptied grid field or a different slab type
        ' shows.
        Return Req(blank, {Hdr & ".EffDate=" & eff, "TBLCONTROL.GrdIRDET_GrdXml=" & Grid, "TBLCONTROL.SlabDet=" & Slabs}.Concat(sets).ToArray())
    End Function

    Protected Function Fetch(ByVal xml As String) As String()
        ' The second argument is passed as a Boolean False.
        Return NewOM().FnFetchFrmDB(xml, False)
    End Function

    Private Function Save(ByVal xml As String) As String()
        ' The second argument is passed here as the string "False".
        Return NewOM().FnSetToDB(xml, "False")
    End Function

    Private Function Stored(ByVal col As String, ByVal eff As String) As String
        ' Tables are identified by their effective date, and the result is Nothing when no table
        ' exists for that date.
        Return Scalar("SELECT " & col & " FROM " & Hdr & " WHERE EffDate=@p0", eff)
    End Function

    ''' <summary>The stored slab rates of the table of a date, in order.</summary>
    Private Function Rates(ByVal eff As String) As String
        ' The detail table's name comes from replacing Hdr with Detl in the header's name. The
        ' rates are joined in PK_ID order, which gives "6.5,7.25" for the default grid.
        Return String.Join(",", Sql("SELECT IntRate FROM " & Hdr.Replace("Hdr", "Detl") & " WHERE IRID=(SELECT IRID FROM " & Hdr & " WHERE EffDate=@p0) ORDER BY PK_ID", eff).Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
    End Function

    Private Shared Function Pending(ByVal eff As String) As String
        ' Queue keys end in |date, so a match on the suffix finds the pending entry of a date.
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal LIKE @p0", "%|" & eff)
    End Function

    <Fact> Public Sub InitPageGivesBlankScreenOfTheBranch()
        ' With currency left blank and branch BR7, the initial page still carries INR and takes
        ' the operating branch from the event.
        Dim r() As String = NewOM().FnInitPage(Page("", "evBrId=BR7", Hdr & ".CyID="), False)
        Assert.Equal("INR", Value(r(1), Hdr & ".CyID"))
        Assert.Equal("BR7", Value(r(1), "TBLCONTROL.OpBrid"))
    End Sub

    <Fact> Public Sub KeyAndSlabRulesReturnTheirMessages()
        ' A date written as 1/1/2026 together with a blank currency gives two messages, V001 then
        ' V002.
        Assert.Equal({"V001", "V002"}, Codes(Fetch(Page("1/1/2026", Hdr & ".CyID="))(1)))
        ' Viewing a date that has no table gives V017.
        Assert.Equal("V017", Codes(Fetch(Page("2030-01-01", "evOprtnTag=V"))(1)).Single())
        ' A non-numeric rate in the grid is refused with V004 before anything is stored.
        Dim r() As String = Save(Page("2026-01-05", "evOprtnTag=NC", "TBLCONTROL.GrdIRDET_GrdXml=" & Grid.Replace("7.25", "x")))
        Assert.Equal("V004", Codes(r(1)).Single())
        Assert.Null(Stored("IRID", "2026-01-05"))
    End Sub

    <Fact> Public Sub MakerSavesModifiesAndViewsWithHistory()
        Assert.Equal("-1", Fetch(Page("2026-01-01"))(0))
        ' RT saves the new table directly.
        Assert.Equal("-1", Save(Page("2026-01-01", "evOprtnTag=NC"))(0))
        Assert.Equal("6.5,7.25", Rates("2026-01-01"))
        ' A second new fetch for a date that is already stored gives V003.
        Assert.Equal("V003", Codes(Fetch(Page("2026-01-01"))(1)).Single())
        ' The slab type and grid are cleared in the request, so the values checked afterwards can
        ' only have come from the stored table.
        Dim m() As String = Fetch(Page("2026-01-01", "evOprtnTag=M", Hdr & ".DurSlabType=", "TBLCONTROL.GrdIRDET_GrdXml="))
        Assert.Equal("D1", Value(m(1), Hdr & ".DurSlabType"))
        Dim grid As String = Value(m(1), "TBLCONTROL.GrdIRDET_GrdXml")
        Assert.Equal("P001", Codes(Save(Req(m(1), "evOprtnTag=MC", "TBLCONTROL.GrdIRDET_GrdXml=" & grid.Replace("6.5", "6.75")))(1)).Single())
        ' On RT the modification shows up in the view at once.
        Assert.Contains("IntRate=""6.75""", Value(Fetch(Page("2026-01-01", "evOprtnTag=V"))(1), "TBLCONTROL.GrdIRDET_GrdXml"))
        ' The history table (the header name with _H) keeps the state before the change, and
        ' operation H loads it by its HDU_PK_ID.
        Dim h() As String = Fetch(Page("2026-01-01", "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT HDU_PK_ID FROM " & Hdr & "_H WHERE EffDate='2026-01-01'")))
        Assert.Equal("-1", h(0))
        Assert.Contains("IntRate=""6.5""", Value(h(1), "TBLCONTROL.GrdIRDET_GrdXml"))
    End Sub

    <Fact> Public Sub CheckerApprovesNewTable()
        ' On RTA the new table is stored unapproved and queued, with P006.
        Assert.Equal("P006", Codes(Save(Page("2026-02-01", "evOprtnTag=NC", "evMnuId=RTA"))(1)).Single())
        Assert.Equal("N", Stored("Approve", "2026-02-01"))
        Dim u() As String = Fetch(Page("2026-02-01", "evOprtnTag=U", "evMnuId=RTA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Pending("2026-02-01")))
        Assert.Contains("7.25", Value(u(1), "TBLCONTROL.GrdIRDET_GrdXml"))
        ' The maker approving their own table gets P014, and the checker gets P003.
        Assert.Equal("P014", Codes(Save(Page("2026-02-01", "evOprtnTag=A", "evMnuId=RTA"))(1)).Single())
        Assert.Equal("P003", Codes(Save(Page("2026-02-01", "evOprtnTag=A", "evMnuId=RTA", "evUsrId=CHECKER"))(1)).Single())
        Assert.Equal("CHECKER", Stored("LstApprvdBy", "2026-02-01"))
        ' After approval the rates are stored unchanged from the grid.
        Assert.Equal("6.5,7.25", Rates("2026-02-01"))
        Assert.Null(Pending("2026-02-01"))
    End Sub

    <Fact> Public Sub QueuedChangeWinsOnModifyAndCheckerRejectsIt()
        ' The table is saved approved on RT, and its changes are then made on RTA.
        Save(Page("2026-03-01", "evOprtnTag=NC"))
        Dim m() As String = Fetch(Page("2026-03-01", "evOprtnTag=M", "evMnuId=RTA"))
        Assert.Equal("P001", Codes(Save(Req(m(1), "evOprtnTag=MC", Hdr & ".DurSlabType=D9"))(1)).Single())
        ' The stored row keeps D1 while the change waits, with SendToEdit set to Y.
        Assert.Equal("D1", Scalar("SELECT DurSlabType FROM " & Hdr & " WHERE EffDate='2026-03-01' AND SendToEdit='Y'"))
        Dim q() As String = Fetch(Page("2026-03-01", "evOprtnTag=M", "evMnuId=RTA"))
        ' Modify shows the queued D9 rather than the stored D1, with evRecPending set to Y.
        Assert.Equal("D9", Value(q(1), Hdr & ".DurSlabType"))
        Assert.Equal("Y", Value(q(1), "evRecPending"))
        Save(Req(q(1), "evOprtnTag=MC", Hdr & ".DurSlabType=D8"))
        ' A further change replaces the queued XML, so a single queue entry now carries D8.
        Assert.Contains("D8", Scalar("SELECT ScrXML FROM FRW_tUnAuth WHERE HDU_PK_ID=@p0", Pending("2026-03-01")))
        Assert.Equal("P004", Codes(Save(Page("2026-03-01", "evOprtnTag=R", "evMnuId=RTA", "evUsrId=CHECKER"))(1)).Single())
        ' Rejection drops the queued change and clears SendToEdit, and the stored D1 stands.
        Assert.Equal("N", Stored("SendToEdit", "2026-03-01"))
        Assert.Equal("D1", Stored("DurSlabType", "2026-03-01"))
        Assert.Null(Pending("2026-03-01"))
    End Sub

    <Fact> Public Sub DraftIsSavedOpenedUpdatedAndConfirmed()
        ' NF stores a draft only, and answers P005.
        Assert.Equal("P005", Codes(Save(Page("2026-04-01", "evOprtnTag=NF"))(1)).Single())
        Dim id As String = Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE ScrMnVal LIKE '%|2026-04-01'")
        ' GF updates that same draft, chosen by its HDU_PK_ID, and also answers P005.
        Assert.Equal("P005", Codes(Save(Page("2026-04-01", "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & id, Hdr & ".DurSlabType=D7"))(1)).Single())
        Dim g() As String = Fetch(Page("2026-04-01", "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & id))
        Assert.Equal("D7", Value(g(1), Hdr & ".DurSlabType"))
        ' GC on menu RT stores the draft's table as approved and removes the draft row.
        Assert.Equal("-1", Save(Req(g(1), "evOprtnTag=GC"))(0))
        Assert.Equal("Y", Stored("Approve", "2026-04-01"))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", id))
    End Sub

    <Fact> Public Sub MakerDeletesPendingTablesOrChangesButNotAuthorisedOnes()
        Save(Page("2026-05-01", "evOprtnTag=NC", "evMnuId=RTA"))
        ' Deleting a new table that is still pending removes both its header row and its queue
        ' entry, with P002.
        Assert.Equal("P002", Codes(NewOM().FnDeleteFrmDB(Page("2026-05-01", "evOprtnTag=D", "evMnuId=RTA"), False)(1)).Single())
        Assert.Null(Stored("IRID", "2026-05-01"))
        Assert.Null(Pending("2026-05-01"))
        Save(Page("2026-05-01", "evOprtnTag=NC"))
        Dim refused() As String = NewOM().FnDeleteFrmDB(Page("2026-05-01", "evOprtnTag=D", "evMnuId=RTA"), False)
        ' An authorised table with no pending change cannot be deleted, and the refusal comes with
        ' status "0".
        Assert.Equal("V099", Codes(refused(1)).Single())
        Assert.Equal("0", refused(0))
        Save(Page("2026-05-01", "evOprtnTag=MC", "evMnuId=RTA"))
        ' Deleting while a change is queued removes only the change. SendToEdit returns to N and
        ' the stored rates stay as they were.
        Assert.Equal("P002", Codes(NewOM().FnDeleteFrmDB(Page("2026-05-01", "evOprtnTag=D", "evMnuId=RTA"), False)(1)).Single())
        Assert.Equal("N", Stored("SendToEdit", "2026-05-01"))
        Assert.Equal("6.5,7.25", Rates("2026-05-01"))
    End Sub

    <Fact> Public Sub SlabTypeEventEnablesTheSlabFieldsOfTheTypesSet()
        ' With PerSlabType set to P1, DurSlabType at the default D1 and AmtSlabType blank, the
        ' event enables the duration and percentage slab fields and disables the amount field.
        Dim r() As String = NewOM().FnCallFrmUIEvent(Page("", Hdr & ".PerSlabType=P1"), "DDLPerSlabType", "SelectedIndexChanged")
        Assert.Contains("<CTLID>TXTDurSlab</CTLID><ENABLE>y</ENABLE>", r(1))
        Assert.Contains("<CTLID>TXTAmtSlab</CTLID><ENABLE>n</ENABLE>", r(1))
        Assert.Contains("<CTLID>TTFTXTPerSlab</CTLID><ENABLE>y</ENABLE>", r(1))
    End Sub

    <Fact> Public Sub ListsGiveSlabsOfOneKindAndStoredLists()
        ' A list of one kind returns only the slabs of that type from SlabDet.
        Dim xml As String = NewOM().FnRtnListItem("Duration", Page(""))
        Assert.Contains("<SlabID>D1</SlabID>", xml)
        Assert.DoesNotContain("A1", xml)
        ' PrdTopLvl lists the stored products, which include the seeded SB01.
        Assert.Contains("<PrdID>SB01</PrdID>", NewOM().FnRtnListItem("PrdTopLvl", Page("")))
    End Sub

    <Fact> Public Sub SlabListIsEmptyBeforeAnySlabIsDefined()
        ' With SlabDet empty, a slab list has no entries.
        Assert.DoesNotContain("SlabID", NewOM().FnRtnListItem("Percentage", Page("", "TBLCONTROL.SlabDet=")))
    End Sub
End Class

Public Class PrdIRDetlTests
    Inherits IRScreenTests

    ''' <summary>
    ''' This header table is keyed by product as well as currency, type and date.
    ''' </summary>
    Protected Overrides ReadOnly Property Hdr As String = "SAM_tPrdIRHdr"
    Protected Overrides ReadOnly Property KeyCells As String = "<PrdID>SB01</PrdID>"

    Protected Overrides Function NewOM() As Object
        ' OM_PrdIRDetl is the screen object these tests call.
        Return New OM_PrdIRDetl
    End Function

    <Fact> Public Sub NewKeyGetsTheProductDescriptionOfAStoredProduct()
        ' A new key for a stored product fills DPrdID with that product's description.
        Assert.Equal("Savings", Value(Fetch(Page("2026-06-01"))(1), "SAM_tPrdIRHdr.DPrdID"))
        ' An unknown product gives V002.
        Assert.Equal("V002", Codes(Fetch(Page("2026-06-01", "SAM_tPrdIRHdr.PrdID=NONE"))(1)).Single())
    End Sub
End Class
