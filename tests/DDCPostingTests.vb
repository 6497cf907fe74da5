Imports OM_DEPOSITS.OM_Deposit

''' <summary>The jobs of the DDC posting screen, each through OM_DDCPosting as the page calls it.</summary>
Public Class DDCPostingTests
    Implements IClassFixture(Of FreshDatabase)

    ''' <summary>
    ''' Posting request on DDCPST with operation E; the date in Dep_tDDCUpLoad.BusnsDt picks which
    ''' uploads of BR1 are posted.
    ''' </summary>
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRDDCPST</evScrId><evUsrId>MAKER</evUsrId><evMnuId>DDCPST</evMnuId><evDateTime>2026-12-16 18:00:00</evDateTime><evLogDt>2026-12-16</evLogDt><evBusnsDt>2026-12-16</evBusnsDt>" &
        "<evOprtnTag>E</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR><Dep_tDDCUpLoad><BrID>BR1</BrID><BusnsDt>2026-12-16</BusnsDt><IsParent>False</IsParent></Dep_tDDCUpLoad>" &
        "<TBLCONTROL><OprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF></DETAIL>"

    Public Sub New()
        Setup()
    End Sub

    Private Shared Function Post(ByVal ParamArray sets() As String) As String()
        Return New OM_DDCPosting().FnSetToDB(Req(Blank, sets), "False")
    End Function

    ''' <summary>
    ''' Cleared balance of a DD01 account; an account with no balance row gives Nothing.
    ''' </summary>
    Private Shared Function Baln(ByVal acct As String) As String
        Return Scalar("SELECT ClrBaln FROM DEP_tAcctBaln WHERE PrdID='DD01' AND AcctID=@p0", acct)
    End Function

    <Fact> Public Sub InitPageGivesBranchAndBusinessDate()
        Dim r() As String = New OM_DDCPosting().FnInitPage(Req(Blank, "evBrId=BR7"))
        Assert.Equal({"-1", "BR7", "2026-12-16"}, {r(0), Value(r(1), "Dep_tDDCUpLoad.BrID"), Value(r(1), "Dep_tDDCUpLoad.BusnsDt")})
    End Sub

    <Fact> Public Sub QueuedCollectionsAreCreditedOnce()
        Dim ddc As String = Collector()
        Dim a1 As String = Account(Customer(), ddc), a2 As String = Account(Customer(), ddc)
        ' DDCUPLA saves without a checker, so the lines are ready at once and the first post
        ' credits both accounts (75.50 is stored as 75.5), with a C ledger entry of type DDC.
        DDCUploadTests.Upload("DDCUPLA", ddc, "2026-12-16", "post1.xml", a1, "150", a2, "75.50")
        Dim r() As String = Post()
        Assert.Equal({"-1", "P040"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal({"150", "75.5"}, {Baln(a1), Baln(a2)})
        Assert.Equal("C|150|DDC", Scalar("SELECT DrCr || '|' || Amount || '|' || TxnType FROM DEP_tAcctLdgr WHERE PrdID='DD01' AND AcctID=@p0", a1))
        ' A second post of the same date credits nothing more: V199 alone and the balance stays
        ' 150.
        r = Post()
        Assert.Equal({"-1", "V199", "150"}, {r(0), Codes(r(1)).Single(), Baln(a1)})
    End Sub

    <Fact> Public Sub LineOfAnAccountNoLongerAuthorisedIsSetAside()
        Dim ddc As String = Collector()
        Dim a1 As String = Account(Customer(), ddc), a2 As String = Account(Customer(), ddc)
        ' Its own business date keeps this post apart from lines other tests of the class left in
        ' the shared database.
        DDCUploadTests.Upload("DDCUPLA", ddc, "2026-12-17", "post2.xml", a1, "10", a2, "20")
        ' Withdrawing the second account's approval after the upload makes its line fail at
        ' posting: the line is marked E, V226 is returned and only the first account is credited.
        Sql("UPDATE DEP_tDepAcctMst SET Approve='N' WHERE PrdID='DD01' AND AcctID=@p0", a2)
        Dim r() As String = Post("Dep_tDDCUpLoad.BusnsDt=2026-12-17")
        Assert.Equal({"-1", "V226", "10", Nothing}, {r(0), Codes(r(1)).Single(), Baln(a1), Baln(a2)})
        Assert.Equal("E", Scalar("SELECT Posted FROM Dep_tDDCUpLoad_Dtl WHERE AcctID=@p0 AND BusnsDt='2026-12-17'", a2))
    End Sub

    <Fact> Public Sub NothingToPostOrNoDateIsRefused()
        ' A date without uploads returns status 1 with V017, while an empty date is refused with
        ' status 0 and V001.
        Dim r() As String = Post("Dep_tDDCUpLoad.BusnsDt=2020-01-01")
        Assert.Equal({"1", "V017"}, {r(0), Codes(r(1)).Single()})
        r = Post("Dep_tDDCUpLoad.BusnsDt=")
        Assert.Equal({"0", "V001"}, {r(0), Codes(r(1)).Single()})
    End Sub
End Class
