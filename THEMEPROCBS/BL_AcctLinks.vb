Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace THEMEPROCBS.DEPOSITS_BL
    ''' <summary>
    ''' Rules of the screens that link persons to a deposit account. A check answers "0" with (1) the
    ''' messages (those the XML carried plus one per rule broken) when it fails; the key and record
    ''' checks answer "-1" when the account has no links yet and "1" when it has.
    ''' </summary>
    Public MustInherit Class BL_AcctLinks
        Private ReadOnly objXml As New clsXMLMessage
        ' Adds the messages of broken rules (with the field's caption), as for the product master.
        Private ReadOnly objMsg As New BL_ProductEntity
        Private ReadOnly objLinks As DAL_AcctLinks

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Protected Sub New(ByVal objDal As DAL_AcctLinks)
            objLinks = objDal
        End Sub

        ''' <summary>The account's key (BrID, PrdID, AcctID) entered and the account stored.</summary>
        Public Function FnKeyvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Return FnLinkCheck(strKey, strXML, False)
        End Function

        ''' <summary>As FnKeyvaldtn; "-1" when it passes.</summary>
        Public Function FnViewvaldtn(ByVal strKey As String, ByVal strXML As String) As String()
            Dim Ret() As String = FnLinkCheck(strKey, strXML, False)
            If Ret(0) = "1" Then Ret(0) = "-1"
            Return Ret
        End Function

        ''' <summary>The key rules, each grid row's (FnRowRules) and no person twice in the grid.</summary>
        Public Function FnRecordValidation(ByVal strKey As String, ByVal strXML As String) As String()
            Return FnLinkCheck(strKey, strXML, True)
        End Function

        ''' <summary>The rules of one grid row (a person linked to the account).</summary>
        Protected MustOverride Sub FnRowRules(ByVal strKey As String, ByVal ds As DataSet, ByVal dr As DataRow, ByVal AddMsg As Action(Of String, String, String))

        Private Function FnLinkCheck(ByVal strKey As String, ByVal strXML As String, ByVal blnRows As Boolean) As String()
            Dim Keys() As String = Nothing
            Dim Ret() As String = FnCheck(strKey, strXML, Sub(ds, AddMsg)
                                                              Dim strTable As String = objLinks.LinkTable
                                                              Keys = {"BrID", "PrdID", "AcctID"}.Select(Function(c) BL_ProductEntity.FnCell(ds.Tables(strTable).Rows(0), c)).ToArray()
                                                              For i As Integer = 0 To 2
                                                                  If Keys(i) = "" Then AddMsg("V001", strTable, {"BrID", "PrdID", "AcctID"}(i))
                                                              Next
                                                              If Not Keys.Contains("") AndAlso objLinks.FnGetDescFld(strKey, Keys(0), Keys(1), Keys(2))(0) <> "-1" Then AddMsg("V002", strTable, "AcctID")
                                                              If Not blnRows Then Return
                                                              Dim Seen As New List(Of String)
                                                              For Each dr As DataRow In objLinks.FnGridRows(ds)
                                                                  FnRowRules(strKey, ds, dr, AddMsg)
                                                                  Dim strID As String = BL_ProductEntity.FnCell(dr, objLinks.IDColumn)
                                                                  If strID <> "" AndAlso Seen.Contains(strID) Then AddMsg("V003", strTable, objLinks.IDColumn)
                                                                  Seen.Add(strID)
                                                              Next
                                                          End Sub)
            If Ret(0) = "-1" AndAlso objLinks.FnHasLinks(strKey, Keys(0), Keys(1), Keys(2)) Then Ret(0) = "1"
            Return Ret
        End Function

        ''' <summary>Runs the rules on the screen XML: "-1", or "0" when one is broken; (1) the messages.</summary>
        Protected Function FnCheck(ByVal strKey As String, ByVal strXML As String, ByVal Rules As Action(Of DataSet, Action(Of String, String, String))) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim intErrs As Integer = 0
            objMsg.ScrXmlCaption = ScrXmlCaption
            Rules(ds, Sub(strCode, strTable, strField) objMsg.FnAddMsg(coln, strErr, intErrs, strCode, strTable, strField))
            Return New String() {If(intErrs = 0, "-1", "0"), strErr, ""}
        End Function
    End Class
End Namespace
