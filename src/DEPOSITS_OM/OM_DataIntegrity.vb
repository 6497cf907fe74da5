' Serves a deposits data-integrity screen whose entry points each receive an XML message, parse it
' with FuncGetXMLString into the session collection ColnEntVar and the dataset dsOM, and answer
' with a string array holding "-1" in element 0 and the re-serialized XML in element 1. FnInitPage
' seeds the TBLCONTROL row with branch, business date, an empty grid and product type "DEP".
' FnSetToDB with tag "E" opens a connection, goes through FnView to FnFetchDIDDetl, which asks the
' DAL for details and, on "-1", puts the grid XML into DGrdDID and sets evTaskName to "ShowGrid".
' Fields persist between calls on one instance, so FnCallFrmUIEvent serializes whatever an earlier
' call left in dsOM and ColnEntVar.
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_THEMEPROCBS

Namespace DEPOSITS_OM
Public Class OM_DataIntegrity
    Dim dsOM As DataSet        'Holds OM Datasets   
    Dim dsRes As DataSet    'Holds DAL Result Datasets 
    Dim dsAdds As DataSet
    ''' <summary>
    ''' Filled by each FuncGetXMLString call and read through FnRtnEntColValue with keys such as
    ''' "evUsrId" and "evOprtnTag"; FnChngEntColValues writes back into it before serialization.
    ''' </summary>
    Dim ColnEntVar() As Collection 'Holds session variables going between libaries
    Dim strLang As String 'Holds User Language
    Dim StrMsgParam As String 'Holds the Parameter that will be in the Dialog Message error
    Dim strCusID As String
    Dim strDDCNo As String
    ''' <summary>
    ''' Set to "Y" right after FuncCreateConnection succeeds; the catch blocks of FnFetchFrmDB and
    ''' FnDeleteFrmDB test it before touching the connection.
    ''' </summary>
    Dim strTxnFlg As String = "N" 'Transaction Flag S
    Dim strKeyID As String 'ID to be Used in the XML Msg. for Integrity Purposes
    Dim strScrMVal As String 'String Holds Entity's Old Maintenance Value for Data Integrity 
    Dim strConn As String 'String Holds Data Connection
    Dim StrErrMsg As String 'String holds Error Message to be sent to User
    Dim XMLSchema As String 'String holds XML Schema of the Form
    Dim ScrCaptnSchema As String 'String holds Caption of the Screen
    Dim strScrID As String ''ID of the Screen
    Dim strUsrID As String 'User ID 
    Dim strOPRTN As String 'Operation to be made 
    Dim strMnuID As String ''Menu ID
    Dim OprBrID As String ''Operational Branch ID
    Dim strLogDt As String 'Cuurent Date 
    Dim strUnqID As String 'User ID + Menu ID + Login Date, Ensures Global Uniqueness.
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim stroprbrid As String
    Dim objAdds As New THEMEPROCBS.DAL_Address
    Dim objBSyGen As New clsTHEMEPROCBSGEN   'The class component object of THEMEPROCBSGEN
    Dim objDALBSy As New clsTHEMEPROCBS 'The class component object of THEMEPROCBS 
    Dim objDAL As New THEMEPROCBS.DEPOSITS_DAL.DAL_DataIntegrity
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon  'Instance of the Data Access component
    Dim objXMLMsg As New clsXMLMessage 'The class component object of TTXMLMessage
    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objseq As New DAComCon_SeqCreator
    Dim objUnAuth As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBnkSysGen As New clsTHEMEPROCBSGEN
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft

    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the message, opens a connection under the session key and, for tag "N" only, returns
    ''' the XML re-serialized with evTaskName set to "HideGrid".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try

            ' Declared with upper bound 2, so the array has three elements (0 to 2); only 0 and 1
            ' are filled.
            Dim StrFetchRes(2) As String


            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' The key is plain concatenation, so user "U1", menu "M5" and date-time "D" give
            ' "U1M5D"; the same string must be passed to every later open, close or rollback.
            strUnqID = strUsrID + strMnuID + strLogDt

            strConn = objBConfg.GetCnStr

            ' The connection is held by objTxn under strUnqID rather than returned, so it can only
            ' be closed with the identical key.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTxnFlg = "Y"
            ' Changing evTaskName here, before FuncSetXMLString receives ColnEntVar, carries
            ' "HideGrid" into the returned XML.
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideGrid")
            ' Only operation "N" fills elements 0 and 1. For any other tag, every element of the
            ' returned array is Nothing.
            Select Case strOPRTN
                Case "N"
                    StrFetchRes(0) = "-1"
                    StrFetchRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End Select
            objTxn.FuncCloseConnection(strUnqID)

            Return StrFetchRes

        Catch ex As Exception

            ' Closes only when a connection was opened, because an exception from FuncGetXMLString
            ' or the value lookups occurs before strTxnFlg becomes "Y".
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If

            Throw
        End Try

    End Function

    ''' <summary>
    ''' Handles the save path; only tag "E" is routed, to FnView, and the Finally block closes the
    ''' connection however the Try ends.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try


            Dim StrFnSetRes(2) As String


            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID + strMnuID + strLogDt
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUnqID, strConn)
            strTxnFlg = "Y"


            ' For any tag other than "E", StrFnSetRes stays a three-element array of Nothing and
            ' is returned as is.
            Select Case strOPRTN
                Case "E"
                    StrFnSetRes = FnView(strUnqID, XMLStr)
            End Select

            objTxn.FuncCloseConnection(strUnqID)


            Return StrFnSetRes

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try


    End Function


    ''' <summary>
    ''' Opens no connection: it returns "-1" and the incoming XML string unchanged.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try

            Dim StrDelRes(2) As String
            Dim StrFnFetchRes(2) As String

            StrFnFetchRes(0) = "-1"
            StrFnFetchRes(1) = XMLStr

            Return StrFnFetchRes


        Catch ex As Exception

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Does not read XMLStr, Ctrl or EventName; it serializes the dsOM and ColnEntVar left by the
    ''' last call on this instance and leaves element 0 as Nothing.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()

        Try
            Dim StrUiRes(2) As String
            StrUiRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrUiRes

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' This is called from the browser and Form gets initialised
    ''' </summary>
    ''' <param name="XMLStr"></param>
    ''' <param name="blnAllowOverride"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim StrInitRes(2) As String

            ' A fresh dataset makes sure tables from an earlier call do not mix with the newly
            ' parsed ones.
            dsOM = New DataSet


            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideGrid")
            ' Requires TBLCONTROL to exist with at least one row; otherwise the indexing throws
            ' and the exception is rethrown.
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0)("FromDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Seeds the grid with one ITEMDET row whose attributes are all empty, so the grid
            ' column holds well-formed XML before any fetch.
            dsOM.Tables("TBLCONTROL").Rows(0)("DGrdDID") = "<NewDataSet><ITEMDET Ledger="""" History="""" DayBookCnt="""" GL="""" Status="""" /></NewDataSet>"
            ' FnFetchDIDDetl later reads this PrdType back and passes it to the DAL.
            dsOM.Tables("TBLCONTROL").Rows(0)("PrdType") = "DEP"
            StrInitRes(0) = "-1"
            StrInitRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrInitRes

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for the given purpose as XML, filtered by the session's menu and branch.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

        Try

            dsOM = New DataSet

            ' Values and names are matched by position: the first value goes with "p_MnuID" and
            ' the second with "p_BrID", so both collections must be added in the same order.
            Dim ColPrmVal As New Collection
            Dim colPrmNm As New Collection

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strUnqID = strUsrID + strMnuID + strLogDt

            ColPrmVal.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"), Nothing, Nothing, Nothing)
            ColPrmVal.Add(objBSyGen.FnRtnEntColValue(ColnEntVar, "EVBRID"), Nothing, Nothing, Nothing)

            colPrmNm.Add("p_MnuID", Nothing, Nothing, Nothing)
            colPrmNm.Add("p_BrID", Nothing, Nothing, Nothing)

            ' The component is initialized immediately before the list query on each call.
            objDALBSy.FuncInitComp()
            ' dsOM is replaced by the query result, so the parsed screen tables are no longer held
            ' after this call.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColPrmVal, colPrmNm)

            Return objTTDepr.FnDSToXML(dsOM)

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Re-parses XMLStr into dsOM but depends on strOPRTN set by the caller; with any tag but "E"
    ''' it returns an array of Nothing.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try

            Dim StrFnViewRes(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "E"
                    StrFnViewRes = FnFetchDIDDetl(strUnqID, XMLStr)
            End Select

            Return StrFnViewRes

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Retrieve Data Integrity Details
    ''' </summary>
    ''' <param name="strUnqID"></param>
    ''' <param name="XMLstr"></param>
    ''' <param name="blnAllowOverride"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FnFetchDIDDetl(ByVal strUnqID As String, ByVal XMLstr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        ' Reads the filter values from the control row, calls objDAL.FnDIDetails and decides
        ' whether to return a new grid or the original XML.
        Dim osr As DataRow
        Try

            Dim StrFnInitRes(2) As String 'The XML returned and the Result string   XMLstr
            Dim arrDIDetails(2) As String
            Dim dsCharges As New DataSet
            Dim objds As New DataSet
            Dim StrFnSetRes(2) As String
            Dim strCurDate As String
            Dim strASOnDate As String
            Dim strAcName As String
            Dim strPrdType As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' The account name filter is always sent empty.
            strAcName = ""
            ' Assumes TBLCONTROL row 0 carries PrdType, FromDate and AsOnDate; FnInitPage sets the
            ' first two, while AsOnDate must arrive in the client XML.
            strPrdType = dsOM.Tables("TBLCONTROL").Rows(0)("PrdType")
            strCurDate = dsOM.Tables("TBLCONTROL").Rows(0)("FromDate")
            strASOnDate = dsOM.Tables("TBLCONTROL").Rows(0)("AsOnDate")
            If strOPRTN = "E" Then

                arrDIDetails = objDAL.FnDIDetails(strUnqID, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId"), strAcName, strPrdType, strCurDate, strASOnDate)

                ' "-1" in element 0 marks a usable result, and element 1 then holds the grid XML
                ' stored in DGrdDID.
                If arrDIDetails(0) = "-1" Then
                    dsOM.Tables("TBLCONTROL").Rows(0)("DGrdDID") = arrDIDetails(1)
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ShowGrid")
                    StrFnInitRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Otherwise the request XML is returned unchanged, so the grid and evTaskName
                    ' stay as the client sent them.
                    StrFnInitRes(1) = XMLstr
                End If

            End If

            ' Element 0 is "-1" on both branches; whether details were found shows only in the
            ' returned XML.
            StrFnInitRes(0) = "-1"
            Return StrFnInitRes

        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
End Namespace
