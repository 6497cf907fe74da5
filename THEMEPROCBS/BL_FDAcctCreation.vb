Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS
    ''' <summary>
    ''' Rules of the deposit account screen. Each check returns "-1" when it passes and "0" when it
    ''' does not. The key and record checks give in (1) the whole screen XML with the messages (those
    ''' the XML carried plus one per rule broken); the checks of a customer, nominee or guardian id
    ''' give the messages only.
    ''' </summary>
    Public Class BL_FDAcctCreation
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objDal As New DAL_DepAcctCreation
        ' Adds the messages of broken rules (with the field's caption), as for the product master.
        Private ReadOnly objMsg As New BL_ProductEntity

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>A new account's key: branch and product entered, the branch known and the product stored.</summary>
        Public Function FnKeyvaldtn1(ByVal strKey As String, ByVal strXML As String) As String()
            Return FnCheck(strKey, strXML, True, Sub(coln, ds, AddMsg)
                                                      Dim mst As DataRow = FnKeyRules(ds, AddMsg, False)
                                                      If FnCell(mst, "BrID") <> "" AndAlso objDal.FnGetDescFld(strKey, FnCell(mst, "BrID"), "", "")(0) <> "-1" Then AddMsg("V002", "DEP_tDepAcctMst", "BrID")
                                                      If FnCell(mst, "PrdID") <> "" AndAlso New DAL_ProductEntity().FnGetDescFld(strKey, FnCell(mst, "PrdID"))(0) <> "-1" Then AddMsg("V002", "DEP_tDepAcctMst", "PrdID")
                                                  End Sub)
        End Function

        ''' <summary>The key: branch and product entered, and the account number for every operation but a new account (N).</summary>
        Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Return FnCheck(strKey, strXML, True, Sub(coln, ds, AddMsg) FnKeyRules(ds, AddMsg, objGen.FnRtnEntColValue(coln, "evOprtnTag") <> "N"))
        End Function

        ''' <summary>
        ''' A record to save: its key entered, a known customer of the account's branch, an account type,
        ''' and for a fixed deposit the amount (DepAmt), for a recurring one the instalment (InstallAmt),
        ''' entered as a number not below zero.
        ''' </summary>
        Public Function FnRecordValidation(ByVal strKey As String, ByVal strXML As String) As String()
            Return FnCheck(strKey, strXML, True, Sub(coln, ds, AddMsg)
                                                      Dim mst As DataRow = FnKeyRules(ds, AddMsg, True)
                                                      FnCustomerRule(strKey, mst, "AcctBrID", "CusID", AddMsg)
                                                      If FnCell(mst, "AccType") = "" Then AddMsg("V001", "DEP_tDepAcctMst", "AccType")
                                                      Dim dsGrp As DataSet = New StrManip().FnXMLToDS(objDal.FnGetGroupID(strKey, objGen.FnRtnEntColValue(coln, "evScrId"))(1), "")
                                                      Dim strGroup As String = If(dsGrp.Tables(0).Rows.Count > 0, FnCell(dsGrp.Tables(0).Rows(0), "GroupID"), "")
                                                      Dim strAmt As String = If(strGroup = "FD", "DepAmt", If(strGroup = "RD", "InstallAmt", ""))
                                                      If strAmt = "" Then Return
                                                      If FnCell(mst, strAmt) = "" Then
                                                          AddMsg("V001", "DEP_tDepAcctMst", strAmt)
                                                      ElseIf Not (IsNumeric(FnCell(mst, strAmt)) AndAlso Val(FnCell(mst, strAmt)) >= 0) Then
                                                          AddMsg("V004", "DEP_tDepAcctMst", strAmt)
                                                      End If
                                                  End Sub)
        End Function

        ''' <summary>The customer id entered is a customer of the account's branch (AcctBrID).</summary>
        Public Function FnCusIDValdn(ByVal strKey As String, ByVal strXML As String) As String()
            Return FnCheck(strKey, strXML, False, Sub(coln, ds, AddMsg) FnCustomerRule(strKey, ds.Tables("DEP_tDepAcctMst").Rows(0), "AcctBrID", "CusID", AddMsg))
        End Function

        ''' <summary>The guardian id entered is a customer of the guardian's branch (GuardBrID).</summary>
        Public Function FnGuardIDValdn(ByVal strKey As String, ByVal strXML As String) As String()
            Return FnCheck(strKey, strXML, False, Sub(coln, ds, AddMsg) FnCustomerRule(strKey, ds.Tables("DEP_tAcctGuardLnk").Rows(0), "GuardBrID", "GuardID_DEP_tAcctGuardLnk", AddMsg))
        End Function

        ''' <summary>The nominee id entered is a stored nominee.</summary>
        Public Function FnNomineeIDValdn(ByVal strKey As String, ByVal strXML As String) As String()
            Return FnCheck(strKey, strXML, False, Sub(coln, ds, AddMsg)
                                                       If objDal.FnSelFrmNominee(strKey, FnCell(ds.Tables("DEP_tApplntNomneeDetl").Rows(0), "NominID"))(0) <> "-1" Then AddMsg("V002", "DEP_tApplntNomneeDetl", "NominID")
                                                   End Sub)
        End Function

        Friend Function FnCheck(ByVal strKey As String, ByVal strXML As String, ByVal blnReply As Boolean, ByVal Rules As Action(Of Collection(), DataSet, Action(Of String, String, String))) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim intErrs As Integer = 0
            objMsg.ScrXmlCaption = ScrXmlCaption
            Rules(coln, ds, Sub(strCode, strTable, strField) objMsg.FnAddMsg(coln, strErr, intErrs, strCode, strTable, strField))
            Return New String() {If(intErrs = 0, "-1", "0"), If(blnReply, objXml.FuncSetXMLString(coln, ds, strErr), strErr), ""}
        End Function

        Private Shared Function FnKeyRules(ByVal ds As DataSet, ByVal AddMsg As Action(Of String, String, String), ByVal blnAcct As Boolean) As DataRow
            Dim mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
            For Each strCol As String In If(blnAcct, {"BrID", "PrdID", "AcctID"}, {"BrID", "PrdID"})
                If FnCell(mst, strCol) = "" Then AddMsg("V001", "DEP_tDepAcctMst", strCol)
            Next
            Return mst
        End Function

        Private Sub FnCustomerRule(ByVal strKey As String, ByVal dr As DataRow, ByVal strBrCol As String, ByVal strCusCol As String, ByVal AddMsg As Action(Of String, String, String))
            If FnCell(dr, strCusCol) = "" Then
                AddMsg("V001", dr.Table.TableName, strCusCol)
            ElseIf objDal.FnSelFrmCustmr(strKey, FnCell(dr, strBrCol), FnCell(dr, strCusCol))(0) <> "-1" Then
                AddMsg("V023", dr.Table.TableName, strCusCol)
            End If
        End Sub

        Private Shared Function FnCell(ByVal dr As DataRow, ByVal strCol As String) As String
            Return BL_ProductEntity.FnCell(dr, strCol)
        End Function
    End Class
End Namespace
