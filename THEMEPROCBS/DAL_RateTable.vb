Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace THEMEPROCBS.DAL_DEPOSITS
    ''' <summary>
    ''' What the rate screens' tables share: a maker-checker master table named by key columns,
    ''' with its history table (_H, one LnkID per approved change). The key values are given in
    ''' the order of the key columns; fewer values name the rows their leading columns match.
    ''' </summary>
    Public MustInherit Class DAL_RateTable
        Protected ReadOnly objTxn As New DAComCon
        Protected ReadOnly objManip As New StrManip
        Protected ReadOnly objXml As New clsXMLMessage
        Protected ReadOnly objPrd As New DAL_ProductEntity
        Protected ReadOnly MstTable As String
        Protected ReadOnly KeyCols() As String

        Protected Sub New(ByVal strTable As String, ByVal ParamArray Keys() As String)
            MstTable = strTable
            KeyCols = Keys
        End Sub

        ''' <summary>"KeyCol0=@p0 AND KeyCol1=@p1 ..." for the first intCount key columns.</summary>
        Protected Function FnWhere(ByVal intCount As Integer) As String
            Return String.Join(" AND ", KeyCols.Take(intCount).Select(Function(c, i) c & "=@p" & i))
        End Function

        ''' <summary>The key values a screen row holds, in key-column order.</summary>
        Protected Function FnKeys(ByVal dr As DataRow) As String()
            Return KeyCols.Select(Function(c) Convert.ToString(dr(c))).ToArray()
        End Function

        ''' <summary>"1" with (1) the record's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Protected Function FnRecStat(ByVal strKey As String, ByVal Keys() As String) As String()
            Dim ds As DataSet = objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM " & MstTable & " WHERE " & FnWhere(Keys.Length), Keys)
            Return FnRet(ds, "1", "0")
        End Function

        ''' <summary>"-1" when the record is stored and was never authorised, else "0".</summary>
        Protected Function FnNeverApproved(ByVal strKey As String, ByVal Keys() As String) As String
            Return FnAny(strKey, FnWhere(Keys.Length) & " AND COALESCE(Approve,'N')<>'Y'", Keys)
        End Function

        ''' <summary>"-1" when a change to a record the keys name is pending (SendToEdit 'Y'), else "0".</summary>
        Protected Function FnPendingChk(ByVal strKey As String, ByVal Keys() As String) As String
            Return FnAny(strKey, FnWhere(Keys.Length) & " AND SendToEdit='Y'", Keys)
        End Function

        ''' <summary>A change waits for a checker: the stored record only shows it as pending.</summary>
        Protected Function FnFlagChange(ByVal strKey As String, ByVal strUsrID As String, ByVal strDateTime As String, ByVal Keys() As String) As Integer
            Return objTxn.FnExecNonQuery(strKey, "UPDATE " & MstTable & " SET SendToEdit='Y', LstModBy=@p" & Keys.Length & ", LstModDt=@p" & (Keys.Length + 1) & " WHERE " & FnWhere(Keys.Length), Keys.Concat({strUsrID, strDateTime}).ToArray())
        End Function

        ''' <summary>A checker turned the pending change down: a record never authorised stays rejected.</summary>
        Protected Function FnRejectChange(ByVal strKey As String, ByVal Keys() As String) As Integer
            Return objTxn.FnExecNonQuery(strKey, "UPDATE " & MstTable & " SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE " & FnWhere(Keys.Length), Keys)
        End Function

        ''' <summary>
        ''' Stores the row's values as authorised, the authorised version they replace kept in the
        ''' history first under strLnkID. Returns the number of records changed.
        ''' </summary>
        Protected Function FnApplyChange(ByVal strKey As String, ByVal dr As DataRow, ByVal strLnkID As String) As Integer
            Dim Keys() As String = FnKeys(dr)
            objTxn.FnCopyToHist(strKey, MstTable, strLnkID, FnWhere(Keys.Length) & " AND Approve='Y'", Keys)
            Return objTxn.FnUpdateRow(strKey, MstTable, dr, KeyCols, "Approve", "Y", "Reject", "N", "SendToEdit", "N")
        End Function

        ''' <summary>
        ''' A maker withdraws a record: of an authorised one the pending change only, one never
        ''' authorised whole. "-1"; "0" with (1) V573 when there was nothing to withdraw.
        ''' </summary>
        Protected Function FnDelete(ByVal strKey As String, ByVal strLang As String, ByVal Keys() As String) As String()
            Dim n As Integer = objTxn.FnExecNonQuery(strKey, "UPDATE " & MstTable & " SET SendToEdit='N' WHERE " & FnWhere(Keys.Length) & " AND Approve='Y' AND SendToEdit='Y'", Keys)
            If n = 0 Then
                If FnNeverApproved(strKey, Keys) = "-1" Then FnDeleteDetail(strKey, Keys)
                n = objTxn.FnExecNonQuery(strKey, "DELETE FROM " & MstTable & " WHERE " & FnWhere(Keys.Length) & " AND COALESCE(Approve,'N')<>'Y'", Keys)
            End If
            If n > 0 Then Return New String() {"-1", "", ""}
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, "V573", "VALIDATION", objManip.FNReadResource("V573", strLang, "MSG")), ""}
        End Function

        ''' <summary>Removes the rows that hang on a never-authorised record being deleted; none here.</summary>
        Protected Overridable Sub FnDeleteDetail(ByVal strKey As String, ByVal Keys() As String)
        End Sub

        ''' <summary>The number that ties the rows of one change together in the history tables.</summary>
        Protected Function FnNewLnkID(ByVal strKey As String) As String
            Return objPrd.FnSetID(strKey, "", "HISLNK", "")
        End Function

        Protected Function FnRet(ByVal ds As DataSet, ByVal strFound As String, ByVal strNone As String) As String()
            Return New String() {If(ds.Tables(0).Rows.Count > 0, strFound, strNone), objManip.FnDSToXML(ds), ""}
        End Function

        Private Function FnAny(ByVal strKey As String, ByVal strWhere As String, ByVal Keys() As String) As String
            Return If(CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM " & MstTable & " WHERE " & strWhere, Keys)) > 0, "-1", "0")
        End Function
    End Class
End Namespace
