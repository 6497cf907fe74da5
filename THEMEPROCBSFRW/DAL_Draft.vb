Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized

Namespace THEMEPROCBSFRW.FRW.TTDraft
    ''' <summary>Drafts of screens (FRW_tDraft), kept whole as screen XML and named by HDU_PK_ID.</summary>
    Partial Public Class DAL_Draft
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objManip As New StrManip

        ''' <summary>"-1" with (1) the new draft's HDU_PK_ID.</summary>
        Public Function FnInsertDraft(ByVal strKey As String, ByVal strMnuID As String, ByVal strScrMnVal As String, ByVal strOprBrID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDateTime As String) As String()
            ' Passes no row, so only the listed name/value pairs are stored; the returned number
            ' is taken as the new draft's HDU_PK_ID.
            Dim lngID As Long = objTxn.FnInsertRow(strKey, "FRW_tDraft", Nothing, "MnuID", strMnuID, "ScrMnVal", strScrMnVal, "OprBrID", strOprBrID, "DispFld", strDispFld, "ScrXML", strXML, "CrtdBy", strUsrID, "CrtdDt", strDateTime)
            ' FnRet takes a String, so the Long id is converted implicitly; the result is {"-1",
            ' id, ""}.
            Return TTUnAuthorized.TTUnAuthorized.FnRet("-1", lngID)
        End Function

        ''' <summary>
        ''' "-1" when a draft with that HDU_PK_ID was changed, "0" when none matched; CrtdBy and
        ''' CrtdDt stay as inserted.
        ''' </summary>
        Public Function FnUpdateDraft(ByVal strKey As String, ByVal strPKID As String, ByVal strDispFld As String, ByVal strXML As String, ByVal strUsrID As String, ByVal strDateTime As String) As String()
            ' The @p0 to @p4 placeholders bind by argument position, so reordering either the SET
            ' list or the arguments alone writes values into the wrong columns.
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "UPDATE FRW_tDraft SET ScrXML=@p0, DispFld=@p1, LstModBy=@p2, LstModDt=@p3 WHERE HDU_PK_ID=@p4", strXML, strDispFld, strUsrID, strDateTime, strPKID)
            Return TTUnAuthorized.TTUnAuthorized.FnRet(If(n > 0, "-1", "0"), "")
        End Function

        ''' <summary>"-1" with (1) a table whose first cell is the draft's screen XML; "0" with an empty table.</summary>
        Public Function FnGetDraft(ByVal strKey As String, ByVal strPKID As String) As String()
            ' ScrXML must stay the first column, because callers read the draft's screen XML from
            ' the first cell.
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT ScrXML, HDU_PK_ID, MnuID, ScrMnVal FROM FRW_tDraft WHERE HDU_PK_ID=@p0", strPKID)
            Return TTUnAuthorized.TTUnAuthorized.FnRet(If(ds.Tables(0).Rows.Count = 0, "0", "-1"), objManip.FnDSToXML(ds))
        End Function

        ''' <summary>
        ''' A repeated delete of the same id finds no row and reports "0".
        ''' </summary>
        Public Function FnDeleteDraft(ByVal strKey As String, ByVal strPKID As String) As String()
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "DELETE FROM FRW_tDraft WHERE HDU_PK_ID=@p0", strPKID)
            Return TTUnAuthorized.TTUnAuthorized.FnRet(If(n > 0, "-1", "0"), "")
        End Function
    End Class
End Namespace
