Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>The jobs of the certificate cancellation screen, each through OM_CertCancel as the page calls it.</summary>
Public Class CertCancelTests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu CCN saves directly, CCNA through a checker. Receipts are printed for FD1 deposits through OM_DepAcctCreation.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRCCN</evScrId><evUsrId>MAKER</evUsrId><evMnuId>CCN</evMnuId><evDateTime>2026-12-15 10:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evBusnsDt>2026-12-15</evBusnsDt>" &
        "<evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR><DEP_tInstrCancDetl><BrID>BR1</BrID><InvType>certificate</InvType><ReceiptNo/><Reason/><Remarks/></DEP_tInstrCancDetl>" &
        "<TBLCONTROL><PrdID>FD1</PrdID><AcctID/><ChqNo/><opbrid/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF><TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so the deposit data is seeded again
    ''' before every test.
    ''' </summary>
    Public Sub New()
        Deposits.Seed()
    End Sub

    ''' <summary>
    ''' Each call returns a new screen object, so no state carries from one call to the next unless
    ''' the reply XML is passed on.
    ''' </summary>
    Private Shared Function Om() As OM_CertCancel
        Return New OM_CertCancel()
    End Function

    ''' <summary>The screen naming the receipt printed for a new deposit, cancelled as lost for cheque CH1.</summary>
    Private Shared Function Receipt(ByVal ParamArray sets() As String) As String
        ' The deposit is opened fresh on every call, so each test cancels a receipt no earlier
        ' test has touched.
        Dim acct As String = OpenFD()
        ' A view fetch on menu RNFD loads the new account through the account screen; element 1 of
        ' the reply is the screen XML the print step needs.
        Dim v As String = New OM_DepAcctCreation().FnFetchFrmDB(Req(DepAcctCreationTests.Blank, "evMnuId=RNFD", "evOprtnTag=V", "DEP_tDepAcctMst.PrdID=FD1", "DEP_tDepAcctMst.AcctID=" & acct))(1)
        ' Saving that screen with operation P prints the receipt, which writes the DEP_tRcptDetl
        ' row read next.
        Call New OM_DepAcctCreation().FnSetToDB(Req(v, "evOprtnTag=P"), False)
        Dim rcpt As String = Scalar("SELECT RcptNo FROM DEP_tRcptDetl WHERE PrdID='FD1' AND AcctID=@p0", acct)
        ' The caller's settings come after the defaults. A later setting such as
        ' TBLCONTROL.AcctID=999 therefore replaces the default for that element.
        Return Req(Blank, {"DEP_tInstrCancDetl.ReceiptNo=" & rcpt, "TBLCONTROL.AcctID=" & acct, "DEP_tInstrCancDetl.Reason=LOST", "TBLCONTROL.ChqNo=CH1"}.Concat(sets).ToArray())
    End Function

    ''' <summary>
    ''' Element 0 of the reply is "-1" on success and "0" on refusal. Element 1 is the screen XML
    ''' carrying the message codes.
    ''' </summary>
    Private Shared Function Save(ByVal x As String, ByVal ParamArray sets() As String) As String()
        Return Om().FnSetToDB(Req(x, sets), "False")
    End Function

    Private Shared Function Stored(ByVal col As String, ByVal x As String) As String
        ' The row is found by branch, instrument type and the receipt number taken from the
        ' screen. When no cancellation is stored the result is Nothing, which the tests check with
        ' Assert.Null.
        Return Scalar("SELECT " & col & " FROM DEP_tInstrCancDetl WHERE BrID='BR1' AND InvType='certificate' AND ReceiptNo=@p0", Value(x, "DEP_tInstrCancDetl.ReceiptNo"))
    End Function

    Private Shared Function Queued(ByVal x As String) As String
        ' A pending cancellation is queued under "branch|type|receipt", for example
        ' BR1|certificate|42. Its HDU_PK_ID is the key a checker's U fetch needs.
        Return Scalar("SELECT HDU_PK_ID FROM FRW_tUnAuth WHERE ScrMnVal=@p0", "BR1|certificate|" & Value(x, "DEP_tInstrCancDetl.ReceiptNo"))
    End Function

    <Fact> Public Sub InitPageGivesTheBranch()
        Dim r() As String = Om().FnInitPage(Req(Blank, "evBrId=BR7"))
        ' Both the detail branch and the hidden operating branch come from evBrId, so BR7
        ' overrides the BR1 in the template.
        Assert.Equal({"-1", "BR7", "BR7"}, {r(0), Value(r(1), "DEP_tInstrCancDetl.BrID"), Value(r(1), "TBLCONTROL.opbrid")})
    End Sub

    <Fact> Public Sub NewCancellationIsCheckedAndSavedAtOnce()
        Dim x As String = Receipt()
        Dim n() As String = Om().FnFetchFrmDB(Req(x, "evOprtnTag=N"))
        ' A receipt that has not been cancelled yet passes the new-entry fetch without any message
        ' code.
        Assert.Equal({"-1", ""}, {n(0), String.Join(",", Codes(n(1)))})
        Dim r() As String = Save(x, "evOprtnTag=NC")
        Assert.Equal({"-1", "P006"}, {r(0), Codes(r(1)).Single()})
        ' Menu CCN needs no checker, so the row is stored already approved, with "Auto" as
        ' approver and the cheque number kept as CancelChkNo.
        Assert.Equal({"Y", "CH1", "LOST", "Auto"}, {"Approve", "CancelChkNo", "Reason", "LstApprvdBy"}.Select(Function(c) Stored(c, x)))
        Assert.Null(Queued(x))
        n = Om().FnFetchFrmDB(Req(x, "evOprtnTag=N"))
        ' Once a receipt is cancelled, a second new entry for it is refused with V340, first at
        ' fetch and then at save.
        Assert.Equal({"0", "V340"}, {n(0), Codes(n(1)).Single()})
        Assert.Equal("V340", Codes(Save(x, "evOprtnTag=NC")(1)).Single())
    End Sub

    <Fact> Public Sub ReceiptOfAnotherAccountOrNoReceiptIsRefused()
        ' The receipt belongs to the opened account, but the screen names account 999.
        Dim x As String = Receipt("TBLCONTROL.AcctID=999")
        Dim r() As String = Save(x, "evOprtnTag=NC")
        Assert.Equal({"0", "V407"}, {r(0), Codes(r(1)).Single()})
        Assert.Null(Stored("ReceiptNo", x))
        ' Blanking the receipt number makes the fetch fail with V001.
        Assert.Equal("V001", Codes(Om().FnFetchFrmDB(Req(x, "evOprtnTag=N", "DEP_tInstrCancDetl.ReceiptNo="))(1)).Single())
    End Sub

    <Fact> Public Sub RefusalsAndMissingEntriesAnswerFailure()
        Dim x As String = Receipt()
        Dim r() As String = Save(x, "evOprtnTag=MC")
        ' Saving a modification of a receipt with no cancellation is refused with V407.
        Assert.Equal({"0", "V407"}, {r(0), Codes(r(1)).Single()})
        Save(x, "evOprtnTag=NC")
        r = Save(x, "evOprtnTag=NC")
        Assert.Equal({"0", "V340"}, {r(0), Codes(r(1)).Single()})
        ' Neither a draft fetch (G) nor a history fetch (H) finds key 999, so both answer failure.
        Assert.Equal({"0", "0"}, {"G", "H"}.Select(Function(t) Om().FnFetchFrmDB(Req(x, "evOprtnTag=" & t, "TBLCONTROLDEF.HDU_PK_ID=999"))(0)))
    End Sub

    <Fact> Public Sub ModifyAndViewGiveTheCancellationAndADirectChangeKeepsHistory()
        Dim x As String = Receipt()
        Save(x, "evOprtnTag=NC")
        ' Cheque and reason are blanked in the request, so the values asserted next can only come
        ' from the stored cancellation.
        Dim m() As String = Om().FnFetchFrmDB(Req(x, "evOprtnTag=M", "TBLCONTROL.ChqNo=", "DEP_tInstrCancDetl.Reason="))
        Assert.Equal({"-1", "CH1", "LOST"}, {m(0), Value(m(1), "TBLCONTROL.ChqNo"), Value(m(1), "DEP_tInstrCancDetl.Reason")})
        Dim r() As String = Save(m(1), "evOprtnTag=MC", "DEP_tInstrCancDetl.Reason=TORN", "TBLCONTROL.ChqNo=CH2")
        Assert.Equal({"-1", "P001"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal({"TORN", "CH2", "MAKER"}, {"Reason", "CancelChkNo", "LstModBy"}.Select(Function(c) Stored(c, x)))
        Assert.Equal("TORN", Value(Om().FnFetchFrmDB(Req(x, "evOprtnTag=V"))(1), "DEP_tInstrCancDetl.Reason"))
        ' The direct modify copied the prior version into the history table, so the highest
        ' history key holds the reason LOST.
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM DEP_tInstrCancDetl_H")
        Assert.Equal("LOST", Value(Om().FnFetchFrmDB(Req(x, "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & pk))(1), "DEP_tInstrCancDetl.Reason"))
        ' The history list offered to the screen includes that same key.
        Assert.Contains("<HDU_PK_ID>" & pk & "</HDU_PK_ID>", Om().FnRtnListItem("CertCancHist", Blank))
        Dim v() As String = Om().FnFetchFrmDB(Req(x, "evOprtnTag=V", "DEP_tInstrCancDetl.ReceiptNo=999"))
        ' A view of an unknown receipt answers P019.
        Assert.Equal({"0", "P019"}, {v(0), Codes(v(1)).Single()})
    End Sub

    <Fact> Public Sub ModifyFromTheReplyWithNoAccountChecksTheStoredOne()
        Dim x As String = Receipt()
        Save(x, "evOprtnTag=NC")
        ' The account is blanked in the modify fetch. The save below still passes because the
        ' account check uses the account stored with the cancellation.
        Dim m As String = Om().FnFetchFrmDB(Req(x, "evOprtnTag=M", "TBLCONTROL.AcctID="))(1)
        Dim r() As String = Save(m, "evOprtnTag=MC", "DEP_tInstrCancDetl.Reason=TORN")
        Assert.Equal({"-1", "P001", "TORN"}, {r(0), Codes(r(1)).Single(), Stored("Reason", x)})
    End Sub

    <Fact> Public Sub CheckerApprovesOnePendingCancellationAndRejectsAnother()
        ' Under menu CCNA the save waits for a checker. The row stays unapproved, flagged
        ' SendToEdit, and a queue entry is written.
        Dim x As String = Receipt("evMnuId=CCNA")
        Assert.Equal("P006", Codes(Save(x, "evOprtnTag=NC")(1)).Single())
        Assert.Equal({"N", "Y"}, {Stored("Approve", x), Stored("SendToEdit", x)})
        ' The checker's U fetch is keyed by the queue entry. Reason is blanked, so LOST must come
        ' from the pending row. evRecModifiedStatus Y marks the record as awaiting authorisation.
        Dim u() As String = Om().FnFetchFrmDB(Req(x, "evOprtnTag=U", "evUsrId=CHECKER", "DEP_tInstrCancDetl.Reason=", "TBLCONTROLDEF.HDU_PK_ID=" & Queued(x)))
        Assert.Equal({"-1", "LOST", "Y"}, {u(0), Value(u(1), "DEP_tInstrCancDetl.Reason"), Value(u(1), "evRecModifiedStatus")})
        Dim a() As String = Save(u(1), "evOprtnTag=A")
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Single()})
        Assert.Equal({"Y", "N", "CHECKER"}, {"Approve", "SendToEdit", "LstApprvdBy"}.Select(Function(c) Stored(c, x)))
        Assert.Null(Queued(x))
        x = Receipt("evMnuId=CCNA")
        Save(x, "evOprtnTag=NC")
        ' The rejection is sent from the maker's own screen XML with the user switched to CHECKER;
        ' no U fetch comes first.
        Dim r() As String = Save(x, "evOprtnTag=R", "evUsrId=CHECKER")
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal({"Y", "N"}, {Stored("Reject", x), Stored("SendToEdit", x)})
        Assert.Null(Queued(x))
    End Sub

    <Fact> Public Sub MakerCannotApproveTheirOwnCancellation()
        Dim x As String = Receipt("evMnuId=CCNA")
        Save(x, "evOprtnTag=NC")
        Dim a() As String = Save(x, "evOprtnTag=A")
        ' The reply still reports success ("-1"), but message P014 comes back and the row stays
        ' unapproved.
        Assert.Equal({"-1", "P014", "N"}, {a(0), Codes(a(1)).Single(), Stored("Approve", x)})
        ' The queue entry remains, so a real checker can still act on it.
        Assert.NotNull(Queued(x))
    End Sub

    <Fact> Public Sub DraftIsSavedOpenedAndConfirmed()
        Dim x As String = Receipt()
        ' Operation NF keeps the screen as a draft in FRW_tDraft and leaves DEP_tInstrCancDetl
        ' untouched.
        Assert.Equal("P005", Codes(Save(x, "evOprtnTag=NF")(1)).Single())
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        ' GF saves over the draft with that key, again with P005, here changing the remarks.
        Assert.Equal("P005", Codes(Save(x, "evOprtnTag=GF", "TBLCONTROLDEF.HDU_PK_ID=" & pk, "DEP_tInstrCancDetl.Remarks=found torn")(1)).Single())
        Dim g() As String = Om().FnFetchFrmDB(Req(x, "evOprtnTag=G", "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Equal({"-1", "found torn"}, {g(0), Value(g(1), "DEP_tInstrCancDetl.Remarks")})
        ' GC turns the draft into a stored cancellation and removes the draft row.
        Assert.Equal("-1", Save(g(1), "evOprtnTag=GC")(0))
        Assert.Equal("found torn", Stored("Remarks", x))
        Assert.Null(Scalar("SELECT HDU_PK_ID FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
    End Sub

    <Fact> Public Sub DeleteRemovesOnlyANeverAuthorisedCancellation()
        Dim x As String = Receipt("evMnuId=CCNA")
        Save(x, "evOprtnTag=NC")
        ' A cancellation still pending under CCNA can be deleted, which also clears its queue
        ' entry.
        Dim d() As String = Om().FnDeleteFrmDB(Req(x, "evOprtnTag=D"))
        Assert.Equal({"-1", "P002"}, {d(0), Codes(d(1)).Single()})
        Assert.Null(Stored("ReceiptNo", x))
        Assert.Null(Queued(x))
        x = Receipt()
        Save(x, "evOprtnTag=NC")
        d = Om().FnDeleteFrmDB(Req(x, "evOprtnTag=D"))
        ' A cancellation approved at once under CCN can no longer be deleted; the request answers
        ' V099.
        Assert.Equal({"0", "V099"}, {d(0), Codes(d(1)).Single()})
    End Sub

    <Fact> Public Sub UIEventGivesTheScreenBack()
        ' A text-changed event on the receipt field returns the screen with the receipt number as
        ' sent.
        Dim r() As String = Om().FnCallFrmUIEvent(Req(Blank, "DEP_tInstrCancDetl.ReceiptNo=7"), "TXTReceiptNo", "TextChanged")
        Assert.Equal({"-1", "7"}, {r(0), Value(r(1), "DEP_tInstrCancDetl.ReceiptNo")})
    End Sub
End Class
