Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS
    ''' <summary>
    ''' Rules of the renewal screen. The key check returns "-1" when it passes and "0" when it does
    ''' not, with (1) the whole screen XML and the messages (those the XML carried plus one per rule
    ''' broken).
    ''' </summary>
    Public Class BL_RenewalDetails
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objDal As New DAL_RenewalDetails
        ' Adds the messages of broken rules (with the field's caption), as for the product master.
        Private ReadOnly objMsg As New BL_ProductEntity

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The key: branch, product and old account (TBLCONTROL.OldAcctID) entered. For a new renewal
        ''' (N) also the renewal product (TBLCONTROL.RPrdID), which must be stored, and an old deposit
        ''' that is stored and authorised (V002), matured by the business date (V810) and not renewed
        ''' yet (V811).
        ''' </summary>
        Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim intErrs As Integer = 0
            objMsg.ScrXmlCaption = ScrXmlCaption
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0), ctl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
            Dim Row As Func(Of String, DataRow) = Function(f) If(f = "OldAcctID" OrElse f = "RPrdID", ctl, mst)
            Dim AddMsg As Action(Of String, String) = Sub(strCode, strField) objMsg.FnAddMsg(coln, strErr, intErrs, strCode, Row(strField).Table.TableName, strField)
            Dim blnNew As Boolean = objGen.FnRtnEntColValue(coln, "evOprtnTag") = "N"
            Dim strBrID As String = FnCell(mst, "BrID"), strPrdID As String = FnCell(mst, "PrdID"), strOldAcct As String = FnCell(ctl, "OldAcctID")
            For Each strField As String In If(blnNew, {"BrID", "PrdID", "OldAcctID", "RPrdID"}, {"BrID", "PrdID", "OldAcctID"})
                If FnCell(Row(strField), strField) = "" Then AddMsg("V001", strField)
            Next
            If blnNew AndAlso intErrs = 0 Then
                Dim strOld() As String = objDal.FnsDEPSelAcctMst(strKey, "N", "", strBrID, strPrdID, strOldAcct, "")
                If Not New DAL_SAMCommon().FnIsApprovedAcct(strKey, strBrID, strPrdID, strOldAcct) Then
                    AddMsg("V002", "OldAcctID")
                ElseIf Not FnMatured(New StrManip().FnXMLToDS(strOld(1), "").Tables(0).Rows(0), objGen.FnRtnEntColValue(coln, "evBusnsDt")) Then
                    AddMsg("V810", "OldAcctID")
                ElseIf objDal.FnsDEPSelAcctRenwal(strKey, "N", "", strBrID, strPrdID, strOldAcct, "")(0) = "-1" Then
                    AddMsg("V811", "OldAcctID")
                End If
                If New DAL_ProductEntity().FnGetDescFld(strKey, FnCell(ctl, "RPrdID"))(0) <> "-1" Then AddMsg("V002", "RPrdID")
            End If
            Return New String() {If(intErrs = 0, "-1", "0"), objXml.FuncSetXMLString(coln, ds, strErr), ""}
        End Function

        ''' <summary>True when the deposit has a maturity date not after the business date.</summary>
        Private Shared Function FnMatured(ByVal acct As DataRow, ByVal strBusnsDt As String) As Boolean
            Return FnCell(acct, "MatDt") <> "" AndAlso clsIRC_IntRoutine.FnDate(FnCell(acct, "MatDt")) <= clsIRC_IntRoutine.FnDate(strBusnsDt)
        End Function

        Private Shared Function FnCell(ByVal dr As DataRow, ByVal strCol As String) As String
            Return BL_ProductEntity.FnCell(dr, strCol)
        End Function
    End Class
End Namespace
