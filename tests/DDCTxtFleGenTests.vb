Imports System.IO
Imports OM_DEPOSITS.OM_Deposit

''' <summary>The jobs of the DDC download screen, each through OM_DDCTxtFleGen as the page calls it.</summary>
Public Class DDCTxtFleGenTests
    Implements IClassFixture(Of FreshDatabase)

    Public Sub New()
        Setup()
    End Sub

    <Fact> Public Sub InitPageGivesTheBranch()
        Dim r() As String = New OM_DDCTxtFleGen().FnInitPage(Req(Ent, "evBrId=BR7"))
        Assert.Equal({"-1", "BR7", "BR7"}, {r(0), Value(r(1), "DEP_tDDCEntity.BrID"), Value(r(1), "TBLCONTROL.OprBrID")})
    End Sub

    <Fact> Public Sub FileOfTheCollectorListsItsAccounts()
        Dim ddc As String = Collector()
        Dim a1 As String = Account(Customer(), ddc), a2 As String = Account(Customer(), ddc)
        ' An account of another collector, which the generated file must leave out.
        Account(Customer(), Collector())
        Dim r() As String = New OM_DDCTxtFleGen().FnSetToDB(Req(Ent, "evMnuId=DDCGEN", "evOprtnTag=E", "DEP_tDDCEntity.DDCNo=" & ddc), "False")
        Assert.Equal({"-1", "P036"}, {r(0), Codes(r(1)).Single()})
        Dim ds As New DataSet
        ' The reply carries the path of the generated file; read as a DataSet, its DDCAcct rows
        ' are the collector's two accounts in opening order, the first with the instalment of 100
        ' from the opening request.
        ds.ReadXml(New StringReader(File.ReadAllText(Value(r(1), "DEP_tDDCEntity.DDCFilePath"))))
        Assert.Equal({a1, a2}, ds.Tables("DDCAcct").Select().Select(Function(d) CStr(d("AcctID"))))
        Assert.Equal("100", ds.Tables("DDCAcct").Rows(0)("InstallAmt"))
    End Sub

    <Fact> Public Sub UnknownCollectorIsRefused()
        Dim r() As String = New OM_DDCTxtFleGen().FnSetToDB(Req(Ent, "evMnuId=DDCGEN", "evOprtnTag=E", "DEP_tDDCEntity.DDCNo=999"), "False")
        Assert.Equal({"0", "V002"}, {r(0), Codes(r(1)).Single()})
    End Sub

    <Fact> Public Sub MissingDownloadFolderIsAFailure()
        ' Without the DDC folder, generation fails with status 0 though the code is still P036;
        ' Finally moves the folder back for the other tests even when an assertion fails.
        Directory.Move("DDC", "DDC.off")
        Try
            Dim r() As String = New OM_DDCTxtFleGen().FnSetToDB(Req(Ent, "evMnuId=DDCGEN", "evOprtnTag=E", "DEP_tDDCEntity.DDCNo=" & Collector()), "False")
            Assert.Equal({"0", "P036"}, {r(0), Codes(r(1)).Single()})
        Finally
            Directory.Move("DDC.off", "DDC")
        End Try
    End Sub
End Class
