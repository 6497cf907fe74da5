Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.DEP_DAL

Namespace THEMEPROCBS.DEP_BL
    ''' <summary>
    ''' Rules of the lien screen. Each check gives in (1) the whole screen XML with the messages (those
    ''' the XML carried plus one per rule broken, captions from table SAM_tLienRefDet).
    ''' </summary>
    Public Class BL_LienMarking
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objDal As New DAL_LienMarking
        ' Adds the messages of broken rules (with the field's caption), as for the product master.
        Private ReadOnly objMsg As New BL_ProductEntity

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The account: branch, product and account entered, and the group's account stored. "0" when a
        ''' rule is broken; else "-1" when the account has no lien yet, "1" when it has (pending or authorised).
        ''' </summary>
        Public Function FnRecValdtn(ByVal strKey As String, ByVal strXML As String, ByVal strGroup As String) As String()
            Dim blnLiens As Boolean = False
            Dim Ret() As String = FnCheck(strXML, Sub(ds, AddMsg)
                                                      Dim mst As DataRow = ds.Tables("SAM_tLienRefDet").Rows(0)
                                                      Dim Keys() As String = {"BrID", "PrdID", "AcctID"}.Select(Function(c) BL_ProductEntity.FnCell(mst, c)).ToArray()
                                                      For i As Integer = 0 To 2
                                                          If Keys(i) = "" Then AddMsg("V001", {"BrID", "PrdID", "AcctID"}(i))
                                                      Next
                                                      If Keys.Contains("") Then Return
                                                      If objDal.FnGetDesc(strKey, strGroup, Keys(0), Keys(1), Keys(2))(0) <> "-1" Then
                                                          AddMsg("V002", "AcctID")
                                                      Else
                                                          blnLiens = objDal.FnFetchRecStat(strKey, Keys(0), Keys(1), Keys(2), strGroup)(0) = "1"
                                                      End If
                                                  End Sub)
            If Ret(0) = "-1" AndAlso blnLiens Then Ret(0) = "1"
            Return Ret
        End Function

        ''' <summary>The liens to save: at least one grid row, each with its lien account (LienBrID, LienPrdID, LienAcctID) and a LienAmt, when given, a number not below zero.</summary>
        Public Function FnRecordValidation(ByVal strKey As String, ByVal strXML As String, ByVal strGroup As String) As String()
            Return FnCheck(strXML, Sub(ds, AddMsg)
                                       Dim dsGrid As DataSet = objManip.FnXMLToDS(BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "GrdLienDetails_GrdXml"), "")
                                       If dsGrid.Tables.Count = 0 OrElse dsGrid.Tables(0).Rows.Count = 0 Then
                                           AddMsg("V001", "LienAcctID")
                                           Return
                                       End If
                                       For Each dr As DataRow In dsGrid.Tables(0).Rows
                                           For Each strCol As String In {"LienBrID", "LienPrdID", "LienAcctID"}
                                               If BL_ProductEntity.FnCell(dr, strCol) = "" Then AddMsg("V001", strCol)
                                           Next
                                           Dim strAmt As String = BL_ProductEntity.FnCell(dr, "LienAmt")
                                           If strAmt <> "" AndAlso Not (IsNumeric(strAmt) AndAlso Val(strAmt) >= 0) Then AddMsg("V004", "LienAmt")
                                       Next
                                   End Sub)
        End Function

        ''' <summary>Runs the rules on the screen; "-1" when none is broken, else "0"; (1) the screen with the messages.</summary>
        Private Function FnCheck(ByVal strXML As String, ByVal Rules As Action(Of DataSet, Action(Of String, String))) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim intErrs As Integer = 0
            objMsg.ScrXmlCaption = ScrXmlCaption
            Rules(ds, Sub(strCode, strField) objMsg.FnAddMsg(coln, strErr, intErrs, strCode, "SAM_tLienRefDet", strField))
            Return New String() {If(intErrs = 0, "-1", "0"), objXml.FuncSetXMLString(coln, ds, strErr), ""}
        End Function
    End Class
End Namespace
