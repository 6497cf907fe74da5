Namespace THEMEPROCBS.DAL_DEPOSITS
    ''' <summary>
    ''' A product's special rates (SAM_tPrdSPLRates): per product, effective date and special rate
    ''' (SAM_tSplRateMst) the rate SplRate added for its accounts. Writes take the screen XML, in
    ''' element form with or without the event values.
    ''' </summary>
    Public Class DAL_SplRateDetl
        Inherits DAL_RateTable
        Private Const Columns As String = "SRID, PrdID, SplRateID, EffDate, IsParent, SplRateTopLvl, SplRate"

        Public Property ScrXmlSchema As String

        Public Sub New()
            MyBase.New("SAM_tPrdSPLRates", "PrdID", "EffDate", "SplRateID")
        End Sub

        ''' <summary>"1" with (1) the special rate; "-1" when it is not stored.</summary>
        Public Function Fngetdata(ByVal strKey As String, ByVal strPrdID As String, ByVal strEffDate As String, ByVal strSplRateID As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT " & Columns & " FROM " & MstTable & " WHERE " & FnWhere(3), strPrdID, strEffDate, strSplRateID), "1", "-1")
        End Function

        ''' <summary>"1" with (1) the special rate as the history entry HDU_PK_ID kept it; "-1" when there is no such entry.</summary>
        Public Function FnFetchHis(ByVal strKey As String, ByVal strPKID As String) As String()
            Return FnRet(objTxn.FnExecQuery(strKey, "SELECT " & Columns & " FROM " & MstTable & "_H WHERE HDU_PK_ID=@p0", strPKID), "1", "-1")
        End Function

        Public Function FnFetchRecStat(ByVal strKey As String, ByVal strPrdID As String, ByVal strEffDate As String, ByVal strSplRateID As String) As String()
            Return FnRecStat(strKey, {strPrdID, strEffDate, strSplRateID})
        End Function

        ''' <summary>"-1" with (1) the product's PrdDesc (Tables(0)) and the special rate's SplRateName (Tables(1)); "0" when either is unknown.</summary>
        Public Function FnGetDescFld(ByVal strKey As String, ByVal strPrdID As String, ByVal strSplRateID As String) As String()
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "SAM_tProductMst", "SELECT PrdDesc FROM SAM_tProductMst WHERE PrdID=@p0", strPrdID)
            objTxn.FnFillTable(strKey, ds, "SAM_tSplRateMst", "SELECT SplRateName FROM SAM_tSplRateMst WHERE SplRateID=@p0", strSplRateID)
            Return New String() {If(ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(1).Rows.Count > 0, "-1", "0"), objManip.FnDSToXML(ds), ""}
        End Function

        ''' <summary>
        ''' Stores a new special rate with its status: strApprove "Y" authorised, else sent for
        ''' authorisation (strSendToEdit "Y"). "-1" with (1) the messages the XML carried, with P006
        ''' when a checker must authorise it.
        ''' </summary>
        Public Function FnInsPrdDetail(ByVal strKey As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strDateTime As String, ByVal strUsrID As String, ByVal strApprove As String, ByVal strSendToEdit As String, ByVal strAuto As String, ByVal AllowOverride As String, ByVal strMode As String, ByVal strLang As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            objTxn.FnInsertRow(strKey, MstTable, ds.Tables(0).Rows(0), "Approve", strApprove, "Reject", "N", "SendToEdit", strSendToEdit, "CrtdBy", strUsrID, "CrtdDt", strDateTime)
            If strApprove <> "Y" Then strErr = objXml.FuncAppendMessage(strErr, "P006", "PROCESS", objManip.FNReadResource("P006", strLang, "MSG"))
            Return New String() {"-1", strErr, ""}
        End Function

        ''' <summary>
        ''' Changes a stored special rate: strSendToEdit "R" ends a rejected change; strApprove "Y"
        ''' makes the XML's values the authorised ones, the replaced ones kept in the history;
        ''' otherwise a change waits for a checker and the rate only shows it as pending. "-1" with
        ''' (1) the messages the XML carried; "0" when the rate is not stored.
        ''' </summary>
        Public Function FnUpdPrdRate(ByVal strMnuID As String, ByVal strKey As String, ByVal strXML As String, ByVal strDateTime As String, ByVal strUsrID As String, ByVal AllowOverride As String, ByVal strSendToEdit As String, ByVal strApprove As String, ByVal strMode As String, ByVal strLang As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim n As Integer
            If strSendToEdit = "R" Then
                n = FnRejectChange(strKey, FnKeys(dr))
            ElseIf strApprove = "Y" Then
                n = FnApplyChange(strKey, dr, FnNewLnkID(strKey))
            Else
                n = FnFlagChange(strKey, strUsrID, strDateTime, FnKeys(dr))
            End If
            Return New String() {If(n > 0, "-1", "0"), strErr, ""}
        End Function

        Public Function FnSplRateAppChk(ByVal strKey As String, ByVal strPrdID As String, ByVal strEffDate As String, ByVal strSplRateID As String) As String
            Return FnNeverApproved(strKey, {strPrdID, strEffDate, strSplRateID})
        End Function

        ''' <summary>"-1" when a change to a special rate of the product and date is pending, else "0".</summary>
        Public Function FnSplRateSeditChk(ByVal strKey As String, ByVal strPrdID As String, ByVal strEffDate As String) As String
            Return FnPendingChk(strKey, {strPrdID, strEffDate})
        End Function

        Public Function FnDelPrdRateDetl(ByVal strKey As String, ByVal strPrdID As String, ByVal strEffDate As String, ByVal strSplRateID As String) As String()
            Return FnDelete(strKey, "en-US", {strPrdID, strEffDate, strSplRateID})
        End Function
    End Class
End Namespace
