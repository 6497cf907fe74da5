Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' Joint holders of a deposit account (DEP_tAcctJntHldrLnk): customers (JntHldrBrID, JntHldrID of
    ''' CUS_tCusMst, read only) linked to the account. The screen's grid TBLCONTROL.GrdJointDet_GrdXml
    ''' holds ITEMDET rows JntHldrBrID, JntHldrID, MemLName, GrdRecStatus.
    ''' </summary>
    Public Class DAL_Jointdetails
        Inherits DAL_AcctLinks

        Public Sub New()
            MyBase.New("DEP_tAcctJntHldrLnk", "JntHldrID", "GrdJointDet_GrdXml")
        End Sub

        ''' <summary>"-1" with (1) the account's holders (grid rows, MemLName the customer's), or with strHist "Y" those of the history entry strPKID; "0" when none.</summary>
        Public Function FuncSelJointDetLink(ByVal strKey As String, ByVal strMnuID As String, ByVal strHist As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strPKID As String) As String()
            Return FnSelLinks(strKey, strHist, strBrID, strPrdID, strAcctID, strPKID, "SELECT l.JntHldrBrID, l.JntHldrID, COALESCE(c.MemLName,'') AS MemLName, '' AS GrdRecStatus FROM DEP_tAcctJntHldrLnk{0} l " &
                              "LEFT JOIN CUS_tCusMst c ON c.BrID=l.JntHldrBrID AND c.CusID=l.JntHldrID")
        End Function

        ''' <summary>Inserts the grid's holders with the stamps their rows carry. "-1" with (1) the messages the XML carried.</summary>
        Public Function FuncInsJointDet(ByVal strKey As String, ByVal strXML As String, ByVal strApprove As String, ByVal AllowOverride As String) As String()
            Return FnSaveLinks(strKey, strXML, "I")
        End Function

        ''' <summary>strStatus "R" ends a rejected change; else strApply "Y" applies the grid as authorised, "N" marks a change pending.</summary>
        Public Function FuncUpdJointDet(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As String, ByVal strStatus As String, ByVal strApply As String) As String()
            Return FnSaveLinks(strKey, strXML, If(strStatus = "R", "R", If(strApply = "Y", "A", "P")))
        End Function

        ''' <summary>"-1" with (1) CusID, the customer of account PrdID/AcctID when that customer is of branch strBrID (a customer is its branch and id); "0" otherwise.</summary>
        Public Function FuncSelCusID(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT CusID FROM DEP_tDepAcctMst WHERE AcctBrID=@p0 AND PrdID=@p1 AND AcctID=@p2", strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>"-1" with (1) one row: msg ("-1" the branch has the customer, "0" not) and its MemLName.</summary>
        Public Function FnSelFrmCustmr(ByVal strKey As String, ByVal strBrID As String, ByVal strCusID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT CASE WHEN COUNT(*)>0 THEN '-1' ELSE '0' END AS msg, COALESCE(MAX(MemLName),'') AS MemLName FROM CUS_tCusMst WHERE BrID=@p0 AND CusID=@p1", strBrID, strCusID))
        End Function

        Public Function FnjointAppChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return FnAppChk(strKey, strBrID, strPrdID, strAcctID)
        End Function

        Public Function FnjointholdeditChk(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnEditChk(strKey, strBrID, strPrdID, strAcctID)
        End Function

        Public Function FnDeljointholder(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
            Return FnDelLinks(strKey, strBrID, strPrdID, strAcctID, strLang)
        End Function
    End Class
End Namespace
