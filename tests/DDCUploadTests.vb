Imports System.IO
Imports OM_DEPOSITS.OM_Deposit

''' <summary>The jobs of the DDC upload screen, each through OM_DDCUpload as the page calls it.</summary>
Public Class DDCUploadTests
    Implements IClassFixture(Of FreshDatabase)

    ''' <summary>
    ''' Upload request on DDCUPL with operation N for BR1 and the business date, with collector,
    ''' serial and file name empty.
    ''' </summary>
    Private Const Blank As String = "<DETAIL><EVENTVAR><evScrId>SCRDDCUPL</evScrId><evUsrId>MAKER</evUsrId><evMnuId>DDCUPL</evMnuId><evDateTime>2026-12-15 19:00:00</evDateTime><evLogDt>2026-12-15</evLogDt><evBusnsDt>2026-12-15</evBusnsDt>" &
        "<evOprtnTag>N</evOprtnTag><evUsrBrwLang>en-US</evUsrBrwLang><evBrId>BR1</evBrId><evBrCyId>INR</evBrCyId></EVENTVAR><Dep_tDDCUpLoad><BrID>BR1</BrID><DDCID/><SLNo/><BusnsDt>2026-12-15</BusnsDt><FileName/><DispFileName/><IsParent>False</IsParent></Dep_tDDCUpLoad>" &
        "<TBLCONTROL><OprBrID/></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID/></TBLCONTROLDEF></DETAIL>"
    ''' <summary>
    ''' The constructor sets these afresh for each test: a new collector with two DD01 accounts, so
    ''' Lines, keyed by collector and serial, sees only this test's uploads.
    ''' </summary>
    Private ReadOnly Ddc As String, A1 As String, A2 As String

    Public Sub New()
        Setup()
        Ddc = Collector()
        A1 = Account(Customer(), Ddc)
        A2 = Account(Customer(), Ddc)
    End Sub

    Private Shared Function Om() As OM_DDCUpload
        Return New OM_DDCUpload
    End Function

    ''' <summary>The collector's upload of the date on the menu: a serial proposed (N), the file kept by the page and saved (NC); the reply.</summary>
    Public Shared Function Upload(ByVal menu As String, ByVal ddc As String, ByVal dt As String, ByVal name As String, ByVal ParamArray acctAmts() As String) As String()
        ' The file must exist before the save, which reads it by name from DDC/BR1/Upload; the
        ' fetch, sent with the collector and with the date in both event and record, proposes the
        ' next serial.
        CollFile(name, acctAmts)
        Dim x As String = Om().FnFetchFrmDB(Req(Blank, "evMnuId=" & menu, "evBusnsDt=" & dt, "Dep_tDDCUpLoad.BusnsDt=" & dt, "Dep_tDDCUpLoad.DDCID=" & ddc))(1)
        ' The save sends back the fetched reply with operation NC and only the file name added.
        Return Om().FnSetToDB(Req(x, "evOprtnTag=NC", "Dep_tDDCUpLoad.FileName=" & name), False)
    End Function

    Private Function Keyed(ByVal slno As String, ByVal ParamArray sets() As String) As String
        Return Req(Blank, {"Dep_tDDCUpLoad.DDCID=" & Ddc, "Dep_tDDCUpLoad.SLNo=" & slno}.Concat(sets).ToArray())
    End Function

    ''' <summary>
    ''' Each stored line as account:amount:Approve, joined by spaces, so unapproved lines of 150 and
    ''' 75.50 read "a1:150:N a2:75.5:N".
    ''' </summary>
    Private Function Lines(ByVal slno As String) As String
        Return Scalar("SELECT GROUP_CONCAT(AcctID || ':' || CollAmt || ':' || Approve, ' ') FROM Dep_tDDCUpLoad_Dtl WHERE DDCID=@p0 AND SLNo=@p1", Ddc, slno)
    End Function

    Private Function Checker(ByVal oprtn As String) As String()
        ' As CHECKER, opens the newest DDCUPL queue entry with U and saves that reply with the
        ' given operation.
        Dim u As String = Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCUPL")))(1)
        Return Om().FnSetToDB(Req(u, "evOprtnTag=" & oprtn, "evUsrId=CHECKER"), False)
    End Function

    <Fact> Public Sub InitPageGivesBranchAndBusinessDate()
        Dim r() As String = Om().FnInitPage(Req(Blank, "evBrId=BR7", "evBusnsDt=2026-12-20"))
        Assert.Equal({"-1", "BR7", "2026-12-20", "BR7"}, {r(0), Value(r(1), "Dep_tDDCUpLoad.BrID"), Value(r(1), "Dep_tDDCUpLoad.BusnsDt"), Value(r(1), "TBLCONTROL.OprBrID")})
    End Sub

    <Fact> Public Sub NewUploadGetsNextSerialAndNames()
        Dim r() As String = Om().FnFetchFrmDB(Keyed(""))
        ' A new upload's fetch names the branch and the collector, whose name Collector built from
        ' the customer ID.
        Assert.Equal({"-1", "Main branch", "Collector " & Scalar("SELECT CusID FROM DEP_tDDCEntity WHERE DDCNo=@p0", Ddc)}, {r(0), Value(r(1), "Dep_tDDCUpLoad.DBrID"), Value(r(1), "Dep_tDDCUpLoad.DDDCID")})
        Dim n As Integer = CInt(Value(r(1), "Dep_tDDCUpLoad.SLNo"))
        Upload("DDCUPL", Ddc, "2026-12-15", "serial.xml", A1, "5")
        ' Saving an upload uses up the proposed serial, so the next fetch proposes one more.
        Assert.Equal(CStr(n + 1), Value(Om().FnFetchFrmDB(Keyed(""))(1), "Dep_tDDCUpLoad.SLNo"))
        Assert.Equal("V002", Codes(Om().FnFetchFrmDB(Req(Blank, "Dep_tDDCUpLoad.DDCID=999"))(1)).Single())
    End Sub

    <Fact> Public Sub MakerUploadWaitsForCheckerWhoApprovesItsLines()
        ' The line for the unknown account 999 is dropped, so only the two known accounts are
        ' stored, unapproved until the checker acts.
        Dim r() As String = Upload("DDCUPL", Ddc, "2026-12-15", "coll.xml", A1, "150", A2, "75.50", "999", "10")
        Assert.Equal({"-1", "P006"}, {r(0), Codes(r(1)).Single()})
        Dim sl As String = Value(r(1), "Dep_tDDCUpLoad.SLNo")
        Assert.Equal(A1 & ":150:N " & A2 & ":75.5:N", Lines(sl))
        ' The save keeps a copy of the file under DDCUpload/BR1/Upload.
        Assert.True(File.Exists(Path.Combine("DDCUpload", "BR1", "Upload", "coll.xml")))
        Dim u() As String = Om().FnFetchFrmDB(Req(Blank, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCUPL")))
        ' The checker's fetch shows the file name and marks the record modified; after approval, a
        ' view shows it as not modified.
        Assert.Equal({"-1", "coll.xml", "Y"}, {u(0), Value(u(1), "Dep_tDDCUpLoad.FileName"), Value(u(1), "evRecModifiedStatus")})
        Assert.Equal("P003", Codes(Checker("A")(1)).Single())
        Assert.Equal(A1 & ":150:Y " & A2 & ":75.5:Y", Lines(sl))
        ' The newest history row holds this upload's serial and file.
        Dim h() As String = Om().FnFetchFrmDB(Keyed(sl, "evOprtnTag=H", "TBLCONTROLDEF.HDU_PK_ID=" & Scalar("SELECT MAX(HDU_PK_ID) FROM Dep_tDDCUpLoad_H")))
        Assert.Equal({"-1", sl, "coll.xml"}, {h(0), Value(h(1), "Dep_tDDCUpLoad.SLNo"), Value(h(1), "Dep_tDDCUpLoad.FileName")})
        Dim v() As String = Om().FnFetchFrmDB(Keyed(sl, "evOprtnTag=V"))
        Assert.Equal({"-1", "coll.xml", "N"}, {v(0), Value(v(1), "Dep_tDDCUpLoad.DispFileName"), Value(v(1), "evRecModifiedStatus")})
        ' Viewing a serial that does not exist answers status 1.
        Assert.Equal("1", Om().FnFetchFrmDB(Keyed("999", "evOprtnTag=V"))(0))
    End Sub

    <Fact> Public Sub UploadOnMenuWithoutCheckerIsQueuedAtOnce()
        ' On DDCUPLA the save answers P020 and stores the lines already approved.
        Dim r() As String = Upload("DDCUPLA", Ddc, "2026-12-15", "auto.xml", A1, "40")
        Assert.Equal({"-1", "P020"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal(A1 & ":40:Y", Lines(Value(r(1), "Dep_tDDCUpLoad.SLNo")))
    End Sub

    <Fact> Public Sub PendingUploadIsModifiedWithAnotherFile()
        Dim sl As String = Value(Upload("DDCUPL", Ddc, "2026-12-15", "first.xml", A1, "10")(1), "Dep_tDDCUpLoad.SLNo")
        Dim m() As String = Om().FnFetchFrmDB(Keyed(sl, "evOprtnTag=M"))
        Assert.Equal({"-1", "first.xml"}, {m(0), Value(m(1), "Dep_tDDCUpLoad.FileName")})
        ' A second file replaces the lines of the pending upload under the same serial; after
        ' approval a modify fetch is refused with V038, and a missing serial gives status 1.
        CollFile("second.xml", A2, "20")
        Assert.Equal("P001", Codes(Om().FnSetToDB(Req(m(1), "evOprtnTag=MC", "Dep_tDDCUpLoad.FileName=second.xml"), False)(1)).Single())
        Assert.Equal(A2 & ":20:N", Lines(sl))
        Assert.Equal("second.xml", Value(Om().FnFetchFrmDB(Keyed(sl, "evOprtnTag=M"))(1), "Dep_tDDCUpLoad.FileName"))
        Checker("A")
        Assert.Equal({"V038"}, Codes(Om().FnFetchFrmDB(Keyed(sl, "evOprtnTag=M"))(1)))
        Assert.Equal("1", Om().FnFetchFrmDB(Keyed("999", "evOprtnTag=M"))(0))
    End Sub

    <Fact> Public Sub CheckerRejectsAnUploadThatIsThenDeleted()
        Dim sl As String = Value(Upload("DDCUPL", Ddc, "2026-12-15", "rej.xml", A1, "10")(1), "Dep_tDDCUpLoad.SLNo")
        ' Rejection flags the upload and removes its lines; the rejected header can then be
        ' deleted, leaving no row for the serial.
        Dim r() As String = Checker("R")
        Assert.Equal({"-1", "P004"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal({"Y", ""}, {Scalar("SELECT Reject FROM Dep_tDDCUpLoad WHERE DDCID=@p0 AND SLNo=@p1", Ddc, sl), Lines(sl)})
        r = Om().FnDeleteFrmDB(Keyed(sl, "evOprtnTag=D"))
        Assert.Equal({"-1", "P002", "0"}, {r(0), Codes(r(1)).Single(), Scalar("SELECT COUNT(*) FROM Dep_tDDCUpLoad WHERE DDCID=@p0 AND SLNo=@p1", Ddc, sl)})
    End Sub

    <Fact> Public Sub PostedUploadCannotBeDeleted()
        Dim sl As String = Value(Upload("DDCUPLA", Ddc, "2026-12-15", "posted.xml", A1, "10")(1), "Dep_tDDCUpLoad.SLNo")
        ' A line marked posted stops the delete with V870.
        Sql("UPDATE Dep_tDDCUpLoad_Dtl SET Posted='Y' WHERE DDCID=@p0 AND SLNo=@p1", Ddc, sl)
        Dim r() As String = Om().FnDeleteFrmDB(Keyed(sl, "evOprtnTag=D"))
        Assert.Equal({"0", "V870"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub DraftConfirmedIsRemoved()
        Sql("INSERT INTO FRW_tDraft (MnuID, ScrMnVal, ScrXML) VALUES ('DDCUPL', 'draft', '<DETAIL/>')")
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        CollFile("draft.xml", A1, "10")
        Dim x As String = Om().FnFetchFrmDB(Keyed(""))(1)
        ' GC with a draft key saves the upload for the checker and deletes that draft row.
        Assert.Equal("P006", Codes(Om().FnSetToDB(Req(x, "evOprtnTag=GC", "Dep_tDDCUpLoad.FileName=draft.xml", "TBLCONTROLDEF.HDU_PK_ID=" & pk), False)(1)).Single())
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk))
    End Sub

    <Fact> Public Sub FileWithoutCollectionIsLoggedAndMissingFileIsNotSent()
        ' A file whose known account has no amount and whose other line names an unknown account
        ' is refused with V227 and logged; backslashes become slashes so GetFileName finds the
        ' name whatever separator the log holds.
        Dim r() As String = Upload("DDCUPL", Ddc, "2026-12-15", "none.xml", A1, "", "999", "10")
        Assert.Equal({"0", "V227"}, {r(0), Codes(r(1)).Single()})
        Assert.Equal("none.xml", Path.GetFileName(Scalar("SELECT FileName FROM Dep_tDDCUpLoadLog ORDER BY LogID DESC LIMIT 1").Replace("\", "/")))
        Dim x As String = Om().FnFetchFrmDB(Keyed(""))(1)
        ' A file name with no file behind it is refused, with V871 among the codes.
        r = Om().FnSetToDB(Req(x, "evOprtnTag=NC", "Dep_tDDCUpLoad.FileName=absent.xml"), False)
        Assert.Equal("0", r(0))
        Assert.Contains("V871", Codes(r(1)))
    End Sub

    <Fact> Public Sub FileThatCannotBeSentKeepsTheDraftAndQueuesNothing()
        Dim sl As String = Value(Upload("DDCUPL", Ddc, "2026-12-15", "resent.xml", A1, "10")(1), "Dep_tDDCUpLoad.SLNo")
        ' Deleting the file after the first upload means the GC save cannot find it: V871 alone,
        ' the draft is kept and the next serial gets no lines.
        File.Delete(Path.Combine("DDC", "BR1", "Upload", "resent.xml"))
        Sql("INSERT INTO FRW_tDraft (MnuID, ScrMnVal, ScrXML) VALUES ('DDCUPL', 'resent', '<DETAIL/>')")
        Dim pk As String = Scalar("SELECT MAX(HDU_PK_ID) FROM FRW_tDraft")
        Dim r() As String = Om().FnSetToDB(Req(Om().FnFetchFrmDB(Keyed(""))(1), "evOprtnTag=GC", "Dep_tDDCUpLoad.FileName=resent.xml", "TBLCONTROLDEF.HDU_PK_ID=" & pk), False)
        Assert.Equal({"0", "V871", "1", ""}, {r(0), Codes(r(1)).Single(), Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE HDU_PK_ID=@p0", pk), Lines(CStr(CInt(sl) + 1))})
    End Sub

    <Fact> Public Sub OneScreenServesSavesAndApprovalsInTurn()
        ' One OM instance serves a direct save, a queued save and the checker's approval in turn;
        ' approving the same entry a second time is refused with V040.
        Dim page As OM_DDCUpload = Om()
        CollFile("turn.xml", A1, "10")
        Assert.Equal("P020", Codes(page.FnSetToDB(Req(page.FnFetchFrmDB(Keyed(""))(1), "evMnuId=DDCUPLA", "evOprtnTag=NC", "Dep_tDDCUpLoad.FileName=turn.xml"), False)(1)).Single())
        Assert.Equal("P006", Codes(page.FnSetToDB(Req(page.FnFetchFrmDB(Keyed(""))(1), "evOprtnTag=NC", "Dep_tDDCUpLoad.FileName=turn.xml"), False)(1)).Single())
        Dim u As String = page.FnFetchFrmDB(Req(Blank, "evOprtnTag=U", "evUsrId=CHECKER", "TBLCONTROLDEF.HDU_PK_ID=" & Tests.DDC.Queued("DDCUPL")))(1)
        Assert.Equal("-1", page.FnSetToDB(Req(u, "evOprtnTag=A", "evUsrId=CHECKER"), False)(0))
        Dim r() As String = page.FnSetToDB(Req(u, "evOprtnTag=A", "evUsrId=CHECKER"), False)
        Assert.Equal({"0", "V040"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub UIEventNamesTheTaskOfTheParentFlag()
        ' Ticking the parent flag names the task TopLevel D.
        Assert.Equal("TopLevel D", Value(Om().FnCallFrmUIEvent(Req(Blank, "Dep_tDDCUpLoad.IsParent=True"), "CHKIsParent", "CheckedChanged")(1), "evTASKNAME"))
    End Sub
End Class
