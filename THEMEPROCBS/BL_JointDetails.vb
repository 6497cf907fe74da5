Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS.DEPOSITS_BL
    ''' <summary>Rules of the joint holders screen: each holder a known customer who is not the account's own.</summary>
    Public Class BL_JointDetails
        Inherits BL_AcctLinks
        ''' <summary>
        ''' The base class gets its own DAL_Jointdetails instance; this one serves only the customer
        ''' lookup in FnRowRules.
        ''' </summary>
        Private ReadOnly objDal As New DAL_Jointdetails

        Public Sub New()
            MyBase.New(New DAL_Jointdetails)
        End Sub

        ''' <summary>
        ''' Runs for one holder row. Its ElseIf chain adds at most one message per row: V001 for an
        ''' empty ID, V023, or V002.
        ''' </summary>
        Protected Overrides Sub FnRowRules(ByVal strKey As String, ByVal ds As DataSet, ByVal dr As DataRow, ByVal AddMsg As Action(Of String, String, String))
            Dim strBrID As String = BL_ProductEntity.FnCell(dr, "JntHldrBrID"), strID As String = BL_ProductEntity.FnCell(dr, "JntHldrID")
            ' The first row of DEP_tAcctJntHldrLnk supplies the PrdID and AcctID for the lookup
            ' below.
            Dim mst As DataRow = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0)
            ' The account's customer list is fetched before the ID is checked, so the lookup runs
            ' even when the holder ID is empty.
            Dim dsCus As DataSet = New StrManip().FnXMLToDS(objDal.FuncSelCusID(strKey, strBrID, BL_ProductEntity.FnCell(mst, "PrdID"), BL_ProductEntity.FnCell(mst, "AcctID"))(1), "")
            If strID = "" Then
                AddMsg("V001", "DEP_tAcctJntHldrLnk", "JntHldrID")
            ElseIf New DAL_DepAcctCreation().FnSelFrmCustmr(strKey, strBrID, strID)(0) <> "-1" Then
                AddMsg("V023", "DEP_tAcctJntHldrLnk", "JntHldrID")
            ElseIf dsCus.Tables(0).Select().Any(Function(r) BL_ProductEntity.FnCell(r, "CusID") = strID) Then
                AddMsg("V002", "DEP_tAcctJntHldrLnk", "JntHldrID")
            End If
        End Sub
    End Class
End Namespace
