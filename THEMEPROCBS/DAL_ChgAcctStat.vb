Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.DEP_DAL

Namespace THEMEPROCBS.DEPOSITS_DAL
    ''' <summary>
    ''' The status of a deposit account: its freeze flag and date (DEP_tDepAcctMst.Freezed "Y"/"N",
    ''' FreezedDt). An authorised change keeps the account as it was in DEP_tDepAcctMst_H (list DepAcctHist).
    ''' Writes take the screen's tables, DEP_tDepAcctMst first.
    ''' </summary>
    Public Class DAL_ChgAcctStat
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private Const AcctColumns As String = "BrID, PrdID, AcctID, AcctBrID, CusID, ApplntLName, DepDt, DepAmt, InstallAmt, MatAmt, MatDt, COALESCE(Freezed,'N') AS Freezed, COALESCE(FreezedDt,'') AS FreezedDt"

        ''' <summary>"1" (note) with (1) the account's row; "0" when it is not stored.</summary>
        Public Function FnGetData(ByVal strKey As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strPrdID As String) As String()
            Dim Ret() As String = FnAcct(strKey, "DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2", strBrID, strPrdID, strAcctID)
            If Ret(0) = "-1" Then Ret(0) = "1"
            Return Ret
        End Function

        ''' <summary>"-1" with (1) the account as the history entry HDU_PK_ID kept it (table DEP_tDepAcctMst); "0" when there is none.</summary>
        Public Function FnGetHist(ByVal strKey As String, ByVal strPKID As String) As String()
            Return FnAcct(strKey, "DEP_tDepAcctMst_H WHERE HDU_PK_ID=@p0", strPKID)
        End Function

        ''' <summary>"-1" with (1) the account's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Public Function FnFetchRecStat(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return New DAL_DepAcctCreation().FnFetchRecStatus(strKey, strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>"-1" with (1) BrName, Prddesc and AccountName of the account; "0" when it is not stored.</summary>
        Public Function FnGetDesc(ByVal strKey As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return New DAL_LienMarking().FnGetDesc(strKey, "DEP", strBrID, strPrdID, strAcctID)
        End Function

        ''' <summary>
        ''' Writes a status change of the account the XML names, as DAL_SAMCommon.FnChgAcct does (strRecStat
        ''' "Y" the maker's, "N" the checker's approval, "R" a rejection), applying Freezed and FreezedDt.
        ''' "-1"; "0" with (1) V017 when the account is not stored.
        ''' </summary>
        Public Function FnUpdchgAcctStat(ByVal strMnuID As String, ByVal strKey As String, ByVal strXML As String, ByVal strDateTime As String, ByVal strUsrID As String, ByVal strRecStat As String,
                                         ByVal intLvlNo As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
            Dim mst As DataRow = objManip.FnXMLToDS(strXML, "").Tables("DEP_tDepAcctMst").Rows(0)
            Dim n As Integer = New DAL_SAMCommon().FnChgAcct(strKey, strMnuID, strRecStat, mst, strUsrID, strDateTime, True, {}, Nothing, "Freezed", BL_ProductEntity.FnCell(mst, "Freezed"), "FreezedDt", BL_ProductEntity.FnCell(mst, "FreezedDt"))
            Return FnResult(n, "V017", strLang)
        End Function

        ''' <summary>Deletes the account's pending status change (its queue entry goes first). "-1"; "0" with (1) V099 when none was pending.</summary>
        Public Function FnDelchgAccStat(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strLang As String) As String()
            Return FnResult(objTxn.FnExecNonQuery(strKey, "UPDATE DEP_tDepAcctMst SET SendToEdit='N' WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND SendToEdit='Y'", strBrID, strPrdID, strAcctID), "V099", strLang)
        End Function

        Private Function FnAcct(ByVal strKey As String, ByVal strFromWhere As String, ByVal ParamArray Values() As Object) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnFillTable(strKey, Nothing, "DEP_tDepAcctMst", "SELECT " & AcctColumns & " FROM " & strFromWhere, Values))
        End Function

        Private Function FnResult(ByVal n As Integer, ByVal strCode As String, ByVal strLang As String) As String()
            If n > 0 Then Return New String() {"-1", clsXMLMessage.EmptyMessages, ""}
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, strCode, "VALIDATION", objManip.FNReadResource(strCode, strLang, "MSG")), ""}
        End Function
    End Class
End Namespace
