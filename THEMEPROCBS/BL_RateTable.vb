Imports System.Globalization
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBS.THEMEPROCBSGEN

Namespace THEMEPROCBS.BL_DEPOSITS
    ''' <summary>
    ''' The key check of the rate screens. FnRecValdtn returns "-1" when the key is valid and no
    ''' record has it, "1" when it is valid and the record is stored, "0" when a rule is broken;
    ''' (1) holds the messages: those the XML carried, one per rule broken, and V003 for a new key
    ''' (N) that is stored or V017 for a record to show (M, V) that is not.
    ''' </summary>
    Public MustInherit Class BL_RateTable
        Private ReadOnly objXml As New clsXMLMessage
        Private ReadOnly objManip As New StrManip
        Private ReadOnly objGen As New clsTHEMEPROCBSGEN
        Private ReadOnly objPrd As New DAL_ProductEntity
        Private ReadOnly strTable As String
        Private ReadOnly KeyCols() As String

        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Protected Sub New(ByVal strTableName As String, ByVal ParamArray Keys() As String)
            strTable = strTableName
            KeyCols = Keys
        End Sub

        ''' <summary>True when the record the screen row names is stored.</summary>
        Protected MustOverride Function FnStored(ByVal strKey As String, ByVal dr As DataRow) As Boolean

        ''' <summary>
        ''' Each key column entered, EffDate a date (yyyy-MM-dd), the product (PrdID) stored, any
        ''' other rule of the screen, and each slab rate of a grid posted for a save a number not
        ''' below zero.
        ''' </summary>
        Public Function FnRecValdtn(ByVal strKey As String, ByVal strXML As String) As String()
            Dim coln() As Collection = Nothing, ds As DataSet = Nothing, strErr As String = Nothing
            objXml.FuncGetXMLString(strXML, coln, ds, strErr, ScrXmlSchema)
            Dim dr As DataRow = ds.Tables(strTable).Rows(0)
            Dim strMode As String = objGen.FnRtnEntColValue(coln, "evOprtnTag")
            Dim intErrs As Integer = 0
            Dim AddMsg As Action(Of String, String) = Sub(strCode, strField)
                                                          Dim strText As String = objManip.FNReadResource(strCode, objGen.FnRtnEntColValue(coln, "evUsrBrwLang"), "MSG")
                                                          strText = clsXMLMessage.FnAssgnMsgParam(clsXMLMessage.FnReadCaption(ScrXmlCaption, strTable, strField), strText)
                                                          strErr = objXml.FuncAppendMessage(strErr, strCode, "VALIDATION", strText, strField)
                                                          intErrs += 1
                                                      End Sub
            For Each strCol As String In KeyCols
                If FnCell(dr, strCol) = "" Then AddMsg("V001", strCol)
            Next
            If FnCell(dr, "EffDate") <> "" AndAlso Not Date.TryParseExact(FnCell(dr, "EffDate"), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing) Then AddMsg("V002", "EffDate")
            If dr.Table.Columns.Contains("PrdID") AndAlso FnCell(dr, "PrdID") <> "" AndAlso objPrd.FnGetDescFld(strKey, FnCell(dr, "PrdID"))(0) <> "-1" Then AddMsg("V002", "PrdID")
            FnMoreRules(strKey, dr, AddMsg)
            If ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Columns.Contains("GrdIRDET_GrdXml") AndAlso (strMode = "NC" OrElse strMode = "GC" OrElse strMode = "MC") Then
                Dim grid As DataSet = objManip.FnXMLToDS(FnCell(ds.Tables("TBLCONTROL").Rows(0), "GrdIRDET_GrdXml"), "")
                For Each slab As DataRow In If(grid.Tables.Count > 0, grid.Tables(0).Select("ISNULL(GrdRecStatus,'')<>'D'"), New DataRow() {})
                    If Not (IsNumeric(FnCell(slab, "IntRate")) AndAlso Val(FnCell(slab, "IntRate")) >= 0) Then AddMsg("V004", "IntRate")
                Next
            End If
            If intErrs > 0 Then Return New String() {"0", strErr, ""}
            Dim blnStored As Boolean = FnStored(strKey, dr)
            If blnStored AndAlso strMode = "N" Then
                strErr = objXml.FuncAppendMessage(strErr, "V003", "VALIDATION", clsXMLMessage.FnAssgnMsgParam(String.Join("/", KeyCols.Select(Function(c) FnCell(dr, c))), objManip.FNReadResource("V003", objGen.FnRtnEntColValue(coln, "evUsrBrwLang"), "MSG")))
            ElseIf Not blnStored AndAlso (strMode = "M" OrElse strMode = "V") Then
                strErr = objXml.FuncAppendMessage(strErr, "V017", "VALIDATION", objManip.FNReadResource("V017", objGen.FnRtnEntColValue(coln, "evUsrBrwLang"), "MSG"))
            End If
            Return New String() {If(blnStored, "1", "-1"), strErr, ""}
        End Function

        ''' <summary>Further rules of a screen: AddMsg(code, field) for each broken.</summary>
        Protected Overridable Sub FnMoreRules(ByVal strKey As String, ByVal dr As DataRow, ByVal AddMsg As Action(Of String, String))
        End Sub

        Protected Shared Function FnCell(ByVal dr As DataRow, ByVal strCol As String) As String
            Return BL_ProductEntity.FnCell(dr, strCol)
        End Function
    End Class
End Namespace
