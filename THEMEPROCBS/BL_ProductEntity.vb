Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS
    ''' <summary>
    ''' Rules of the product master screen. Each check returns "-1" when it passes and "0" when
    ''' it does not, with (1) the messages: those the XML carried plus one per rule broken.
    ''' </summary>
    Public Class BL_ProductEntity
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objDal As New DAL_ProductEntity

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The product id must be given; for a new product (N) it must not be stored yet.</summary>
        Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim intErrs As Integer = 0
            FnKeyRules(strKey, coln, ds, strErr, intErrs, objGen.FnRtnEntColValue(coln, "evOprtnTag") = "N")
            Return New String() {If(intErrs = 0, "-1", "0"), strErr, ""}
        End Function

        ''' <summary>
        ''' The key rules (a new product, NC/GC, must not be stored yet), a description, a parent
        ''' product (PrdTopLvl) that is stored when one is named, and each amount or day count whose
        ''' flag is "Y" a number not below zero.
        ''' </summary>
        Public Function FnRecordValidation(ByVal strKey As String, ByVal strXML As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim intErrs As Integer = 0
            Dim strMode As String = objGen.FnRtnEntColValue(coln, "evOprtnTag")
            FnKeyRules(strKey, coln, ds, strErr, intErrs, strMode = "NC" OrElse strMode = "GC")
            Dim mst As DataRow = ds.Tables("SAM_tProductMst").Rows(0)
            Dim prm As DataRow = ds.Tables("SAM_tPrdParams").Rows(0)
            If FnCell(mst, "PrdDesc") = "" Then FnAddMsg(coln, strErr, intErrs, "V001", "SAM_tProductMst", "PrdDesc")
            If FnCell(mst, "PrdTopLvl") <> "" AndAlso objDal.FnGetDescFld(strKey, FnCell(mst, "PrdTopLvl"))(0) <> "-1" Then FnAddMsg(coln, strErr, intErrs, "V002", "SAM_tProductMst", "PrdTopLvl")
            For Each rule As String() In {New String() {"IsMinBaln", "MinBalnAmt"}, New String() {"IsReqMinIntDue", "MinIntDueDay"}, New String() {"IsReqMonthBaln", "MonthBalnDays"}}
                Dim dr As DataRow = If(rule(0) = "IsMinBaln", prm, mst)
                Dim strValue As String = FnCell(dr, rule(1))
                If FnCell(dr, rule(0)) = "Y" AndAlso Not (IsNumeric(strValue) AndAlso Val(strValue) >= 0) Then FnAddMsg(coln, strErr, intErrs, "V004", dr.Table.TableName, rule(1))
            Next
            Return New String() {If(intErrs = 0, "-1", "0"), strErr, ""}
        End Function

        Private Sub FnKeyRules(ByVal strKey As String, ByVal coln() As Collection, ByVal ds As DataSet, ByRef strErr As String, ByRef intErrs As Integer, ByVal blnNew As Boolean)
            Dim strPrdID As String = FnCell(ds.Tables("SAM_tProductMst").Rows(0), "PrdID")
            Dim colKeys As New Collection
            colKeys.Add(strPrdID)
            If strPrdID = "" Then
                FnAddMsg(coln, strErr, intErrs, "V001", "SAM_tProductMst", "PrdID")
            ElseIf blnNew AndAlso objDal.FuncSelProductMst(strKey, colKeys)(0) = "-1" Then
                FnAddMsg(coln, strErr, intErrs, "V003", "SAM_tProductMst", "PrdID")
            End If
        End Sub

        Friend Sub FnAddMsg(ByVal coln() As Collection, ByRef strErr As String, ByRef intErrs As Integer, ByVal strCode As String, ByVal strTable As String, ByVal strField As String)
            Dim strText As String = objManip.FNReadResource(strCode, objGen.FnRtnEntColValue(coln, "evUsrBrwLang"), "MSG")
            strText = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, strTable, strField), strText)
            strErr = objXml.FuncAppendMessage(strErr, strCode, "VALIDATION", strText, strField)
            intErrs += 1
        End Sub

        Friend Shared Function FnCell(ByVal dr As DataRow, ByVal strCol As String) As String
            If Not dr.Table.Columns.Contains(strCol) OrElse IsDBNull(dr(strCol)) Then Return ""
            Return Trim(CStr(dr(strCol)))
        End Function
    End Class
End Namespace
