Imports System.IO
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace THEMEPROCBS.DAL_Deposits
    ''' <summary>
    ''' Uploads of collectors' collection files (Dep_tDDCUpLoad, key BrID, DDCID, SLNo, BusnsDt; history: each
    ''' authorised state), their lines (Dep_tDDCUpLoad_Dtl: the lines of authorised uploads not yet posted
    ''' are the posting queue) and the log of uploads that could not be saved. A collection file is the
    ''' collector's download file (DAL_DDCTxtFleGen) with CollAmt filled in: a line is taken for each row
    ''' whose CollAmt is a number above zero, for an authorised account of the collector.
    ''' </summary>
    Public Class DAL_DDCUpLoad
        Private ReadOnly objTxn As New DAComCon
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private Const KeyWhere As String = "BrID=@p0 AND DDCID=@p1 AND SLNo=@p2 AND BusnsDt=@p3"
        Private Const Columns As String = "BrID, DDCID, SLNo, BusnsDt, FileName, DispFileName"

        Public Property ScrXmlSchema As String

        ''' <summary>"-1" with (1) the last serial of the collector's uploads of the branch on the date ("0" when none).</summary>
        Public Function Fn_DEP_sFetchDDCSlNo(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCID As String, ByVal strBusnsDt As String) As String()
            Return New String() {"-1", CStr(objTxn.FnExecScalar(strKey, "SELECT COALESCE(MAX(CAST(SLNo AS INTEGER)),0) FROM Dep_tDDCUpLoad WHERE BrID=@p0 AND DDCID=@p1 AND BusnsDt=@p2", strBrID, strDDCID, strBusnsDt)), ""}
        End Function

        ''' <summary>"-1" with (1) the names of the branch (BrName) and of the collector (DDCName), "" when unknown.</summary>
        Public Function Fn_DEP_sUpLoadDesc(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCID As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE((SELECT BrName FROM ADM_tBranchMst WHERE BrID=@p0),'') AS BrName, COALESCE((SELECT DDCLName FROM DEP_tDDCEntity WHERE BrID=@p0 AND DDCNo=@p1),'') AS DDCName", strBrID, strDDCID))
        End Function

        ''' <summary>Stores a new upload with the stamps its row carries (strHist "Y": in the history too). "-1"; "0" when it is stored already.</summary>
        Public Function Fn_DEP_sInsDDCUpLoad(ByVal strKey As String, ByVal strXML As String, ByVal strHist As String, ByVal AllowOverride As Boolean, ByVal strOprtn As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            Dim Keys() As Object = FnKeys(strXML, coln, ds, strErr)
            If FnStored(strKey, Keys) Then Return New String() {"0", strErr, ""}
            objTxn.FnInsertRow(strKey, "Dep_tDDCUpLoad", ds.Tables("Dep_tDDCUpLoad").Rows(0))
            If strHist = "Y" Then DDCCommon.FnToHist(strKey, "Dep_tDDCUpLoad", KeyWhere, Keys)
            Return New String() {"-1", strErr, ""}
        End Function

        ''' <summary>
        ''' Writes a stored upload: the row's values with SendToEdit and Approve as given (an approved one
        ''' goes into the history too); strOprtn "R" only ends a rejected change (a never authorised upload
        ''' stays rejected) and drops the lines it brought. "-1" with (1) the messages; "0" when the upload
        ''' is not stored.
        ''' </summary>
        Public Function FN_DEP_sUPDDDCUpLoad(ByVal strKey As String, ByVal strXML As String, ByVal AllowOverride As Boolean, ByVal strSendToEdit As String, ByVal strApprove As String, ByVal strOprtn As String, Optional ByVal strCaption As String = "") As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            Dim Keys() As Object = FnKeys(strXML, coln, ds, strErr)
            If Not FnStored(strKey, Keys) Then Return New String() {"0", DDCCommon.FnReply(coln, ds, strErr, "V017"), ""}
            If strOprtn = "R" Then
                objTxn.FnExecNonQuery(strKey, "UPDATE Dep_tDDCUpLoad SET SendToEdit='N', Reject=CASE WHEN Approve='Y' THEN 'N' ELSE 'Y' END WHERE " & KeyWhere, Keys)
                objTxn.FnExecNonQuery(strKey, "DELETE FROM Dep_tDDCUpLoad_Dtl WHERE " & KeyWhere & " AND Approve='N'", Keys)
                Return New String() {"-1", strErr, ""}
            End If
            objTxn.FnUpdateRow(strKey, "Dep_tDDCUpLoad", ds.Tables("Dep_tDDCUpLoad").Rows(0), {"BrID", "DDCID", "SLNo", "BusnsDt"}, "SendToEdit", strSendToEdit, "Approve", strApprove, "Reject", "N")
            If strApprove = "Y" Then DDCCommon.FnToHist(strKey, "Dep_tDDCUpLoad", KeyWhere, Keys)
            Return New String() {"-1", strErr, ""}
        End Function

        ''' <summary>
        ''' Takes the lines of an upload from its collection file strPath (folders may be split by "\").
        ''' Approval (strOprtn "A") queues the lines the upload brought (they replace the lines not yet posted
        ''' of its former state); other operations replace the lines waiting for approval with those of the
        ''' file, queued at once when the upload is authorised. "-1"; "0" when the file cannot be read; "1"
        ''' when it holds no collection for an authorised account of the collector.
        ''' </summary>
        Public Function Fn_DEP_sInsDDCDataPost(ByVal strKey As String, ByVal strPath As String, ByVal strBusnsDt As String, ByVal strSLNo As String, ByVal strOprtn As String, ByVal strDDCID As String, ByVal strBrID As String, ByVal strUsrID As String) As String()
            Dim Keys() As Object = {strBrID, strDDCID, strSLNo, strBusnsDt}
            Dim strAppr As String = Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT Approve FROM Dep_tDDCUpLoad WHERE " & KeyWhere, Keys))
            If strOprtn = "A" AndAlso CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM Dep_tDDCUpLoad_Dtl WHERE " & KeyWhere & " AND Approve='N'", Keys)) > 0 Then
                objTxn.FnExecNonQuery(strKey, "DELETE FROM Dep_tDDCUpLoad_Dtl WHERE " & KeyWhere & " AND Approve='Y' AND Posted='N'", Keys)
                objTxn.FnExecNonQuery(strKey, "UPDATE Dep_tDDCUpLoad_Dtl SET Approve='Y' WHERE " & KeyWhere & " AND Approve='N'", Keys)
                Return New String() {"-1", "", ""}
            End If
            Dim dsFile As DataSet
            Try
                dsFile = objManip.FnXMLToDS(File.ReadAllText(clsFTPConn.FnLocalPath(strPath)), "")
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is XmlException OrElse TypeOf ex Is UnauthorizedAccessException
                Return New String() {"0", ex.Message, ""}
            End Try
            Dim Lines As New List(Of DataRow)
            For Each dr As DataRow In If(dsFile.Tables.Count = 0, New DataRow() {}, dsFile.Tables(0).Select())
                If IsNumeric(BL_ProductEntity.FnCell(dr, "CollAmt")) AndAlso Val(BL_ProductEntity.FnCell(dr, "CollAmt")) > 0 AndAlso CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM DEP_tDepAcctMst WHERE BrID=@p0 AND PrdID=@p1 AND AcctID=@p2 AND DDCNo=@p3 AND Approve='Y'",
                                                                                                                                                                 strBrID, BL_ProductEntity.FnCell(dr, "PrdID"), BL_ProductEntity.FnCell(dr, "AcctID"), strDDCID)) > 0 Then Lines.Add(dr)
            Next
            If Lines.Count = 0 Then Return New String() {"1", "", ""}
            objTxn.FnExecNonQuery(strKey, "DELETE FROM Dep_tDDCUpLoad_Dtl WHERE " & KeyWhere & " AND Posted='N' AND (Approve='N' OR @p4='Y')", Keys.Concat({strAppr}).ToArray())
            For Each dr As DataRow In Lines
                objTxn.FnInsertRow(strKey, "Dep_tDDCUpLoad_Dtl", Nothing, "BrID", strBrID, "DDCID", strDDCID, "SLNo", strSLNo, "BusnsDt", strBusnsDt, "PrdID", dr("PrdID"), "AcctID", dr("AcctID"),
                                   "CollAmt", Val(dr("CollAmt")), "Approve", If(strAppr = "Y", "Y", "N"), "Posted", "N")
            Next
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>Logs an upload that could not be saved. "-1".</summary>
        Public Function Fn_DEP_sInsLogFile(ByVal strKey As String, ByVal strPath As String, ByVal strBusnsDt As String, ByVal strSLNo As String, ByVal strOprtn As String, ByVal strDDCID As String, ByVal strBrID As String, ByVal strUsrID As String) As String()
            objTxn.FnInsertRow(strKey, "Dep_tDDCUpLoadLog", Nothing, "BrID", strBrID, "DDCID", strDDCID, "SLNo", strSLNo, "BusnsDt", strBusnsDt, "FileName", strPath, "Oprtn", strOprtn, "CrtdBy", strUsrID, "CrtdDt", Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Return New String() {"-1", "", ""}
        End Function

        ''' <summary>The upload (table Dep_tDDCUpLoad) as XML; "" when it is not stored.</summary>
        Public Function Fn_DEP_sSelDDCUpLoadDetl(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCID As String, ByVal strSLNo As String, ByVal strBusnsDt As String) As String
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "Dep_tDDCUpLoad", "SELECT " & Columns & " FROM Dep_tDDCUpLoad WHERE " & KeyWhere, strBrID, strDDCID, strSLNo, strBusnsDt)
            Return If(ds.Tables(0).Rows.Count = 0, "", objManip.FnDSToXML(ds))
        End Function

        ''' <summary>The upload as the history entry strPKID kept it (table Dep_tDDCUpLoad); a DataSet with no table when there is none.</summary>
        Public Function FN_DEP_sSelDDCUpLoad_H(ByVal strKey As String, ByVal strPKID As String) As DataSet
            Dim ds As DataSet = objTxn.FnFillTable(strKey, Nothing, "Dep_tDDCUpLoad", "SELECT " & Columns & " FROM Dep_tDDCUpLoad_H WHERE HDU_PK_ID=@p0", strPKID)
            Return If(ds.Tables(0).Rows.Count = 0, New DataSet, ds)
        End Function

        ''' <summary>"-1" with (1) the upload's SendToEdit, LstModBy and LstModDt; "0" when it is not stored.</summary>
        Public Function FnFetchRecStatus(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCID As String, ByVal strSLNo As String, ByVal strBusnsDt As String) As String()
            Return DAL_SAMCommon.FnRet(objTxn.FnExecQuery(strKey, "SELECT COALESCE(SendToEdit,'') AS SendToEdit, COALESCE(LstModBy,'') AS LstModBy, COALESCE(LstModDt,'') AS LstModDt FROM Dep_tDDCUpLoad WHERE " & KeyWhere, strBrID, strDDCID, strSLNo, strBusnsDt))
        End Function

        ''' <summary>"-1" when the upload waits for a checker (SendToEdit "Y"); else "0".</summary>
        Public Function Fn_DEP_sDDCUpLoad_Sedit_chk(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCID As String, ByVal strSLNo As String, ByVal strBusnsDt As String, ByVal strLang As String) As String
            Return If(Convert.ToString(objTxn.FnExecScalar(strKey, "SELECT SendToEdit FROM Dep_tDDCUpLoad WHERE " & KeyWhere, strBrID, strDDCID, strSLNo, strBusnsDt)) = "Y", "-1", "0")
        End Function

        ''' <summary>Deletes the upload with its lines. "-1"; "0" with (1) the messages V870 when a line was posted, V017 when it is not stored.</summary>
        Public Function Fn_DEP_sDDCUpLoad_DEL(ByVal strKey As String, ByVal strBrID As String, ByVal strDDCID As String, ByVal strSLNo As String, ByVal strBusnsDt As String, ByVal strLang As String) As String()
            Dim Keys() As Object = {strBrID, strDDCID, strSLNo, strBusnsDt}
            Dim strCode As String = If(CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM Dep_tDDCUpLoad_Dtl WHERE " & KeyWhere & " AND Posted<>'N'", Keys)) > 0, "V870", "")
            If strCode = "" Then
                objTxn.FnExecNonQuery(strKey, "DELETE FROM Dep_tDDCUpLoad_Dtl WHERE " & KeyWhere, Keys)
                If objTxn.FnExecNonQuery(strKey, "DELETE FROM Dep_tDDCUpLoad WHERE " & KeyWhere, Keys) > 0 Then Return New String() {"-1", "", ""}
                strCode = "V017"
            End If
            Return New String() {"0", objXml.FuncAppendMessage(clsXMLMessage.EmptyMessages, strCode, "VALIDATION", objManip.FNReadResource(strCode, strLang, "MSG")), ""}
        End Function

        ''' <summary>Splits the screen XML; the key of its Dep_tDDCUpLoad row.</summary>
        Private Function FnKeys(ByVal strXML As String, ByRef coln() As Collection, ByRef ds As DataSet, ByRef strErr As String) As Object()
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim dr As DataRow = ds.Tables("Dep_tDDCUpLoad").Rows(0)
            Return New Object() {dr("BrID"), dr("DDCID"), dr("SLNo"), dr("BusnsDt")}
        End Function

        Private Function FnStored(ByVal strKey As String, ByVal Keys() As Object) As Boolean
            Return CLng(objTxn.FnExecScalar(strKey, "SELECT COUNT(*) FROM Dep_tDDCUpLoad WHERE " & KeyWhere, Keys)) > 0
        End Function
    End Class
End Namespace
