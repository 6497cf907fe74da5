Imports OM_DEPOSITS.DEP_OM
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>Deposit accounts for the servicing screens' tests, opened through OM_DepAcctCreation as the page opens them.</summary>
Public Module ServicingAccounts
    ' Products FD01 (compounded quarterly, paid at maturity) and RD01 with their rate tables; menus DEPFD and DEPRD save directly.
    Private ReadOnly Blank As String = Req(DepAcctCreationTests.Blank)
    ''' <summary>
    ''' Numbers the customers that OpenAcct creates (S1, S2, ...). It grows for the life of the
    ''' process, so each plain INSERT gets a fresh ID.
    ''' </summary>
    Private Count As Integer

    ''' <summary>
    ''' Rows are inserted with OR IGNORE so repeated construction is harmless. The FD01 rate row
    ''' covers amounts 0 to 99999 and 0 months 7 days to 12 months 0 days at 6.5, so a 12-month FD
    ''' of 10000 finds its rate. The RD01 row has no amount bounds and covers 6 to 60 months at 6.
    ''' LN01 exists only in the product master, for the loan descriptions.
    ''' </summary>
    Public Sub Seed()
        For Each s As String In {"INSERT OR IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, PrdGrpID, CyID, Approve) VALUES ('FD01','Fixed','FD','INR','Y'), ('RD01','Recurring','RD','INR','Y'), ('LN01','Gold loan','LN','INR','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdParams (PrdID, IsMaturityReq, PerdAllowOverride, Approve) VALUES ('FD01','Y','Y','Y'), ('RD01','Y','Y','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIntParam (PrdID, IntRateType, IntCalcType, IntCmpFreq, IntRepayFreq) VALUES ('FD01','FIX','CMP','QLY','ONE'), ('RD01','FIX','CMP','QLY','ONE')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, IsRevActLvl, Approve) VALUES ('FD01','INR','CRDT','2026-01-01','2','Y','Y'), ('RD01','INR','CRDT','2026-01-01','3','N','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIRDetl (PK_ID, IRID, AmtFrom, AmtTo, DurFromMns, DurFromDays, DurToMns, DurToDays, IntRate) VALUES (2,'2',0,99999,0,7,12,0,6.5), (4,'3',NULL,NULL,6,0,60,0,6)",
                                 "INSERT OR IGNORE INTO ADM_tBranchMst VALUES ('BR1','Main branch')",
                                 "INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq, PrdID, ScrID) VALUES ('DEPFD','N','FD01','SCRFD'), ('DEPRD','N','RD01','SCRRD')"}
            Sql(s)
        Next
    End Sub

    ''' <summary>A 12-month account for a new customer, saved (NC) on the product's menu: an FD of 10000 or an RD of 1000 a month. Its AcctID.</summary>
    Public Function OpenAcct(ByVal prd As String) As String
        Count += 1
        Dim cus As String = "S" & Count
        Sql("INSERT INTO CUS_tCusMst VALUES ('BR1', @p0, 'Customer ' || @p0, '', '')", cus)
        Sql("INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddTypeID, Addr1, Approve) VALUES ('Cus', @p0, '', 'RES', 'Main Road', 'Y')", cus)
        ' The first two entries choose the menu and screen for FnInitPage. The third is the amount
        ' field of that product: DepAmt for FD01, InstallAmt for RD01.
        Dim menu() As String = If(prd = "FD01", {"evMnuId=DEPFD", "evScrId=SCRFD", "DEP_tDepAcctMst.DepAmt=10000"}, {"evMnuId=DEPRD", "evScrId=SCRRD", "DEP_tDepAcctMst.InstallAmt=1000"})
        Dim x As String = New OM_DepAcctCreation().FnInitPage(Req(Blank, menu))(1)
        ' Only the amount, from menu.Skip(2), is repeated on the new fetch, together with the
        ' product and the 12-month period.
        x = New OM_DepAcctCreation().FnFetchFrmDB(Req(x, {"evOprtnTag=N", "DEP_tDepAcctMst.PrdID=" & prd, "DEP_tDepAcctMst.PerdMnth=12", "DEP_tDepAcctMst.PerdDays=0"}.Concat(menu.Skip(2)).ToArray()))(1)
        ' The account is a self account (SLF) of the new customer.
        x = New OM_DepAcctCreation().FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.CusID=" & cus, "DEP_tDepAcctMst.AccType=SLF"), "TXTCusID", "TextChanged")(1)
        Return Value(New OM_DepAcctCreation().FnSetToDB(Req(x, "evOprtnTag=NC"), False)(1), "DEP_tDepAcctMst.AcctID")
    End Function

    ''' <summary>The queue entry of a change to FD account acct.</summary>
    Public Function Queued(ByVal acct As String) As String
        ' The key is fixed to FD01, so an RD account's queue entry is never found here.
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|FD01|" & acct)
    End Function
