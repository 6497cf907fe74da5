Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS
    ''' <summary>Rules of the certificate cancellation screen.</summary>
    Public Class BL_CertCancel
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objDal As New DAL_CertCancel
        ' Adds the messages of broken rules (with the field's caption), as for the product master.
        Private ReadOnly objMsg As New BL_ProductEntity

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The key (BrID, InvType, ReceiptNo) entered. A new cancellation (N): the receipt not cancelled
        ''' yet (V340); "-1" or "0" with (1) the messages. Any other operation: the cancellation stored;
        ''' "-1" with (1) it (CancelChkNo, Reason, Remarks ...), else "0" with (1) the screen XML and the
        ''' messages (P019 when it is not stored).
        ''' </summary>
        Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim intErrs As Integer = 0
            objMsg.ScrXmlCaption = ScrXmlCaption
            Dim dr As DataRow = ds.Tables("DEP_tInstrCancDetl").Rows(0)
            For Each strField As String In {"BrID", "InvType", "ReceiptNo"}
                If BL_ProductEntity.FnCell(dr, strField) = "" Then objMsg.FnAddMsg(coln, strErr, intErrs, "V001", "DEP_tInstrCancDetl", strField)
            Next
            Dim strFound() As String = If(intErrs = 0, objDal.FnSelCertCancel(strKey, BL_ProductEntity.FnCell(dr, "BrID"), BL_ProductEntity.FnCell(dr, "InvType"), BL_ProductEntity.FnCell(dr, "ReceiptNo")), {"0", "", ""})
            If objGen.FnRtnEntColValue(coln, "evOprtnTag") = "N" Then
                If strFound(0) = "-1" Then objMsg.FnAddMsg(coln, strErr, intErrs, "V340", "DEP_tInstrCancDetl", "ReceiptNo")
                Return New String() {If(intErrs = 0, "-1", "0"), strErr, ""}
            End If
            If strFound(0) = "-1" Then Return strFound
            If intErrs = 0 Then objMsg.FnAddMsg(coln, strErr, intErrs, "P019", "DEP_tInstrCancDetl", "ReceiptNo")
            Return New String() {"0", objXml.FuncSetXMLString(coln, ds, strErr), ""}
        End Function
    End Class
End Namespace
