Imports OM_DEPOSITS.OM_Deposit

''' <summary>The jobs of the account status screen (freeze, unfreeze), each through OM_ChgAcctStat as the page calls it.</summary>
Public Class ChgAcctStatTests
    Implements IClassFixture(Of FreshDatabase)

    ' Menu ACSTAT goes through a checker, ACSTATD saves directly.
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRSTAT</evScrId><evUsrId>MAKER</evUsrId><evMnuId>ACSTAT</evMnuId><evDateTime>2026-12-16 11:00:00</evDateTime><evBusnsDt>2026-12-16</evBusnsDt>" &
        "<evOprtnTag>M</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId><evJobRole>OFFICER</evJobRole></EVENTVAR>" &
        "<DEP_tDepAcctMst><BrID>BR1</BrID><PrdID>FD01</PrdID><AcctID/><DBrID/><DPrdID/><DAcctID/><ApplntLName/><Freezed/><FreezedDt/></DEP_tDepAcctMst>" &
        "<TBLCONTROL><OprBrID/><PrevStatus/><PrevDate/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF></DETAIL>"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test against the
    ''' database the class fixture shares, and INSERT OR IGNORE keeps later runs from failing on the
    ''' menu rows already added.
    ''' </summary>
    Public Sub New()
        Tests.ServicingAccounts.Seed()
        Sql("INSERT OR IGNORE INTO FRW_tMenuMst (MnuID, IsApprReq) VALUES ('ACSTAT','Y'), ('ACSTATD','N')")
    End Sub

    ''' <summary>
    ''' Builds a request from Blank with the operation tag and account number, followed by any
    ''' further path=value settings, which is how callers switch the user, branch or menu.
    ''' </summary>
    Private Shared Function Keyed(ByVal oprtn As String, ByVal acct As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"evOprtnTag=" & oprtn, "DEP_tDepAcctMst.AcctID=" & acct}.Concat(sets).ToArray())
    End Function

    ''' <summary>
    ''' Saves a status change with operation MC on the menu in Blank (ACSTAT unless a setting
    ''' replaces it), setting the freeze flag and a freeze date equal to Blank's business date.
    ''' </summary>
    Private Shared Function Freeze(ByVal acct As String, ByVal flag As String, ByVal ParamArray sets() As String) As String()
        Return New OM_ChgAcctStat().FnSetToDB(Keyed("MC", acct, {"DEP_tDepAcctMst.Freezed=" & flag, "DEP_tDepAcctMst.FreezedDt=2026-12-16"}.Concat(sets).ToArray()), "False")
    End Function

    ''' <summary>
    ''' Reads Freezed|FreezedDt|SendToEdit with NULL freeze columns shown as empty, so a queued but
    ''' unapproved freeze reads "||Y" and an approved one reads flag, date and N.
    ''' </summary>
    Private Shared Function Stored(ByVal acct As String) As String
        Return String.Join("|", Sql("SELECT COALESCE(Freezed,''), COALESCE(FreezedDt,''), SendToEdit FROM DEP_tDepAcctMst WHERE PrdID='FD01' AND AcctID=@p0", acct).Rows(0).ItemArray)
    End Function

    <Fact> Public Sub InitPageDisablesTheDateAndGivesTheBranch()
        Dim r() As String = New OM_ChgAcctStat().FnInitPage(Req(Blank, "evBrId=BR7"))
        Assert.Equal({"-1", "DisFrezdDt", "BR7", "BR7"}, {r(0), Value(r(1), "evTASKNAME"), Value(r(1), "TBLCONTROL.OprBrID"), Value(r(1), "DEP_tDepAcctMst.BrID")})
    End Sub

    ''' <summary>
    ''' A modify fetch of a new account returns N both as its flag and as PrevStatus, with the
    ''' branch's name in DBrID, while an unknown account gets status 0 and V002 alone.
    ''' </summary>
    <Fact> Public Sub ModifyOpensTheAccountWithItsStatusOrRefusesIt()
        Dim acct As String = OpenAcct("FD01")
        Dim r() As String = New OM_ChgAcctStat().FnFetchFrmDB(Keyed("M", acct))
        Assert.Equal({"-1", "N", "N", "Main branch"}, {r(0), Value(r(1), "DEP_tDepAcctMst.Freezed"), Value(r(1), "TBLCONTROL.PrevStatus"), Value(r(1), "DEP_tDepAcctMst.DBrID")})
        r = New OM_ChgAcctStat().FnFetchFrmDB(Keyed("M", "999"))
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
    End Sub

    ''' <summary>
    ''' PrevStatus and PrevDate carry what is stored; unticking to N, which differs from PrevStatus
    ''' Y, dates the change with the business date, and ticking back to Y puts PrevDate back.
    ''' </summary>
    <Fact> Public Sub FreezeBoxDatesTheChangeOrRestoresTheStoredDate()
        Dim x As String = Keyed("M", "1", "TBLCONTROL.PrevStatus=Y", "TBLCONTROL.PrevDate=2026-01-05", "DEP_tDepAcctMst.Freezed=N")
        Assert.Equal("2026-12-16", Value(New OM_ChgAcctStat().FnCallFrmUIEvent(x, "CHKFreezed", "CheckedChanged")(1), "DEP_tDepAcctMst.FreezedDt"))
        Assert.Equal("2026-01-05", Value(New OM_ChgAcctStat().FnCallFrmUIEvent(Req(x, "DEP_tDepAcctMst.Freezed=Y"), "CHKFreezed", "CheckedChanged")(1), "DEP_tDepAcctMst.FreezedDt"))
    End Sub

    <Fact> Public Sub MakerFreezesAndCheckerOpensAndApprovesItKeepingHistory()
        Dim acct As String = OpenAcct("FD01")
        ' On ACSTAT the save answers P001 but only queues the change: the row keeps no freeze and
        ' SendToEdit turns Y, though a modify fetch already shows the pending Y.
        Dim r() As String = Freeze(acct, "Y")
        Assert.Equal({"-1", "P001"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal("||Y", Stored(acct))
        Assert.Equal("Y", Value(New OM_ChgAcctStat().FnFetchFrmDB(Keyed("M", acct))(1), "DEP_tDepAcctMst.Freezed"))
        Dim u() As String = New OM_ChgAcctStat().FnFetchFrmDB(Keyed("U", acct, "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.ServicingAccounts.Queued(acct)))
        Assert.Equal({"Y", "Y"}, {Value(u(1), "DEP_tDepAcctMst.Freezed"), Value(u(1), "evRecPending")})
        ' An approval sent by the maker who made the change gets P014 and leaves the queue entry,
        ' so the checker's approval that follows still finds it.
        Assert.Equal("P014", Codes(New OM_ChgAcctStat().FnSetToDB(Keyed("A", acct), "False")(1)).Single())
        ' The checker's approval stores the flag and its date, clears SendToEdit, records CHECKER
        ' as approver and empties the queue.
        Dim a() As String = New OM_ChgAcctStat().FnSetToDB(Keyed("A", acct, "evUsrId=CHECKER"), "False")
        Assert.Equal({"-1", "P003"}, {a(0), Codes(a(1)).Single()})
        Assert.Equal({"Y|2026-12-16|N", "CHECKER"}, {Stored(acct), Scalar("SELECT LstApprvdBy FROM DEP_tDepAcctMst WHERE PrdID='FD01' AND AcctID=@p0", acct)})
        Assert.Null(Tests.ServicingAccounts.Queued(acct))
        Dim v() As String = New OM_ChgAcctStat().FnFetchFrmDB(Keyed("V", acct))
        Assert.Equal({"-1", "Y", "A"}, {v(0), Value(v(1), "DEP_tDepAcctMst.Freezed"), Value(v(1), "evRecAuthStatus")})
        ' The row as it stood before approval goes to DEP_tDepAcctMst_H; DepAcctHist lists its
        ' newest key, an H fetch of it shows N, and a key without a history row gives P019.
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM DEP_tDepAcctMst_H WHERE PrdID='FD01' AND AcctID=@p0", acct)
        Assert.Contains("<HDU_PK_ID>" & pk & "</HDU_PK_ID>", New OM_ChgAcctStat().FnRtnListItem("DepAcctHist", Blank))
        Dim h() As String = New OM_ChgAcctStat().FnFetchFrmDB(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=" & pk))
        Assert.Equal({"-1", "N"}, {h(0), Value(h(1), "DEP_tDepAcctMst.Freezed")})
        Assert.Equal("P019", Codes(New OM_ChgAcctStat().FnFetchFrmDB(Keyed("H", acct, "TBLCONTROLDEF.HDU_PK_ID=999"))(1)).Single())
    End Sub

    <Fact> Public Sub CheckerRejectsAPendingFreeze()
        Dim acct As String = OpenAcct("FD01")
        Freeze(acct, "Y")
        ' Rejection clears SendToEdit and drops the queue entry without the freeze ever being
        ' stored.
        Dim r() As String = New OM_ChgAcctStat().FnSetToDB(Keyed("R", acct, "evUsrId=CHECKER"), "False")
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal("||N", Stored(acct))
        Assert.Null(Tests.ServicingAccounts.Queued(acct))
    End Sub

    <Fact> Public Sub DirectMenuFreezesAtOnceAndUnfreezes()
        Dim acct As String = OpenAcct("FD01")
        ' ACSTATD writes flag and date at once, leaves SendToEdit N and queues nothing, so
        ' freezing and unfreezing each take one call.
        Assert.Equal("P001", Codes(Freeze(acct, "Y", "evMnuId=ACSTATD")(1)).Single())
        Assert.Equal("Y|2026-12-16|N", Stored(acct))
        Freeze(acct, "N", "evMnuId=ACSTATD")
        Assert.Equal("N|2026-12-16|N", Stored(acct))
        Assert.Null(Tests.ServicingAccounts.Queued(acct))
    End Sub

    <Fact> Public Sub DeleteDropsAPendingChangeOnly()
        Dim acct As String = OpenAcct("FD01")
        Freeze(acct, "Y")
        ' Deleting drops only the queued change and clears SendToEdit; a second delete, with
        ' nothing left queued, is refused with V099.
        Assert.Equal("P002", Codes(New OM_ChgAcctStat().FnDeleteFrmDB(Keyed("D", acct))(1)).Single())
        Assert.Equal("||N", Stored(acct))
        Assert.Null(Tests.ServicingAccounts.Queued(acct))
        Assert.Equal("V099", Codes(New OM_ChgAcctStat().FnDeleteFrmDB(Keyed("D", acct))(1)).Single())
    End Sub

    <Fact> Public Sub RefusalsFailAndAChangeFromAnotherBranchIsNoticed()
        Dim r() As String = Freeze("999", "Y")
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
        Dim acct As String = OpenAcct("FD01")
        ' A freeze queued from BR2 shows up in a modify fetch from BR1 as P009 among the codes,
        ' and an approval sent from BR2 returns status 0.
        Freeze(acct, "Y", "evBrId=BR2")
        Assert.Contains("P009", Codes(New OM_ChgAcctStat().FnFetchFrmDB(Keyed("M", acct))(1)))
        Assert.Equal("0", New OM_ChgAcctStat().FnSetToDB(Keyed("A", acct, "evBrId=BR2"), "False")(0))
    End Sub
End Class