End Module

''' <summary>The jobs of the lien screen, each through OM_LienMarking as the page calls it.</summary>
Public Class LienMarkingTests
    Implements IClassFixture(Of FreshDatabase)

    ' Screen DEP_sLienMrk (group DEP); menu LIEN goes through a checker, LIEND saves directly. Loan accounts L1, L2.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>DEP_sLienMrk</evScrId><evUsrId>MAKER</evUsrId><evMnuId>LIEN</evMnuId><evDateTime>2026-12-16 09:00:00</evDateTime><evBusnsDt>2026-12-16</evBusnsDt>" &
        "<evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
        "<SAM_tLienRefDet><BrID>BR1</BrID><PrdID>FD01</PrdID><AcctID/><DBrID/><DPrdID/><DAcctID/><LienBrID/><LienPrdID/><LienAcctID/><DLienBrID/><DLienPrdID/><DLienAcctID/><LienMrkDt/><LienCancDt/></SAM_tLienRefDet>" &
        "<DEP_tDepAcctMst><DepAmt/><MatDt/></DEP_tDepAcctMst><TBLCONTROL><Scrid/><OpBrId/><BusnsDt/><GrdLienDetails_GrdXml/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>" &
        "<TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"

    Public Sub New()
        Tests.ServicingAccounts.Seed()
        ' Loan L1 (8000, expiring 2027-12-31) and L2 (2000, 2027-06-30). The View grid reports
        ' these amounts and dates.
        Sql("INSERT OR IGNORE INTO LON_tLoanAcctMst VALUES ('BR1','LN01','L1','Loan one',8000,'2027-12-31'), ('BR1','LN01','L2','Loan two',2000,'2027-06-30')")
        ' LIEN needs a checker, and LIEND does not.
        Sql("INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq) VALUES ('LIEN','Y'), ('LIEND','N')")
    End Sub

    Private Shared Function Keyed(ByVal oprtn As String, ByVal acct As String, ByVal ParamArray sets() As String) As String
        ' The operation tag and deposit account come first, and extra settings follow them.
        Return Req(Blank, {"evOprtnTag=" & oprtn, "SAM_tLienRefDet.AcctID=" & acct}.Concat(sets).ToArray())
    End Function

    ''' <summary>Grid rows (LienID, loan account, amount, GrdRecStatus), the grid XML, with a row added.</summary>
    Private Shared Function Grid(ByVal rows As String, ByVal ParamArray add() As String) As String
        ' Each added row is "LienID|loan account|amount|status", split on "|". For example,
        ' "|L1|5000|NI" gives LienID "", LienAcctID L1, LienAmt 5000 and GrdRecStatus NI. New rows
        ' go before the closing tag, so rows already in the grid stay. A Nothing grid starts
        ' empty. Every row uses BR1/LN01 and the mark date 2026-12-16.
        Return If(rows, "<NewDataSet></NewDataSet>").Replace("</NewDataSet>", String.Concat(add.Select(Function(r) String.Format("<ITEMDET LienID=""{0}"" LienBrID=""BR1"" LienPrdID=""LN01"" LienAcctID=""{1}"" LienAmt=""{2}"" LienMrkDt=""2026-12-16"" LienCancDt="""" GrdRecStatus=""{3}"" />", r.Split("|"c)))) & "</NewDataSet>")
    End Function

    Private Shared Function Save(ByVal xml As String, ByVal oprtn As String, ByVal ParamArray sets() As String) As String()
        ' The operation tag comes first, so later settings such as evUsrId apply on top of the
        ' request.
        Return New OM_LienMarking().FnSetToDB(Req(xml, {"evOprtnTag=" & oprtn}.Concat(sets).ToArray()), False)
    End Function

    Private Shared Function Fetch(ByVal xml As String) As String()
        Return New OM_LienMarking().FnFetchFrmDB(xml)
    End Function

    ''' <summary>Liens of loan L1 of 5000 marked on a new FD on the menu (LIEND: authorised at once; LIEN: pending, then approved by CHECKER).</summary>
    Private Shared Function Marked(ByVal menu As String) As String
        Dim acct As String = OpenAcct("FD01")
        Dim n As String = Fetch(Keyed("N", acct, "evMnuId=" & menu))(1)
        ' One lien of 5000 on loan L1, with an empty LienID for a new row.
        Save(n, "NC", "TBLCONTROL.GrdLienDetails_GrdXml=" & Grid(Nothing, "|L1|5000|NI"))
        ' The approval request is built from Keyed, not from a fetched screen, and carries no
        ' queue key.
        If menu = "LIEN" Then Save(Keyed("A", acct, "evUsrId=CHECKER"), "A")
        Return acct
    End Function

    Private Shared Function Liens(ByVal acct As String, ByVal cols As String) As String()
        ' Sorting on CAST(LienID AS INTEGER) keeps "10" after "9". Each row becomes its chosen
        ' columns joined by "|", for example "L1|5000|N|Y".
        Return Sql("SELECT " & cols & " FROM SAM_tLienRefDet WHERE PrdID='FD01' AND AcctID=@p0 ORDER BY CAST(LienID AS INTEGER)", acct).Select().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    <Fact> Public Sub InitPageGivesGroupBranchAndDates()
        Dim r() As String = New OM_LienMarking().FnInitPage(Req(Blank, "evBrId=BR7"))
        ' Scrid gives the group DEP. The branch comes from evBrId, and the mark date comes from
        ' the business date 2026-12-16.
        Assert.Equal({"-1", "DEP", "BR7", "2026-12-16"}, {r(0), Value(r(1), "TBLCONTROL.Scrid"), Value(r(1), "SAM_tLienRefDet.BrID"), Value(r(1), "SAM_tLienRefDet.LienMrkDt")})
    End Sub

    <Fact> Public Sub NewLienOpensTheAccountWithItsNamesOrRefusesIt()
        Dim acct As String = OpenAcct("FD01")
        Dim r() As String = Fetch(Keyed("N", acct))
        ' DAcctID is the applicant name stored on the deposit, and DPrdID is the product's
        ' PrdDesc.
        Assert.Equal({"-1", Scalar("SELECT ApplntLName FROM DEP_tDepAcctMst WHERE PrdID='FD01' AND AcctID=@p0", acct), "Fixed"}, {r(0), Value(r(1), "SAM_tLienRefDet.DAcctID"), Value(r(1), "SAM_tLienRefDet.DPrdID")})
        r = Fetch(Keyed("N", "999"))
        ' The unknown account returns "1", not the "0" of the event and save refusals.
        Assert.Equal({"1", "V002"}, {r(0), Codes(r(1)).Single()})
        ' Empty AcctID and PrdID each give V001.
        Assert.Equal({"V001", "V001"}, Codes(Fetch(Keyed("M", "", "SAM_tLienRefDet.PrdID="))(1)))
    End Sub

    <Fact> Public Sub LienAccountEventGivesDepositAndLoanNamesOrRefusesTheAccount()
        Dim acct As String = OpenAcct("FD01")
        Dim r() As String = New OM_LienMarking().FnCallFrmUIEvent(Keyed("N", acct, "SAM_tLienRefDet.LienBrID=BR1", "SAM_tLienRefDet.LienPrdID=LN01", "SAM_tLienRefDet.LienAcctID=L1"), "TXTLienAcctID", "TextChanged")
        ' The deposit amount 10000 comes from the FD, and the names come from the loan master and
        ' the product master.
        Assert.Equal({"-1", "10000", "Loan one", "Gold loan"}, {r(0), Value(r(1), "DEP_tDepAcctMst.DepAmt"), Value(r(1), "SAM_tLienRefDet.DLienAcctID"), Value(r(1), "SAM_tLienRefDet.DLienPrdID")})
        r = New OM_LienMarking().FnCallFrmUIEvent(Keyed("N", "999", "SAM_tLienRefDet.LienAcctID=L1"), "TXTLienAcctID", "TextChanged")
        ' The lien event refuses an unknown deposit with V002 even when the loan exists.
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal("-1", New OM_LienMarking().FnCallFrmUIEvent(Keyed("N", acct), "btnHidden", "ServerClick")(0))
    End Sub

    <Fact> Public Sub MakerMarksLiensAndCheckerOpensAndApprovesThem()
        Dim acct As String = OpenAcct("FD01")
        ' Blank's menu is LIEN, so both rows wait for the checker.
        Dim r() As String = Save(Fetch(Keyed("N", acct))(1), "NC", "TBLCONTROL.GrdLienDetails_GrdXml=" & Grid(Nothing, "|L1|5000|NI", "|L2|500|NI"))
        Assert.Equal("-1", r(0))
        ' Liens are stored unapproved and flagged (N|Y).
        Assert.Equal({"L1|5000|N|Y", "L2|500|N|Y"}, Liens(acct, "LienAcctID, LienAmt, Approve, SendToEdit"))
        ' The checker's U fetch finds the change by its queue key and shows the pending grid.
        Dim u() As String = Fetch(Keyed("U", acct, "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.ServicingAccounts.Queued(acct)))
        Assert.Equal("Y", Value(u(1), "evRecPending"))
        Assert.Contains("LienAcctID=""L2"" LienAmt=""500""", Value(u(1), "TBLCONTROL.GrdLienDetails_GrdXml"))
        ' The maker's own approval is refused with P014, and u(1) stays usable.
        Assert.Equal("P014", Codes(Save(u(1), "A", "evUsrId=MAKER")(1)).Single())
        Dim a() As String = Save(u(1), "A")
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Single()})
        ' Every lien is now approved, unflagged and signed by CHECKER.
        Assert.Equal({"Y|N|CHECKER", "Y|N|CHECKER"}, Liens(acct, "Approve, SendToEdit, LstApprvdBy"))
        Assert.Null(Tests.ServicingAccounts.Queued(acct))
    End Sub

    <Fact> Public Sub ViewShowsAuthorisedLiensWithDepositAndLoanOrReportsNone()
        Dim acct As String = Marked("LIEN")
        Dim r() As String = Fetch(Keyed("V", acct))
        Assert.Equal({"-1", "A"}, {r(0), Value(r(1), "evRecAuthStatus")})
        ' View joins each lien with its deposit (DepAmt 10000, MatDt empty) and loan (LnAmt 8000,
        ' expiry 2027-12-31). GrdRecStatus is empty.
        Assert.Contains("LienAcctID=""L1"" LienAmt=""5000"" LienMrkDt=""2026-12-16"" LienCancDt="""" GrdRecStatus="""" DepAmt=""10000"" MatDt="""" LnAmt=""8000"" ExpiryDt=""2027-12-31""", Value(r(1), "TBLCONTROL.GrdLienDetails_GrdXml"))
        ' An FD with no authorised liens gives V017.
        Assert.Equal("V017", Codes(Fetch(Keyed("V", OpenAcct("FD01")))(1)).Single())
    End Sub

    <Fact> Public Sub PendingChangeIsShownOnModifyAndCheckerRejectsIt()
        Dim acct As String = Marked("LIEN")
        Dim m As String = Fetch(Keyed("M", acct))(1)
        Dim grd As String = Value(m, "TBLCONTROL.GrdLienDetails_GrdXml")
        ' The fetched grid is changed in place (5000 to 6000) and a new L2 lien of 700 is
        ' appended.
        Assert.Equal("P001", Codes(Save(m, "MC", "TBLCONTROL.GrdLienDetails_GrdXml=" & Grid(grd.Replace("5000", "6000"), "|L2|700|NI"))(1)).Single())
        ' The table keeps the authorised 5000, flagged SendToEdit Y, while the new 700 row is
        ' stored unapproved. The 6000 is held as the pending change.
        Assert.Equal({"5000|Y|Y", "700|N|Y"}, Liens(acct, "LienAmt, Approve, SendToEdit"))
        m = Fetch(Keyed("M", acct))(1)
        Assert.Equal("Y", Value(m, "evRecModifiedStatus"))
        ' Modify now shows the pending value 6000.
        Assert.Contains("6000", Value(m, "TBLCONTROL.GrdLienDetails_GrdXml"))
        Dim other() As String = Fetch(Keyed("M", acct, "evBrId=BR2"))
        ' Another branch gets status "6" and P010.
        Assert.Equal({"6", "P010"}, {other(0), Codes(other(1)).Single()})
        Dim r() As String = Save(m, "R", "evUsrId=CHECKER")
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Single()})
        ' Rejection clears the flag on the 5000 lien. The 700 row stays unapproved with Reject Y.
        Assert.Equal({"5000|Y|N|N", "700|N|Y|N"}, Liens(acct, "LienAmt, Approve, Reject, SendToEdit"))
        Assert.Null(Tests.ServicingAccounts.Queued(acct))
        ' A second rejection, with nothing queued, throws.
        Assert.ThrowsAny(Of Exception)(Function() Save(Keyed("R", acct, "evUsrId=CHECKER"), "R"))
    End Sub

    <Fact> Public Sub DirectNewLiensAreAuthorisedWithNothingQueued()
        Dim acct As String = Marked("LIEND")
        ' LIEND stores the lien approved and unflagged.
        Assert.Equal({"5000|Y|N"}, Liens(acct, "LienAmt, Approve, SendToEdit"))
        Assert.Null(Tests.ServicingAccounts.Queued(acct))
    End Sub

    <Fact> Public Sub DirectChangeAppliesNewAndChangedLiensKeepingHistoryShownByH()
        Dim acct As String = Marked("LIEND")
        Dim m As String = Fetch(Keyed("M", acct, "evMnuId=LIEND"))(1)
        ' Two L2 rows with different amounts are accepted side by side.
        Dim grd As String = Grid(Value(m, "TBLCONTROL.GrdLienDetails_GrdXml").Replace("5000", "6000"), "|L2|700|NI", "|L2|800|NI")
        Assert.Equal("P001", Codes(Save(m, "MC", "evMnuId=LIEND", "TBLCONTROL.GrdLienDetails_GrdXml=" & grd)(1)).Single())
        ' A direct change applies the edit and both additions at once, all approved.
        Assert.Equal({"6000|Y|N", "700|Y|N", "800|Y|N"}, Liens(acct, "LienAmt, Approve, SendToEdit"))
        ' The earliest history row for the account is the state before this change.
        Dim pk As String = Scalar("SELECT MIN(HDU_PK_ID) FROM SAM_tLienRefDet_H WHERE AcctID=@p0 AND PrdID='FD01'", acct)
        Assert.Contains("<HDU_PK_ID>" & pk & "</HDU_PK_ID>", New OM_LienMarking().FnRtnListItem("LienHist", Blank))
        Dim h() As String = Fetch(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        ' Splitting on "<ITEMDET" counts the rows (pieces minus one): exactly one lien, at 5000.
        Assert.Equal({"-1", "1"}, {h(0), CStr(Value(h(1), "TBLCONTROL.GrdLienDetails_GrdXml").Split({"<ITEMDET"}, StringSplitOptions.None).Length - 1)})
        Assert.Contains("LienAmt=""5000""", Value(h(1), "TBLCONTROL.GrdLienDetails_GrdXml"))
        ' An unknown history key gives V017.
        Assert.Equal("V017", Codes(Fetch(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=999"))(1)).Single())
    End Sub

    <Fact> Public Sub DraftIsSavedReopenedResavedAndConfirmed()
        Dim acct As String = OpenAcct("FD01")
        Dim x As String = Req(Fetch(Keyed("N", acct))(1), "TBLCONTROL.GrdLienDetails_GrdXml=" & Grid(Nothing, "|L1|100|NI"))
        ' NF stores a draft (P005) and writes no lien.
        Dim nf() As String = Save(x, "NF")
        Assert.Equal({"-1", "P005"}, {nf(0), Codes(nf(1)).Single()})
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        ' GF with the draft key replaces the draft's grid, here setting the amount to 250.
        Dim gf() As String = Save(x, "GF", "TBLCONTROLDEF.HDU_PK_ID=" & pk, "TBLCONTROL.GrdLienDetails_GrdXml=" & Grid(Nothing, "|L1|250|NI"))
        Assert.Equal({"-1", "P005"}, {gf(0), Codes(gf(1)).Single()})
        ' G needs only the draft key, because the account number comes back from the draft.
        Dim g() As String = Fetch(Keyed("G", "", "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Equal({acct, pk}, {Value(g(1), "SAM_tLienRefDet.AcctID"), Value(g(1), "TBLCONTROLDEF.HDU_PK_ID")})
        Assert.Equal("-1", Save(g(1), "GC")(0))
        ' GC on menu LIEN writes the 250 lien unapproved.
        Assert.Equal({"250|N"}, Liens(acct, "LienAmt, Approve"))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
    End Sub

    <Fact> Public Sub RecordRulesStopANewLien()
        Dim acct As String = OpenAcct("FD01")
        ' An empty loan account gives V001 and the amount "x" gives V004, and the save stops with
        ' "0".
        Dim r() As String = Save(Fetch(Keyed("N", acct))(1), "NC", "TBLCONTROL.GrdLienDetails_GrdXml=" & Grid(Nothing, "||x|NI"))
        Assert.Equal({"0", "V001", "V004"}, {r(0)}.Concat(Codes(r(1))).ToArray())
        ' Saving with no grid at all gives V001.
        Assert.Equal("V001", Codes(Save(Fetch(Keyed("N", acct))(1), "NC")(1)).Single())
        Assert.Empty(Liens(acct, "LienID"))
    End Sub

    <Fact> Public Sub DeleteRemovesWhatIsNotAuthorisedOnly()
        Dim acct As String = Marked("LIEN")
        Dim d() As String = New OM_LienMarking().FnDeleteFrmDB(Keyed("D", acct))
        ' An authorised lien cannot be deleted (V099).
        Assert.Equal({"0", "V099"}, {d(0), Codes(d(1)).Single()})
        ' The modify grid carries only the new L2 lien of 700.
        Save(Fetch(Keyed("M", acct))(1), "MC", "TBLCONTROL.GrdLienDetails_GrdXml=" & Grid(Nothing, "|L2|700|NI"))
        Assert.Equal("P002", Codes(New OM_LienMarking().FnDeleteFrmDB(Keyed("D", acct))(1)).Single())
        ' The delete drops the unapproved 700 row and the queue entry. The authorised 5000 lien
        ' remains, with its flag cleared.
        Assert.Equal({"5000|N"}, Liens(acct, "LienAmt, SendToEdit"))
        Assert.Null(Tests.ServicingAccounts.Queued(acct))
    End Sub
End Class
