Imports System.Xml.Linq
Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>The jobs of the authorised signatories screen, each through OM_AuthoriseDetails as the page calls it.</summary>
Public Class AuthoriseDetailsTests
    Implements IClassFixture(Of FreshDatabase)

    ''' <summary>
    ''' The request every test starts from: an event header for user MAKER on menu AUT at branch BR1
    ''' with today's date, account-link and person sections keyed to BR1 and FD01 with empty ids,
    ''' empty grid and control fields, and an empty TBLOMTASK block where the page reports control
    ''' states. Each test sets the operation tag, account, grid and any other fields on top of it.
    ''' </summary>
    Private Shared ReadOnly Blank As String = "<DETAIL><EVENTVAR><evUsrId>MAKER</evUsrId><evMnuId>AUT</evMnuId><evDateTime>" & Today & " 11:00:00</evDateTime><evLogDt>" & Today & "</evLogDt><evOprtnTag/><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR>" &
        "<DEP_tAcctAuthLnk><BrID>BR1</BrID><PrdID>FD01</PrdID><AcctID/><DBrID/><DPrdID/><DAcctID/></DEP_tAcctAuthLnk><DEP_tAuthoriseDetl><AuthBrID>BR1</AuthBrID><AuthID/><Title/><initial/><ApplntLName/></DEP_tAuthoriseDetl>" &
        "<TBLCONTROL><oprtnbr/><GrdAuthDet_GrdXml/><GrdAuthDet_DelRows/><IfExists/><AuthAdd/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF>" &
        "<TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so the seed runs before each test,
    ''' while the FreshDatabase fixture is one instance shared by the whole class.
    ''' </summary>
    Public Sub New()
        AcctLinkData.Seed()
    End Sub

    ''' <summary>
    ''' Every call in the tests gets its own page object, so what a later call sees comes through
    ''' the database or the request passed in.
    ''' </summary>
    Private Shared Function Om() As OM_AuthoriseDetails
        Return New OM_AuthoriseDetails()
    End Function

    ''' <summary>A grid row: a person new to the bank (id "") with an address, or a stored one.</summary>
    Private Shared Function Person(ByVal id As String, ByVal name As String, Optional ByVal addr1 As String = "") As String
        ' The address travels escaped inside the AuthAddress attribute as a NewDataSet holding one
        ' ITEMDET of type RES in Pune with STATUS I. With no address given, the attribute stays
        ' empty.
        Dim addr As String = If(addr1 = "", "", "&lt;NewDataSet&gt;&lt;ITEMDET AddTypeID='RES' Addr1='" & addr1 & "' City='Pune' STATUS='I' /&gt;&lt;/NewDataSet&gt;")
        ' An empty id marks a person new to the bank and gives IfExists N, and any id gives Y. For
        ' example, Person("", "X") yields AuthID="" IfExists="N" AuthAddress="". Every row carries
        ' GrdRecStatus NI.
        Return "AuthBrID=""BR1"" AuthID=""" & id & """ Title=""MR"" initial=""K"" ApplntLName=""" & name & """ IfExists=""" & If(id = "", "N", "Y") & """ AuthAddress=""" & addr & """ GrdRecStatus=""NI"""
    End Function

    ''' <summary>
    ''' The operation tag and account id are placed before the caller's extra settings, which follow
    ''' them in order.
    ''' </summary>
    Private Shared Function Keyed(ByVal oprtn As String, ByVal acct As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"evOprtnTag=" & oprtn, "DEP_tAcctAuthLnk.AcctID=" & acct}.Concat(sets).ToArray())
    End Function

    ''' <summary>
    ''' The grid goes in TBLCONTROL.GrdAuthDet_GrdXml ahead of any extra settings, such as
    ''' evMnuId=AUTA. The result's first element is "-1" when a save goes through and "0" when it is
    ''' refused in these tests.
    ''' </summary>
    Private Shared Function Save(ByVal oprtn As String, ByVal acct As String, ByVal grd As String, ByVal ParamArray sets() As String) As String()
        Return Om().FnSetToDB(Keyed(oprtn, acct, {"TBLCONTROL.GrdAuthDet_GrdXml=" & grd}.Concat(sets).ToArray()))
    End Function

    ''' <summary>The account's signatories as "name:link Approve:person Approve", by AuthID.</summary>
    Private Shared Function Signatories(ByVal acct As String) As String
        ' The inner select orders the links by AuthID read as a number, so "10" follows "9". Each
        ' signatory then comes out as name, link Approve and person Approve, joined by spaces.
        Return Scalar("SELECT group_concat(p.ApplntLName || ':' || l.Approve || ':' || p.Approve, ' ') FROM (SELECT * FROM DEP_tAcctAuthLnk WHERE AcctID=@p0 ORDER BY CAST(AuthID AS INTEGER)) l JOIN DEP_tAuthoriseDetl p ON p.AuthID=l.AuthID", acct)
    End Function

    Private Shared Function AuthID(ByVal name As String) As String
        ' The person is found by last name alone, which is why every test uses names that no other
        ' test uses.
        Return Scalar("SELECT AuthID FROM DEP_tAuthoriseDetl WHERE ApplntLName=@p0", name)
    End Function

    Private Shared Function Addresses(ByVal name As String) As String
        ' A signatory's addresses are the SAM_tAddDetl rows with PURPOSE AUTH whose ID is the
        ' person's AuthID, each given as "Addr1:Approve".
        Return Scalar("SELECT group_concat(Addr1 || ':' || Approve, ' ') FROM SAM_tAddDetl WHERE PURPOSE='AUTH' AND ID=@p0", AuthID(name))
    End Function

    <Fact> Public Sub InitPageGivesTheBranch()
        ' The event branch BR7 comes back as both the operating branch and the signatory branch.
        Dim r() As String = Om().FnInitPage(Req(Blank, "evBrId=BR7"))
        Assert.Equal({"-1", "BR7", "BR7"}, {r(0), Value(r(1), "TBLCONTROL.oprtnbr"), Value(r(1), "DEP_tAuthoriseDetl.AuthBrID")})
    End Sub

    <Fact> Public Sub NewEntryGivesTheAccountWithTheIdFieldDisabledOrRefusesTheKey()
        ' For an open account, N answers -1, fills DBrID with the branch name and disables
        ' TXTAuthID. An empty account on product X gives V001, and account 999 gives V002.
        Dim r() As String = Om().FnFetchFrmDB(Keyed("N", OpenAccount()))
        Assert.Equal({"-1", "Main branch"}, {r(0), Value(r(1), "DEP_tAcctAuthLnk.DBrID")})
        Assert.Contains("<CTLID>TXTAuthID</CTLID><ENABLE>n</ENABLE>", r(1))
        Assert.Equal({"V001", "V002"}, Codes(Om().FnFetchFrmDB(Keyed("N", "", "DEP_tAcctAuthLnk.PrdID=X"))(1)).Concat(Codes(Om().FnFetchFrmDB(Keyed("N", "999"))(1))).ToArray())
    End Sub

    <Fact> Public Sub IfExistsSwitchesTheIdField()
        Assert.Contains("<CTLID>TXTAuthID</CTLID><ENABLE>y</ENABLE>", Om().FnCallFrmUIEvent(Req(Blank, "TBLCONTROL.IfExists=Y"), "CHKIfExists", "Click")(1))
        Assert.Contains("<CLEARCTL>y</CLEARCTL><FOCUSTOCTRL>TXTAuthBrID</FOCUSTOCTRL>", Om().FnCallFrmUIEvent(Req(Blank, "TBLCONTROL.IfExists=N"), "CHKIfExists", "Click")(1))
    End Sub

    <Fact> Public Sub MakerSavesNewSignatoriesWithNumbersAndAddressesAndViewShowsThem()
        Dim acct As String = OpenAccount()
        ' Two new people are saved, the first with an address and the second without.
        Dim r() As String = Save("NC", acct, Grid(Person("", "Sunil Shah", "1 Mill Road"), Person("", "Neha Shah")))
        Assert.Equal("-1", r(0))
        ' The last message names the id given to the last person in the grid.
        Assert.Equal("AuthID is : " & AuthID("Neha Shah"), XDocument.Parse(r(1)).Descendants("MSGDESC").Last().Value)
        ' Under menu AUT the save takes effect at once: link, person and address are all approved
        ' (Y).
        Assert.Equal({"Sunil Shah:Y:Y Neha Shah:Y:Y", "1 Mill Road:Y"}, {Signatories(acct), Addresses("Sunil Shah")})
        Dim v() As String = Om().FnFetchFrmDB(Keyed("V", acct))
        Assert.Equal("-1", v(0))
        Assert.Contains("1 Mill Road", Value(v(1), "TBLCONTROL.GrdAuthDet_GrdXml"))
        ' Viewing an account that has no signatories answers 0 with P019 as its only code.
        v = Om().FnFetchFrmDB(Keyed("V", OpenAccount()))
        Assert.Equal({"0", "P019"}, {v(0), Codes(v(1)).Single()})
    End Sub

    <Fact> Public Sub DirectCreateLeavesTheAddressesAuthorised()
        Save("NC", OpenAccount(), Grid(Person("", "Tara Bose", "5 Bay Road")))
        ' A direct create leaves the address approved with SendToEdit N.
        Assert.Equal("5 Bay Road:Y:N", Scalar("SELECT Addr1 || ':' || Approve || ':' || SendToEdit FROM SAM_tAddDetl WHERE PURPOSE='AUTH' AND ID=@p0", AuthID("Tara Bose")))
    End Sub

    <Fact> Public Sub AuthIdFillsTheStoredPersonOrIsRefused()
        Save("NC", OpenAccount(), Grid(Person("", "Gita Rao", "3 Hill Road")))
        ' With IfExists Y, a stored AuthID fills in the person's name and address. Without it, the
        ' unknown id 999 is refused with V002 alone.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tAuthoriseDetl.AuthID=" & AuthID("Gita Rao"), "TBLCONTROL.IfExists=Y"), "TXTAuthID", "TextChanged")
        Assert.Equal({"-1", "Gita Rao"}, {r(0), Value(r(1), "DEP_tAuthoriseDetl.ApplntLName")})
        Assert.Contains("3 Hill Road", Value(r(1), "TBLCONTROL.AuthAdd"))
        r = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tAuthoriseDetl.AuthID=999"), "TXTAuthID", "TextChanged")
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub RecordRulesStopTheSave()
        Dim acct As String = OpenAccount()
        ' An empty name gives V001 and an unstored id gives V002. Both are reported together, and
        ' nothing is written.
        Dim r() As String = Save("NC", acct, Grid(Person("", ""), Person("999", "Nobody")))
        Assert.Equal({"0", "V001", "V002"}, {r(0)}.Concat(Codes(r(1))).ToArray())
        Assert.Empty(Signatories(acct))
    End Sub

    <Fact> Public Sub DirectModificationKeepsHistoryShownByH()
        Dim acct As String = OpenAccount()
        Save("NC", acct, Grid(Person("", "Ravi Patel", "9 Park Road"), Person("", "Omar Khan")))
        ' M returns the stored grid for editing. The test then renames one person, changes their
        ' address, drops the second row, appends a new person and saves with MC.
        Dim m() As String = Om().FnFetchFrmDB(Keyed("M", acct))
        Dim grd As String = Value(m(1), "TBLCONTROL.GrdAuthDet_GrdXml")
        grd = grd.Replace("Ravi Patel", "Ravi K Patel").Replace("9 Park Road", "9A Park Road")
        ' The cut starts at the ITEMDET that opens the second person's row, so that row and
        ' everything after it go. The grid is then closed again with the same "</Newdataset>"
        ' spelling the fetched grid uses.
        grd = grd.Remove(grd.LastIndexOf("<ITEMDET", grd.IndexOf("Omar Khan"))) & "<ITEMDET " & Person("", "Lata Menon") & " /></Newdataset>"
        Dim r() As String = Om().FnSetToDB(Req(m(1), "evOprtnTag=MC", "TBLCONTROL.GrdAuthDet_GrdXml=" & grd))
        ' A successful modification ends its codes with P001.
        Assert.Equal({"-1", "P001"}, {r(0), Codes(r(1)).Last()})
        Assert.Equal({"Ravi K Patel:Y:Y Lata Menon:Y:Y", "9A Park Road:Y"}, {Signatories(acct), Addresses("Ravi K Patel")})
        ' The newest history key for the account must be offered by FnRtnListItem("AuthDetHist").
        ' Opening H with that key shows the grid as it was before the change: the old name, the
        ' dropped person and the old address.
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM DEP_tAcctAuthLnk_H WHERE AcctID=@p0", acct)
        Assert.Contains(">" & pk & "<", Om().FnRtnListItem("AuthDetHist", Blank))
        Dim h As String = Value(Om().FnFetchFrmDB(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))(1), "TBLCONTROL.GrdAuthDet_GrdXml")
        Assert.Equal({True, True, True}, {h.Contains("""Ravi Patel"""), h.Contains("Omar Khan"), h.Contains("9 Park Road")})
    End Sub

    <Fact> Public Sub DirectModificationAddsAPersonWithTwoAddressLines()
        Dim acct As String = OpenAccount()
        Save("NC", acct, Grid(Person("", "Anil Joshi")))
        Dim m As String = Om().FnFetchFrmDB(Keyed("M", acct))(1)
        ' A second ITEMDET of type OFF is inserted before the escaped closing tag, so one person
        ' carries two addresses. Both are stored approved.
        Dim two As String = Person("", "Rina Joshi", "2 Lake Road").Replace(" /&gt;&lt;/", " /&gt;&lt;ITEMDET AddTypeID='OFF' Addr1='8 Fort Street' City='Pune' STATUS='I' /&gt;&lt;/")
        Dim r() As String = Om().FnSetToDB(Req(m, "evOprtnTag=MC", "TBLCONTROL.GrdAuthDet_GrdXml=" & Value(m, "TBLCONTROL.GrdAuthDet_GrdXml").Replace("</Newdataset>", "<ITEMDET " & two & " /></Newdataset>")))
        Assert.Equal({"-1", "P001", "2 Lake Road:Y 8 Fort Street:Y"}, {r(0), Codes(r(1)).Last(), Addresses("Rina Joshi")})
        ' G with a draft key that does not exist answers 0.
        Assert.Equal("0", Om().FnFetchFrmDB(Keyed("G", acct, "TBLCONTROLDEF.HDU_PK_ID=999"))(0))
    End Sub

    <Fact> Public Sub PendingSignatoriesWinOnModifyAndCheckerApprovesThem()
        Dim acct As String = OpenAccount()
        ' Under menu AUTA the save waits for a checker: link, person and address stay N until
        ' approval.
        Save("NC", acct, Grid(Person("", "Asha Menon", "4 Ring Road")), "evMnuId=AUTA")
        Assert.Equal({"Asha Menon:N:N", "4 Ring Road:N"}, {Signatories(acct), Addresses("Asha Menon")})
        Dim m() As String = Om().FnFetchFrmDB(Keyed("M", acct, "evMnuId=AUTA"))
        Assert.Equal({"-1", "Y"}, {m(0), Value(m(1), "evRecPending")})
        ' The checker opens the queued change through U by its queue key. Sending A on that
        ' response gives P003, sets every flag to Y and empties the queue.
        Dim u() As String = Om().FnFetchFrmDB(Keyed("U", acct, "evMnuId=AUTA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.AcctLinkData.Queued(acct)))
        Assert.Contains("Asha Menon", Value(u(1), "TBLCONTROL.GrdAuthDet_GrdXml"))
        Dim a() As String = Om().FnSetToDB(Req(u(1), "evOprtnTag=A"))
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Single()})
        Assert.Equal({"Asha Menon:Y:Y", "4 Ring Road:Y"}, {Signatories(acct), Addresses("Asha Menon")})
        Assert.Null(Tests.AcctLinkData.Queued(acct))
    End Sub

    <Fact> Public Sub MakerCannotApproveTheirOwnChange()
        Dim acct As String = OpenAccount()
        Save("NC", acct, Grid(Person("", "Meera Nair")), "evMnuId=AUTA")
        ' When the maker tries to approve their own change, the status is still -1 but the code is
        ' P014, the flags stay N and the change stays queued.
        Dim a() As String = Om().FnSetToDB(Keyed("A", acct, "evMnuId=AUTA"))
        Assert.Equal({"-1", "P014", "Meera Nair:N:N"}, {a(0), Codes(a(1)).Single(), Signatories(acct)})
        Assert.NotNull(Tests.AcctLinkData.Queued(acct))
    End Sub

    <Fact> Public Sub CheckerRejectsAPendingChange()
        Dim acct As String = OpenAccount()
        ' The signatories are saved approved first. A modification with MC then sets SendToEdit Y
        ' on the link. A rejection by CHECKER answers P004, keeps the stored name, resets
        ' SendToEdit to N and clears the queue.
        Save("NC", acct, Grid(Person("", "Kiran Das")))
        Dim m As String = Om().FnFetchFrmDB(Keyed("M", acct, "evMnuId=AUTA"))(1)
        Om().FnSetToDB(Req(m, "evOprtnTag=MC", "TBLCONTROL.GrdAuthDet_GrdXml=" & Value(m, "TBLCONTROL.GrdAuthDet_GrdXml").Replace("Kiran Das", "Kiran R Das")))
        Assert.Equal("Y", Scalar("SELECT SendToEdit FROM DEP_tAcctAuthLnk WHERE AcctID=@p0", acct))
        Dim r() As String = Om().FnSetToDB(Req(m, "evOprtnTag=R", "evUsrId=CHECKER"))
        Assert.Equal({"-1", "P004", "Kiran Das:Y:Y"}, {r(0), Codes(r(1)).Single(), Signatories(acct)})
        Assert.Equal("N", Scalar("SELECT SendToEdit FROM DEP_tAcctAuthLnk WHERE AcctID=@p0", acct))
        Assert.Null(Tests.AcctLinkData.Queued(acct))
    End Sub

    <Fact> Public Sub AddressChangeWaitsForTheCheckerWithTheLinks()
        Dim acct As String = OpenAccount()
        Save("NC", acct, Grid(Person("", "Mira Sen", "1 Dock Road")))
        Dim m As String = Om().FnFetchFrmDB(Keyed("M", acct, "evMnuId=AUTA"))(1)
        ' The same MC request is sent twice, once to be rejected and once to be approved. The
        ' stored address changes only on approval; while pending or after rejection it stays the
        ' old one.
        Dim mc As String = Req(m, "evOprtnTag=MC", "TBLCONTROL.GrdAuthDet_GrdXml=" & Value(m, "TBLCONTROL.GrdAuthDet_GrdXml").Replace("1 Dock Road", "99 Harbour Road"))
        Om().FnSetToDB(mc)
        Assert.Equal("1 Dock Road:Y", Addresses("Mira Sen"))
        Om().FnSetToDB(Req(m, "evOprtnTag=R", "evUsrId=CHECKER"))
        Assert.Equal("1 Dock Road:Y", Addresses("Mira Sen"))
        Om().FnSetToDB(mc)
        Dim u As String = Om().FnFetchFrmDB(Keyed("U", acct, "evMnuId=AUTA", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.AcctLinkData.Queued(acct)))(1)
        Om().FnSetToDB(Req(u, "evOprtnTag=A"))
        Assert.Equal("99 Harbour Road:Y", Addresses("Mira Sen"))
    End Sub

    <Fact> Public Sub DraftIsSavedOpenedResavedAndConfirmed()
        Dim acct As String = OpenAccount()
        ' NF stores a draft, answering P005, and writes no signatories. The newest FRW_tDraft key
        ' is used to resave the draft with GF and open it with G. Confirming with GC writes the
        ' signatories approved and removes the draft row.
        Assert.Equal("P005", Codes(Save("NF", acct, Grid(Person("", "Uma Iyer")))(1)).Single())
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        Save("GF", acct, Grid(Person("", "Uma S Iyer")), "TBLCONTROLDEF.HDU_PK_ID=" & pk)
        Dim g() As String = Om().FnFetchFrmDB(Keyed("G", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Contains("Uma S Iyer", Value(g(1), "TBLCONTROL.GrdAuthDet_GrdXml"))
        Assert.Equal("-1", Om().FnSetToDB(Req(g(1), "evOprtnTag=GC"))(0))
        Assert.Equal("Uma S Iyer:Y:Y", Signatories(acct))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
    End Sub

    <Fact> Public Sub DeleteRemovesLinksAndPendingChangeUnlessAuthorisedEarlier()
        Dim acct As String = OpenAccount()
        ' Deleting a pending entry under AUTA answers P002 and removes both the links and the
        ' queued change. The stored person is then linked again by id with an approved save. After
        ' CrtdDt is moved back, the delete is refused with V099.
        Save("NC", acct, Grid(Person("", "Dev Roy")), "evMnuId=AUTA")
        Assert.Equal("P002", Codes(Om().FnDeleteFrmDB(Keyed("D", acct, "evMnuId=AUTA"))(1)).Single())
        Assert.Empty(Signatories(acct))
        Assert.Null(Tests.AcctLinkData.Queued(acct))
        Save("NC", acct, Grid(Person(AuthID("Dev Roy"), "Dev Roy")))
        Sql("UPDATE DEP_tAcctAuthLnk SET CrtdDt='2020-01-01' WHERE AcctID=@p0", acct)
        Dim r() As String = Om().FnDeleteFrmDB(Keyed("D", acct))
        Assert.Equal({"0", "V099"}, {r(0), Codes(r(1)).Single()})
    End Sub
End Class
