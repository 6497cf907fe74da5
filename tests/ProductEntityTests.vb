Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>The jobs of the product master screen, each through OM_ProductEntity as the page calls it.</summary>
Public Class ProductEntityTests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu PRD saves directly; menu PRDA goes through a checker.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evUsrId>MAKER</evUsrId><evMnuId>PRD</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
        "<SAM_tProductMst><PrdID/><InterPrdId/><PrdDesc/><PrdTopLvl/><IsReqMinIntDue>N</IsReqMinIntDue><MinIntDueDay/><IsReqMonthBaln>N</IsReqMonthBaln><MonthBalnDays/><DPrdTopLvl/><DPrdGLHeadID/></SAM_tProductMst>" &
        "<SAM_tPrdParams><IsMinBaln>N</IsMinBaln><MinBalnAmt/></SAM_tPrdParams><TBLCONTROL><OprnBranch/><intparam/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>" &
        "<TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"
    ''' <summary>
    ''' One interest row. IRTAllowOverride is posted as 1 and is read back from SAM_tPrdIntParam as
    ''' "True".
    ''' </summary>
    Private Const IntParam As String = "<NewDataSet><Table><IntRateType>FIX</IntRateType><IntRepayFreq>ONE</IntRepayFreq><IRTAllowOverride>1</IRTAllowOverride></Table></NewDataSet>"

    Public Sub New()
        ' PRD has no row here. Only PRDA requires approval, so saves under the default menu are
        ' approved at once.
        Sql("INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq) VALUES ('PRDA', 'Y')")
    End Sub

    Private Shared Function Page(ByVal prd As String, ByVal ParamArray sets() As String) As String
        ' The description is always "Product " plus the key. Tests later compare against it to
        ' tell the original from the edited value.
        Return Req(Blank, {"SAM_tProductMst.PrdID=" & prd, "SAM_tProductMst.PrdDesc=Product " & prd, "TBLCONTROL.intparam=" & IntParam}.Concat(sets).ToArray())
    End Function

    Private Shared Function Save(ByVal xml As String) As String()
        Return New OM_ProductEntity().FnSetToDB(xml, "False")
    End Function

    Private Shared Function Fetch(ByVal xml As String) As String()
        Return New OM_ProductEntity().FnFetchFrmDB(xml)
    End Function

    Private Shared Function Pending(ByVal prd As String) As String
        ' Product entries in FRW_tUnAuth are keyed by PrdID alone, unlike the pipe-joined keys of
        ' the charge and renewal screens.
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", prd)
    End Function

    <Fact> Public Sub InitPageGivesBlankScreenOfTheBranch()
        Dim r() As String = New OM_ProductEntity().FnInitPage(Req(Blank, "evBrId=BR7"))
        Assert.Equal("-1", r(0))
        Assert.Equal("BR7", Value(r(1), "TBLCONTROL.OprnBranch"))
    End Sub

    <Fact> Public Sub NewProductGetsNextInternalIdAndFieldStates()
        ' A fetch for a new key proposes the next InterPrdId without reserving it. Two fetches for
        ' different keys, N1 and N2, get the same number.
        Dim r() As String = Fetch(Page("N1"))
        Assert.Equal("-1", r(0))
        Dim first As Integer = CInt(Value(r(1), "SAM_tProductMst.InterPrdId"))
        Assert.Equal(first, CInt(Value(Fetch(Page("N2"))(1), "SAM_tProductMst.InterPrdId")))
        ' The reply also carries field-state rows, such as TTNMinBalnAmt.
        Assert.Contains("TTNMinBalnAmt", r(1))
    End Sub

    <Fact> Public Sub KeyCheckRejectsMissingAndExistingKeys()
        ' Here a missing key gives V001, and an existing key gives "0" with V003. The charge
        ' screen answers "1" for the same case.
        Assert.Equal("V001", Codes(Fetch(Page(""))(1)).Single())
        Save(Page("K1", "evOprtnTag=NC"))
        Dim r() As String = Fetch(Page("K1"))
        Assert.Equal("0", r(0))
        Assert.Equal("V003", Codes(r(1)).Single())
        Assert.Equal("0", Save(Page("K1", "evOprtnTag=NC"))(0))
    End Sub

    <Fact> Public Sub RecordRulesStopTheSave()
        ' The rules apply in this order. An empty description gives V001, an unknown top-level
        ' product gives V002, and a minimum balance of "x" while IsMinBaln is 'Y' gives V004.
        ' Nothing is written.
        Dim r() As String = Save(Page("R1", "evOprtnTag=NC", "SAM_tProductMst.PrdDesc=", "SAM_tProductMst.PrdTopLvl=NONE", "SAM_tPrdParams.IsMinBaln=Y", "SAM_tPrdParams.MinBalnAmt=x"))
        Assert.Equal("0", r(0))
        Assert.Equal({"V001", "V002", "V004"}, Codes(r(1)))
        Assert.Null(Scalar("SELECT PrdID FROM SAM_tProductMst WHERE PrdID='R1'"))
    End Sub

    <Fact> Public Sub MakerCreatesApprovedProductWithInterestParameters()
        ' The direct save also stores the SAM_tPrdParams and SAM_tPrdIntParam rows, with the
        ' posted 1 becoming "True".
        Dim r() As String = Save(Page("C1", "evOprtnTag=NC", "SAM_tPrdParams.IsMinBaln=Y", "SAM_tPrdParams.MinBalnAmt=500"))
        Assert.Equal("-1", r(0))
        Assert.Equal("Y", Scalar("SELECT Approve FROM SAM_tProductMst WHERE PrdID='C1'"))
        Assert.Equal("500", Scalar("SELECT MinBalnAmt FROM SAM_tPrdParams WHERE PrdID='C1'"))
        Assert.Equal("True", Scalar("SELECT IRTAllowOverride FROM SAM_tPrdIntParam WHERE PrdID='C1'"))
    End Sub

    <Fact> Public Sub TakenInternalIdIsReplacedWithP010()
        ' A posted InterPrdId of 0 is swapped for another value. The save reports P010 and returns
        ' the new id in the reply.
        Dim r() As String = Save(Page("C2", "evOprtnTag=NC", "SAM_tProductMst.InterPrdId=0"))
        Assert.Equal("P010", Codes(r(1)).Single())
        Assert.NotEqual("0", Value(r(1), "SAM_tProductMst.InterPrdId"))
    End Sub

    <Fact> Public Sub DraftIsSavedOpenedUpdatedAndConfirmed()
        Assert.Equal("P005", Codes(Save(Page("D1", "evOprtnTag=NF"))(1)).Single())
        ' The draft for a product is keyed by PrdID alone.
        Dim id As String = Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE ScrMnVal='D1'")
        Assert.Equal("P005", Codes(Save(Page("D1", "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & id, "SAM_tProductMst.PrdDesc=Edited"))(1)).Single())
        Dim g() As String = Fetch(Page("D1", "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & id))
        Assert.Equal("Edited", Value(g(1), "SAM_tProductMst.PrdDesc"))
        Assert.Equal(id, Value(g(1), "TBLCONTROLDEF.HDU_PK_ID"))
        ' GC is built from a fresh page carrying only the draft id. Approve 'Y' follows because
        ' PRD needs no checker.
        Assert.Equal("-1", Save(Page("D1", "evOprtnTag=GC", "TBLCONTROLDEF.HDU_PK_ID=" & id))(0))
        Assert.Equal("Y", Scalar("SELECT Approve FROM SAM_tProductMst WHERE PrdID='D1'"))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", id))
    End Sub

    <Fact> Public Sub ConfirmingAMissingDraftRollsTheProductBack()
        ' Draft 999 is missing, so P027 ends the codes and the product insert is undone.
        Dim r() As String = Save(Page("D2", "evOprtnTag=GC", "TBLCONTROLDEF.HDU_PK_ID=999"))
        Assert.Equal("P027", Codes(r(1)).Last())
        Assert.Null(Scalar("SELECT PrdID FROM SAM_tProductMst WHERE PrdID='D2'"))
    End Sub

    <Fact> Public Sub ModifyLoadsViewsAndKeepsHistory()
        Save(Page("M1", "evOprtnTag=NC"))
        Dim m() As String = Fetch(Page("M1", "evOprtnTag=M"))
        Assert.Equal("-1", m(0))
        ' The stored interest parameters are sent back as escaped XML inside the reply.
        Assert.Contains("IRTAllowOverride&gt;1", m(1))
        Dim r() As String = Save(Req(m(1), "evOprtnTag=MC", "SAM_tProductMst.PrdDesc=Renamed"))
        Assert.Equal("P001", Codes(r(1)).Single())
        Assert.Equal("Renamed", Value(Fetch(Page("M1", "evOprtnTag=V"))(1), "SAM_tProductMst.PrdDesc"))
        ' The history row holds the product before MC: the original description and the FIX
        ' interest parameters.
        Dim h() As String = Fetch(Page("M1", "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT HDU_PK_ID FROM SAM_tProductMst_H WHERE PrdID='M1'")))
        Assert.Equal("-1", h(0))
        Assert.Equal("Product M1", Value(h(1), "SAM_tProductMst.PrdDesc"))
        Assert.Contains("FIX", Value(h(1), "TBLCONTROL.intparam"))
    End Sub

    <Fact> Public Sub ViewOrModifyOfUnknownProductIsReported()
        ' An unknown product gives a different code in each mode: P019 in view and V017 in modify.
        Assert.Equal("P019", Codes(Fetch(Page("NONE", "evOprtnTag=V"))(1)).Single())
        Assert.Equal("V017", Codes(Fetch(Page("NONE", "evOprtnTag=M"))(1)).Single())
    End Sub

    <Fact> Public Sub CheckerApprovesNewProduct()
        Save(Page("A1", "evOprtnTag=NC", "evMnuId=PRDA"))
        Assert.Equal("N", Scalar("SELECT Approve FROM SAM_tProductMst WHERE PrdID='A1'"))
        Dim u() As String = Fetch(Page("A1", "evOprtnTag=U", "evMnuId=PRDA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Pending("A1")))
        Assert.Equal("Product A1", Value(u(1), "SAM_tProductMst.PrdDesc"))
        ' The approve request is rebuilt from a page rather than taken from the checker's reply.
        ' With the default MAKER user it gets P014.
        Assert.Equal("P014", Codes(Save(Page("A1", "evOprtnTag=A", "evMnuId=PRDA"))(1)).Single())
        Dim a() As String = Save(Page("A1", "evOprtnTag=A", "evMnuId=PRDA", "evUsrId=CHECKER"))
        Assert.Equal("P003", Codes(a(1)).Single())
        Assert.Equal("CHECKER", Scalar("SELECT LstApprvdBy FROM SAM_tProductMst WHERE PrdID='A1' AND Approve='Y'"))
        ' Approval also marks the product's interest parameters approved, and clears the queue
        ' entry.
        Assert.Equal("Y", Scalar("SELECT Approve FROM SAM_tPrdIntParam WHERE PrdID='A1'"))
        Assert.Null(Pending("A1"))
    End Sub

    <Fact> Public Sub QueuedChangeWinsOnModifyAndCheckerRejectsIt()
        Save(Page("Q1", "evOprtnTag=NC"))
        ' The change is queued under PRDA without a prior fetch. The live row keeps "Product Q1"
        ' and is flagged SendToEdit 'Y'.
        Dim r() As String = Save(Page("Q1", "evOprtnTag=MC", "evMnuId=PRDA", "SAM_tProductMst.PrdDesc=Queued"))
        Assert.Equal("P001", Codes(r(1)).Single())
        Assert.Equal("Product Q1", Scalar("SELECT PrdDesc FROM SAM_tProductMst WHERE PrdID='Q1' AND SendToEdit='Y'"))
        Dim m() As String = Fetch(Page("Q1", "evOprtnTag=M", "evMnuId=PRDA"))
        Assert.Equal("Queued", Value(m(1), "SAM_tProductMst.PrdDesc"))
        Assert.Equal("Y", Value(m(1), "evRecPending"))
        ' The same record opened from branch BR2 returns a message.
        Dim other As String = XDocument.Parse(Fetch(Page("Q1", "evOprtnTag=M", "evMnuId=PRDA", "evBrId=BR2"))(1)).Descendants("MSGDESC").Single().Value
        ' The message must start with the in-use text and contain no '|', '{' or '}', so every
        ' placeholder in it has been filled in.
        Assert.Matches("^The record is already in use[^|{}]+$", other)
        Assert.Equal("P004", Codes(Save(Page("Q1", "evOprtnTag=R", "evMnuId=PRDA", "evUsrId=CHECKER"))(1)).Single())
        Assert.Equal("N", Scalar("SELECT SendToEdit FROM SAM_tProductMst WHERE PrdID='Q1'"))
        Assert.Null(Pending("Q1"))
    End Sub

    <Fact> Public Sub CheckboxEventsSwitchTheirFields()
        ' Clicking CHKIsMinBaln resets MinBalnAmt from 100 to 0. The same reply also enables
        ' TTNMonthBalnDays, because IsReqMonthBaln is posted as 'Y'.
        Dim r() As String = New OM_ProductEntity().FnCallFrmUIEvent(Page("E1", "SAM_tPrdParams.MinBalnAmt=100", "SAM_tProductMst.IsReqMonthBaln=Y"), "CHKIsMinBaln", "Click")
        Assert.Equal("0", Value(r(1), "SAM_tPrdParams.MinBalnAmt"))
        Assert.Contains("<CTLID>TTNMonthBalnDays</CTLID><ENABLE>y</ENABLE>", r(1))
        ' Each of the other two checkboxes likewise zeroes its own field, whatever value was
        ' posted.
        r = New OM_ProductEntity().FnCallFrmUIEvent(Page("E1", "SAM_tProductMst.MinIntDueDay=5"), "CHKIsReqMinIntDue", "Click")
        Assert.Equal("0", Value(r(1), "SAM_tProductMst.MinIntDueDay"))
        r = New OM_ProductEntity().FnCallFrmUIEvent(Page("E1", "SAM_tProductMst.MonthBalnDays=5"), "CHKIsReqMonthBaln", "Click")
        Assert.Equal("0", Value(r(1), "SAM_tProductMst.MonthBalnDays"))
    End Sub

    <Fact> Public Sub InterestParameterButtonReturnsDialogScript()
        ' The button returns a script in evOMSplValue for the page to run.
        Dim r() As String = New OM_ProductEntity().FnCallFrmUIEvent(Page("E2"), "BTNIntParameters", "ServerClick")
        Assert.StartsWith("<script language='javascript'>", Value(r(1), "evOMSplValue"))
    End Sub

    <Fact> Public Sub ListGivesApprovedProducts()
        Save(Page("L1", "evOprtnTag=NC"))
        ' The top-level list reads approved products from the database, so L1 appears once its
        ' direct save is done.
        Dim xml As String = New OM_ProductEntity().FnRtnListItem("PrdTopLvl", Page("L1"))
        Assert.Contains("<PrdID>L1</PrdID>", xml)
    End Sub

    <Fact> Public Sub RefusedModifyFailsAndProductWithoutInterestParametersOpens()
        Save(Page("M2", "evOprtnTag=NC"))
        ' A modify with an empty description is refused with "0".
        Assert.Equal("0", Save(Page("M2", "evOprtnTag=MC", "SAM_tProductMst.PrdDesc="))(0))
        ' With the interest rows removed, modify still opens the product with "-1" and its
        ' description.
        Sql("DELETE FROM SAM_tPrdIntParam WHERE PrdID='M2'")
        Dim m() As String = Fetch(Page("M2", "evOprtnTag=M"))
        Assert.Equal({"-1", "Product M2"}, {m(0), Value(m(1), "SAM_tProductMst.PrdDesc")})
    End Sub
End Class
