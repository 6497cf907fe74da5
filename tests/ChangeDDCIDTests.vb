Imports OM_DEPOSITS.OM_Deposit

''' <summary>The jobs of the change-of-collector screen, each through OM_ChangeDDCID as the page calls it.</summary>
Public Class ChangeDDCIDTests
    Implements IClassFixture(Of FreshDatabase)

    ''' <summary>
    ''' This is the maker's view request on branch BR1, product DD01. Every test fills in the
    ''' account and operation it needs.
    ''' </summary>
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRDDCCHG</evScrId><evUsrId>MAKER</evUsrId><evMnuId>DDCCHG</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evBusnsDt>2026-12-15</evBusnsDt>" &
        "<evOprtnTag>V</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR><DEP_tInstLdgrHdr><BrID>BR1</BrID><PrdID>DD01</PrdID><AcctID/><InsGrpID/><BusnDt/><DDCID/></DEP_tInstLdgrHdr>" &
        "<TBLCONTROL><HdnOprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF></DETAIL>"
    ''' <summary>
    ''' Two collectors are created for each test, so a change always moves an account from Ddc1 to
    ''' Ddc2.
    ''' </summary>
    Private ReadOnly Ddc1 As String, Ddc2 As String

    Public Sub New()
        Setup()
        Ddc1 = Collector()
        Ddc2 = Collector()
    End Sub

    Private Function Om() As OM_ChangeDDCID
        Return New OM_ChangeDDCID
    End Function

    ''' <summary>
    ''' The account is set first, and the extra settings follow it.
    ''' </summary>
    Private Shared Function Keyed(ByVal acct As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"DEP_tInstLdgrHdr.AcctID=" & acct}.Concat(sets).ToArray())
    End Function

    Private Shared Function Collects(ByVal acct As String) As String
        Return Scalar("SELECT DDCNo FROM DEP_tDepAcctMst WHERE PrdID='DD01' AND AcctID=@p0", acct)
    End Function

    ''' <summary>The account loaded (M) and its change to the collector saved (MC) on the menu; the reply.</summary>
    Private Function Change(ByVal acct As String, ByVal ddc As String, Optional ByVal menu As String = "DDCCHG") As String()
        ' The account is loaded with M on the given menu. The reply's XML then has the new
        ' collector and operation MC set before it is saved, so the save works from what the fetch
        ' returned.
        Return Om().FnSetToDB(Req(Om().FnFetchFrmDB(Keyed(acct, "evOprtnTag=M", "evMnuId=" & menu))(1), "evOprtnTag=MC", "DEP_tInstLdgrHdr.DDCID=" & ddc), False)
    End Function

    Private Function Checker(ByVal oprtn As String) As String()
        ' The checker loads the pending change by the queue key that Tests.DDC.Queued gives for
        ' menu DDCCHG, then sends the given operation as CHECKER.
        Dim u As String = Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCCHG")))(1)
        Return Om().FnSetToDB(Req(u, "evOprtnTag=" & oprtn, "evUsrId=CHECKER"), False)
    End Function

    <Fact> Public Sub InitPageGivesBranchAndBusinessDate()
        Dim r() As String = Om().FnInitPage(Req(Blank, "evBrId=BR7"))
        ' The business date is taken from evBusnsDt in the request.
        Assert.Equal({"-1", "BR7", "BR7", "2026-12-15"}, {r(0), Value(r(1), "DEP_tInstLdgrHdr.BrID"), Value(r(1), "TBLCONTROL.HdnOprBrID"), Value(r(1), "DEP_tInstLdgrHdr.BusnDt")})
    End Sub

    <Fact> Public Sub ViewGivesTheAccountsCollectorOrRefusesTheKey()
        Dim acct As String = Account(Customer(), Ddc1)
        Dim r() As String = Om().FnFetchFrmDB(Keyed(acct))
        Assert.Equal({"-1", Ddc1}, {r(0), Value(r(1), "DEP_tInstLdgrHdr.DDCID")})
        ' With a trailing space added, the account number matches no account, so the reply is
        ' P019.
        r = Om().FnFetchFrmDB(Keyed(acct & " "))
        Assert.Equal({"0", "P019"}, {r(0), Codes(r(1)).Single()})
        ' An unknown account answers V002; an empty account answers V001.
        Assert.Equal({"V002"}, Codes(Om().FnFetchFrmDB(Keyed("999"))(1)))
        Assert.Equal({"V001"}, Codes(Om().FnFetchFrmDB(Keyed(""))(1)))
    End Sub

    <Fact> Public Sub MakerChangeWaitsThenCheckerApprovesWithHistory()
        Dim acct As String = Account(Customer(), Ddc1)
        Dim m() As String = Om().FnFetchFrmDB(Keyed(acct, "evOprtnTag=M"))
        Assert.Equal({"-1", Ddc1}, {m(0), Value(m(1), "DEP_tInstLdgrHdr.DDCID")})
        Assert.Equal("P001", Codes(Change(acct, Ddc2)(1)).Single())
        ' Saving the same change a second time still ends with P001.
        Assert.Equal("P001", Codes(Change(acct, Ddc2)(1)).Last())
        ' Under DDCCHG the account keeps Ddc1 and is flagged SendToEdit until a checker acts.
        Assert.Equal({Ddc1, "Y"}, {Collects(acct), Scalar("SELECT SendToEdit FROM DEP_tDepAcctMst WHERE AcctID=@p0 AND PrdID='DD01'", acct)})
        Dim u() As String = Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCCHG")))
        ' The U fetch shows the proposed Ddc2 rather than the stored collector.
        Assert.Equal({"-1", Ddc2, "Y"}, {u(0), Value(u(1), "DEP_tInstLdgrHdr.DDCID"), Value(u(1), "evRecModifiedStatus")})
        Dim own() As String = Om().FnSetToDB(Req(u(1), "evOprtnTag=A", "evUsrId=MAKER"), False)
        ' Unlike the certificate screen, approving one's own change here returns "0" with P014.
        Assert.Equal({"0", "P014"}, {own(0), Codes(own(1)).Last()})
        ' The maker's refused attempt left the change pending, so the checker can still approve
        ' it.
        Assert.Equal("P003", Codes(Checker("A")(1)).Single())
        Assert.Equal(Ddc2, Collects(acct))
        ' Approval copied the old account row into the history table, so the highest history key
        ' for the account still shows Ddc1.
        Dim h() As String = Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT MAX(HDU_PK_ID) FROM DEP_tDepAcctMst_H WHERE AcctID=@p0 AND PrdID='DD01'", acct)))
        Assert.Equal({"-1", Ddc1}, {h(0), Value(h(1), "DEP_tInstLdgrHdr.DDCID")})
        ' A history fetch with an unknown key answers V017.
        Assert.Equal("V017", Codes(Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=999"))(1)).Single())
    End Sub

    <Fact> Public Sub ChangeOnMenuWithoutCheckerIsAppliedAtOnce()
        Dim acct As String = Account(Customer(), Ddc1)
        Assert.Equal("-1", Change(acct, Ddc2, "DDCCHGA")(0))
        ' Menu DDCCHGA has no checker step. The change is applied at once and recorded with AUTO
        ' as approver.
        Assert.Equal({Ddc2, "AUTO"}, {Collects(acct), Scalar("SELECT LstApprvdBy FROM DEP_tDepAcctMst WHERE AcctID=@p0 AND PrdID='DD01'", acct)})
        ' On that menu an NC request built without a prior fetch also applies the change, here
        ' moving the account back to Ddc1.
        Assert.Equal("P001", Codes(Om().FnSetToDB(Keyed(acct, "evOprtnTag=NC", "evMnuId=DDCCHGA", "DEP_tInstLdgrHdr.DDCID=" & Ddc1), False)(1)).Single())
        Assert.Equal(Ddc1, Collects(acct))
    End Sub

    <Fact> Public Sub UnknownCollectorStopsTheSave()
        Dim r() As String = Change(Account(Customer(), Ddc1), "999")
        ' The collector is checked before anything is written.
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub CheckerRejectsAndMakerDeletesAPendingChange()
        Dim acct As String = Account(Customer(), Ddc1)
        Change(acct, Ddc2)
        Dim u As String = Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCCHG")))(1)
        Assert.Equal("P004", Codes(Om().FnSetToDB(Req(u, "evOprtnTag=R", "evUsrId=CHECKER"), False)(1)).Single())
        ' Sending the same rejection again fails, because nothing is pending any more.
        Assert.Equal("0", Om().FnSetToDB(Req(u, "evOprtnTag=R", "evUsrId=CHECKER"), False)(0))
        ' The rejection leaves the collector unchanged, clears SendToEdit and removes the queue
        ' entry keyed "BR1|DD01|account".
        Assert.Equal({Ddc1, "N", Nothing}, {Collects(acct), Scalar("SELECT SendToEdit FROM DEP_tDepAcctMst WHERE AcctID=@p0 AND PrdID='DD01'", acct), Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|DD01|" & acct)})
        Change(acct, Ddc2)
        ' The maker can delete a new pending change; deletion also removes its queue entry.
        Dim d() As String = Om().FnDeleteFrmDB(Keyed(acct, "evOprtnTag=D"))
        Assert.Equal({"-1", "P002", Nothing}, {d(0), Codes(d(1)).Single(), Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|DD01|" & acct)})
        d = Om().FnDeleteFrmDB(Keyed(acct, "evOprtnTag=D"))
        ' With nothing pending, the second delete answers V038.
        Assert.Equal({"0", "V038"}, {d(0), Codes(d(1)).Single()})
    End Sub

    <Fact> Public Sub ApproveAndRejectWorkInTheCallersConnection()
        ' The caller opens a connection under its own key. FnApprove and FnReject work through
        ' that connection rather than one they open themselves.
        Dim txn As New TTDataAccess.FRW.TTDataAccess.DAComCon, key As String = "CHECKERDDCCHG"
        Dim acct As String = Account(Customer(), Ddc1), rej As String = Account(Customer(), Ddc1)
        Change(acct, Ddc2)
        Dim chk As OM_ChangeDDCID = Om()
        Dim u As String = chk.FnFetchFrmDB(Keyed(acct, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCCHG")))(1)
        txn.FuncCreateConnection(key, New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        ' An approval passed MAKER as user is refused with P014, and the change stays pending for
        ' the CHECKER call below.
        Dim own() As String = chk.FnApprove(key, u, "2026-12-15 10:00:00", "MAKER")
        Assert.Equal({"0", "P014"}, {own(0), Codes(own(1)).Last()})
        ' The result is only asserted after the connection is closed, which shows the approval
        ' outlives the connection.
        Dim a() As String = chk.FnApprove(key, u, "2026-12-15 10:00:00", "CHECKER")
        Change(rej, Ddc2)
        Dim chkRej As OM_ChangeDDCID = Om()
        u = chkRej.FnFetchFrmDB(Keyed(rej, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCCHG")))(1)
        Dim r() As String = chkRej.FnReject(key, u, "2026-12-15 10:00:00", "CHECKER", "R")
        txn.FuncCloseConnection(key)
        ' Approval applies Ddc2, clears SendToEdit and removes the queue entry.
        Assert.Equal({"-1", "P003", Ddc2, "N", Nothing}, {a(0), Codes(a(1)).Last(), Collects(acct), Scalar("SELECT SendToEdit FROM DEP_tDepAcctMst WHERE AcctID=@p0 AND PrdID='DD01'", acct), Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|DD01|" & acct)})
        ' Rejection keeps Ddc1 and also clears SendToEdit and the queue entry.
        Assert.Equal({"-1", "P004", Ddc1, "N", Nothing}, {r(0), Codes(r(1)).Last(), Collects(rej), Scalar("SELECT SendToEdit FROM DEP_tDepAcctMst WHERE AcctID=@p0 AND PrdID='DD01'", rej), Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|DD01|" & rej)})
        ' Once the key's connection is closed, every approve or reject through that key throws.
        ' This holds for the screens that already used it and for new ones alike.
        Assert.Throws(Of InvalidOperationException)(Function() chk.FnApprove(key, u, "2026-12-15 10:00:00", "CHECKER"))
        Assert.Throws(Of InvalidOperationException)(Function() chkRej.FnReject(key, u, "2026-12-15 10:00:00", "CHECKER", "R"))
        Assert.Throws(Of InvalidOperationException)(Function() Om().FnApprove(key, u, "2026-12-15 10:00:00", "CHECKER"))
        Assert.Throws(Of InvalidOperationException)(Function() Om().FnReject(key, u, "2026-12-15 10:00:00", "CHECKER", "R"))
    End Sub

    <Fact> Public Sub DraftIsSavedResavedAndReopened()
        Dim acct As String = Account(Customer(), Ddc1)
        Dim x As String = Om().FnFetchFrmDB(Keyed(acct, "evOprtnTag=M"))(1)
        ' The draft is saved with the new collector; the account itself is not changed.
        Assert.Equal("P005", Codes(Om().FnSetToDB(Req(x, "evOprtnTag=NF", "DEP_tInstLdgrHdr.DDCID=" & Ddc2), False)(1)).Single())
        ' The draft save is expected to leave nothing to close under the key made of user, menu
        ' and event time.
        Assert.False(New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("MAKERDDCCHG2026-12-1510:00:00"))
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        ' GF overwrites the draft with that key; no collector check is asserted on the way.
        Om().FnSetToDB(Req(x, "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & pk, "DEP_tInstLdgrHdr.DDCID=77"), False)
        Dim g() As String = Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        ' Opening the draft gives back the account, the overwritten collector 77 and the draft key
        ' itself.
        Assert.Equal({"-1", acct, "77", pk}, {g(0), Value(g(1), "DEP_tInstLdgrHdr.AcctID"), Value(g(1), "DEP_tInstLdgrHdr.DDCID"), Value(g(1), "TBLCONTROLDEF.HDU_PK_ID")})
    End Sub

    <Fact> Public Sub ConfirmedDraftIsAppliedAndLeaves()
        Dim acct As String = Account(Customer(), Ddc1)
        Om().FnSetToDB(Req(Om().FnFetchFrmDB(Keyed(acct, "evOprtnTag=M"))(1), "evOprtnTag=NF", "DEP_tInstLdgrHdr.DDCID=" & Ddc2), False)
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        ' The draft is opened on DDCCHGA, so confirming it applies the change without a checker.
        Dim g As String = Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=G", "evMnuId=DDCCHGA", "TBLCONTROLDEF.HDU_PK_ID=" & pk))(1)
        Dim r() As String = Om().FnSetToDB(Req(g, "evOprtnTag=GC"), False)
        Assert.Equal({"-1", "P001", Ddc2}, {r(0), Codes(r(1)).Single(), Collects(acct)})
        ' The confirmed draft is removed from FRW_tDraft.
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
    End Sub

    <Fact> Public Sub UIEventGivesTheScreenBack()
        ' A text-changed event on the collector field returns the screen with the values as sent.
        Dim r() As String = Om().FnCallFrmUIEvent(Keyed("5", "DEP_tInstLdgrHdr.DDCID=3"), "TXTDDCID", "TextChanged")
        Assert.Equal({"-1", "3"}, {r(0), Value(r(1), "DEP_tInstLdgrHdr.DDCID")})
    End Sub
End Class
