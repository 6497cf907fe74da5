Imports OM_DEPOSITS
Imports OM_DEPOSITS.OM_Deposit

''' <summary>
''' The jobs of the interest and end-of-day routine screen, each through OM_IntRoutine as the page calls it, on accounts
''' opened through OM_DepAcctCreation: FD1 deposits (Deposits, 6.5 % compounded quarterly), FD01 accounts paying simple
''' interest out quarterly with RD01 accounts (ServicingAccounts) and DD01 accounts of a DDC collector (DDC).
''' </summary>
Public Class IntRoutineTests
    Implements IClassFixture(Of FreshDatabase)

    ''' <summary>
    ''' Every routine request starts from this one: operation tag E, branch BR1 and TxnID N. Run
    ''' fills in the type, dates, product and account.
    ''' </summary>
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRINT</evScrId><evUsrId>EOD</evUsrId><evMnuId>INTRTN</evMnuId><evDateTime>2026-12-15 18:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evBusnsDt>2026-12-15</evBusnsDt>" &
        "<evOprtnTag>E</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR><TBLCONTROL><CalcType/><BrID>BR1</BrID><PrdID/><AcctID/><CalcToDt/><ValueDt/><TxnID>N</TxnID></TBLCONTROL>" &
        "<TBLOMTASK><CTLID/><ENABLE/><VISIBLE/><READONLY/><ROWHIDE/><CLEARCTL/><FOCUSTOCTRL/></TBLOMTASK></DETAIL>"
    ''' <summary>
    ''' The business date is left empty and set for each posting day by Collected.
    ''' </summary>
    Private Const Posting As String = "<DETAIL><EVENTVAR><evScrId>SCRDDCPST</evScrId><evUsrId>MAKER</evUsrId><evMnuId>DDCPST</evMnuId><evDateTime>2026-12-16 18:00:00</evDateTime><evLogDt>2026-12-16</evLogDt>" &
        "<evBusnsDt/><evOprtnTag>E</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId></EVENTVAR><Dep_tDDCUpLoad><BrID>BR1</BrID><BusnsDt/><IsParent>False</IsParent></Dep_tDDCUpLoad>" &
        "<TBLCONTROL><OprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF></DETAIL>"

    Public Sub New()
        For Each s As String In {"INSERT OR IGNORE INTO SAM_tPrdIntParam (PrdID, IntRateType, IntCalcType, IntCmpFreq, IntRepayFreq) VALUES ('FD01','FIX','SMP','','QLY')",
                                 "INSERT OR IGNORE INTO SAM_tPrdChrgHdr (PrdID, CyID, ChrgID, PrdChrgID, DurSlabType, Approve) VALUES ('DD01','INR','DDCCHG','C1','D','Y')",
                                 "INSERT OR IGNORE INTO SAM_tPrdChrgDETL (PKID, PrdChrgID, AmtSlab, DurSlab, ChrgAmt) VALUES (1,'C1','1-500','1-2',5), (2,'C1','1-500','3-',3), (3,'C1','501-','',10)",
                                 "INSERT OR IGNORE INTO FAS_tGLHeadMst VALUES ('27','Charges','INC'), ('INTEXP','Interest paid','EXP'), ('INTPAY','Interest payable','LIA')",
                                 "INSERT OR IGNORE INTO SAM_tPrdIntGL VALUES ('FD1','INTEXP','INTPAY'), ('FD01','INTEXP','INTPAY'), ('RD01','INTEXP','INTPAY'), ('DD01','INTEXP','INTPAY')"}
            Sql(s)
        Next
        ' The seeds of the other test classes run after this class's own rows.
        Deposits.Seed()
        ServicingAccounts.Seed()
        Tests.DDC.Setup()
        ' This runs after the seeds, so every product's GL head reads 'GL' followed by its product
        ' code. The voucher assertions use GLFD1, GLFD01, GLRD01 and GLDD01.
        Sql("UPDATE SAM_tProductMst SET PrdGLHeadID='GL' || PrdID")
    End Sub

    Private Shared Function Run(ByVal calc As String, ByVal dt As String, ByVal prd As String, ByVal acct As String, ByVal ParamArray sets() As String) As String()
        ' CalcToDt and ValueDt both get dt. An empty product or account widens the run to the
        ' whole product or branch. Extra fields such as "TBLCONTROL.BrID=" (all branches) or
        ' "TBLCONTROL.TxnID=Y" are appended last, so they override earlier ones.
        Return New OM_IntRoutine().FnSetToDB(Req(Blank, {"TBLCONTROL.CalcType=" & calc, "TBLCONTROL.CalcToDt=" & dt, "TBLCONTROL.ValueDt=" & dt, "TBLCONTROL.PrdID=" & prd, "TBLCONTROL.AcctID=" & acct}.Concat(sets).ToArray()), False)
    End Function

    ''' <summary>Status and message code of a run.</summary>
    Private Shared Function Outcome(ByVal r() As String) As String()
        ' Single() throws unless the reply carries exactly one message code.
        Return {r(0), Codes(r(1)).Single()}
    End Function

    ''' <summary>Columns ("|"-joined) of the routine rows of an account and type, oldest first ("," between rows).</summary>
    Private Shared Function Rows(ByVal prd As String, ByVal acct As String, ByVal calc As String, Optional ByVal cols As String = "Amount || '|' || Status") As String
        ' Rows are ordered by PKID and joined with ",", giving "" when the account has none for
        ' that type. Convert.ToString turns a NULL cell into "".
        Return String.Join(",", Sql("SELECT " & cols & " FROM DEP_tIntRoutineDetl WHERE BrID='BR1' AND PrdID=@p0 AND AcctID=@p1 AND CalcType=@p2 ORDER BY PKID", prd, acct, calc).Rows.Cast(Of DataRow).Select(Function(r) Convert.ToString(r(0))))
    End Function

    Private Shared Function Baln(ByVal prd As String, ByVal acct As String, Optional ByVal cols As String = "ClrBaln || '|' || TotIntDueTo") As String
        ' Returns Nothing when the account has no balance row. This shows that a run wrote nothing
        ' to the account.
        Return Scalar("SELECT " & cols & " FROM DEP_tAcctBaln WHERE BrID='BR1' AND PrdID=@p0 AND AcctID=@p1", prd, acct)
    End Function

    ''' <summary>The GL lines ("Head DrCr Amount Account") of the voucher of the newest routine row of the account.</summary>
    Private Shared Function Voucher(ByVal prd As String, ByVal acct As String) As String
        ' Only the newest routine row of the account counts, whatever its type. The join keeps
        ' lines whose voucher reached the day book. COALESCE leaves a trailing space on GL-only
        ' lines, as in "INTEXP D 327.64 ".
        Return String.Join(",", Sql("SELECT d.GLHeadID || ' ' || d.DrCr || ' ' || d.Amount || ' ' || COALESCE(d.AcctID,'') FROM FAS_tVchDetl d JOIN FAS_tDayBook b ON b.VchNo=d.VchNo WHERE d.VchNo=(SELECT VchNo FROM DEP_tIntRoutineDetl " &
                                    "WHERE PrdID=@p0 AND AcctID=@p1 ORDER BY PKID DESC LIMIT 1) ORDER BY d.SlNo", prd, acct).Rows.Cast(Of DataRow).Select(Function(r) Convert.ToString(r(0))))
    End Function

    ''' <summary>A DD01 account of a new collector for each amount, its collections (amounts on 2026-12-16, 17, 18 ...) uploaded and posted by the DDC screens; the accounts.</summary>
    Private Shared Function Collected(ByVal tag As String, ByVal ParamArray amounts()() As String) As String()
        Dim ddc As String = Tests.DDC.Collector()
        ' Each amount array opens one account, all under the same new collector.
        Dim accts() As String = amounts.Select(Function(a) Tests.DDC.Account(Tests.DDC.Customer(), ddc)).ToArray()
        For day As Integer = 0 To amounts.Max(Function(a) a.Length) - 1
            Dim d As Integer = day
            Dim dt As String = New Date(2026, 12, 16).AddDays(d).ToString("yyyy-MM-dd")
            ' Day d's upload lists only the accounts that have a d-th amount. With
            ' {"150","100","50"} and {"700","300"}, day 0 holds 150 and 700, day 1 holds 100 and
            ' 300, and day 2 holds only 50.
            Dim lines() As String = Enumerable.Range(0, accts.Length).Where(Function(i) d < amounts(i).Length).SelectMany(Function(i) {accts(i), amounts(i)(d)}).ToArray()
            DDCUploadTests.Upload("DDCUPLA", ddc, dt, tag & d & ".xml", lines)
            ' Each day's upload is posted at its own business date before the next day is
            ' uploaded.
            Call New OM_DDCPosting().FnSetToDB(Req(Posting, "evBusnsDt=" & dt, "Dep_tDDCUpLoad.BusnsDt=" & dt), "False")
        Next
        Return accts
    End Function

    <Fact> Public Sub InitPageDefaultsBothDatesToTheBusinessDate()
        Dim r() As String = New OM_IntRoutine().FnInitPage(Req(Blank, "evBusnsDt=2026-12-20"), False)
        ' Both dates follow the business date of the request, here 2026-12-20.
        Assert.Equal({"-1", "2026-12-20", "2026-12-20"}, {r(0), Value(r(1), "TBLCONTROL.CalcToDt"), Value(r(1), "TBLCONTROL.ValueDt")})
    End Sub

    <Fact> Public Sub InterestOfOneAccountIsCalculatedAndARecalculationReplacesIt()
        Dim acct As String = Deposits.OpenFD()
        Assert.Equal({"-1", "P020"}, Outcome(Run("INTEREST", "2026-06-01", "FD1", acct)))
        ' After the run, the routine's keyed connection for the business date is no longer open,
        ' so closing it returns False.
        Assert.False(New TTDataAccess.FRW.TTDataAccess.DAComCon().FuncCloseConnection("EODINTRTN2026-12-15"))
        Assert.Equal("327.64|N", Rows("FD1", acct, "INTEREST"))
        ' An impossible date escapes as a FormatException instead of coming back as a message.
        Assert.Throws(Of FormatException)(Function() Run("INTEREST", "2026-02-30", "FD1", acct))
        Run("INTEREST", "2026-09-01", "FD1", acct)
        ' Recalculating to a later date replaces the row. There is still one row, now at 495.46
        ' and calculated to 2026-09-01.
        Assert.Equal("495.46|N|2026-09-01", Rows("FD1", acct, "INTEREST", "Amount || '|' || Status || '|' || CalcToDt"))
        ' Calculation alone leaves the account's balance untouched.
        Assert.Null(Baln("FD1", acct))
        ' An unknown account, or a date from 2025, finds nothing to calculate: V900.
        Assert.Equal({"0", "V900"}, Outcome(Run("INTEREST", "2026-09-01", "FD1", "999")))
        Assert.Equal({"0", "V900"}, Outcome(Run("INTEREST", "2025-06-01", "FD1", acct)))
    End Sub

    <Fact> Public Sub InterestOfAProductInABranchIsCalculatedForEachAccountByTheUser()
        Dim a1 As String = Deposits.OpenFD(), a2 As String = Deposits.OpenFD("2027-03-01")
        Assert.Equal({"-1", "P020"}, Outcome(Run("INTEREST", "2026-09-01", "FD1", "")))
        ' The product-wide run records the routine's user, EOD, as the creator of each account's
        ' row.
        Assert.Equal({"495.46|EOD", "327.64|EOD"}, {Rows("FD1", a1, "INTEREST", "Amount || '|' || CrtdBy"), Rows("FD1", a2, "INTEREST", "Amount || '|' || CrtdBy")})
    End Sub

    <Fact> Public Sub InterestOfAProductInAllBranchesIsCalculated()
        Dim acct As String = Deposits.OpenFD()
        ' An empty BrID widens the run to every branch.
        Assert.Equal({"-1", "P020"}, Outcome(Run("INTEREST", "2026-10-01", "FD1", "", "TBLCONTROL.BrID=")))
        Assert.Equal("552.01|N", Rows("FD1", acct, "INTEREST"))
        Assert.Equal({"0", "V900"}, Outcome(Run("INTEREST", "2026-10-01", "XX", "", "TBLCONTROL.BrID=")))
    End Sub

    <Fact> Public Sub ReportFiguresAreKeptApartAndNeverCapitalised()
        Dim acct As String = Deposits.OpenFD()
        Assert.Equal({"-1", "P020"}, Outcome(Run("REPORTS", "2026-06-01", "FD1", "")))
        ' Report figures are kept as REPORTS rows with status I.
        Assert.Equal("327.64|I", Rows("FD1", acct, "REPORTS"))
        ' There is no INTEREST row to capitalise, so the run is refused with V901.
        Assert.Equal({"0", "V901"}, Outcome(Run("CAPITALISE", "2026-06-01", "FD1", acct)))
    End Sub

    <Fact> Public Sub CapitalisingCreditsTheCalculatedInterestToTheAccountAndTheGL()
        Dim acct As String = Deposits.OpenFD()
        Run("INTEREST", "2026-06-01", "FD1", acct)
        Sql("DELETE FROM SAM_tPrdIntGL WHERE PrdID='FD1'")
        Try
            ' Without the product's interest GL row, capitalising is refused with V904, and the
            ' calculated row stays at status N.
            Assert.Equal({"0", "V904"}, Outcome(Run("CAPITALISE", "2026-06-01", "FD1", acct)))
            Assert.Equal("327.64|N", Rows("FD1", acct, "INTEREST"))
        Finally
            ' The GL row is restored because the database is shared by the class.
            Sql("INSERT INTO SAM_tPrdIntGL VALUES ('FD1','INTEXP','INTPAY')")
        End Try
        Assert.Equal({"-1", "P020"}, Outcome(Run("CAPITALISE", "2026-06-30", "FD1", acct)))
        ' The row becomes status C, with PostDt set to the capitalisation date.
        Assert.Equal("327.64|C|2026-06-30", Rows("FD1", acct, "INTEREST", "Amount || '|' || Status || '|' || PostDt"))
        ' The account is credited 10000 + 327.64 = 10327.64, and the same 327.64 is added to
        ' TotIntDueTo.
        Assert.Equal("10327.64|327.64", Baln("FD1", acct))
        Assert.Equal("INT|C|327.64|INTROUTINE", Scalar("SELECT TxnType || '|' || DrCr || '|' || Amount || '|' || RefType FROM DEP_tAcctLdgr WHERE PrdID='FD1' AND AcctID=@p0", acct))
        ' The voucher debits INTEXP and credits the product's GL on the account.
        Assert.Equal("INTEXP D 327.64 ,GLFD1 C 327.64 " & acct, Voucher("FD1", acct))
        ' Interest already capitalised is not capitalised again: V901.
        Assert.Equal({"0", "V901"}, Outcome(Run("CAPITALISE", "2026-06-30", "FD1", acct)))
    End Sub

    <Fact> Public Sub ReversalTakesBackWhatWasCapitalisedThatDay()
        Dim acct As String = Deposits.OpenFD()
        Run("INTEREST", "2026-06-01", "FD1", acct)
        Run("CAPITALISE", "2026-06-01", "FD1", acct)
        ' The capitalisation was made on 2026-06-01, so a reversal dated 2026-06-02 finds nothing:
        ' V902.
        Assert.Equal({"0", "V902"}, Outcome(Run("REVERSAL", "2026-06-02", "FD1", acct)))
        Assert.Equal({"-1", "P020"}, Outcome(Run("REVERSAL", "2026-06-01", "FD1", acct)))
        ' The reversal restores the balance to 10000 with no interest due, and marks the row R.
        Assert.Equal({"327.64|R", "10000|0"}, {Rows("FD1", acct, "INTEREST"), Baln("FD1", acct)})
        ' The reversal voucher mirrors the capitalisation, debiting and crediting the same heads.
        Assert.Equal("INTEXP C 327.64 ,GLFD1 D 327.64 " & acct, Voucher("FD1", acct))
        Assert.Equal({"0", "V902"}, Outcome(Run("REVERSAL", "2026-06-01", "FD1", acct)))
    End Sub

    <Fact> Public Sub AccrualProvidesForInterestInTheGLUntilReversed()
        Dim acct As String = Deposits.OpenFD()
        Assert.Equal({"-1", "P020"}, Outcome(Run("APROPOSAL", "2026-06-01", "", "")))
        ' A second accrual on the same date leaves one ACCRU row.
        Run("APROPOSAL", "2026-06-01", "", "")
        Assert.Equal("327.64|A", Rows("FD1", acct, "ACCRU"))
        ' The accrual moves only GL heads (INTEXP to INTPAY), with no account on either line.
        Assert.Equal("INTEXP D 327.64 ,INTPAY C 327.64 ", Voucher("FD1", acct))
        Assert.Null(Baln("FD1", acct))
        Assert.Equal({"-1", "P020"}, Outcome(Run("AREVERSAL", "2026-06-01", "", "")))
        Assert.Equal({"327.64|R", "INTPAY D 327.64 ,INTEXP C 327.64 "}, {Rows("FD1", acct, "ACCRU"), Voucher("FD1", acct)})
        ' Nothing accrued is left to reverse, so the run is refused with V903. The type is given
        ' here in mixed case.
        Assert.Equal({"0", "V903"}, Outcome(Run("Areversal", "2026-06-01", "", "")))
    End Sub

    <Fact> Public Sub OverdueInterestOfMaturedDepositsIsAccruedWithoutTheScreensTransaction()
        Dim matured As String = Deposits.OpenFD("2026-12-01"), running As String = Deposits.OpenFD("2027-03-01")
        Assert.Equal({"-1", "P020"}, Outcome(Run("ODProposal", "2026-12-15", "", "")))
        ' Only the deposit that matured on 2026-12-01 gets an ODACCRU row. The running one gets
        ' none.
        Assert.Equal({"26.59|A", ""}, {Rows("FD1", matured, "ODACCRU"), Rows("FD1", running, "ODACCRU")})
        Run("AREVERSAL", "2026-12-15", "", "")
        ' AREVERSAL reverses the overdue accrual too.
        Assert.Equal("26.59|R", Rows("FD1", matured, "ODACCRU"))
    End Sub

    <Fact> Public Sub PayoutsDueArePaidToTheInstructedAccountOnce()
        Dim fd As String = ServicingAccounts.OpenAcct("FD01"), rd As String = ServicingAccounts.OpenAcct("RD01")
        Sql("INSERT INTO DEP_tAcctPayOut VALUES ('BR1', 'FD01', @p0, 'BR1', 'RD01', @p1, '')", fd, rd)
        Assert.Equal({"-1", "P020"}, Outcome(Run("PAYOUT", "2027-06-20", "", "")))
        ' Two payout dates fall by 2027-06-20, each paying 162.5.
        Assert.Equal("162.5|2027-03-15,162.5|2027-06-15", Rows("FD01", fd, "PAYOUT", "Amount || '|' || CalcToDt"))
        ' The FD principal stays at 10000. Both TotIntDueTo and TotIntPaid reach 2 × 162.5 = 325,
        ' and the RD account receives 325.
        Assert.Equal({"10000|325|325", "325"}, {Baln("FD01", fd, "ClrBaln || '|' || TotIntDueTo || '|' || TotIntPaid"), Baln("RD01", rd, "ClrBaln")})
        ' The interest is first credited to the FD account and then moved from it to the RD
        ' account.
        Assert.Equal("INTEXP D 162.5 ,GLFD01 C 162.5 " & fd & ",GLFD01 D 162.5 " & fd & ",GLRD01 C 162.5 " & rd, Voucher("FD01", fd))
        Run("PAYOUT", "2027-06-20", "", "")
        ' A second run on the same date pays nothing more.
        Assert.Equal("325", Baln("RD01", rd, "ClrBaln"))
    End Sub

    <Fact> Public Sub StandingInstructionsDueAreCarriedOutOrSetAsideWhenTheBalanceIsShort()
        Dim fd As String = ServicingAccounts.OpenAcct("FD01"), rd As String = ServicingAccounts.OpenAcct("RD01")
        Sql("INSERT INTO DEP_tSISettings VALUES ('SI' || @p0, 'BR1', 'FD01', @p0, 'BR1', 'RD01', @p1, 1000, 1, '2027-01-15', '', '', 'Y'), ('SR' || @p0, 'BR1', 'RD01', @p1, 'BR1', 'FD01', @p0, 5000, 1, '2027-02-01', '', '', 'Y')", fd, rd)
        ' SI (1000, next due 2027-01-15) falls due twice by 2027-02-20. SR asks 5000 of the RD
        ' account.
        Assert.Equal({"-1", "P020"}, Outcome(Run("SI", "2027-02-20", "", "")))
        ' The FD account gives 2 × 1000 = 2000 (10000 → 8000), which the RD account receives.
        Assert.Equal({"8000", "2000"}, {Baln("FD01", fd, "ClrBaln"), Baln("RD01", rd, "ClrBaln")})
        Assert.Equal("1000|Y,1000|Y", Rows("FD01", fd, "SI"))
        ' The RD account holds 2000, short of 5000. The SR instruction is recorded with status F
        ' and the remark instead of being carried out.
        Assert.Equal("5000|F|The balance is short.", Rows("RD01", rd, "SI", "Amount || '|' || Status || '|' || Remarks"))
        ' Both next dates move on one period, the failed instruction's included.
        Assert.Equal("2027-03-15 2027-03-01", Scalar("SELECT GROUP_CONCAT(NextDueDt, ' ') FROM DEP_tSISettings WHERE SIID IN ('SI' || @p0, 'SR' || @p0)", fd))
    End Sub

    <Fact> Public Sub DdcChargesOnCollectionsAreLeviedOnceADate()
        Dim accts() As String = Collected("chg", {"150", "100", "50"}, {"700", "300"})
        ' The collections are 150 + 100 + 50 = 300 and 700 + 300 = 1000.
        Assert.Equal({"-1", "P020"}, Outcome(Run("CHRGCAPZ", "2026-12-31", "DD01", "")))
        ' 300 lies in the 1-500 slab and is charged 3, the amount of the '3-' duration row. 1000
        ' is over 500 and takes the flat 10.
        Assert.Equal({"3|300|Y", "10|1000|Y"}, accts.Select(Function(a) Rows("DD01", a, "CHRGCAPZ", "Amount || '|' || Principal || '|' || Status")).ToArray())
        ' The charges come off the balances: 300 − 3 = 297 and 1000 − 10 = 990.
        Assert.Equal({"297", "990"}, accts.Select(Function(a) Baln("DD01", a, "ClrBaln")).ToArray())
        ' The product GL is debited on the account, and GL head 27 is credited.
        Assert.Equal("GLDD01 D 3 " & accts(0) & ",27 C 3 ", Voucher("DD01", accts(0)))
        Run("CHRGCAPZ", "2026-12-31", "DD01", "")
        ' A second run on the same date levies nothing more.
        Assert.Equal("297", Baln("DD01", accts(0), "ClrBaln"))
    End Sub

    <Fact> Public Sub DdcChargesOnTheVrdAmountTakeWhatTheDepositHolds()
        Dim accts() As String = Collected("vrd", {"100"}, {"900"})
        Assert.Equal({"-1", "P020"}, Outcome(Run("CHRGVRDCAPZ", "2027-01-05", "DD01", "")))
        ' The principal charged on is what each account holds: 100 and 900.
        Assert.Equal({"3|100", "10|900"}, accts.Select(Function(a) Rows("DD01", a, "CHRGVRDCAPZ", "Amount || '|' || Principal")).ToArray())
        ' 100 − 3 = 97.
        Assert.Equal("97", Baln("DD01", accts(0), "ClrBaln"))
    End Sub

    <Fact> Public Sub ChargesNeedTheirGLHeadAndDdcAccounts()
        ' FD1 has no DDC accounts, so the charge run gets V900.
        Assert.Equal({"0", "V900"}, Outcome(Run("CHRGCAPZ", "2026-12-31", "FD1", "")))
        Sql("DELETE FROM FAS_tGLHeadMst WHERE GLHeadID='27'")
        Try
            ' Without GL head 27, the charge run is refused with V905.
            Assert.Equal({"0", "V905"}, Outcome(Run("CHRGVRDCAPZ", "2026-12-31", "DD01", "")))
        Finally
            ' GL head 27 is put back because the database is shared by the class.
            Sql("INSERT INTO FAS_tGLHeadMst VALUES ('27','Charges','INC')")
        End Try
    End Sub

    <Fact> Public Sub TransactionNumbersAreResetAroundTheRoutine()
        Dim acct As String = Deposits.OpenFD()
        ' Both dates start with 50 as their last transaction number.
        Sql("INSERT OR REPLACE INTO FAS_tTxnID VALUES ('BR1', '2026-08-31', 50, 'Y'), ('BR1', '2026-08-30', 50, 'Y')")
        Run("INTEREST", "2026-08-30", "FD1", acct)
        Run("CAPITALISE", "2026-08-30", "FD1", acct)
        ' The capitalisation on 2026-08-30 took the next number, 51.
        Assert.Equal("51", Rows("FD1", acct, "INTEREST", "TxnID"))
        Run("INTEREST", "2026-08-31", "FD1", acct)
        ' With TxnID=Y the run on 2026-08-31 restarts the numbering.
        Assert.Equal({"-1", "P020"}, Outcome(Run("CAPITALISE", "2026-08-31", "FD1", acct, "TBLCONTROL.TxnID=Y")))
        Assert.Equal("51,1", Rows("FD1", acct, "INTEREST", "TxnID"))
        ' The 2026-08-31 counter now stands at 1 with TxnRun Y.
        Assert.Equal("1|Y", Scalar("SELECT LastTxnID || '|' || TxnRun FROM FAS_tTxnID WHERE BrID='BR1' AND TxnDt='2026-08-31'"))
    End Sub

    <Fact> Public Sub ListsGiveTheRoutinesAndTheBranchsProducts()
        Dim acct As String = Deposits.OpenFD()
        Assert.Contains("<CalcType>CHRGVRDCAPZ</CalcType>", New OM_IntRoutine().FnRtnListItem("IntRtnType", Blank))
        Dim prd As String = New OM_IntRoutine().FnRtnListItem("IntRtnPrd", Blank)
        Assert.Contains("<PrdID>FD1</PrdID>", prd)
        ' The branch's product list leaves out RFD.
        Assert.DoesNotContain("<PrdID>RFD</PrdID>", prd)
        ' Branch BR9 has no products, so the list has no PrdID.
        Assert.DoesNotContain("<PrdID>", New OM_IntRoutine().FnRtnListItem("IntRtnPrd", Req(Blank, "evBrId=BR9")))
    End Sub
End Class
