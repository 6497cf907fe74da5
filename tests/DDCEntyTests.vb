Imports System.IO
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' Data and requests the DDC screens' tests share: branch BR1 and its customers (Customer()), the daily deposit product DD01 (IsDDCReq 'Y', opened through menu DEPDD), menus that save
''' directly (DDCENTA, DDCCHGA, DDCUPLA, DDCGEN, DDCPST) and through a checker (DDCENT, DDCCHG, DDCUPL).
''' </summary>
Public Module DDC
    ''' <summary>
    ''' Starting request for the collector screen with operation N, where the collector number and
    ''' customer fields start empty and are filled by Req settings or by the OM's replies.
    ''' </summary>
    Public Const Ent As String = "<DETAIL><EVENTVAR><evScrId>SCRDDC</evScrId><evUsrId>MAKER</evUsrId><evMnuId>DDCENT</evMnuId><evDateTime>2026-12-15 10:00:00.000</evDateTime><evLogDt>2026-12-15</evLogDt><evBusnsDt>2026-12-15</evBusnsDt>" &
        "<evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId><evBrCyId>INR</evBrCyId></EVENTVAR>" &
        "<DEP_tDDCEntity><BrID>BR1</BrID><DDCNo/><CusID/><DDCLName/><DDDCNo/><DDCFilePath/></DEP_tDDCEntity><TBLCONTROL><OpBrID>BR1</OpBrID><OprBrID/><BusnsDate/><Add/><Address/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF></DETAIL>"
    ''' <summary>
    ''' Account-opening request for DD01 on menu DEPDD, self account type, twelve months and an
    ''' instalment of 100, which is the InstallAmt the download file later shows.
    ''' </summary>
    Private ReadOnly Acct As String = Req(DepAcctCreationTests.Blank, "evScrId=SCRDD", "evMnuId=DEPDD", "DEP_tDepAcctMst.PrdID=DD01", "DEP_tDepAcctMst.AccType=SLF", "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.PerdDays=0", "DEP_tDepAcctMst.InstallAmt=100")

    ''' <summary>
    ''' Every statement inserts with OR IGNORE, so Setup can run before each test against the same
    ''' database without failing on rows it already added.
    ''' </summary>
    Public Sub Setup()
        For Each s As String In {"INSERT OR IGNORE INTO ADM_tBranchMst VALUES ('BR1','Main branch')",
                                 "INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, PrdGrpID, CyID, Approve) VALUES ('DD01','Daily deposit','RD','INR','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdParams (PrdID, IsMaturityReq, IsDDCReq, PerdAllowOverride, Approve) VALUES ('DD01','Y','Y','Y','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIntParam (PrdID, IntRateType, IntCalcType, IntCmpFreq, IntRepayFreq, IRTAllowOverride) VALUES ('DD01','FIX','CMP','QLY','ONE','True')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, IsRevActLvl, Approve) VALUES ('DD01','INR','CRDT','2026-01-01','DD','N','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRDetl (PK_ID, IRID, IntRate) VALUES (90, 'DD', 5)",
                                 "INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq, PrdID, ScrID) VALUES ('DEPDD','N','DD01','SCRDD'), ('DDCENT','Y',NULL,NULL), ('DDCENTA','N',NULL,NULL), ('DDCCHG','Y',NULL,NULL), " &
                                 "('DDCCHGA','N',NULL,NULL), ('DDCUPL','Y',NULL,NULL), ('DDCUPLA','N',NULL,NULL), ('DDCGEN','N',NULL,NULL), ('DDCPST','N',NULL,NULL)"}
            Sql(s)
        Next
        ' Collection files are written here and read from here; CreateDirectory does nothing when
        ' the folder exists, and the download test moves it away and back.
        Directory.CreateDirectory(Path.Combine("DDC", "BR1", "Upload"))
    End Sub

    ''' <summary>
    ''' Counter behind customer IDs; it only ever grows for the life of the module, so each Customer
    ''' call gives a new ID (K1, K2 and so on), even across test classes.
    ''' </summary>
    Private Count As Integer

    ''' <summary>A new customer of BR1 with an address (a customer collects for one collector number of a branch).</summary>
    Public Function Customer() As String
        Count += 1
        ' The address row is approved with Y, and its Lake Road is what the customer lookup, the
        ' view and the history replies show.
        Sql("INSERT INTO CUS_tCusMst VALUES ('BR1', @p0, 'Customer ' || @p0, '', '')", "K" & Count)
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) VALUES ('Cus', @p0, '', 'RES', 'Lake Road', 'Y')", "K" & Count)
        Return "K" & Count
    End Function

    ''' <summary>A new collector for the customer (a new one when none is named), numbered (N) and saved (NC) on the menu; its DDC number.</summary>
    Public Function Collector(Optional ByVal cus As String = Nothing, Optional ByVal menu As String = "DDCENTA") As String
        ' If with two operands evaluates Customer only when no customer is given, so passing one
        ' creates no spare customer.
        cus = If(cus, Customer())
        ' A fetch with Ent's operation N proposes the branch's next collector number; the save
        ' sends that proposal back with NC, and the number returned is the proposed one, not one
        ' read from the save's reply.
        Dim x As String = New OM_DDCEnty().FnFetchFrmDB(Req(Ent, "evMnuId=" & menu))(1)
        Call New OM_DDCEnty().FnSetToDB(Req(x, "evOprtnTag=NC", "DEP_tDDCEntity.CusID=" & cus, "DEP_tDDCEntity.DDCLName=Collector " & cus), False)
        Return Value(x, "DEP_tDDCEntity.DDCNo")
    End Function

    ''' <summary>An account of DD01 opened through the account screen for the customer, collected by the collector; its number.</summary>
    Public Function Account(ByVal cus As String, ByVal ddc As String) As String
        Dim om As New OM_DepAcctCreation
        ' Follows the page's order: init page, a fetch with N for a new account, the customer ID
        ' event that fills in the customer, then the NC save carrying the collector number, whose
        ' reply gives the account number.
        Dim x As String = om.FnFetchFrmDB(Req(New OM_DepAcctCreation().FnInitPage(Acct)(1), "evOprtnTag=N"))(1)
        x = New OM_DepAcctCreation().FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.CusID=" & cus), "TXTCusID", "TextChanged")(1)
        Return Value(New OM_DepAcctCreation().FnSetToDB(Req(x, "evOprtnTag=NC", "DEP_tDepAcctMst.DDCNo=" & ddc), False)(1), "DEP_tDepAcctMst.AcctID")
    End Function

    ''' <summary>A collection file the page kept for BR1 (DDC/BR1/Upload/name): a DDCAcct row per account and amount given.</summary>
    Public Sub CollFile(ByVal name As String, ByVal ParamArray acctAmts() As String)
        ' acctAmts holds account and amount pairs; integer division drops an unpaired last value,
        ' so four values make two DDCAcct rows and five values still make two.
        Dim rows As String = String.Concat(Enumerable.Range(0, acctAmts.Length \ 2).Select(Function(i) "<DDCAcct><PrdID>DD01</PrdID><AcctID>" & acctAmts(2 * i) & "</AcctID><CollAmt>" & acctAmts(2 * i + 1) & "</CollAmt></DDCAcct>"))
        File.WriteAllText(Path.Combine("DDC", "BR1", "Upload", name), "<DDCFile>" & rows & "</DDCFile>")
    End Sub

    ''' <summary>The newest queue entry of the menu.</summary>
    Public Function Queued(ByVal menu As String) As String
        ' MAX of the queue key picks the latest entry for the menu and is NULL when the menu has
        ' nothing queued.
        Return Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tUnAuth WHERE MnuID=@p0", menu)
    End Function
End Module

''' <summary>The jobs of the DDC collector screen, each through OM_DDCEnty as the page calls it.</summary>
Public Class DDCEntyTests
    Implements IClassFixture(Of FreshDatabase)

    Public Sub New()
        Setup()
    End Sub

    Private Shared Function Fetch(ByVal ParamArray sets() As String) As String()
        Return New OM_DDCEnty().FnFetchFrmDB(Req(Ent, sets))
    End Function

    Private Shared Function Save(ByVal xml As String, ByVal ParamArray sets() As String) As String()
        Return New OM_DDCEnty().FnSetToDB(Req(xml, sets), False)
    End Function

    ''' <summary>
    ''' The column name goes into the query text, the collector number is passed as a parameter, and
    ''' the branch is fixed to BR1.
    ''' </summary>
    Private Shared Function Stored(ByVal col As String, ByVal ddc As String) As String
        Return Scalar("SELECT " & col & " FROM DEP_tDDCEntity WHERE BrID='BR1' AND DDCNo=@p0", ddc)
    End Function

    ''' <summary>A new collector of the customer saved (NC) on the checker's menu DDCENT; the reply.</summary>
    Private Shared Function Pending(ByVal cus As String) As String()
        ' Saving on Ent's menu leaves the collector pending; the reply carries the number it was
        ' saved under.
        Return Save(Fetch()(1), "evOprtnTag=NC", "DEP_tDDCEntity.CusID=" & cus, "DEP_tDDCEntity.DDCLName=Name " & cus)
    End Function

    Private Shared Function Checker(ByVal oprtn As String, ByVal ParamArray sets() As String) As String()
        ' Opens the newest DDCENT queue entry as CHECKER with operation U, then saves that reply
        ' with the given operation as the same user.
        Dim u As String = Fetch("evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCENT"))(1)
        Return Save(u, {"evOprtnTag=" & oprtn, "evUsrId=CHECKER"}.Concat(sets).ToArray())
    End Function

    <Fact> Public Sub InitPageGivesBranchAndBusinessDate()
        Dim r() As String = New OM_DDCEnty().FnInitPage(Req(Ent, "evBrId=BR7"))
        Assert.Equal({"-1", "BR7", "BR7", "2026-12-15"}, {r(0), Value(r(1), "DEP_tDDCEntity.BrID"), Value(r(1), "TBLCONTROL.OpBrID"), Value(r(1), "TBLCONTROL.BusnsDate")})
    End Sub

    <Fact> Public Sub NewCollectorGetsTheBranchsNextNumberOrTheKeyIsRefused()
        Dim r() As String = Fetch()
        Assert.Equal("-1", r(0))
        ' The expected number is the DDC sequence's LastVal for BR1 plus one, or 1 when no
        ' sequence row exists yet; with LastVal 4 the fetch must propose 5.
        Assert.Equal(CStr(CInt(If(Scalar("SELECT LastVal FROM ADM_tSeqNos WHERE Purpose='DDC' AND BrID='BR1'"), "0")) + 1), Value(r(1), "DEP_tDDCEntity.DDCNo"))
        ' An empty branch makes the fetch fail with status 0 and V001 as its only code.
        r = Fetch("DEP_tDDCEntity.BrID=")
        Assert.Equal({"0", "V001"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub CustomerIdFillsNameAndAddressOrIsRefused()
        ' Sends the TXTCusID event with only the customer ID set; the reply carries the customer's
        ' name as collector name, Add Y and the address.
        Dim Ui = Function(id As String) New OM_DDCEnty().FnCallFrmUIEvent(Req(Ent, "DEP_tDDCEntity.CusID=" & id), "TXTCusID", "TextChanged")
        Dim cus As String = Customer()
        Dim r() As String = Ui(cus)
        Assert.Equal({"-1", "Customer " & cus, "Y"}, {r(0), Value(r(1), "DEP_tDDCEntity.DDCLName"), Value(r(1), "TBLCONTROL.Add")})
        Assert.Contains("Lake Road", Value(r(1), "TBLCONTROL.Address"))
        r = Ui("C999")
        Assert.Equal({"0", "V023"}, {r(0), Codes(r(1)).Single()})
        ' Once the customer has a collector, the same lookup is refused with V002.
        Collector(cus)
        Assert.Equal("V002", Codes(Ui(cus)(1)).Single())
    End Sub

    <Fact> Public Sub RecordRulesStopTheSave()
        ' One save reports both refusals in order: V001 for the emptied number and V023 for the
        ' unknown customer.
        Assert.Equal({"V001", "V023"}, Codes(Save(Fetch()(1), "evOprtnTag=NC", "DEP_tDDCEntity.DDCNo=", "DEP_tDDCEntity.CusID=C999")(1)))
        Dim cus As String = Customer()
        Collector(cus)
        ' A second collector for a customer who already has one is refused with status 0 and V003.
        Dim r() As String = Save(Fetch()(1), "evOprtnTag=NC", "DEP_tDDCEntity.CusID=" & cus)
        Assert.Equal({"0", "V003"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub MakerSavesDirectlyOrForAChecker()
        Dim ddc As String = Collector()
        ' Collector saves on DDCENTA, so the row is approved at once with Auto as approver.
        Assert.Equal({"Y", "Auto"}, {Stored("Approve", ddc), Stored("LstApprvdBy", ddc)})
        Dim r() As String = Pending(Customer())
        Assert.Equal({"-1", "P006"}, {r(0), Codes(r(1)).Single()})
        Dim pend As String = Value(r(1), "DEP_tDDCEntity.DDCNo")
        ' The pending collector is stored with Approve N and SendToEdit Y, and exactly one queue
        ' entry is keyed by branch and number joined with "|".
        Assert.Equal({"N", "Y", "1"}, {Stored("Approve", pend), Stored("SendToEdit", pend), Scalar("SELECT COUNT(*) FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|" & pend)})
    End Sub

    <Fact> Public Sub NumberTakenMeanwhileIsReplacedAndSaid()
        ' The proposal is fetched first and Collector then uses that same number, so this save
        ' sends a taken number; the OM saves under the next one and puts P010 first among its
        ' codes.
        Dim x As String = Fetch()(1)
        Collector()
        Dim r() As String = Save(x, "evOprtnTag=NC", "DEP_tDDCEntity.CusID=" & Customer())
        Assert.Equal("P010", Codes(r(1)).First())
        Assert.Equal(CStr(CInt(Value(x, "DEP_tDDCEntity.DDCNo")) + 1), Value(r(1), "DEP_tDDCEntity.DDCNo"))
    End Sub

    <Fact> Public Sub DraftIsSavedReopenedResavedAndConfirmed()
        Dim x As String = Req(Fetch()(1), "DEP_tDDCEntity.CusID=" & Customer(), "DEP_tDDCEntity.DDCLName=Draft")
        ' NF stores the screen as a draft (P005); GF with the draft's key saves the changed name
        ' into that same draft, and G reopens it with the key kept in HDU_PK_ID.
        Assert.Equal("P005", Codes(Save(x, "evOprtnTag=NF")(1)).Single())
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        Save(x, "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & pk, "DEP_tDDCEntity.DDCLName=Draft two")
        Dim g() As String = Fetch("evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & pk)
        Assert.Equal({"-1", "Draft two", pk}, {g(0), Value(g(1), "DEP_tDDCEntity.DDCLName"), Value(g(1), "TBLCONTROLDEF.HDU_PK_ID")})
        Assert.Equal("V017", Codes(Fetch("evOprtnTag=G")(1)).Single())
        ' GC turns the draft into the stored collector and deletes the draft row.
        Assert.Equal("-1", Save(g(1), "evOprtnTag=GC")(0))
        Assert.Equal({"Draft two", "0"}, {Stored("DDCLName", Value(g(1), "DEP_tDDCEntity.DDCNo")), Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk)})
    End Sub

    <Fact> Public Sub ViewShowsTheCollectorWithAddressOrSaysNotFound()
        Dim ddc As String = Collector()
        Dim r() As String = Fetch("evOprtnTag=V", "DEP_tDDCEntity.DDCNo=" & ddc)
        Assert.Equal({"-1", ddc, "A"}, {r(0), Value(r(1), "DEP_tDDCEntity.DDCNo"), Value(r(1), "evRecAuthStatus")})
        Assert.Contains("Lake Road", Value(r(1), "TBLCONTROL.Address"))
        r = Fetch("evOprtnTag=V", "DEP_tDDCEntity.DDCNo=999")
        Assert.Equal({"0", "P019"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub CheckerOpensApprovesAndHistoryKeepsTheFormerState()
        Dim cus As String = Customer()
        Dim ddc As String = Value(Pending(cus)(1), "DEP_tDDCEntity.DDCNo")
        Dim u() As String = Fetch("evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCENT"))
        Assert.Equal({"-1", ddc}, {u(0), Value(u(1), "DEP_tDDCEntity.DDCNo")})
        Assert.Equal("P003", Codes(Checker("A")(1)).Single())
        Assert.Equal({"Y", "N", "CHECKER"}, {Stored("Approve", ddc), Stored("SendToEdit", ddc), Stored("LstApprvdBy", ddc)})
        Dim m As String = Fetch("evOprtnTag=M", "DEP_tDDCEntity.DDCNo=" & ddc)(1)
        ' A modify confirmed on DDCENT is queued (P006): the stored name stays until approval,
        ' while a modify fetch already returns the pending name.
        Assert.Equal("P006", Codes(Save(Req(m, "TBLCONTROL.OpBrID=BR1"), "evOprtnTag=MC", "DEP_tDDCEntity.DDCLName=Renamed")(1)).Single())
        Assert.Equal({"Name " & cus, "Renamed"}, {Stored("DDCLName", ddc), Value(Fetch("evOprtnTag=M", "DEP_tDDCEntity.DDCNo=" & ddc)(1), "DEP_tDDCEntity.DDCLName")})
        Checker("A")
        Assert.Equal("Renamed", Stored("DDCLName", ddc))
        ' The second approval writes the former row to DEP_tDDCEntity_H, so the newest history row
        ' still has the original name, shown with the address.
        Dim h() As String = Fetch("evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT MAX(HDU_PK_ID) FROM DEP_tDDCEntity_H WHERE DDCNo=@p0", ddc))
        Assert.Equal({"-1", "Name " & cus}, {h(0), Value(h(1), "DEP_tDDCEntity.DDCLName")})
        Assert.Contains("Lake Road", Value(h(1), "TBLCONTROL.Address"))
    End Sub

    <Fact> Public Sub MakerCannotApproveTheirOwnCollector()
        Dim ddc As String = Value(Pending(Customer())(1), "DEP_tDDCEntity.DDCNo")
        ' The U fetch and the approval are sent as MAKER, the user who saved; the reply has status
        ' -1 with P014, the collector stays unapproved and its queue entry remains.
        Dim a() As String = Save(Fetch("evOprtnTag=U", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCENT"))(1), "evOprtnTag=A")
        Assert.Equal({"-1", "P014", "N"}, {a(0), Codes(a(1)).Single(), Stored("Approve", ddc)})
        Assert.NotNull(Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|" & ddc))
    End Sub

    <Fact> Public Sub CheckerRejectsAPendingCollector()
        Dim ddc As String = Value(Pending(Customer())(1), "DEP_tDDCEntity.DDCNo")
        Assert.Equal("P004", Codes(Checker("R")(1)).Single())
        ' Rejection sets Reject Y, clears SendToEdit and removes the queue entry.
        Assert.Equal({"Y", "N", Nothing}, {Stored("Reject", ddc), Stored("SendToEdit", ddc), Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|" & ddc)})
    End Sub

    <Fact> Public Sub DeleteMarksTheCollectorDeletedOnce()
        Dim ddc As String = Collector()
        ' Deletion flags the row Deleted Y and keeps it; a second delete is refused with V017.
        Dim Del = Function() New OM_DDCEnty().FnDeleteFrmDB(Req(Ent, "evOprtnTag=D", "DEP_tDDCEntity.DDCNo=" & ddc))
        Dim r() As String = Del()
        Assert.Equal({"-1", "P002", "Y"}, {r(0), Codes(r(1)).Single(), Stored("Deleted", ddc)})
        Assert.Equal("V017", Codes(Del()(1)).Single())
    End Sub

    <Fact> Public Sub ListsGiveTheBranchsCollectorsAndHistory()
        Dim ddc As String = Collector()
        Assert.Contains("<DDCNo>" & ddc & "</DDCNo>", New OM_DDCEnty().FnRtnListItem("DDCNo", Ent))
        ' DDCNo lists the branch's collectors, and DDCHist returns a NewDataSet whose first
        ' element is DDCHist.
        Assert.StartsWith("<NewDataSet><DDCHist", New OM_DDCEnty().FnRtnListItem("DDCHist", Ent))
    End Sub
End Class
