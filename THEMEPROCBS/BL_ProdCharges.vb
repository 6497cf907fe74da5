Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_DEPOSITS

Namespace THEMEPROCBS.BL_DEPOSITS
    ''' <summary>
    ''' Rules of the product charges screen. FnRecValdtn answers "-1" when the record passes and its
    ''' charge set is not stored yet, "1" when it passes and the charge set is stored, and "0" when a
    ''' rule is broken; (1) holds the messages: those the XML carried plus one per rule broken.
    ''' </summary>
    Public Class BL_ProdCharges
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objDal As New DAL_ProdCharges
        ' Adds the messages of broken rules (with the field's caption), as for the product master.
        Private ReadOnly objMsg As New BL_ProductEntity

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The key (product, currency, charge) must be entered, the product and the charge be stored;
        ''' a new charge set (N, NC, GC) must not be stored yet and any other must be; the charge
        ''' amount of each slab row must be a number not below zero.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strKey As String, ByVal strXML As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim intErrs As Integer = 0
            objMsg.ScrXmlCaption = ScrXmlCaption
            Dim hdr As DataRow = ds.Tables("SAM_tPrdChrgHdr").Rows(0)
            Dim Cols() As String = {"PrdID", "CyID", "ChrgID"}
            Dim Key() As String = Cols.Select(Function(c) BL_ProductEntity.FnCell(hdr, c)).ToArray()
            For i As Integer = 0 To 2
                If Key(i) = "" Then objMsg.FnAddMsg(coln, strErr, intErrs, "V001", "SAM_tPrdChrgHdr", Cols(i))
            Next
            If intErrs > 0 Then Return New String() {"0", strErr, ""}
            Dim dsDesc As DataSet = objManip.FnXMLToDS(objDal.FnGetDescFld(strKey, Key(0), Key(2))(1), "")
            If dsDesc.Tables(0).Rows.Count = 0 Then objMsg.FnAddMsg(coln, strErr, intErrs, "V002", "SAM_tPrdChrgHdr", "PrdID")
            If dsDesc.Tables(1).Rows.Count = 0 Then objMsg.FnAddMsg(coln, strErr, intErrs, "V002", "SAM_tPrdChrgHdr", "ChrgID")
            Dim blnStored As Boolean = objDal.FnFetchRecStat(strKey, Key(0), Key(1), Key(2))(0) = "1"
            Dim blnNew As Boolean = Array.IndexOf(New String() {"N", "NC", "GC"}, objGen.FnRtnEntColValue(coln, "evOprtnTag")) >= 0
            If blnNew AndAlso blnStored Then objMsg.FnAddMsg(coln, strErr, intErrs, "V003", "SAM_tPrdChrgHdr", "ChrgID")
            If Not blnNew AndAlso Not blnStored Then objMsg.FnAddMsg(coln, strErr, intErrs, "V017", "SAM_tPrdChrgHdr", "ChrgID")
            If ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Rows.Count > 0 Then
                For Each dt As DataTable In objManip.FnXMLToDS(BL_ProductEntity.FnCell(ds.Tables("TBLCONTROL").Rows(0), "ChargeDetails_GrdXml"), "").Tables
                    For Each dr As DataRow In dt.Rows
                        Dim strAmt As String = BL_ProductEntity.FnCell(dr, "ChrgAmt")
                        If Not (IsNumeric(strAmt) AndAlso Val(strAmt) >= 0) Then
                            objMsg.FnAddMsg(coln, strErr, intErrs, "V004", "ITEMDET", "ChrgAmt")
                            Exit For
                        End If
                    Next
                Next
            End If
            Return New String() {If(intErrs > 0, "0", If(blnStored, "1", "-1")), strErr, ""}
        End Function
    End Class
End Namespace
